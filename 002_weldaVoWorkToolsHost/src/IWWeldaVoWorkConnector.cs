/*
 * Declares four void operations, each taking a single string: three take a link and one takes a
 * file path.
 */
namespace weldaVo.Work.Tools.Host
{
    public interface IWWeldaVoWorkConnector
    {
        void OpenDocumentFromLink(string link);
        void OpenDocumentProtectedFromLink(string link);
        void OpenDocumentReadonlyFromLink(string link);
        void SavenSyncFromFile(string filePath);
    }
}
