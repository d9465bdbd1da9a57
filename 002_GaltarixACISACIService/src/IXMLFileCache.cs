using System.Xml;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.ACIS.ACIService
{
	///<summary>Access to the xml content of a file in the form of a data element tree</summary>
	internal interface IXMLFileCache
	{
		///<summary>Returns a data element that contains the file's xml</summary>
		DataElement GetDataElement();

		///<summary>Returns a data element that contains the file's xml</summary>
		DataElement GetDataElement(int nMaxTries);

		///<summary>Returns the last timestamp of the file</summary>
		long GetUpdatedTimeStamp();

		///<summary>Returns the file name</summary>
		string FileName
		{
			get;
		}

		/// <summary>Sets the type of checking the parser performs on the XML file</summary>
		void SetValidationType(ValidationType eValidationType);
	}
}
