/*
 * Turns failures from the license implementation into one exception type that carries an error
 * code, a message naming this server's host, and a hint for how the client should respond.
 * Translate keeps an existing LicSrvException as it is, maps COM errors whose low 16 bits fall
 * between 8000 and 9999 onto the license error enum, and wraps anything else under a generic code.
 * Wrap always throws under a code the caller picks and keeps the original's text. For mapped
 * codes, the hint depends on whether the implementation reports a pending background failure. The
 * hint is written to and read back from serialized data.
 */
using System;
using System.Runtime.InteropServices;
using System.Net;
using System.Text;
using System.Resources;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Soap;

using Galtarix.ACLicImpLib;
using Galtarix.ACLicDefsLib;
using Galtarix.RENLETEC.Error;

namespace Galtarix.RENLETEC.ACLicSrv
{
	[Serializable]
	public class LicSrvException : DorvolinException
	{	
		#region Constants

		/// <summary>
		/// Prefix passed to the base by the constructors that build their message from the error
		/// code's resource string.
		/// </summary>
		private const string cm_strPrefix = "AcLicSrv";

		/// <summary>
		/// Resource key of a format string that is filled with the local host name and appended to
		/// every message.
		/// </summary>
		const string cm_strResourceServerName = "ServerNameFormat";

		#endregion		

		#region Attributes

		private LicClientErrResponseEnum m_eClientResponse;

		#endregion

		/// <summary>
		/// Returns Throw unless the implementation reports a pending background exception, in which
		/// case it returns ThrowIfNoAvailableServers. That background exception is caught and
		/// dropped here.
		/// </summary>
		private static LicClientErrResponseEnum DetermineClientResponse( CLicInterfaceImpClass oImp, ACLicImpErrEnumTag eError )
		{
			LicClientErrResponseEnum eClientResponse = LicClientErrResponseEnum.Throw;

			if ( eClientResponse == LicClientErrResponseEnum.Throw )
			{
				// we want to throw, but check for background exceptions
				try
				{
					oImp.CheckForBackgroundException();
				}
				catch
				{
					// if we have a background exception is means that no servers
					// are available at this point, so don't throw again
					eClientResponse = LicClientErrResponseEnum.ThrowIfNoAvailableServers;
				}
			}

			return eClientResponse;
		}

		internal static int GetLicSrvError( int nComErrorCode )
		{
			// Keeps the low 16 bits of the HRESULT. For example, 0x80041F41 gives 0x1F41, which is
			// 8001 and is returned, while 0x80004005 gives 16389 and so yields 0.
			int nError = nComErrorCode & 0x0000FFFF;	

			// only errors in the 8000 - 9999 range are returned
			
			if ( nError >= 8000 && nError <= 9999 )
			{
				return nError;
			}
			else
			{
				return 0;
			}
		}

		internal static LicSrvException TranslateToLicSrvException( object oSource, System.Exception oException, CLicInterfaceImpClass oImp )
		{
			LicSrvException oNewException;

			// An exception that is already of this type comes back unchanged, with its code and
			// client hint.
			if ( oException is LicSrvException )
			{
				oNewException = (LicSrvException)oException;
			}
			else if ( oException is COMException )
			{
				COMException oComException = (COMException)oException;

				int nError = GetLicSrvError(oComException.ErrorCode);
				if( nError != 0 )
				{
					// we have an ACLicSrv .Net exception coming out of .Net code, so pass it on.
					// To the extent that we have coded error handling into machinery, thing should be
					// well translated to drive corrective actions
					ACLicImpErrEnumTag nTrueError = (ACLicImpErrEnumTag)nError;
					LicClientErrResponseEnum eClientResponse = DetermineClientResponse( oImp, nTrueError );

					oNewException = new LicSrvException(oSource, nTrueError, eClientResponse, oComException.Message, "");
				}
				else
				{
					// we have some kind of error from .Net interface that isn't our exception. So
					// just wrap it as a generic license interface exception with the COM exception
					// text in it

					oNewException = new LicSrvException(oSource, ACLicImpErrEnumTag.ACLIC_SERV_ERR_SERVERDOTNETERROR, 
						LicClientErrResponseEnum.ThrowIfNoAvailableServers, oComException.ErrorCode.ToString() + " " + oComException.Message);
				}
			}
			else
			{
				oNewException = new LicSrvException(oSource, ACLicImpErrEnumTag.ACLIC_SERV_ERR_SERVERNOTDOTNETERROR, 
					LicClientErrResponseEnum.ThrowIfNoAvailableServers, oException.Message);
			}

			return oNewException;
		}

