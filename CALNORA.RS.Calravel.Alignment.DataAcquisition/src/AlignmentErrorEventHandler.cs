/*
 * Callback signature that receives an error event typed by the alignment result codes.
 */
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public delegate void AlignmentErrorEventHandler(ErrorEvent<OpCodes> evtError);
}
