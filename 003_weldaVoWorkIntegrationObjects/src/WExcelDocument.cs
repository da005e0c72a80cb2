using System;
using Microsoft.Office.Interop.Excel;

using weldaVo.IWInterfaces;
using weldaVo.Utilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps one open Excel workbook.
    /// </summary>
    public class WExcelDocument : WOfficeDocument, IWExcelDocument
    {
        protected Workbook NativeDocument { get; set; }
        protected Application NativeApplication { get; set; }

        protected WExcelDocument(Workbook workbook, Application app)
        {
            NativeDocument = workbook ?? throw new ArgumentNullException(nameof(workbook));
            NativeApplication = app ?? workbook.Application;
        }

        public static IWExcelDocument CreateInstance(Workbook workbook, Application app)
        {
            return workbook == null ? null : new WExcelDocument(workbook, app);
        }

        public override object NativeObject => NativeDocument;

        /// <summary>
        /// true when the workbook is shown in a protected view window.
        /// </summary>
        public bool IsProtected()
        {
            foreach (ProtectedViewWindow window in NativeApplication.ProtectedViewWindows)
            {
                if (window?.Workbook == NativeDocument)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Saves the workbook; with onlyWhenChanged an unchanged workbook is left alone.
        /// </summary>
        /// <returns>true when the workbook is saved; false when saving failed.</returns>
        public bool Save(bool onlyWhenChanged, ref bool canceled)
        {
            if (onlyWhenChanged && NativeDocument.Saved)
            {
                return true;
            }

            try
            {
                NativeDocument.Save();
                return true;
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Warning, ex, "Save");
                return false;
            }
        }
    }
}
