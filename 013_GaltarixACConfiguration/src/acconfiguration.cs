using System;
using System.IO;
using System.Xml;
using System.Threading;
using System.Text;
using System.Security;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;

namespace Galtarix.ACConfiguration
{
	[GuidAttribute("978AFED1-AC7D-3A47-A55E-453936F53779"), ComVisible(true)]
	public enum ErrorsENUM
	{
		SemaphoreLockFailed			= 100,
		MissingLocalXmlFile			= 101, 	// Supplied as argument.
		XmlFileBeingWritten			= 102	// Xml filename is argument.
	}

	//
	// Link to ACConfiguration module error messages.
	//

	internal class ACConfigRes : DorvolinResourceManager
	{
		public ACConfigRes()
			: base(typeof(ACConfigRes).FullName)
		{ }

		internal static string	cm_strModuleID	= "Galtarix.ACConfiguration";
	}

	[
		Guid("E69CD134-97A7-4dfe-8FCA-99BF6F7611D7"),
		ClassInterface(ClassInterfaceType.None),
		CLSCompliant(true),
		ComVisible(true)
	]
	public class ACConfig : IACConfig
	{
		private	const string	cm_strXmlFile	= "ACConfig.xml";
		private	const string	cm_strConfigFolder	= "Config";
		private const string	cm_strCodingError	
			= "Coding Error: Initialize must be called first.";

		//
		// Server file retry interval (100ms,120s)
		//

		private const int		cm_nMaxReadRetrySeconds		= 120;	
		private const int		cm_nMaxWriteRetrySeconds	= 120;	
		private const int		cm_nRetryInterval			= 100;
		private static ReaderWriterLock	sm_oContentsLock = new ReaderWriterLock();
		private const int		cm_nReaderWriterLockTimeout	= 1000;	// 1s

		//
		// File contents
		//

		private static string		sm_strContents;			// File contents XML
		private static DateTime 	NULL_DATE_TIME 
												= new DateTime(1980, 1, 1);
		private static DateTime		sm_dtmContentsTime		= NULL_DATE_TIME;
		private static long			sm_lContentsTicks		= 0;
		private DateTime			m_dtmFileTime;			// For reads

		private string				m_strServerConfigPath;	// Config folder
		private string				m_strServerXmlFile;		// Server ACConfig.xml
		private bool				m_bInitialized;			// Flag

		// Constructor and Interface
		//
		// Initialize(string ServerPath, string LocalPath)
		// string Read(void)
		// void Write(string)
		// string PreWrite(void)
		// DateTime FileDateTime(void)
		// bool IsChanged(void)
		// DateTime ContentsDateTime(void)
		//

		public ACConfig()
		{
			m_bInitialized = false;
			m_strServerConfigPath = "";
			m_strServerXmlFile = "";
			m_dtmFileTime = NULL_DATE_TIME;
		}

		// Initialize(string ServerPath, string LocalPath)
		// ---------------------------------------------
		// Used to set the ACConfig and Config folder paths.
		//

		public void Initialize(string strServerPath, 
									string strLocalPath	 // Not used/required
									)
		{
			if (strServerPath == null || strServerPath == "")
				strServerPath = AscentInfo.ServerPath;
			
			m_strServerConfigPath = Path.Combine(strServerPath, 
														cm_strConfigFolder);
			m_strServerXmlFile = Path.Combine(m_strServerConfigPath, 
															cm_strXmlFile);
			m_bInitialized = true;
		}

		// Read(void)
		// ----------
		// Returns the XML data.  Exceptions thrown.
		//

		public string Read()
		{
			string	strData = "";
			
            this.ThrowIfNotInitialized();

            try 
			{
				if (this.IsChanged() || ACConfig.sm_lContentsTicks == 0)
				{	// Read from server
					this.InternalRead();
				}

				// Return the contents

				ACConfig.sm_oContentsLock.AcquireReaderLock(ACConfig.cm_nReaderWriterLockTimeout);	

				strData = (string)ACConfig.sm_strContents.Clone();

				ACConfig.sm_oContentsLock.ReleaseReaderLock();
			}
			catch (Exception e)
			{
				if (e is DorvolinException) 
					throw;

				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}
			return strData; // return
		}

