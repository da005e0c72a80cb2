/*
 * Picks the wrapper class for a native Office object by its runtime interop type. It covers Excel,
 * PowerPoint, Project and Visio. Each case hands the matching native application to the wrapper. A
 * missing or mismatched application arrives as null, and a document wrapper then falls back to the
 * document's own Application. The wrappers come from CreateInstance, so disposing them does not
 * release the native object; the caller keeps ownership. Anything else, including null, gives
 * null.
 */
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using MSProject = Microsoft.Office.Interop.MSProject;
using Visio = Microsoft.Office.Interop.Visio;

using weldaVo.IWInterfaces;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps a native Office document in the document object of its host; null for other objects.
    /// </summary>
    public static class WOfficeDocumentFactory
    {
        public static IWOfficeDocument CreateOfficeDocument(object nativeDocument, object nativeApplication)
        {
            // Type patterns from different interop libraries do not overlap, so at most one case
            // matches; a null never matches a type pattern.
            switch (nativeDocument)
            {
                case Excel.Workbook workbook:
                    // A null from the as cast lets WExcelDocument take workbook.Application.
                    return WExcelDocument.CreateInstance(workbook, nativeApplication as Excel.Application);
                case PowerPoint.Presentation pres:
                    return WPowerPointDocument.CreateInstance(pres, nativeApplication as PowerPoint.Application);
                case MSProject.Project project:
                    return WProjectDocument.CreateInstance(project, nativeApplication as MSProject.Application);
                case Visio.Document doc:
                    return WVisioDocument.CreateInstance(doc, nativeApplication as Visio.Application);
                default:
                    return null;
            }
        }
    }

    /// <summary>
    /// Wraps a native Office application in the application object of its host (without releasing
    /// it on dispose); null for other objects.
    /// </summary>
    public static class WIntegratedAppFactory
    {
        public static IWOfficeApplication CreateOfficeApplication(object nativeApplication)
        {
            // Same type dispatch as above, over application types instead of document types.
            switch (nativeApplication)
            {
                case Excel.Application excel:
                    return WExcelApplication.CreateInstance(excel);
                case PowerPoint.Application powerPoint:
                    return WPowerPointApplication.CreateInstance(powerPoint);
                case MSProject.Application project:
                    return WProjectApplication.CreateInstance(project);
                case Visio.Application visio:
                    return WVisioApplication.CreateInstance(visio);
                default:
                    // Callers must expect null for hosts not listed here.
                    return null;
            }
        }
    }
}
