using System;
using System.Runtime.Serialization;
using Galtarix.RENLETEC.Error;

namespace Galtarix.ACIS.ACISInterface
{
	/// <summary>
	/// Special Exception class that allows passing back a server call stack along with some
	/// customized error handling code to interpret return exceptions from the ACIS server.
	/// </summary>
	[Serializable()]
	public class ACIServerException : DorvolinException, ISerializable
	{
		/// <summary>
		/// Module ID used in throwing exceptions.
		/// </summary>
		private const string cm_strACISModule = "ACISV";

		/// <summary>
		/// Server call stack.
		/// </summary>
		private string	 m_strStack;

		/// <summary>
		/// Deseriallization Ctor.
		/// </summary>
		/// <param name="oInfo"></param>
		/// <param name="oContext"></param>
		protected ACIServerException(SerializationInfo oInfo, StreamingContext oContext) :
			base(oInfo, oContext)
		{
			// Save any custom data
			m_strStack = oInfo.GetString("m_strStack");
		}

		/// <summary>
		/// GetObjectData() implementation, used to serialize custom exception values.
		/// </summary>
		/// <param name="oInfo"></param>
		/// <param name="oContext"></param>
		public override void GetObjectData(SerializationInfo oInfo, StreamingContext oContext)
		{
			// Serialize base class first
			base.GetObjectData(oInfo, oContext);

			// Write og custom serialized info.
			oInfo.AddValue("m_strStack", m_strStack);
		}

		/// <summary>
		/// Show stack trace with the true origin server call stack.
		/// </summary>
		public override string StackTrace
		{
			get {
				//
				// Join the servers' stack trace with the client's stack trace
				// starting with the exception being thrown up to the client.
				//
				string strStack = base.StackTrace;

				if (strStack == null)
				{
					strStack = m_strStack;
				} else if (strStack.IndexOf(m_strStack) < 0) {
					strStack = m_strStack + Environment.NewLine + strStack;
				}

				return strStack;
			}
		}

		/// <summary>
		/// Exception ctor, sets the source and message then initializes the server call stack.
		/// </summary>
		/// <param name="oException">Exception to base our exception on.</param>
		/// <param name="strMessage">Exception message.</param>
		/// <param name="oArgArray">Exception arguments.</param>
		public ACIServerException(Exception oException, string strMessage, object[] oArgArray) :
			base (cm_strACISModule, oException.Source, 0, strMessage, oArgArray)
		{
			// In the case of rethrowing a DORVOLIN exception, pass along the error number
			if ( oException is DorvolinException ) {
				m_nError = ((DorvolinException) oException).Error;
			} else {
				m_nError = base.HResult;
			}

			m_strStack = oException.StackTrace;
		}

		/// <summary>
		/// Exception ctor for a message without arguments.
		/// </summary>
		/// <param name="oException">Exception to base our exception on.</param>
		/// <param name="strMessage">Exception message.</param>
		public ACIServerException(Exception oException, string strMessage) :
			this (oException, strMessage, null)
		{
		}
		
	}
}