		// Write(string Data)
		// ------------------
		// Writes changes back to the Xml file.  Clients must supply the 
		// complecte XML config file with required changes.
		//

		public void Write(string strData)
		{
			this.ThrowIfNotInitialized();

			DateTime		dtmStart = DateTime.Now;

			try
			{
				int nTries = 0;
				bool bTryAgain = true;

				while (bTryAgain) 
				{
					try 
					{
						// Write the file

						WriteXmlFile(strData);
						
						// Return now

						bTryAgain = false;
					}
					// Catch server file errors
					catch 
					{
						if (nTries > 0) 
						{	// Try only once or when file is valid
							if ((DateTime.Now - dtmStart).TotalSeconds > cm_nMaxWriteRetrySeconds ||
								!this.TryFileAgain(m_strServerXmlFile, false))
								throw; // Stop trying
						}
						Thread.Sleep(cm_nRetryInterval);
						nTries++;
					}
				}
			}
			catch (Exception e)
			{
				if (e is DorvolinException) 
					throw;

				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}
		}

		// PreWrite()
		// ----------
		// Used by clients to initialize ACConfig to Write memory contents.
		// Returns string containing current contents.  CCClient must 
		// work-around the issue of believing the Xml file has been written
		// which causes it to think that the Slf file has changed.  Only 
		// maintenance strings should be modified and written to the Xml
		// file.

		public string PreWrite()
		{
			string	strResults = "";

			this.ThrowIfNotInitialized();

			try 
			{	// Let's make sure memory has a copy, from file or memory
				strResults = Read();
			}
			catch (Exception e)
			{
				if (e is DorvolinException) 
					throw;

				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}

			return strResults;
		}

		// FileDateTime(void)
		// ------------------
		// Returns the current date/time of the file that ACConfig is 
		// controlling.
		//

		public DateTime FileDateTime()
		{
			this.ThrowIfNotInitialized();

			try 
			{
				return File.GetLastWriteTime(m_strServerXmlFile);
			}
			catch (Exception e)
			{
				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}
		}

		// IsChanged(void)
		// ---------------
		// Returns true is ACConfigDll has never read the XML file, or if 
		// it has, and the file was changed since reading.
		//

		public bool IsChanged()
		{
			bool	bChanged = false;

			if (!this.HasContents)
				return true;

			try 
			{
				// files don't match (expected to be a read again)
				DateTime dtmFileTime = this.FileDateTime();
				return dtmFileTime != m_dtmFileTime;
			}
			catch
			{
			}
			return bChanged;
		}

		// ContentsDateTime(void)
		// ----------------------
		// Returns the date/time that the file was read if the file has been 
		// read, otherwise junk.
		//

		public DateTime ContentsDateTime()
		{	
			return m_dtmFileTime;
		}



		// Worker functions
		//
		// ReadXmlFile(string strFilename)
		// InternalRead()
		// WriteXmlFile(string strData)
		// TryFileAgain(string strFile, bool bReadOnly)
		// XmlValidationHandler(object sender, XmlEventArgs args)
		//

		// ReadXmlFile(string strFileame)
		// ------------------------------
		// Loads the file contents into into the XmlDocument data.

