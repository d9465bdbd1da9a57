/*
 * Supplies the Oracle-specific pieces of the generic DorvolinDb data layer: connections,
 * parameters, the provider assembly and a version check. Generic parameters are translated into
 * OracleParameter objects, with special handling for booleans, dates and strings.
 * FormatParameterValue turns an OracleString parameter value back into a plain string or null.
 * CreateResultSetParameter builds a ref-cursor output parameter for returning result sets.
 */
using System;
using System.Data;
using System.Reflection;
using Galtarix.DorvolinDb;
using Galtarix.DorvolinDb.Dbms.Oracle;
using Galtarix.IDorvolinDb;
using Oracle.DataAccess.Client;
using Oracle.DataAccess.Types;

namespace Galtarix.SelraRio
{
	public class DataProvider : Galtarix.DorvolinDb.DataProvider , IOracleDataProvider
	{
		#region IDataProvider Members
		public override Assembly Assembly
		{
			get { return Assembly.GetAssembly( typeof( OracleConnection ) ); }
		}

		public override bool IsSupportedDataProviderVersion
		{
			get
			{
				// The base class does the comparison, given the required provider version and the
				// Oracle application setting.
				return base.CheckSupportedDataProviderVersion( "2.102.2.20", AppSettings.Oracle );
			}
		}

		public override IDbConnection CreateConnection()
		{
			return new OracleConnection();
		}

		public override IDbDataParameter CreateParameter()
		{
			return new OracleParameter();
		}

		#endregion

		#region IOracleDataProvider Members

		public Enum CreateDbType()
		{
			return default( OracleDbType );
		}

		public Type GetParameterType()
		{
			return typeof( OracleParameter );
		}

		public IDbDataParameter CreateParameter( IDorvolinParameter oDorvolinParameter )
		{
			OracleParameter oOracleParameter = new OracleParameter();
			oOracleParameter.ParameterName = oDorvolinParameter.Name;

			object oValue = oDorvolinParameter.Value;
			// Booleans are sent as numbers, so true becomes 1 and false becomes 0.
			if( oValue is bool )
			{
				oOracleParameter.Value = ( (bool) oValue ) ? 1 : 0;
			}
			else if( oDorvolinParameter.DataType == DorvolinDbDataTypeEnum.DateTime )
			{
				// Null or DBNull becomes OracleDate.Null. The text "SYSDATE" takes the client's
				// local time, not the server's. Any other value is parsed from its string form, so
				// text Convert.ToDateTime cannot read throws FormatException.
				if( ( oValue == null ) || ( oValue is DBNull ) )
					oOracleParameter.Value = OracleDate.Null;
				else if( ( oValue as string ) == "SYSDATE" )
					oOracleParameter.Value = DateTime.Now;
				else
					oOracleParameter.Value = Convert.ToDateTime( oValue.ToString() );

				oOracleParameter.OracleDbType = OracleDbType.Date;
			}
			else
			{
				oOracleParameter.Value = oValue;
			}

			// Both Varchar and NVarchar map to NVarchar2.
			if( ( oDorvolinParameter.DataType == DorvolinDbDataTypeEnum.Varchar ) || ( oDorvolinParameter.DataType == DorvolinDbDataTypeEnum.NVarchar ) )
			{
				oOracleParameter.OracleDbType = OracleDbType.NVarchar2;
			}

			return oOracleParameter;
		}

		public void FormatParameterValue( IDbDataParameter oDbParameter )
		{
			OracleParameter oOracleParameter = oDbParameter as OracleParameter;
			if( ( oOracleParameter != null ) && ( oOracleParameter.Value is OracleString ) )
			{
				OracleString oOracleString = (OracleString) oOracleParameter.Value;
				// A null OracleString becomes C# null, not DBNull.Value.
				if( oOracleString.IsNull )
				{
					oDbParameter.Value = null;
				}
				else
				{
					oDbParameter.Value = oOracleString.Value;
				}
			}
		}

		public IDbDataParameter CreateResultSetParameter()
		{
			// This output ref cursor starts as DBNull and returns the result set under the name
			// "resultSet".
			OracleParameter oOracleParameter = new OracleParameter( "resultSet", DBNull.Value );
			oOracleParameter.Direction = ParameterDirection.Output;
			oOracleParameter.OracleDbType = OracleDbType.RefCursor;

			return oOracleParameter;
		}

		#endregion
	}
}
