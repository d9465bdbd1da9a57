/*
 * Produces per-remote-site versions of published XML files. Filter maps each file path to a
 * parsed-XML source and to a filter functor. The source is a cached ClasssesFileListGen for
 * classes.xml, an XMLFileCache for batchcat.xml, or a fresh XMLFileNoCache for any other file. The
 * functor is keyed by path and falls back to BatchClassFilter. FilterFile resolves the site
 * profile, passes the functor a CopyElement of the loaded data and returns the functor's XML
 * string. BatchCatFilter and ClassesFilter remove batch classes the site may not use, and
 * ClassesFilter also drops custom files excluded by configured folder rules. BatchClassFilter
 * rewrites site identity, rescan and retention settings and module locations.
 */
using System.Collections;
using System.Collections.Specialized;
using System;
using System.IO;
using System.Text.RegularExpressions;

using Galtarix.ACIS.ACIService;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.RENLETEC.Xml;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Interop;

namespace Galtarix.ACIS.ACIService
{
    [CLSCompliant(true)]
	public class Filter
	{
        const string cm_strBatchCatXml              = "batchcat.xml";
        const string cm_strClassesXml               = "classes.xml";		
        const string cm_strBatchClassesKey          = "PublishedBatchClasses";

		static private Regex	sm_oPubBatchClassXmlExp = new Regex(@"pubtypes\\[0-9a-fA-F]{8}.pub\\[0-9a-fA-F]{8}.unv$", RegexOptions.IgnoreCase);

		/// <summary>
		/// The functors for batchcat.xml and classes.xml are keyed by their full paths under the
		/// catalog and publication-types folders, and the case-insensitive table lets callers
		/// differ in casing. Every other file resolves to the BatchClassFilter key. Failures are
		/// logged and rethrown.
		/// </summary>
		public Filter()
		{
			using (KdbLog oLog = new KdbLog())   
			{
				try
				{
					m_oFilterFunctorHash[ Path.Combine(ACISData.AscentCatalogFolder, cm_strBatchCatXml) ] = new BatchCatFilter();
					m_oFilterFunctorHash[ Path.Combine(ACISData.AscentPubTypesFolder, cm_strClassesXml) ] = new ClassesFilter();
					m_oFilterFunctorHash[ cm_strBatchClassesKey ] = new BatchClassFilter();
				}
				catch(Exception e)
				{
					oLog.Log(e);
					throw ;
				}
			}
		}

