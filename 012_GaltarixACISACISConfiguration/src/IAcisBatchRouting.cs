/*
 * Declares a COM-visible dual interface for batch routing: callers pass a batch ID and the batch
 * database to remove that batch's site routing, and call Dispose when they are finished with the
 * object.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISConfiguration
{
    [CLSCompliant(false)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [GuidAttribute("FE679282-B391-47e8-B54B-0154E821ACC0")]
    [ComVisibleAttribute(true)]
    public interface IAcisBatchRouting
    {
        //	-----------------------
        //	RemoveSiteRouting
        //	-----------------------
        void RemoveSiteRouting(int nBatchID, IKdoLib.IKdoDatabase oBatchDatabase);

        //	-----------------------
        //	Dispose
        //	-----------------------
        void Dispose();
    }
}
