using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISConfiguration
{
    [GuidAttribute("1392A18D-1256-44ad-93D3-4FAC8B042428")]
    [ComVisibleAttribute(true)]
    public enum AcisOption
    {
        /// <summary>
        /// None
        /// </summary>
        None,

        /// <summary>
        /// Default
        /// </summary>
        Default,

        /// <summary>
        /// Use the None site Name option if AcisSourceOptions.aoSourceOptions sets 
        /// this option as the source option and there is no active site of AcisSite
        /// </summary>
        SiteNameNone,

        /// <summary>
        /// Use the Default site Name option if AcisSourceOptions.aoSourceOptions sets 
        /// this option as the source option and there is no active site of AcisSite
        /// </summary>
        SiteNameDefault
    }
}