		/// <summary>
		/// An unknown site profile or an unmapped file raises ACISInternalException before anything
		/// is loaded.
		/// </summary>
		public string FilterFile(string strFile, IACIRemoteInfo oInfo)
		{						
			using (KdbLog oLog = new KdbLog())   
			{
				oLog.LogVariable("strFile", strFile);
				oLog.LogVariable("SiteName", oInfo.SiteName);
				oLog.LogVariable("SiteGUID", oInfo.SiteGuid);

				IAcisRemoteSiteInfo oIAcisRemoteSiteInfo = ACISData.ACISProfileManager.GetACISRemoteSiteInfo(oInfo);
				if (oIAcisRemoteSiteInfo == null)
				{
					throw new ACISInternalException(this, ACIServerExceptionsEnum.ACISE_NoSuchProfile, oInfo.SiteName);
				}
			
				IXMLFileCache oXMLFileCache = MapFileToXMLFileCache(strFile);
				IFilterFunctor oFilterFunctor = MapFileToFilterFunctor(strFile);

				if (oXMLFileCache == null || oFilterFunctor == null)
				{
					throw new ACISInternalException(this, ACIServerExceptionsEnum.ACISE_InvalidPubFile, strFile );
				}

				string			strRet = null;
				DataElement		oDataElement = null;
				// When sync-while-publish is off, the three filtered file kinds are read and
				// filtered only while the "Pub" semaphore of a freshly opened database is held.
				// Any failure inside is rewrapped as ACIServerException with the original message.
				// The finally block relinquishes the semaphore only if it was seized, and closes
				// the database.
				if (ACISData.ACISSyncWhilePublish == false && IsFiltered(strFile))
				{
					Galtarix.IKdoLib.IKdoDatabase	oDB = ACISData.OpenNewKdoDatabase();
					using (new Galtarix.DBCopy.KcDatabase(ref oDB))
					{
						Galtarix.IKdoLib.IKdoSemaphore	oSemApplyPub	= oDB.GetSemaphore(Galtarix.IKdoLib.SemaphoreType.kdoSemaphore, cm_strAdminPublishSemaphoreName);
						using (new ComDisposer(oSemApplyPub))
						{
							try
							{
								oSemApplyPub.Seize(true, 0, 0);
								oDataElement = oXMLFileCache.GetDataElement();
								strRet = oFilterFunctor.FilterFile(oDataElement.CopyElement(), oIAcisRemoteSiteInfo);
							}
							catch (System.Exception e)
							{
								throw new ACIServerException(e, e.Message);
							}
							finally
							{
								if (oSemApplyPub.IsSeized)	oSemApplyPub.Relinquish();
								oDB.Close();
							}
						}
					}
				}
				else
				{
					// A failure is retried once through GetDataElement2 only when nothing was
					// loaded yet, the functor is BatchClassFilter and the source is uncached. A
					// failure inside the functor after loading, or any other combination, is
					// rethrown.
					try
					{
						oDataElement = oXMLFileCache.GetDataElement();
						strRet = oFilterFunctor.FilterFile(oDataElement.CopyElement(), oIAcisRemoteSiteInfo);
					}
					catch (System.Exception)
					{
						if (oDataElement == null 
							&& oFilterFunctor is BatchClassFilter 
							&& oXMLFileCache is XMLFileNoCache)
						{
							DataElement oDataElement2 = ((XMLFileNoCache)oXMLFileCache).GetDataElement2();
							strRet = ((BatchClassFilter)oFilterFunctor).FilterFile(oDataElement2.CopyElement(), oIAcisRemoteSiteInfo);
						}
						else
						{
							throw ;
						}
					}
				}

				oLog.Log(GetType().Name + ".FilterFile(" + strFile + "," + oInfo.SiteName + "," + oInfo.SiteGuid.ToString() + ") successful");
				return strRet;
			}
		}

        //determines whether the file passed in needs to be filtered or not
        public bool IsFiltered(string strFullFilePath)
        {
            FileInfo oFileInfo = new FileInfo(strFullFilePath);
            string strCompare = oFileInfo.Name;
            
            if ((String.Compare(strCompare, cm_strBatchCatXml, true) == 0)
				|| (String.Compare(strCompare, cm_strClassesXml, true) == 0)
				|| (sm_oPubBatchClassXmlExp.IsMatch(strFullFilePath))
				)
            {
                return true; //The file is either "batchcat.xml" or "classes.xml" OR "xxxxxxxx.pub\xxxxxxxx.unv"
            }
            else
            {
                return false; //None of the above
            }
        }
        
        // send in the full path string in order to see if its classes.xml
        public bool IsClassesXMLFile(string strFullFilePath)
        {
            // Compares only the file name, so a classes.xml in any folder qualifies.
            FileInfo oFileInfo = new FileInfo(strFullFilePath);
            string strCompare = oFileInfo.Name;
            if (String.Compare(strCompare, cm_strClassesXml, true) == 0)
            {
                return true;
            }
            return false;
        }

        //update the file cache timestamp for class.xml (need when New batch type is added)
        public void UpdateClassXMLFileCacheTime()
        {
			// Only the first classes.xml key is touched, and break ends the search even when its
			// entry is null. The cast holds because MapFileToXMLFileCache stores only
			// ClasssesFileListGen under classes.xml names. The new stamp is DateTime.Now in ticks.
			foreach(string key in m_oXMLFileCacheHash.Keys)
			{
				if(IsClassesXMLFile(key))
				{
					ClasssesFileListGen oClasssesFileListGen = (ClasssesFileListGen)m_oXMLFileCacheHash[key];
					if(oClasssesFileListGen != null)
					{
						oClasssesFileListGen.SetUpdatedTimeStamp(System.DateTime.Now.Ticks);
					}
					break;
				}
			}
        }

