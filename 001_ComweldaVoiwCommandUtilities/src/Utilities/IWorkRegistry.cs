using System;
using Microsoft.Win32;

namespace weldaVo.Utilities
{
    /// <summary>
    /// Registry roots, as delegates so a caller can point them at another key.
    /// </summary>
    public static class IWorkRegistry
    {
        public static Func<RegistryKey> CurrentUser = () => Registry.CurrentUser;
    }
}
