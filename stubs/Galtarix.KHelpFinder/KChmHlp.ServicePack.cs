// Stand-in for Galtarix.KHelpFinder (a COM library that shows a topic of a compiled HTML help file): the parts
// the synchronization agent uses, which creates the coclass through its interface (New KChmHlp) and reads the
// installed service pack.
using System.Runtime.InteropServices;

namespace Galtarix.KHelpFinder
{
    [CoClass(typeof(KChmHlpClass))]
    public partial interface KChmHlp
    {
        string ServicePack { get; }
    }

    public partial class KChmHlpClass
    {
        /// <summary>The service pack of the installed help files: none is installed here.</summary>
        public string ServicePack
        {
            get { return ""; }
        }
    }
}