        //get the timestamp of class xml file
        public DateTime GetClassXMLFileCacheTime(string strFilePath)
        {
			// The path must be a classes.xml key or absent from the table. For an absent key the
			// Hashtable yields null and the method returns the current time instead of a cached
			// stamp.
			ClasssesFileListGen oClasssesFileListGen = (ClasssesFileListGen)m_oXMLFileCacheHash[strFilePath];
			if(oClasssesFileListGen != null)
			{
				return new DateTime(oClasssesFileListGen.GetUpdatedTimeStamp());
			}
			return System.DateTime.Now;
        }

        //Publishing batch service now is asynchronous, need to turn on dirty bits for classes.xml
        public void SetCustomDataChanged(bool bChanged)
        {
			// Same first-match search as UpdateClassXMLFileCacheTime, passing the flag to the
			// shared classes cache.
			foreach(string key in m_oXMLFileCacheHash.Keys)
			{
				if(IsClassesXMLFile(key))
				{
					ClasssesFileListGen oClasssesFileListGen = (ClasssesFileListGen)m_oXMLFileCacheHash[key];
					if(oClasssesFileListGen != null)
					{
						oClasssesFileListGen.SetCustomDataChanged(bChanged);
					}
					break;
				}
			}
        }

///////////////////////////////////////////////////////////////////////////
///
///Private member functions
///
///////////////////////////////////////////////////////////////////////////
		private IXMLFileCache MapFileToXMLFileCache(string strFile)
		{
			// The cache is chosen by file name. Any classes.xml gets the shared
			// ClasssesFileListGen and batchcat.xml gets XMLFileCache.GetXMLFileCache, both
			// remembered under the full path. Other files get a new XMLFileNoCache on each call
			// that is never stored, so they are reloaded every time.
			IXMLFileCache oFilterCache = (IXMLFileCache ) m_oXMLFileCacheHash[strFile];
			if ( oFilterCache == null)
			{
				if (String.Compare(new FileInfo(strFile).Name, cm_strClassesXml, true) == 0)
				{
					oFilterCache = ClasssesFileListGen.GetClasssesFileListGen();
					m_oXMLFileCacheHash[strFile] = oFilterCache;
				}
				else if (String.Compare(new FileInfo(strFile).Name, cm_strBatchCatXml, true) == 0)
				{
					oFilterCache = XMLFileCache.GetXMLFileCache(strFile);
					m_oXMLFileCacheHash[strFile] = oFilterCache;
				}
				else
				{
					oFilterCache = new XMLFileNoCache(strFile);
				}
			}

			return oFilterCache;
		}

        private IFilterFunctor MapFileToFilterFunctor(string strFile)
        {
			// Lookup is exact on the case-insensitive full path, so only the two paths registered
			// in the constructor get their own functor.
			if (m_oFilterFunctorHash.Contains(strFile))
				return (IFilterFunctor) m_oFilterFunctorHash[strFile];
			else
				return (IFilterFunctor) m_oFilterFunctorHash[cm_strBatchClassesKey];
        }

        //this is for batch class filtering only
        private Hashtable m_oFilterFunctorHash = CollectionsUtil.CreateCaseInsensitiveHashtable();
        
		//Cache used for filteringed Classes.xml per Remote SitProfile
        private Hashtable m_oXMLFileCacheHash = CollectionsUtil.CreateCaseInsensitiveHashtable();

        /// <summary>
        /// Name of the semaphore that FilterFile seizes around reading and filtering.
        /// </summary>
        private static string		cm_strAdminPublishSemaphoreName = "Pub";
	}

	/// <summary>
	/// Removes BatchClassID entries whose BatchDefID the site profile rejects. With a null profile
	/// or no BatchClassIDs node, the XML comes back unchanged. Changes are made on the element
	/// passed in, which FilterFile supplies from CopyElement.
	/// </summary>
	internal class BatchCatFilter : IFilterFunctor
	{
        const string cm_strBatchClassIDs  = "BatchClassIDs";
        const string cm_strBatchClassID   = "BatchClassID";
        const string cm_strBatchDefID     = "BatchDefID";

