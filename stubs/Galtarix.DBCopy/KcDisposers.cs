// Stand-in for the outside library Galtarix.DBCopy, part one: the Kc* disposers that callers wrap around the
// database layer's objects (using (new KcRecordset(ref oRs)) {...}): on dispose a recordset or database still
// open is closed, and a COM object is released. Both the interface and the class forms are taken by ref.
using System;
using System.Runtime.InteropServices;
using Galtarix.IKdoLib;

namespace Galtarix.DBCopy
{
	public abstract class KcDisposer : IDisposable
	{
		private object m_oObject;

		protected KcDisposer(object oObject)
		{
			m_oObject = oObject;
		}

		public void Dispose()
		{
			object oObject = m_oObject;
			m_oObject = null;
			if (oObject == null)
				return;
			try
			{
				Close(oObject);
			}
			catch (Exception)
			{
				// already closed
			}
			if (Marshal.IsComObject(oObject))
				Marshal.ReleaseComObject(oObject);
		}

		protected virtual void Close(object oObject)
		{
		}
	}

	public class KcDatabase : KcDisposer
	{
		public KcDatabase(ref IKdoDatabase oDatabase) : base(oDatabase) { }
		public KcDatabase(ref KdoDatabase oDatabase) : base(oDatabase) { }

		protected override void Close(object oObject)
		{
			IKdoDatabase oDatabase = (IKdoDatabase)oObject;
			if (oDatabase.IsOpen)
			{
				if (oDatabase.IsInTransaction)
					oDatabase.RollbackTransaction();
				oDatabase.Close();
			}
		}
	}

	public class KcRecordset : KcDisposer
	{
		public KcRecordset(ref IKdoRecordset oRecordset) : base(oRecordset) { }
		public KcRecordset(ref KdoRecordset oRecordset) : base(oRecordset) { }

		protected override void Close(object oObject)
		{
			((IKdoRecordset)oObject).Close();
		}
	}

	public class KcCommand : KcDisposer
	{
		public KcCommand(ref IKdoCommand oCommand) : base(oCommand) { }
		public KcCommand(ref KdoCommand oCommand) : base(oCommand) { }
	}

	public class KcParameter : KcDisposer
	{
		public KcParameter(ref IKdoParameter oParameter) : base(oParameter) { }
		public KcParameter(ref KdoParameter oParameter) : base(oParameter) { }
	}
}
