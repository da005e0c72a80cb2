/*
 * Declares one parameterless action returning an int, plus a read-only error string.
 */
namespace weldaVo.Work.Tools.Host
{
    public interface IWLogoffRequester
    {
        int Execute();
        string LastError { get; }
    }
}