        public virtual string FilterFile(DataElement oDelBatchCat, IAcisRemoteSiteInfo oRemoteSiteProfile)
        {
            using (KdbLog oLog = new KdbLog())
            {
                oLog.Assert(oDelBatchCat != null, "Invalid argument! - The filtered dataelement cannot be null!");

                if (oRemoteSiteProfile != null)
                {
                    //get the classes node
                    DataElement oBatchClasses = oDelBatchCat.FindChildElementByName(cm_strBatchClassIDs);
                
                    if (oBatchClasses != null)
                    {
                        //iterate through all classes and delete the ones without access from
                        //remote site
                        IEnumerator oEnumBatchClasses = oBatchClasses.FindChildElementsByName(cm_strBatchClassID);
                        while (oEnumBatchClasses.MoveNext())
                        {
                            DataElement oElem = (DataElement)oEnumBatchClasses.Current;
							int nBatchDefID = oElem.GetIntAttribute(cm_strBatchDefID);
                            if (oRemoteSiteProfile.ValidateBatchClass(nBatchDefID) == false)
                            {
                                oLog.Log("Delete " + oElem.GetStringAttribute("Name"));
                                oElem.Delete();
                            }
                        }
                    } //if oBatchClasses != null
                }
                return (oDelBatchCat.GetXmlString());
            }
		}
	}	
	
	internal class ClassesFilter : IFilterFunctor
	{		
		/// <summary>
		/// One exclusion rule read from configuration; an empty site, batch class or profile field
		/// acts as a wildcard.
		/// </summary>
		private class ExcludeFolder
		{
			public string strFolder = "";
			public string strRemoteSiteProfile = "";
			public string strBatchClassName = "";
			public string strRemoteSite = "";
			public bool bEnable = true;

			public ExcludeFolder(string strFolder, string strBatchClassName, string strRemoteSiteProfile, string strRemoteSiteName, bool bEnable)
			{
				this.strFolder = strFolder;
				this.strBatchClassName = strBatchClassName;
				this.strRemoteSiteProfile = strRemoteSiteProfile;
				this.strRemoteSite = strRemoteSiteName;
				this.bEnable = bEnable;
			}

			/// <summary>
			/// All three fields must match, each either case-insensitively or by being empty. E.g.
			/// a rule with BatchClass "Invoices" and an empty site and profile matches every site
			/// and profile for that class.
			/// </summary>
			public bool Match(string strRemoteSiteProfile, string strBatchClass, string strRemoteSite)
			{
				bool bMatchRemoteSite = false;
				bool bMatchBatchClass = false;
				bool bMatchRemoteSiteProfile = false;

				if(this.strRemoteSite == "" || string.Compare(this.strRemoteSite, strRemoteSite, true) == 0)
				{
					bMatchRemoteSite = true;
				}

				if(this.strBatchClassName == "" || string.Compare(this.strBatchClassName, strBatchClass, true) == 0)
				{
					bMatchBatchClass = true;
				}

				if(this.strRemoteSiteProfile == "" || string.Compare(this.strRemoteSiteProfile, strRemoteSiteProfile, true) == 0)
				{
					bMatchRemoteSiteProfile = true;
				}

				if (bMatchRemoteSite && bMatchBatchClass && bMatchRemoteSiteProfile)
				{
					return true;
				}

				return false;
			}
		}


		private class MyComparer : System.Collections.Generic.IComparer<ExcludeFolder>
		{
			#region IComparer Members

			/// <summary>
			/// Ranks rules by specificity: a site adds 100, a batch class 50 and a profile 25, so a
			/// site-only rule (100) outranks one with class plus profile (75). An ascending sort
			/// puts the most specific rules last, and FilterFile relies on this because the last
			/// matching rule decides. Equal weights compare as 0, and List.Sort is unstable, so
			/// their order is not fixed.
			/// </summary>
			public int Compare(ExcludeFolder x, ExcludeFolder y)
			{
				int nWeightX = 0;
				int nWeightY = 0;

				if(x.strRemoteSite != "")
				{
					nWeightX += 100;
				}

				if(x.strBatchClassName != "")
				{
					nWeightX += 50;
				}

				if(x.strRemoteSiteProfile != "")
				{
					nWeightX += 25;
				}

				if(y.strRemoteSite != "")
				{
					nWeightY += 100;
				}

				if(y.strBatchClassName != "")
				{
					nWeightY += 50;
				}

				if(y.strRemoteSiteProfile != "")
				{
					nWeightY += 25;
				}

				if(nWeightX == nWeightY)
				{
					return 0;
				}

				if(nWeightX < nWeightY)
				{
					return -1;
				}

				return 1;
			}
			#endregion
		}

