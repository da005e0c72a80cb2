/*
 * Declares three parameterless operations, each of which reports its outcome as an int.
 */
namespace weldaVo.Work.Tools.Host
{
    public interface IWSessionCache
    {
        int Start();
        int Terminate();
        int IsRunning();
    }
}
