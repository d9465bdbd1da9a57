/*
 * Exposes FieldScript's non-public format and validate routines to COM clients. Each public method
 * packs the value and any size limits into an argument array and calls InvokeMethod with a method
 * name. InvokeMethod finds that member on FieldScript by reflection, invokes it, and copies the
 * first argument back into the caller's string. The bool result is passed straight through, and
 * the caller's string ends up holding whatever the invoked method left in the first argument slot.
 */
using System;
using System.Reflection;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	using System.Runtime.InteropServices;
	
	[Guid("4B686FE5-4CF3-4fb1-8834-0B217D8A5A3C")]
	[ProgId("NetScript.NetScriptUtility")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(INetScriptUtility))]
	[ComVisible(true)]
	public class NetScriptUtility : INetScriptUtility
	{
		#region INetScriptUtility Members
		
		public bool FormatDecimal(ref string strValue, int nPrecision, int nScale)
		{
			// The value must sit at index 0 because InvokeMethod reads the result back from there.
			// Invoke also needs the array to match the reflected method's parameters in count and
			// order, here value, precision, then scale.
			object[] oParams = { strValue, nPrecision, nScale };
			return InvokeMethod("FormatDecimal", oParams, ref strValue);
		}

		public bool FormatDouble(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatDouble", oParams, ref strValue);
		}

		public bool FormatReal(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatReal", oParams, ref strValue);
		}

		public bool FormatInteger(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatInteger", oParams, ref strValue);
		}

		public bool FormatSmallInteger(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatSmallInteger", oParams, ref strValue);
		}

		public bool FormatDate(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatDate", oParams, ref strValue);
		}
		
		public bool FormatTime(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("FormatTime", oParams, ref strValue);
		}

		public bool ValidateDecimal(ref string strValue, int nPrecision, int nScale)
		{
			object[] oParams = { strValue, nPrecision, nScale };
			return InvokeMethod("ValidateDecimal", oParams, ref strValue);
		}

		public bool ValidateDouble(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateDouble", oParams, ref strValue);
		}

		public bool ValidateReal(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateReal", oParams, ref strValue);
		}

		public bool ValidateInteger(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateInteger", oParams, ref strValue);
		}

		public bool ValidateSmallInteger(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateSmallInteger", oParams, ref strValue);
		}

		public bool ValidateDate(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateDate", oParams, ref strValue);
		}

		public bool ValidateTime(ref string strValue)
		{
			object[] oParams = { strValue };
			return InvokeMethod("ValidateTime", oParams, ref strValue);
		}
		
		public bool ValidateVarChar(ref string strValue, int nMaxLength)
		{
			object[] oParams = { strValue, nMaxLength };
			return InvokeMethod("ValidateVarChar", oParams, ref strValue);
		}
		
		private bool InvokeMethod(string strMethodName, object[] oParams, ref string strValue)
		{
			bool bRC = false;
			Type oType = typeof(Galtarix.AscentCapture.Scripting.FieldScript);
			// GetMethod returns null when no such member exists, and it throws
			// AmbiguousMatchException if several overloads share the name. In either case the call
			// fails before anything is invoked.
			MethodInfo oMethodInfo = oType.GetMethod(strMethodName, BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic);
			
			// oType is passed as the target, which is ignored when the method is static. The
			// returned object is unboxed to bool.
			bRC = (bool)oMethodInfo.Invoke(oType, oParams);
			// If the first parameter is declared by ref, Invoke writes its new value into
			// oParams[0]. Otherwise the original string is copied back unchanged.
			strValue = (string)oParams[0];
			
			return bRC;
		}
		
		#endregion
	}
}
