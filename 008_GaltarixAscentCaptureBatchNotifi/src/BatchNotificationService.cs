/*
 * Spreads batch-available signals across machines using .NET Remoting over HTTP. Init reads the
 * registry to pick a server or client role. On a client, RegisterProcessIdLocally starts a timer
 * that calls RegisterWorkstation on the server's remote object with this machine's URI, and the
 * server caches those URIs. ServiceBatchAvailableEventHandler starts a background thread per
 * process ID. That thread sets the local named event and, on the server only, repeats the call on
 * each cached workstation, dropping any that fail. All state is static and guarded by
 * m_oLockObject, because Start publishes the type in SingleCall mode and each remote call gets a
 * fresh instance.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using Galtarix.AscentCapture.BatchNotification;
using Galtarix.ACService;
using Log = Galtarix.RENLETEC.Log;

using System.Runtime.Remoting.Lifetime;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Collections.Specialized;
using Microsoft.Win32;

namespace Galtarix.AscentCapture.BatchNotification
{
	public class BatchNotificationService : MarshalByRefObject, IBatchNotificationService
		, IAscentCaptureService, IService, IServiceInfo
	{
		private static object m_oLockObject = new object();
		private static bool m_bIsServer = false;
		private static IServiceUtil m_oServiceUtil = null;
		/// <summary>
		/// Server-side set of workstation URIs, with each URI stored as both key and value. The
		/// case-insensitive flag makes URIs that differ only in letter case one entry, and
		/// registering an existing URI again just overwrites it.
		/// </summary>
		private static HybridDictionary m_UriCache = new HybridDictionary( 3, true );
		private static HybridDictionary m_BatchAvailableEventThreadCache = new HybridDictionary( 3, false );
		private static Dictionary<int, EventWaitHandle> m_EventCache = new Dictionary<int, EventWaitHandle>();
		private static string m_strServerUri = null;
		private static string m_strHttpPort = null;
		/// <summary>
		/// Ensures RegisterProcessIdLocally starts at most one registration timer. Init sets it on
		/// a machine that has the server key, so no timer starts there.
		/// </summary>
		private static bool m_bIsRegistered = false;
		/// <summary>
		/// This static reference keeps the periodic timer alive; a System.Threading.Timer with no
		/// remaining reference can be garbage-collected and stop firing.
		/// </summary>
		private static Timer m_RegisterTimer = null;

		private static void CallRegisterWorkstationOnTimer( Object oObject )
		{
			IBatchNotificationService oBatchNotificationService;
			string strUri;

			try
			{
				oBatchNotificationService = null;
				lock (m_oLockObject)
				{
					oBatchNotificationService = ( IBatchNotificationService )
						Activator.GetObject( typeof( BatchNotificationService ),
						m_strServerUri
						);
				}

				strUri = Dns.GetHostName();

				strUri = "http://" + strUri + ":" + m_strHttpPort + "/BatchNotificationService";

				oBatchNotificationService.RegisterWorkstation( strUri );
			}

			catch( Exception exception )
			{
				Log.ICaptureLog captureLog = new Log.CaptureLog();
				captureLog.SetAppInfo( "BatchNotification","" );

				System.Diagnostics.StackFrame frame = new System.Diagnostics.StackFrame( 1, true );
					
				string sFile;
				int nLineNumber;
				string strMessage;

				sFile = frame.GetFileName();
				nLineNumber = frame.GetFileLineNumber();
				strMessage = new BatchNotificationResources().GetString("IDS_0001");

				captureLog.LogError(
					sFile,
					nLineNumber,
					0, 0, 0,	// batchid, docid, pageid
					0,			// error id
					strMessage,
					exception.Message,
					""
					);
			}
		}

		/// <summary>
		/// The process ID arrives in the thread name, since ThreadStart passes no argument. The
		/// whole body, remote calls included, holds m_oLockObject, so registrations and
		/// unregistrations wait until the fan-out finishes.
		/// </summary>
		private static void BatchAvailableHandlerThreadMain() 
		{
			int lACProcessId = int.Parse( System.Threading.Thread.CurrentThread.Name );

			lock( m_oLockObject )
			{
				if( m_EventCache.ContainsKey( lACProcessId ) )
				{
					// Only process IDs registered through RegisterProcessIdLocally have an event
					// here. The event is manual-reset, so it stays set until its waiter resets it.
					m_EventCache[ lACProcessId ].Set();
				}

				if( m_bIsServer )
				{
					if( m_UriCache.Count > 0 )
					{
						string [] strArray = new string[ m_UriCache.Count ];
						// Takes a snapshot of the keys, because a failing workstation is removed
						// from m_UriCache inside the loop.
						m_UriCache.Keys.CopyTo( strArray, 0 );

						Random rand = new Random();
						// A random start index spreads which workstation is called first. The loop
						// then walks backwards and wraps, visiting each copied URI once; for
						// example, three URIs with a start of 1 visit indices 1, 0, 2.
						int iIdx = rand.Next( 0, m_UriCache.Count-1 );

						for( int i = m_UriCache.Count-1; i >= 0; --i ) 
						{
							string strUri = strArray[ iIdx ];
							if( --iIdx < 0 )
								iIdx = strArray.Length-1;

							try 
							{
								IBatchNotificationService oBatchNotificationService = ( IBatchNotificationService )
									Activator.GetObject( typeof( BatchNotificationService ), strUri );
                     
								oBatchNotificationService.ServiceBatchAvailableEventHandler( lACProcessId );

							}
							catch ( Exception e ) 
							{
								// The Monitor lock is reentrant, so taking it again here cannot
								// deadlock. The workstation stays forgotten until its own timer
								// registers it again, within two minutes.
								UnregisterWorkstationImpl( strUri );

                        m_oServiceUtil.WriteEventLogEntryError( e.Message );
							   m_oServiceUtil.WriteCaptureLogEntry( 
							    	e.Message,
							    	0,
							    	0,
							    	0,
							    	0,
							    	0,
							    	e.Message,
							    	"",
							    	""
							    	);
							}
						}
					}
				}
			}
		}

		private static void UnregisterWorkstationImpl( String strUri )
		{
			lock( m_oLockObject )
			{
				m_UriCache.Remove( strUri );
			}
		}

		/// <summary>
		/// Must run before events for this process ID can be signaled locally. The event is created
		/// once per ID. On a client, the first call also starts the registration timer, which fires
		/// at once and then every two minutes.
		/// </summary>
		public void RegisterProcessIdLocally( int lACProcessId )
		{
			lock ( m_oLockObject )
			{
				// Create event first
				if( !m_EventCache.ContainsKey( lACProcessId ) )
				{
					EventWaitHandle ev = Utility.CreateEvent( lACProcessId );
					m_EventCache[ lACProcessId ] = ev;
				}
           
				if( !m_bIsServer && !m_bIsRegistered )
				{
					TimerCallback timerDelegate = new TimerCallback(  CallRegisterWorkstationOnTimer );

					m_RegisterTimer = new System.Threading.Timer(timerDelegate, null, 
						TimeSpan.FromMinutes(0), 
						TimeSpan.FromMinutes(2));
					m_bIsRegistered = true;
				}
			}
		}

		/// <summary>
		/// Remote entry point for client timers. Only the server stores the URI, and it ignores
		/// null or empty ones; a client receiving this call logs resource IDS_0002 and changes
		/// nothing.
		/// </summary>
		public void RegisterWorkstation( String strUri )
		{
			lock( m_oLockObject )
			{
				if( m_bIsServer ) 
				{
					if( strUri != null && "" != strUri )
					   m_UriCache[ strUri ] = strUri;
				}
				else 
				{
					Log.ICaptureLog captureLog = new Log.CaptureLog();

				   captureLog.SetAppInfo( "BatchNotification","" );

                System.Diagnostics.StackFrame frame = new System.Diagnostics.StackFrame( 1, true );
					
					string sFile;
					int nLineNumber;
					string strMessage;

					sFile = frame.GetFileName();
					nLineNumber = frame.GetFileLineNumber();
					strMessage = new BatchNotificationResources().GetString("IDS_0002");

					captureLog.LogError(
						sFile,
						nLineNumber,
						0, 0, 0,	// batchid, docid, pageid
						0,			// error id
						strMessage,
						"",
						""
						);
				}
			}
		}

		public void UnregisterWorkstation( String strUri )
		{
			UnregisterWorkstationImpl( strUri );
		}

		/// <summary>
		/// If a handler thread for this process ID is still alive, this call is absorbed by it;
		/// otherwise a new background thread is started and cached before it runs.
		/// </summary>
		public void ServiceBatchAvailableEventHandler( int lACProcessId )
		{
			if( null == m_BatchAvailableEventThreadCache[lACProcessId] )
			{
				SpinBatchAvailableEventThread( lACProcessId );
			}
			else 
			{
				Thread tr = (Thread) m_BatchAvailableEventThreadCache[ lACProcessId ];
				if( !tr.IsAlive )
					SpinBatchAvailableEventThread( lACProcessId );
			}
		}

		private void SpinBatchAvailableEventThread( int lACProcessId ) 
		{
			Thread batchHandlerThread = new Thread( 
				new ThreadStart( BatchAvailableHandlerThreadMain ) );
			batchHandlerThread.Name = lACProcessId.ToString();
			batchHandlerThread.IsBackground = true;
			m_BatchAvailableEventThreadCache[ lACProcessId ] = batchHandlerThread;
			batchHandlerThread.Start();
		}

		/// <summary>
		/// Must run before Start and before any registration. If the server registry key exists,
		/// this machine is the server. Otherwise HttpPort and ServerName are read, and an empty or
		/// missing ServerName also makes it the server; RegisterProcessIdLocally then skips the
		/// timer by checking m_bIsServer.
		/// </summary>
		public void Init( IServiceUtil oServiceUtil )
		{
			lock( m_oLockObject )
			{
				m_oServiceUtil = oServiceUtil;
               
				// Read registry
				RegistryKey serverKey = Registry.LocalMachine.OpenSubKey(
					@"Software\Galtarix Image Products\Ascent Capture Server" );
				if( serverKey == null )
				{
					m_bIsServer = false;

					RegistryKey serviceKey = Registry.LocalMachine.OpenSubKey(
						@"Software\Galtarix Image Products\Ascent Capture Service" );
					m_strHttpPort = ( string )serviceKey.GetValue( "HttpPort" );
					serviceKey.Close();

					RegistryKey captureKey = Registry.LocalMachine.OpenSubKey(
						@"SOFTWARE\Galtarix Image Products\Ascent Capture\3.0" );
					string strServerName = ( string )captureKey.GetValue("ServerName");
					captureKey.Close();

               if( strServerName == null || "" == strServerName )
					   m_bIsServer = true;
					else 
						m_strServerUri = "http://" + strServerName
							+ ":" 
							+ m_strHttpPort
							+ "/BatchNotificationService";

				}
				else 
				{
					m_bIsServer = true;
					m_bIsRegistered = true;

					serverKey.Close();
				}
			}
		}
        
		/// <summary>
		/// Publishes this type at the URI BatchNotificationService in SingleCall mode, so only
		/// static fields carry state between calls. A registration error is written to both logs
		/// instead of being thrown.
		/// </summary>
		public void Start()
		{
			try
			{
				RemotingConfiguration.RegisterWellKnownServiceType(
					new System.Runtime.Remoting.WellKnownServiceTypeEntry(
					typeof( BatchNotificationService ),
					"BatchNotificationService",
					WellKnownObjectMode.SingleCall
					)
					);
			}
			catch (Exception e)
			{
				m_oServiceUtil.WriteEventLogEntryError( e.Message );

				m_oServiceUtil.WriteCaptureLogEntry(
					e.Message,
					0,
					0,
					0,
					0,
					0,
					e.Message,
					"",
					""
					);
			}
		}

		public void Stop()
		{
			// No need to stop anything
		}


		public string[] ValidateErrorResources()
		{
			// No error resources to be validated
			return null;
		}

		public string[] ValidateWarningResources()
		{
			// No warning resources to be validated
			return null;
		}

		public string[] Dependencies { get { return null; } }

		public string DisplayName{get{return new BatchNotificationResources().GetString("DisplayName");}}

		public long HelpID{get{return 25708;}}

		public string Key{get{return "BatchNotification\\Batch Notification Service";}}

		public string Protocol { get { return "http"; } }

		public bool RequiredLogonUser { get { return false; } }

		public RequiredResource[] RequiredResources { get { return null; } }
	}
}