		/// <summary>
		/// Doubles as the loaded flag for LoadExcludedFolderMap. mapExcludeFolderMap is keyed by
		/// trimmed, lower-cased folder name and holds each folder's rules sorted by MyComparer.
		/// Both fields are static and shared by all instances.
		/// </summary>
		private static Galtarix.ACConfiguration.ACConfig s_ACConfig = null;
		private static System.Collections.Generic.Dictionary <string, System.Collections.Generic.List<ExcludeFolder>> mapExcludeFolderMap = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ExcludeFolder>>();

		const string cm_strBatchClasses = "BatchClasses";
		const string cm_strBatchClass = "BatchClass";
		const string cm_strID = "ID";

		/// <summary>
		/// Loads exclusion rules once from the ACIServer/ExcludeKTMProject elements of the
		/// configuration. s_ACConfig is assigned before the configuration is read, so after any
		/// failure the attempt still counts as done and is not repeated. Exceptions are swallowed,
		/// and the map keeps whatever was added before the failure.
		/// </summary>
		private static void LoadExcludedFolderMap()
		{
			try
			{
				if (s_ACConfig == null)
				{
					s_ACConfig = new Galtarix.ACConfiguration.ACConfig();
					s_ACConfig.Initialize(AscentInfo.ServerPath, AscentInfo.LocalPath);
					DataElement oData = new DataElement();
					oData.SetXmlString(s_ACConfig.Read());		
					
					DataElement oACI = oData.FindChildElementByName("ACIServer");
					if (oACI != null)
					{
						IEnumerator oEnumItems = oACI.FindChildElementsByName("ExcludeKTMProject");
                        
						while (oEnumItems != null && oEnumItems.MoveNext())
						{
							DataElement oItem = (DataElement) oEnumItems.Current;

							//Default: LCI.Mailroom
							string	strFolder = oItem.GetStringAttribute("Folder", "LCI.Mailroom").Trim().ToLower();  
							string strBatchClassName = oItem.GetStringAttribute(cm_strBatchClass, "").Trim();
							string strRemoteSiteProfile = oItem.GetStringAttribute("RemoteSiteProfile", "").Trim();
							string strRemoteSiteName = oItem.GetStringAttribute("RemoteSite", "").Trim();
							bool bEnable = oItem.GetBooleanAttribute("Enable", true);

							System.Collections.Generic.List<ExcludeFolder> lsExcludeFolder = null;

							if(mapExcludeFolderMap.ContainsKey(strFolder))
							{
								lsExcludeFolder = mapExcludeFolderMap[strFolder];
							}

							if(lsExcludeFolder == null)
							{
								lsExcludeFolder = new System.Collections.Generic.List<ExcludeFolder>();
								mapExcludeFolderMap.Add(strFolder, lsExcludeFolder);
							}

							lsExcludeFolder.Add(new ExcludeFolder(strFolder, strBatchClassName, strRemoteSiteProfile, strRemoteSiteName, bEnable));

							// Re-sorted after each add, so every list stays in specificity order.
							lsExcludeFolder.Sort(new MyComparer());
						}
					}
				}
			}
			catch(Exception)
			{
				//Ignore
			}
		}

