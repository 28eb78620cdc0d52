/*
 * Runs the alignment acquisition flow as a single shared state machine that starts in
 * InitialiseState and sorts each incoming client event by type into one of three public events.
 * Command responses are dropped unless their command's ClientId matches the hash code of the live
 * client invoker. Matching responses carrying HeadData go to head-data subscribers, and other
 * matching responses go to the generic acquisition event. Error events go to the error event.
 * Subscribing and unsubscribing lock on the instance, and disposal clears every subscriber before
 * the base class is disposed.
 */
using System.Runtime.CompilerServices;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition {
    public class AlignmentStateMachine : AcquisitionStateMachine {
        private AcquisitionEventHandler acquisitionEventHandler;
        private AlignmentEventHandler<AlignmentEventArgs<HeadData>> headDataEventHandler;
        private AlignmentErrorEventHandler errorEventHandler;
        /// <summary>
        /// Add and remove are synchronized, so concurrent subscribers cannot lose each other's
        /// changes to the shared delegate field.
        /// </summary>
        public event AcquisitionEventHandler AcquisitionEvent {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                acquisitionEventHandler += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                acquisitionEventHandler -= value;
            }
        }
        public event AlignmentEventHandler<AlignmentEventArgs<HeadData>> AcquisitionHeadDataEvent {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                headDataEventHandler += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                headDataEventHandler -= value;
            }
        }

        public event AlignmentErrorEventHandler ErrorEvent {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                errorEventHandler += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                errorEventHandler -= value;
            }
        }

        /// <summary>
        /// Returns the shared instance from Singleton, since the constructor is private.
        /// </summary>
        public static AlignmentStateMachine Instance() {
            return Singleton<AlignmentStateMachine>.Instance();
        }

        /// <summary>
        /// Yields eNONE whenever the base current state is null or is not an AlignmentState;
        /// otherwise it yields that state's Id.
        /// </summary>
        public AcqState CurrentStateId {
            get {
                AcqState result;
                AlignmentState alignmentState = base.CurrentState as AlignmentState;
                if (alignmentState == null) {
                    result = AcqState.eNONE;
                }
                else {
                    result = alignmentState.Id;
                }
                return result;
            }
        }

        protected override AcquisitionState CreateInitialState() {
            return base.CreateNewState(typeof(InitialiseState));
        }

        /// <summary>
        /// CommandResponseEvent is tested before ErrorEvent, and anything matching neither falls
        /// through to the generic acquisition event.
        /// </summary>
        protected override void OnClientEvent(AcquisitionEvent clsAcqEvt) {
            if (clsAcqEvt is CommandResponseEvent<OpCodes>) {
                this.OnAlignmentEvent(clsAcqEvt as CommandResponseEvent<OpCodes>);
            }
            else {
                if (clsAcqEvt is ErrorEvent<OpCodes>) {
                    this.OnAlignmentStateMachineErrorEvent(clsAcqEvt as ErrorEvent<OpCodes>);
                }
                else {
                    this.OnGenericAcquisitionEvent(clsAcqEvt);
                }
            }
        }

        /// <summary>
        /// Dropping subscriber references here means no handler is called after disposal and
        /// subscribers are not kept alive by this object.
        /// </summary>
        protected override void DisposeManaged() {
            acquisitionEventHandler = null;
            headDataEventHandler = null;
            errorEventHandler = null;
            base.DisposeManaged();
        }

        private AlignmentStateMachine() {
        }
        private void OnAlignmentEvent(CommandResponseEvent<OpCodes> evtCmdResponse) {
            Log.Instance().Info("AlignmentStateMachine.OnAlignmentEvent({0})", evtCmdResponse);
            // This check runs before the client match, so an eNO_HEAD status triggers
            // CheckBattStateNextCmd even when the event is then discarded.
            if (evtCmdResponse.Status == OpCodes.eNO_HEAD) {
                CmdFunc.CheckBattStateNextCmd();
            }

            AlignmentCommand alignmentCommand = evtCmdResponse.SourceCommand as AlignmentCommand;
            // The response is accepted only if its source is an AlignmentCommand and the invoker
            // exists, is not disposed, and has a hash code equal to the command's ClientId.
            if (alignmentCommand == null || base.ClientInvoker == null || base.ClientInvoker.IsDisposed || base.ClientInvoker.GetHashCode() != alignmentCommand.ClientId) {
                Log.Instance().Warn("Event {0} discarded as client mismatch", evtCmdResponse);
                return;
            }
            if (evtCmdResponse.Data is HeadData) {
                // Copying the delegate to a local lets a concurrent unsubscribe go ahead without
                // nulling the field between the check and the call.
                AlignmentEventHandler<AlignmentEventArgs<HeadData>> headDataHandler = headDataEventHandler;
                // If nobody subscribes to head data, a HeadData response is not passed on to the
                // generic event and is effectively ignored.
                if (headDataHandler != null) {
                    headDataHandler(evtCmdResponse, new AlignmentEventArgs<HeadData>(evtCmdResponse.Data as HeadData));
                    return;
                }
            }
            else {
                this.OnGenericAcquisitionEvent(evtCmdResponse);
            }
        }

        private void OnGenericAcquisitionEvent(AcquisitionEvent evtAcqEvt) {
            Log.Instance().Info("AlignmentStateMachine.OnGenericAcquisitionEvent");
            // Same local-copy pattern as the head-data path, so the null check and the call see
            // one delegate.
            AcquisitionEventHandler acquisitionHandler = acquisitionEventHandler;
            if (acquisitionHandler != null) {
                acquisitionHandler(evtAcqEvt);
            }
        }
        
        private void OnAlignmentStateMachineErrorEvent(ErrorEvent<OpCodes> evtError) {
            Log.Instance().Info("AlignmentStateMachine.OnAlignmentStateMachineErrorEvent");
            AlignmentErrorEventHandler errorHandler = errorEventHandler;
            if (errorHandler != null) {
                errorHandler(evtError);
            }
        }
    }
}
