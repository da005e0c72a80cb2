using System;
using System.Windows.Forms;
using weldaVo.Common.Properties;

namespace weldaVo.iwObjects
{
    /// <summary>
    /// Message box of the integration.
    /// </summary>
    public static class iwMessageBox
    {
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return MessageBox.Show(text, caption, buttons, icon);
        }
    }

    /// <summary>
    /// Error box: the message with the reason taken from the exception.
    /// </summary>
    public static class iwErrorBox
    {
        public static DialogResult Show(string message, Exception ex)
        {
            string text = ex == null ? message : message + Environment.NewLine + Environment.NewLine + ex.Message;
            return MessageBox.Show(text, LocalizableResources._WELDAVO_NORMAL, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }

    /// <summary>
    /// Shows the dialogs opened in its scope with visual styles.
    /// </summary>
    public sealed class EnableThemingInScope : IDisposable
    {
        public EnableThemingInScope(bool enable)
        {
            if (enable)
            {
                Application.EnableVisualStyles();
            }
        }

        public void Dispose()
        {
        }
    }
}
