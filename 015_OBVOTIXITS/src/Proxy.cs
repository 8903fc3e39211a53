using System;
using System.Net;

namespace OBVOTIX.ITS.Proxy
{
    public enum InternetOpenType
    {
        PreConfig = 0,
        Direct = 1,
        Proxy = 3
    }

    public class InternetProxyInfo
    {
        public InternetOpenType AccessType;
        public string ProxyAddress;
    }

    /// <summary>
    /// Reads the machine's proxy settings for the browser: the system proxy for the console's
    /// sample address, or a direct connection when there is none.
    /// </summary>
    public static class ProxyConfig
    {
        public static InternetProxyInfo GetProxyInformation()
        {
            InternetProxyInfo info = new InternetProxyInfo { AccessType = InternetOpenType.Direct };
            try
            {
                Uri target = new Uri("http://itslocal/");
                IWebProxy proxy = WebRequest.GetSystemWebProxy();
                Uri proxyUri = proxy == null ? null : proxy.GetProxy(target);
                if (proxyUri != null && proxyUri != target && !proxy.IsBypassed(target))
                {
                    info.AccessType = InternetOpenType.Proxy;
                    info.ProxyAddress = proxyUri.Authority;
                }
            }
            catch
            {
            }
            return info;
        }
    }
}