		private void ReadXmlFile(string strFilename)
		{	// Read xml file content and save
			XmlTextReader	oReader = new XmlTextReader(strFilename);
			XmlReaderSettings oSettings = new XmlReaderSettings();
			XmlReader		oRdr;

			oReader.XmlResolver = null;
			oSettings.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(XmlValidationHandler);
			oSettings.ValidationType = ValidationType.None;
			oRdr = XmlReader.Create(oReader, oSettings);

			try 
			{
				DateTime dtmFirstTime = File.GetLastWriteTime(strFilename);

				if (ACConfig.sm_lContentsTicks == dtmFirstTime.Ticks)
				{	// Already loaded an 'unaltered' copy (nothing changed) 
					m_dtmFileTime = new DateTime(ACConfig.sm_lContentsTicks);
					return;
				}
				XmlDocument oXmlConfig = new XmlDocument();
				oXmlConfig.PreserveWhitespace = true;
				oXmlConfig.Load(oRdr);
				string strData = oXmlConfig.OuterXml;

				oRdr.Close();

				//
				// File task check: 
				//	Timestamp still matches after reading?  If so,file wasn't
				// being written while the read was occurring.

				DateTime dtmSecondTime = File.GetLastWriteTime(strFilename);
				if (dtmFirstTime != dtmSecondTime)
				{
					ErrorsENUM nError = ErrorsENUM.XmlFileBeingWritten;
					throw new DorvolinException(ACConfigRes.cm_strModuleID,
											(int)nError, 
											new ACConfigRes().GetString((int)nError),
											DorvolinResourceManager.GetObjArray(strFilename));
				}

				//
				// We have a good read, so lock and save the data
				//

				ACConfig.sm_oContentsLock.AcquireWriterLock(ACConfig.cm_nReaderWriterLockTimeout);	

				ACConfig.sm_strContents = strData;
				ACConfig.sm_dtmContentsTime = dtmSecondTime;
				ACConfig.sm_lContentsTicks = ACConfig.sm_dtmContentsTime.Ticks;
				m_dtmFileTime = ACConfig.sm_dtmContentsTime;

				ACConfig.sm_oContentsLock.ReleaseWriterLock();
			}
			catch (Exception e)
			{
				oRdr.Close();

				if (e is DorvolinException) 
					throw;

				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}
		}

		// InternalRead()
		// --------------
		// Load the file, trying again if the file we're trying to read is
		// being written, up to the it's retry timeout.  Throws exceptions
		// if there's a problem reading file content.
		//

		private void InternalRead()
		{	
			try
			{
				DateTime		dtmStart = DateTime.Now;
				int				nTries = 0;
				bool			bTryAgain = true;
				
				while (bTryAgain) 
				{
					try 
					{
						// Read XML file to memory if newer date/time
							
						this.ReadXmlFile(m_strServerXmlFile);
						
						// Return now

						bTryAgain = false;
					}
					catch (Exception) 
					{
						if (nTries > 0) 
						{	// Try only once or when file is valid
							if ((DateTime.Now - dtmStart).TotalSeconds > cm_nMaxReadRetrySeconds ||
								!this.TryFileAgain(m_strServerXmlFile, true))
								throw; // Stop trying
						}
						Thread.Sleep(cm_nRetryInterval);
						nTries++;
					}
				}
			}
			catch (Exception e)
			{
				if (e is DorvolinException) 
					throw;

				throw new DorvolinException(ACConfigRes.cm_strModuleID, e);
			}
		}

		// WriteXmlFile(string strData)
		// ----------------------------
		// Writes the contents of the ACConfig Xml file.  Always writes the 
		// server file.
		//

		private void WriteXmlFile(string strData)
		{	// Write an xml file
			// Check the XML before the file is touched
			XmlDocument oXmlConfig = new XmlDocument();
			oXmlConfig.XmlResolver = null;
			oXmlConfig.LoadXml(strData);

			XmlTextWriter oWriter = new XmlTextWriter(
				new FileStream(this.m_strServerXmlFile, FileMode.Truncate,
							   FileAccess.ReadWrite, FileShare.Read), 
				Encoding.UTF8);

			try 
			{
				oWriter.Formatting = Formatting.Indented;
				oXmlConfig.Save(oWriter);
			}
			finally 
			{
				oWriter.Close();
			}
		}

		// TryFileAgain(string strFile, bool bReadOnly)
		// --------------------------------------------
		// Called when a file is thought to be in use.  Returns true if it 
		// is worth trying the file again.
		//

