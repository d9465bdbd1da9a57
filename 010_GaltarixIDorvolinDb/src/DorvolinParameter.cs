/*
 * Holds one named value with its length, data type and direction, for the parameter lists passed
 * to stored procedures and functions. Constructors and setters store what they are given without
 * checks, and the typed Set…Value methods box their argument into Value. Because
 * ClassInterfaceType.None is set, COM callers reach it only through IDorvolinParameter.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[ProgId("IDorvolinDb.DorvolinParameter")]
	[Guid("AB155DA1-34F5-4e50-A631-D49479FCFB0C")]
	[ComVisible(true), ClassInterface(ClassInterfaceType.None)]
	public class DorvolinParameter : IDorvolinParameter
	{
		private object m_oValue;
		private int m_nLength;
		/// <summary>
		/// Direction and data type default to Input and NoError (both 0) unless the five-argument
		/// constructor or a setter assigns them.
		/// </summary>
		private DorvolinParameterDirection m_eDirection;
		private DorvolinDbDataTypeEnum m_eParameterDataType;
		private string m_strName = "";

		public DorvolinParameter()
		{
		}
		/// <summary>
		/// Leaves direction at Input and type at NoError; a null strName replaces the empty
		/// default.
		/// </summary>
		public DorvolinParameter(string strName, object oValue, int nLen)
		{
			m_strName = strName;
			m_oValue = oValue;
			m_nLength = nLen;
		}
		public DorvolinParameter(string strName, object oValue, DorvolinDbDataTypeEnum eDataType, int nLen, DorvolinParameterDirection eDirection)
		{
			m_strName = strName;
			m_oValue = oValue;
			m_nLength = nLen;
			m_eParameterDataType = eDataType;
			m_eDirection = eDirection;
		}

		#region IDorvolinParameter Members

		public string Name
		{
			get
			{
				return m_strName;
			}
			set
			{
				this.m_strName = value;
			}
		}

		public object Value
		{
			get
			{
				return m_oValue;
			}
			set
			{
				this.m_oValue = value;
			}
		}

		public int Length
		{
			get
			{
				return m_nLength;
			}
			set
			{
				this.m_nLength = value;
			}
		}

		public DorvolinDbDataTypeEnum DataType
		{
			get
			{
				return this.m_eParameterDataType;
			}
			set
			{
				this.m_eParameterDataType = value;
			}
		}

		public DorvolinParameterDirection Direction
		{
			get
			{
				return this.m_eDirection;
			}
			set
			{
				this.m_eDirection = value;
			}
		}

		public void SetStringValue(string strValue)
		{
			this.Value = strValue;
		}

		public void SetInt32Value(int nValue)
		{
			this.Value = nValue;
		}
		public void SetDoubleValue(double dValue)
		{
			this.Value = dValue;
		}
		public void SetBooleanValue(bool bValue)
		{
			this.Value = bValue;
		}
		#endregion


		/// <summary>
		/// Builds a one-line description: Name ID, Value 5, Input, Int32 and Length 10 give "ID=5
		/// [Input Int32(10)]"; with Length 0 or below, the "(10)" part is left out.
		/// </summary>
		public override string ToString()
		{
			string strLen = "";
			if (m_nLength > 0)
			{
				strLen = "(" + m_nLength + ")";
			}
			string strFormat = "{0}={1} [{2} {3}{4}]";
			// Enum.GetName returns null for a value with no named member, and string.Format prints
			// that null as empty.
			return string.Format(strFormat, m_strName, m_oValue, Enum.GetName(m_eDirection.GetType(), m_eDirection), Enum.GetName(m_eParameterDataType.GetType(), m_eParameterDataType), strLen);
		}
	}
}
