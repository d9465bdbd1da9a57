using System;

namespace Galtarix.ACIS.ACIService
{

	/// <summary>Base class for all worker threads</summary>
	internal abstract class WorkerThread : IWorkerThread
	{
		protected System.Exception m_oException;

		public Exception Error
		{
			get
			{
				return m_oException;
			}
		}

		/// <summary>Thread worker.</summary>
		public abstract void DoWork();
	}
}
