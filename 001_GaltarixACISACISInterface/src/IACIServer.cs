using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface {
	/// <summary>
	/// Singleton server interface used to receive Ascent data.  All the following methods are run only on remote servers.
	///		The server methods are called by the calling clients using the values of ACIClientOperationsEnum.
	///		For example: GetFile is run with IACIClientV6::GetFile().
	/// </summary>
	[ComVisible(false)]
	public interface IACIServer {

		// This method takes an operation enum and an object array that is the associated data that 
		// ACIS needs to carry out the request
		System.Exception Execute( ACIClientOperationsEnum eOperation, object[] oArgArray, ref object oReturn, ref object[] oRefArgArray);

        // Notifies an ACIS server that the ACIS admin data has changed.
        void ChangeNotified();
    }
}
