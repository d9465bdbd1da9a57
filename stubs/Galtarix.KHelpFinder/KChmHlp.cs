// Stand-in for Galtarix.KHelpFinder (a COM library that shows a topic of a compiled HTML help file):
// ShowHelp hands the help file to the desktop's viewer for that kind of file.
using System.Diagnostics;
using System.IO;

namespace Galtarix.KHelpFinder
{
    public partial interface KChmHlp
    {
        void ShowHelp(string strHelpFile, int nContextId);
    }

    public partial class KChmHlpClass : KChmHlp
    {
        /// <summary>The viewer opens the file; the context id is not passed on.</summary>
        public void ShowHelp(string strHelpFile, int nContextId)
        {
            // A program or library given instead of a help file stands for its help file beside it (018).
            if (!strHelpFile.EndsWith(".chm", System.StringComparison.OrdinalIgnoreCase)) strHelpFile = Path.ChangeExtension(strHelpFile, ".chm");
            // Like a viewer, a missing file or viewer is reported by the viewer, not thrown into the calling program.
            if (!File.Exists(strHelpFile)) { Trace.TraceWarning("Help file not found: " + strHelpFile); return; }
            try { Process.Start(new ProcessStartInfo(strHelpFile) { UseShellExecute = true }); }
            catch (System.ComponentModel.Win32Exception e) { Trace.TraceWarning("No viewer for " + strHelpFile + ": " + e.Message); }
        }
    }
}