		internal static void ThrowLicSrvException( object oSource, System.Exception oException, CLicInterfaceImpClass oImp )
		{
			throw TranslateToLicSrvException( oSource, oException, oImp );
		}

		/// <summary>
		/// Always throws a new exception under nCode, whatever code the original carried; the
		/// original's code, source and message go into the info text. The client hint is copied
		/// from a LicSrvException, worked out for COM codes in range, and otherwise stays
		/// ThrowIfNoAvailableServers.
		/// </summary>
		internal static void WrapLicSrvException( object oSource, System.Exception oException, 
			CLicInterfaceImpClass oImp, ACLicImpErrEnumTag nCode )
		{
			string strMessage;
			LicClientErrResponseEnum eClientResponse = LicClientErrResponseEnum.ThrowIfNoAvailableServers;
			LicSrvException oLicSrvException;
			COMException oComException;
			int nError;

			if (oException is LicSrvException)
			{
				oLicSrvException = (LicSrvException)oException;
				strMessage = oLicSrvException.Error.ToString() + " " + oLicSrvException.Source + " " + oLicSrvException.Message;
				eClientResponse = oLicSrvException.ClientResponse;
			}
			else if( oException is COMException )
			{
				oComException = (COMException)oException;
				strMessage = oComException.ErrorCode.ToString() + " " + oComException.Source + " " + oComException.Message;

				nError = GetLicSrvError(oComException.ErrorCode);
				if( nError != 0 )
				{
					eClientResponse = DetermineClientResponse( oImp, (ACLicImpErrEnumTag)nError );
				}
			}
			else
			{
				strMessage = oException.Source + " " + oException.Message;
			}

			throw new LicSrvException(oSource,nCode,eClientResponse,strMessage);
		}

		#region Helper Methods

		protected static string GetErrorString( ACLicImpErrEnumTag nError, string strInfo )
		{
			// Looks up the message in the ACLicSrvRes resources by the numeric error code.
			return GetErrorString( new ACLicSrvRes().GetString( (int)nError), strInfo );
		}

		protected static string GetErrorString( string strMessage, string strInfo )
		{
			string strErr = strMessage;
			// strInfo must not be null, because its Length is read. An empty string adds no
			// parenthesized part.
			if (strInfo.Length > 0)
				strErr += " (" + strInfo + ")";

			// include the server name in the message
			ResourceManager oManager = new ACLicSrvRes();
			// The host name is read again each time a message is built.
			strErr += String.Format(oManager.GetString(cm_strResourceServerName), Dns.GetHostName());


			return strErr;
		}

		#endregion
	
		internal LicSrvException( object oSource, ACLicImpErrEnumTag nError, LicClientErrResponseEnum eClientResponse ) : 
			base( cm_strPrefix, oSource, (int)nError, GetErrorString(nError,"") )
		{
			m_eClientResponse = eClientResponse;
		}

		internal LicSrvException( object oSource, ACLicImpErrEnumTag nError, LicClientErrResponseEnum eClientResponse, string strInfo ) : 
			base( cm_strPrefix, oSource, (int)nError, GetErrorString(nError, strInfo) )
		{
			m_eClientResponse = eClientResponse;
		}		

		/// <summary>
		/// Uses the caller's message in place of a resource string, and an empty prefix.
		/// </summary>
		internal LicSrvException( object oSource, ACLicImpErrEnumTag nError, LicClientErrResponseEnum eClientResponse, string strMessage, string strInfo ) : 
			base( "", oSource, (int)nError, GetErrorString(strMessage, strInfo ) )
		{
			m_eClientResponse = eClientResponse;
		}

		#region Serialization Methods and Ctors

		protected LicSrvException( SerializationInfo oInfo, StreamingContext oContext ) : base( oInfo, oContext )
		{
			// The key and the int form must match what GetObjectData writes, or reading the value
			// back fails.
			m_eClientResponse = (LicClientErrResponseEnum)oInfo.GetInt32( "m_eClientResponse" );
		}

		public override void GetObjectData( SerializationInfo oInfo, StreamingContext oContext )
		{
			base.GetObjectData(oInfo, oContext);

			oInfo.AddValue( "m_eClientResponse", (int)m_eClientResponse );
		}
		
		#endregion

		#region Properties

		public LicClientErrResponseEnum ClientResponse
		{
			get
			{
				return m_eClientResponse;
			}
		}
		#endregion
	}
}
