namespace Telbetec.FiStore.FiStoreProv
{
    /// <summary>
    /// Events that a print channel reports to its commander from its service thread.
    /// </summary>
    public enum ComPortEventType
    {
        DataReady,
        TimeOut
    }

    /// <summary>
    /// Results of the print channel operations; NoExcept is the only success value.
    /// </summary>
    public enum PrintChannelExcept
    {
        NoExcept,
        WrongObject,
        Opened,
        NoOpened,
        InvalidParam,
        ThreadCreation,
        DeviceConnection,
        TransmissionFailed,
        NoPacket,
        Incomplete
    }

    /// <summary>
    /// Commander of a print channel: told when a complete reply is ready or none came in time.
    /// </summary>
    public interface IPrintChannelNote
    {
        void NotifyComPortEvent(ComPortEventType f_EventType);
    }

    /// <summary>
    /// Packet link to the fiscal printer; every packet in both directions ends with the trailer.
    /// </summary>
    public interface IPrintChannel
    {
        void AdviseCommander(IPrintChannelNote Commander);
        void UnadviseCommander();
        PrintChannelExcept Open(string PortName);
        PrintChannelExcept Close();
        bool IsOpened { get; }
        PrintChannelExcept Read(out string Data);
        PrintChannelExcept Write(string Data, int TimeOut);
    }
}
