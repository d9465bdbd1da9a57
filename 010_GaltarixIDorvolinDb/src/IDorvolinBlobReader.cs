/*
 * Dual COM cursor returned by IDorvolinConnection.GetBlobs, exposing each row's parent ID and ID,
 * with Write taking a file name.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("15C2E0C5-CE3C-4ace-A3E2-F7A6D51115BA")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinBlobReader
	{
		bool IsEOF();
		bool MoveNext();
		Int32 GetParentID();
		Int32 GetID();
		void Write(string pszFilename);
		void CloseReader();
	}
}
