using System;

namespace Telbetec.FiStore.FiServ
{
    #region delegates

    public delegate bool DCustomCommand(string f_Command, out string f_Response);

    #endregion  // delegates

    /// <summary>
    /// FiStore Provider mini - interface.
    /// </summary>
    public interface IFiServ : IDisposable
    {
        /// <summary>
        /// Starts Listening Service.
        /// </summary>
        ///  <param name="f_TcpPort">TCP/IP socket port to listen requests.</param>
        ///  <param name="f_PrinterPort">Port name for connected printer.</param>
        void  StartListening(int f_TcpPort, string f_PrinterPort);

        /// <summary>
        /// Stops Listening Service.
        /// </summary>
        void  StopListening();

        /// <summary>
        /// Returns True if Provider is in Listening state.
        /// </summary>
        bool  Listening { get; }

        /// <summary>
        /// Error message from previous operation.
        /// </summary>
        string ErrorMsg { get; }
    }

    /// <summary>
    /// FiStore Provider mini - interface.
    /// </summary>
    public interface IFiServ2 : IFiServ
    {
        bool SetCustomCommand(DCustomCommand f_CmdProcess);
    }
}
