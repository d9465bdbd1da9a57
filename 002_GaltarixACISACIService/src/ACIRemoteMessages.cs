namespace Galtarix.ACIS.ACIService
{
	/// <summary>Numbers of the messages the ACI service logs about remote sites' batches (resources IDS_&lt;n&gt;).</summary>
	internal enum ACIRemoteMessages : int
	{
		ACIS_EmailSent = 1010,
		ACIS_BatchDeletedRemoteSite = 1011,
		// Warnings are numbered 2000-2999.
		ACIS_BatchWarning = 2010
	}
}