		private bool TryFileAgain(string strFile, bool bReadOnly)
		{
			if (!System.IO.File.Exists(strFile)) 
			{	// File doesn't exist, but does the path exist?
				string strPath = System.IO.Directory.GetDirectoryRoot(strFile);
				return !System.IO.Directory.Exists(strPath);
			}

			bool bRetry = false;
			try 
			{
				//
				// Now open the file for writing, using read-only or 
				// read-write based upon the caller's request.  If the 
				// file is not available, then we know this is a valid 
				// path to the file, but something is already using it.
				//
				// Exception means the file's in use, so may want to 
				// wait a for-while and try again.

				System.IO.File.Open(strFile, 
									System.IO.FileMode.Open, 
									(bReadOnly ? System.IO.FileAccess.Read : 
												 System.IO.FileAccess.ReadWrite), 
									System.IO.FileShare.ReadWrite // Required
									).Close();
			}
			catch (Exception) 
			{
				bRetry = true;
			}
			return bRetry;
		}

		// XmlValidationHandler(object sender, XmlEventArgs args)
		// ------------------------------------------------------
		// If there's a xml error, like duplicate ModuleID, then this function 
		// converts the exception into a DorvolinException
		//

		private static void XmlValidationHandler(object sender, 
			System.Xml.Schema.ValidationEventArgs args)
		{
			throw new DorvolinException(ACConfigRes.cm_strModuleID, args.Exception);
		}

		// ThrowIfNotInitialized()
		// -----------------------
		// Throws if Initialize has not been called.
		//

		private void ThrowIfNotInitialized()
		{
			if(!m_bInitialized) 
			{
				throw new Exception(cm_strCodingError);
			}
		}

		// HasContents property
		//
		// Test whether the contents have been read.

		private bool HasContents
		{
			get
			{
				return (ACConfig.sm_strContents != null) && (m_dtmFileTime != ACConfig.NULL_DATE_TIME);
			}
    }    }

	[
		Guid("90849248-D965-42ec-8534-5ECD664A44C9"),
		InterfaceType(ComInterfaceType.InterfaceIsDual),
		CLSCompliant(true),
		ComVisible(true)
	]
	public interface IACConfig
	{
		void Initialize(string ServerPath, string LocalPath);
		string Read();
		void Write(string Data);
		string PreWrite();
		DateTime FileDateTime();
		bool IsChanged();
		DateTime ContentsDateTime();
	}



	[
		Guid("30F4D8B1-D929-4057-AE27-1617AEB883A7"),
		ClassInterface(ClassInterfaceType.None),
		CLSCompliant(true),
		ComVisible(true)
	]
	public class ACConfigUtil : IACConfigUtil
	{
		//
		// Constant initialization strings.
		//

		private const string cm_strPswd = "PASSWORD_PLACEHOLDER";
		private const string cm_strInit = "INIT_PLACEHOLDER";
		private const string cm_strMD5 = "MD5";
		private const string cm_strSHA1 = "SHA1";
		private const int cm_nEncrypt = 1;
		private const int cm_nDecrypt = 0;

		//
		// Cryptographic class instances.  IV value set, cheap to leave until 
		// needed.
		//

		private RC2CryptoServiceProvider m_oRC2CryptoService;
		private TripleDESCryptoServiceProvider m_oTDESCryptoService;
		private byte[] m_byteaIV;
		private byte[] m_byteaNewIV;

		// ACConfigUtil() and ACUtil()

		public ACConfigUtil()
		{
		}

		public string ACUtil(int nLen, string strInit, string strSource)
		{
			return ACUtilExtended(nLen, strInit, strSource);
		}

