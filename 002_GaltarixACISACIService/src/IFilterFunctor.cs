using Galtarix.RENLETEC.Xml;
using Galtarix.ACIS.ACISConfiguration;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>Filters a file described by a data element for a remote site</summary>
	internal interface IFilterFunctor
	{
		string FilterFile(DataElement oDataElement, IAcisRemoteSiteInfo oRemoteSiteProfile);
	}
}
