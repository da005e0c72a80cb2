using System;

namespace weldaVo.Work.Tools.Host
{
    /// <summary>
    /// A host session that also carries the OAuth token and the signed-in user's details.
    /// </summary>
    public interface IWHostSession2 : IWHostSession, IDisposable
    {
        string AuthToken { get; }
        void RenewAuthToken();
        string CustomerRestEndPoint { get; }
        string UserId { get; }
        string UserEmail { get; }
        string PreferredLibrary { get; }
    }
}