		public string ACUtilExtended(
			int nLen, 
			string strInit,
			string strSource
			)
		{
			String strResults;

			// protect against nefarious intent

			if (IsInvalid(strInit, strSource))
				return string.Empty;
			
			if (nLen == cm_nEncrypt)
			{
				return EncryptSource(strSource);
			}
			else if (nLen == cm_nDecrypt)
			{
				string strRandom = strSource.Substring(0, 1);
				strSource = strSource.Substring(1);

				string strHashType = null;
				SymmetricAlgorithm oCryptoService = null;

				// used: ABCDEF-9, a-p, G-V
				if (!CheckAndSet_RC2_MD5(strRandom, ref strHashType, ref oCryptoService) &&
					!CheckAndSet_FIPS(strRandom, ref strHashType, ref oCryptoService) &&
					!CheckAndSet_DES_MD5(strRandom, ref strHashType, ref oCryptoService))
				{	// Nothing worked
					return string.Empty;
				}

				try 
				{
					strResults = DeriveKeyAndDecrypt(strRandom, strSource, 
											strHashType, oCryptoService);
				}
				// encrypted with 100% FIPS compliant vs. 99%
				catch (System.Security.Cryptography.CryptographicException)
				{
					strResults = DeriveKeyAndDecrypt(strRandom,
											 strSource, cm_strSHA1, 
											 oCryptoService);
				}
			}
			else
			{
				return string.Empty;
			}

			return strResults;
		}



		// private functions
		//
		// EncryptSource(strSource)
		// DeriveKeyAndDecrypt()
		// DeriveKeyAndEncrypt()
		// CheckAndSet_RC2_MD5()
		// CheckAndSet_FIPS()
		// IsInvalid()
		// Init()
		//

		// EncryptSource(string strSource)
		// -------------------------------
		// encrypt using FIPS compliant algorithm
		//

		private string EncryptSource(string strSource)
		{
			Init(true);

			string strRandom = string.Empty; 

			// "[a-p]" = fips	
			strRandom = 
				Convert.ToString(	
				// always use FIPS(SHA1/3DES) algorithm
					Convert.ToChar(((int)'a') + new 
					Random(DateTime.Now.Millisecond).Next(0, 15)));
			
			return DeriveKeyAndEncrypt(strRandom, strSource, cm_strSHA1, 
				m_oTDESCryptoService);
		}

		// DeriveKeyAndDecrypt(strRandom, strSource, strHash, oCryptoService)
		// -----------------------------------------------------------------
		//

		private string DeriveKeyAndDecrypt(
			string strRandom,
			string strSource,
			string strHash,
			SymmetricAlgorithm oCryptoService
			)
		{
			int nKeyLength = oCryptoService.KeySize/8;
		
			// Use the password-based derivation function, PBKDF, to 
			// generate a key the same size as the KeySize property 
			// value.

			PasswordDeriveBytes oPDB;
			oPDB = new PasswordDeriveBytes(cm_strPswd + strRandom,
				null, strHash, 1);
			
			oCryptoService.Key = oPDB.GetBytes(nKeyLength);
			
			//
			// Convert the encrypted stream of bytes into a string for
			// transport...
			//
				
			byte[] barray = Convert.FromBase64String(strSource);
						
			// Convert the byte array into a stream and decrypt...
			//
			MemoryStream ms = new MemoryStream(barray); 
				
			CryptoStream decStream = new CryptoStream(ms, 
				oCryptoService.CreateDecryptor(), CryptoStreamMode.Read);
			
			//
			// Return the string to the user for authentication...
			//
			
			StreamReader reader = new StreamReader(decStream, Encoding.Unicode);
			return reader.ReadToEnd();
		}

		// DeriveKeyAndEncrypt(strRandom, strSource, strHash, oCryptoService)
		// -----------------------------------------------------------------
		//