        /// <summary>
        /// With a null profile or no BatchClasses node, the XML is returned as is. Each BatchClass
        /// the site cannot validate by ID is deleted. For the others, File children under
        /// pubtypes\custom are dropped when the folder rules for their project folder end up
        /// enabled.
        /// </summary>
        public virtual string FilterFile(DataElement oDelClasses, IAcisRemoteSiteInfo oRemoteSiteProfile)
        {
            if(oRemoteSiteProfile != null)
            {
                //get the classes node
                DataElement oClasses = oDelClasses.FindChildElementByName(cm_strBatchClasses);
                if(oClasses != null)
                {
                    //iterate through all classes and delete the ones without access from
                    //remote site
                    IEnumerator oEnumClasses = oClasses.FindChildElementsByName(cm_strBatchClass);


					while (oEnumClasses != null && oEnumClasses.MoveNext())
                    {
                        DataElement oClassElem = (DataElement)oEnumClasses.Current;
                        // The class name is used only to match a rule's BatchClass field.
                        string strBatchClass = oClassElem.GetStringAttribute("Name");
  						
                        if (oRemoteSiteProfile.ValidateBatchClass(oClassElem.GetIntAttribute(cm_strID)) == false)
                        {
                            oClassElem.Delete();
							continue;
                        }
                        else
                        {
							try
							{
								LoadExcludedFolderMap();
								// With a backslash separator the key is "pubtypes\custom\",
								// searched case-insensitively anywhere in the File element's Path.
								string strFilePathKey = string.Format(@"pubtypes{0}custom{0}", Path.DirectorySeparatorChar);
								if(mapExcludeFolderMap.Count > 0)
								{
									IEnumerator oEnumFiles = oClassElem.FindChildElementsByName("File");
									while (oEnumFiles != null && oEnumFiles.MoveNext())
									{
										DataElement oFileElem = (DataElement)oEnumFiles.Current;		
										string strBatchClassFilePath = oFileElem.GetStringAttribute("Path");
										int nIndex = strBatchClassFilePath.IndexOf(strFilePathKey, StringComparison.InvariantCultureIgnoreCase);
										if (nIndex >= 0)
										{
											// Trace for the Path
											// "C:\Srv\PubTypes\Custom\B1\LCI.Mailroom\p.fpr":
											// after the key comes "B1\LCI.Mailroom\p.fpr",
											// dropping the first segment gives
											// "LCI.Mailroom\p.fpr", and the folder is
											// "lci.mailroom". With too few separators, IndexOf
											// returns -1 and Substring throws. The catch swallows
											// that, which also ends processing of the remaining
											// File elements of that class.
											strBatchClassFilePath = strBatchClassFilePath.Substring(nIndex + strFilePathKey.Length);
											strBatchClassFilePath = strBatchClassFilePath.TrimStart(Path.DirectorySeparatorChar);

											strBatchClassFilePath = strBatchClassFilePath.Substring(strBatchClassFilePath.IndexOf(Path.DirectorySeparatorChar));

											strBatchClassFilePath = strBatchClassFilePath.TrimStart(Path.DirectorySeparatorChar);

											string strFolder = strBatchClassFilePath.Substring(0, strBatchClassFilePath.IndexOf(Path.DirectorySeparatorChar)).ToLower();
											if(mapExcludeFolderMap.ContainsKey(strFolder))
											{
												System.Collections.Generic.List<ExcludeFolder> lsExcludeFolder = mapExcludeFolderMap[strFolder];
												// Starts false, so a file with no matching rule
												// stays. Each matching rule overwrites the value,
												// leaving the Enable of the most specific match, so
												// a specific rule with Enable false keeps the file.
												bool bEnable = false;
												for(int i = 0; i < lsExcludeFolder.Count; i++)
												{
													//Priority: RemoteSite, BatchClass, RemoteSiteProfile
													if(lsExcludeFolder[i].Match(oRemoteSiteProfile.ProfileName, strBatchClass, oRemoteSiteProfile.SiteName))
													{
														bEnable = lsExcludeFolder[i].bEnable;
													}
												}

												if(bEnable)
												{
													oFileElem.Delete();
												}
											}
										}
									}
								}
							}
							catch(Exception)
							{
								//Ignore any exceptions
							}
                        }
                    }
                }
            }
            
            return (oDelClasses.GetXmlString());
        }
	}

	internal class BatchClassFilter : IFilterFunctor
	{
        const string cm_strDatabaseVars    = "DatabaseVars";
        const string cm_strModule          = "Module";
        const string cm_strModuleID        = "ModuleID";
        const string cm_strEnabled         = "Enabled";
        const string cm_strSiteGUID        = "SiteGUID";
        const string cm_strSiteID          = "SiteID";
        const string cm_strSiteName        = "SiteName";
        const string cm_strBatchClass      = "BatchClass";
        const string cm_strBatchClassID    = "BatchClassID";
        const string cm_strOriginalBatchDefID = "OriginalBatchDefID";
        const string cm_strRescanLocation  = "RescanLocation"; 
        const string cm_strRetainImages    = "RetainImages"; 

