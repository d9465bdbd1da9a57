using System;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// The remote sites' connection to the central ACI service, published as "IACIServer" (see ACIServiceImpl.Start).
	/// </summary>
	public partial class ACIServerConnection : MarshalByRefObject
	{
		/// <summary>
		/// The transfer GUID of an old numeric transfer ID: the number in the GUID's first eight hex digits
		/// (ACISBackgroundWorker.GetTransferFolder reads it back). 0 gives the empty GUID.
		/// </summary>
		public static Guid TransferIDGUID(int nTransferID)
		{
			return new Guid(nTransferID, 0, 0, new byte[8]);
		}
	}
}
