/*
 * Declares one parameterless call that returns a login user identifier as a string.
 */
namespace weldaVo.Work.Tools.Host
{
    public interface IWUserRequester
    {
        string GetLoginUserId();
    }
}
