namespace Telbetec.FiStore.FiStoreProv
{
    /// <summary>
    /// Events of the POS side that a remote POS channel reports to its provider.
    /// </summary>
    public enum ChanEventType
    {
        cevNewConnection,
        cevBreakConnection,
        cevSendData,
        cevReceiveData
    }

    /// <summary>
    /// Results of the remote POS channel operations.
    /// </summary>
    public enum ServChannelExcept
    {
        SCE_SUCCESS_3PAR,
        SCE_NORESPONSE_3PAR,
        SCE_ERROR_2PAR
    }

    /// <summary>
    /// Provider advised to a remote POS channel; the service point is the POS socket.
    /// </summary>
    public interface IRemPosNote
    {
        void NotifyEvent(ChanEventType f_EventType, object f_ServicePoint);
    }

    /// <summary>
    /// Remote POS channel: hands out the waiting requests in order and takes the responses back.
    /// </summary>
    public interface IRemPos
    {
        void AdviseProvider(IRemPosNote f_Provider);
        void UnadviseProvider();
        ServChannelExcept ReceiveRequest(out string f_Request, out object f_ServicePoint);
        ServChannelExcept SendResponse(string f_Response, object f_ServicePoint);
    }
}