        /// <summary>
        /// Unlike the other functors, this one needs a non-null profile and both a DatabaseVars and
        /// a BatchClass element; if one is missing, an exception results.
        /// </summary>
        public virtual string FilterFile(DataElement delSetup, IAcisRemoteSiteInfo oRemoteSiteProfile)
        {
            string strSiteName   = oRemoteSiteProfile.SiteName;
            string strSiteGUID   = oRemoteSiteProfile.SiteGUID;
            
            int nSiteID = oRemoteSiteProfile.SiteID;

            //Change the remote site info in the batch data object
            DataElement oDBVarsElem = delSetup.FindChildElementByName(cm_strDatabaseVars);
            oDBVarsElem.SetStringAttribute(cm_strSiteGUID, strSiteGUID);
            oDBVarsElem.SetStringAttribute(cm_strSiteName, strSiteName);
            oDBVarsElem.SetIntAttribute(cm_strSiteID, nSiteID);

            //Change the rescan location and retain images flag to the new profile, based on batch class override
			IAcisSiteProfile oProfile = oRemoteSiteProfile.Profile;
			DataElement oBatchClassElem = delSetup.FindChildElementByName(cm_strBatchClass);
			// Routing is decided by the batch's OriginalBatchDefID. If the profile overrides
			// routing for it, the rescan location, image retention and module locations come from
			// that batch class entry; otherwise they come from the profile.
			int nBatchDefID = oBatchClassElem.GetIntAttribute(cm_strOriginalBatchDefID);
			bool bOverridden = oProfile.IsBatchRoutingOverridden(nBatchDefID);
			AcisProfileBatchClass oProfileBatchClass = oProfile.GetBatchClass(nBatchDefID);
			ACIProcessLocationEnum eRescanLocation = bOverridden ? oProfileBatchClass.RescanLocation : oProfile.RescanLocation;
			bool bRetainImages = bOverridden ? oProfileBatchClass.RetainImages : oProfile.RetainImages;
			oBatchClassElem.SetIntAttribute(cm_strRescanLocation, (int)eRescanLocation);
			oBatchClassElem.SetBooleanAttribute(cm_strRetainImages, bRetainImages);

			//Change the module data
			IEnumerator oEnumModules = oBatchClassElem.FindChildElementsByName(cm_strModule);
            DataElement oModule = null;
            String strModuleID = "";

            string strCentralSiteName = ACISData.CentralSiteName;
            // The "B" format gives the GUID in braces.
            string strCentralSiteGuid = ACISData.CentralSiteGUID.ToString("B");

			while (oEnumModules != null && oEnumModules.MoveNext())
			{
				oModule = (DataElement)oEnumModules.Current;
				strModuleID = oModule.GetStringAttribute(cm_strModuleID);
				AcisProfileModule oModuleLocation = bOverridden ? oProfileBatchClass.GetOverriddenModuleByID(strModuleID) : oProfile.GetModuleByID(strModuleID);
				// Modules with no location entry keep their existing site attributes.
				if(oModuleLocation == null)
				{
					continue;
				}

				// On-site modules go to the target site and central-site modules to the central
				// site. Remote-site modules go to the site whose GUID the profile names, with its
				// name looked up from the profile manager. Any other location leaves the module
				// unchanged.
				if (oModuleLocation.Location == ACIProcessLocationEnum.ACIModuleOnSite)
				{
					oModule.SetStringAttribute(cm_strSiteGUID, strSiteGUID);
					oModule.SetStringAttribute(cm_strSiteName, strSiteName);
				}
				else if (oModuleLocation.Location == ACIProcessLocationEnum.ACIModuleOnCentralSite)
				{
					oModule.SetStringAttribute(cm_strSiteGUID, strCentralSiteGuid);
					oModule.SetStringAttribute(cm_strSiteName, strCentralSiteName);
				}
				else if (oModuleLocation.Location == ACIProcessLocationEnum.ACIModuleOnRemoteSite)
				{
					string strRemoteSite_GUID = oModuleLocation.SiteGUID;
					IAcisRemoteSiteInfo remoteSite = ACISData.ACISProfileManager.GetSiteByID(strRemoteSite_GUID);
					string remoteSite_Name = remoteSite.SiteName;

					oModule.SetStringAttribute(cm_strSiteGUID, strRemoteSite_GUID);
					oModule.SetStringAttribute(cm_strSiteName, remoteSite_Name);
				}
			}	

            //return string form of the data element object.
            return delSetup.GetXmlString();
		}
	}
}
