/*
 * Callback signature taking a command response event and arguments limited to EventArgs
 * subclasses.
 */
using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public delegate void AlignmentEventHandler<TEventArgs>(
        CommandResponseEvent<OpCodes> evtSender, TEventArgs clsEventArgs) where TEventArgs : EventArgs;
}
