/*
 * Pairs an array of host sessions with a readable and writable current session.
 */
namespace weldaVo.Work.Tools.Host
{
    public interface IWPickerServerList
    {
        IWHostSession[] Sessions { get; }
        IWHostSession CurrentSession { get; set; }
    }
}
