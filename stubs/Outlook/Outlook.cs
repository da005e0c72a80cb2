// Stand-in for Microsoft.Office.Interop.Outlook: Outlook can't be had here. It holds only the
// members the program calls; its session is an empty MAPI session that the Redemption stand-in
// takes over.
namespace Microsoft.Office.Interop.Outlook
{
    public class Application
    {
        public NameSpace Session { get; } = new NameSpace();

        public void Quit() { Session.Logoff(); }
    }

    public class NameSpace
    {
        public object MAPIOBJECT { get; private set; } = new object();

        public void Logoff() { }
    }

    public class Folders : System.Collections.Generic.List<object> { }
}
