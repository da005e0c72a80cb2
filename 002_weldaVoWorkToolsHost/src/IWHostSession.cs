namespace weldaVo.Work.Tools.Host
{
    /// <summary>
    /// A signed-in session with one work server.
    /// </summary>
    public interface IWHostSession
    {
        bool IsServerReachable { get; }
        bool Connect();
        bool Connected { get; }
        void Disconnect();
        string LastError { get; }
    }
}
