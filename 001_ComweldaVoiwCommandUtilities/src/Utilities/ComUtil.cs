// OleMessageFilter below is a stand-in for COM's message filter, which is not here.
using System.Runtime.InteropServices;

namespace weldaVo.Utilities
{
    /// <summary>
    /// Release of runtime callable wrappers; plain managed objects are left alone.
    /// </summary>
    public static class ComUtil
    {
        public static void ComRelease(object o)
        {
            if (o != null && Marshal.IsComObject(o))
            {
                Marshal.ReleaseComObject(o);
            }
        }
    }

    /// <summary>
    /// Message filter that retries calls a busy COM server rejects. There is no COM here, so
    /// registering and revoking do nothing.
    /// </summary>
    public static class OleMessageFilter
    {
        public static void Register()
        {
        }

        public static void Revoke()
        {
        }
    }
}
