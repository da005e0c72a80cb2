/*
 * Declares one parameterless call that returns a System.Version value.
 */
using System;

namespace weldaVo.Work.Tools.Host
{
    public interface IWWebAppVersionRequester
    {
        Version GetVersionInfo();
    }
}
