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
    /// Message filter that retries calls a busy COM server rejects. There is no COM here, so it
    /// only keeps the registration count of the calling code.
    /// </summary>
    public static class OleMessageFilter
    {
        public static int Registered { get; private set; }

        public static void Register()
        {
            Registered++;
        }

        public static void Revoke()
        {
            if (Registered > 0)
            {
                Registered--;
            }
        }
    }
}
