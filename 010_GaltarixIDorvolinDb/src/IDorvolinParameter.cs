/*
 * Dual COM interface implemented by DorvolinParameter: read-write name, value, length, data type
 * and direction, plus typed setters offered as alternatives to assigning Value directly.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("E46788AE-698D-4e38-968B-47426BC18B9B")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinParameter
	{
		string Name
		{
			get;
			set;
		}
		object Value
		{
			get;
			set;
		}
		int Length
		{
			get;
			set;
		}
		DorvolinDbDataTypeEnum DataType
		{
			get;
			set;
		}
		DorvolinParameterDirection Direction
		{
			get;
			set;
		}
		void SetStringValue(string strValue);
		void SetInt32Value(int nValue);
		void SetDoubleValue(double dValue);
		void SetBooleanValue(bool bValue);
	}
}
