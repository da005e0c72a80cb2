using System;

namespace weldaVo.Work.Tools.Host
{
    /// <summary>
    /// Creates host sessions. The members are delegates so that a caller can replace them.
    /// </summary>
    public static class WHostFactory
    {
        public static Func<string, string, IWHostSession2> CreateOAuth2Session = (serverUrl, clientId) => new WHostSession(serverUrl, clientId);

        public static Func<string, IWHostSession2> CreateSession2 = serverUrl => new WHostSession(serverUrl, "");
    }
}
