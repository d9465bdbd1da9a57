using System;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>Interface for all worker threads</summary>
	internal interface IWorkerThread
	{
		/// <summary>Thread worker.</summary>
		void DoWork();

		/// <summary>The exception raised by the worker, if any</summary>
		Exception Error
		{
			get;
		}
	}
}
