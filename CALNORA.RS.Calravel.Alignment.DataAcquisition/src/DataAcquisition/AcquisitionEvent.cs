using System;

namespace CALNORA.RS.Calravel.Framework.DataAcquisition
{
    /// <summary>
    /// Base of every event that passes between the client, the state machine and its states
    /// </summary>
    public class AcquisitionEvent
    {
        public delegate void EventHandler(AcquisitionEvent clsEvent);
    }

    /// <summary>
    /// Asks the state machine to initialise the instrument again
    /// </summary>
    public class ReinitEvent : AcquisitionEvent
    {
    }

    /// <summary>
    /// Carries a client's command to the state machine
    /// </summary>
    public class CommandEvent : AcquisitionEvent
    {
        public CommandEvent(AcquisitionCommand clsCommand)
        {
            Command = clsCommand;
        }

        public AcquisitionCommand Command { get; private set; }

        public override string ToString()
        {
            return String.Format("CommandEvent({0})", Command);
        }
    }

    /// <summary>
    /// Answer to a client's command: status, the command answered and any data acquired
    /// </summary>
    public class CommandResponseEvent<T> : AcquisitionEvent
    {
        public CommandResponseEvent(T tStatus, AcquisitionCommand clsSourceCommand)
            : this(tStatus, clsSourceCommand, null)
        {
        }

        public CommandResponseEvent(T tStatus, AcquisitionCommand clsSourceCommand, AcquisitionData clsData)
        {
            Status = tStatus;
            SourceCommand = clsSourceCommand;
            Data = clsData;
        }

        public T Status { get; private set; }

        public AcquisitionCommand SourceCommand { get; private set; }

        public AcquisitionData Data { get; private set; }

        public override string ToString()
        {
            return String.Format("Status={0}, Command=({1}), Data={2}", Status, SourceCommand, Data);
        }
    }

    /// <summary>
    /// An error of the state machine that answers no command
    /// </summary>
    public class ErrorEvent<T> : AcquisitionEvent
    {
        public ErrorEvent(T tStatus)
        {
            Status = tStatus;
        }

        public T Status { get; private set; }

        public override string ToString()
        {
            return String.Format("Error={0}", Status);
        }
    }

    /// <summary>
    /// Base of the commands a client sends to the state machine
    /// </summary>
    public abstract class AcquisitionCommand
    {
    }

    /// <summary>
    /// Base of the data acquired in answer to a command
    /// </summary>
    public abstract class AcquisitionData
    {
        protected AcquisitionData(AcquisitionCommand clsSourceCommand)
        {
            SourceCommand = clsSourceCommand;
        }

        public AcquisitionCommand SourceCommand { get; private set; }
    }
}