		private string DeriveKeyAndEncrypt(
			string strRandom,
			string strSource,
			string strHash,
			SymmetricAlgorithm oCryptoService
			)
		{
			//
			// Use the password-based derivation function, PBKDF, to 
			// generate a key the same size as the KeySize property 
			// value.  SHA1 is the 'standard' hashing algorithm defined
			// in the .NET framework and is consistent with FIPS standards.
			//

			int nKeyLength = oCryptoService.KeySize/8;

			PasswordDeriveBytes oPDB;
			oPDB = new PasswordDeriveBytes(cm_strPswd + strRandom,
				null, strHash, 1);
			
			oCryptoService.Key = oPDB.GetBytes(nKeyLength);

			// Encrypt the string into a byte array...

			UnicodeEncoding converter = new UnicodeEncoding(); 
			byte[] bsource = converter.GetBytes(strSource);
			
			byte[] encrypted = oCryptoService.CreateEncryptor().
				TransformFinalBlock(bsource, 0, bsource.Length);
			return strRandom + Convert.ToBase64String(encrypted);
		}

		// CheckAndSet_RC2_MD5(strRandom, strHashType, oCryptoService)
		// -----------------------------------------------------------
		//

		private bool CheckAndSet_RC2_MD5(
			string strRandom, 
			ref string strHash,
			ref SymmetricAlgorithm oCryptoService
			)
		{	// [A-F]or'0'-'9' MD5
			if ((('A' <= strRandom[0]) && 
				(strRandom[0] <= 'F')) ||
				(('0' <= strRandom[0]) && 
				(strRandom[0] <= '9')))
			{	
				Init(false);
				strHash = cm_strMD5;
				oCryptoService = m_oRC2CryptoService;
				return true;
			}
			return false;
		}

		// CheckAndSet_DES_MD5(strRandom, strHashType, oCryptoService)
		// -----------------------------------------------------------
		//

		private bool CheckAndSet_DES_MD5(
			string strRandom, 
			ref string strHash, 
			ref SymmetricAlgorithm oCryptoService
			)
		{	// 'G-V' MD5
			if ((('G' <= strRandom[0]) && 
				(strRandom[0] <= 'V')))
			{	

				Init(true);
				strHash = cm_strMD5;
				oCryptoService = m_oTDESCryptoService;
				return true;
			}
			return false;
		}
		// CheckAndSet_FIPS(strRandom, strHashType, oCryptoService)
		// --------------------------------------------------------
		// Use SHA1 (FIPS standard) to generate key value for Triple DES (FIPS based) 
		// algorithm.

		private bool CheckAndSet_FIPS(
			string strRandom, 
			ref string strHash, 
			ref SymmetricAlgorithm oCryptoService
			)
		{	// 'a-p'
			if ((('a' <= strRandom[0]) && 
				(strRandom[0] <= 'p')))
			{	
				Init(true);
				strHash = cm_strSHA1;
				oCryptoService = m_oTDESCryptoService;
				return true;
			}
			return false;
		}

		// IsInvalid(InitPswd, strSource)
		// ------------------------------
		//

		private bool IsInvalid(string strInit, string strSource)
		{
			// protect against nefarious intent
							
			if (strInit != cm_strInit ||
				strSource == null || 
				strSource.Length == 0) 
			{
				return true;
			}
			return false;
		}

		// Init(bFIPS)
		// -----------
		// Initialized crypto service objects on demand

		private void Init(bool bFIPS)
		{
			if (bFIPS)
			{
				if (m_oTDESCryptoService == null) 
				{
					m_oTDESCryptoService = new TripleDESCryptoServiceProvider();
					m_byteaNewIV = new byte[m_oTDESCryptoService.IV.Length];
					m_oTDESCryptoService.IV = m_byteaNewIV;
				}
			}
			else
			{
				if (m_oRC2CryptoService == null) 
				{
					m_oRC2CryptoService = new RC2CryptoServiceProvider();
					m_byteaIV = new byte[m_oRC2CryptoService.IV.Length];
					m_oRC2CryptoService.IV = m_byteaIV;
				}
			}
		}
	}

	[
		Guid("E877FEE4-02EF-4529-883A-EB426B9CAECF"),
		InterfaceType(ComInterfaceType.InterfaceIsDual),
		CLSCompliant(true),
		ComVisible(true)
	]
	public interface IACConfigUtil
	{
		string ACUtil(int Len, string Init, string Source);
		string ACUtilExtended(int Len, string Init, string Source);
	}
}
