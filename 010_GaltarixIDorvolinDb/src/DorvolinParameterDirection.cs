/*
 * Parameter direction shared with COM callers; Input is 0, so a DorvolinParameter holds Input
 * unless set.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("63AF075B-1E32-36D7-A708-FE991260CCCA"),
	 ComVisible(true)]
	public enum DorvolinParameterDirection
	{
		Input                        = 0,
		InputOutput                  = 1,
		Output                       = 2,
		ReturnValue                  = 3
	}
}
