using Microsoft.Win32;
using SRWebview.Prefrence;
using solmetix.definitions;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// The proxy mode stored in CloudProxyEnable.
    /// </summary>
    public enum ProxyType
    {
        None = 0,
        Auto = 1,
        Manual = 2,
    }

    /// <summary>
    /// The user's proxy for the cloud API and the session sockets, kept in the client's registry
    /// key: mode, "server:port", account and password. The Set* methods change the values held
    /// here, the Save* methods also write them.
    /// </summary>
    public class ProxySetting
    {
        private string _server = string.Empty;
        private int _port = 0;
        private string _user = string.Empty;
        private string _pwd = string.Empty;

        public ProxyType Type { get; private set; } = ProxyType.None;

        public void LoadProxyConfig()
        {
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                Type = (ProxyType)r.GetDWordValue(ClientRegKeys.CLOUD_PROXY_ENABLE, (int)ProxyType.None);
                ParseServer(r.GetStringValue(ClientRegKeys.CLOUD_PROXY_MANUAL));
                _user = r.GetStringValue(ClientRegKeys.CLOUD_PROXY_USER);
                _pwd = r.GetStringValue(ClientRegKeys.CLOUD_PROXY_PASSWORD);
            }
        }

        // "host:port"; a missing or bad port reads as 0.
        private void ParseServer(string value)
        {
            int colon = value.LastIndexOf(':');
            _server = colon > 0 ? value.Substring(0, colon) : value;
            _port = 0;
            if (colon > 0)
            {
                int.TryParse(value.Substring(colon + 1), out _port);
            }
        }

        public string GetServer() { return _server; }
        public int GetPort() { return _port; }
        public string GetProxyUser() { return _user; }
        public string GetProxyPwd() { return _pwd; }

        /// <summary>
        /// The address for WebProxy, "http://server:port".
        /// </summary>
        public string GetProxyAddress()
        {
            return string.Format("http://{0}:{1}", _server, _port);
        }

        public void SetProxyMode(int mode) { Type = (ProxyType)mode; }
        public void SetProxyServer(string server) { _server = server ?? string.Empty; }
        public void SetProxyServerPort(int port) { _port = port; }
        public void SetUserName(string user) { _user = user ?? string.Empty; }
        public void SetUserPwd(string pwd) { _pwd = pwd ?? string.Empty; }

        public void SaveProxyMode(int mode)
        {
            SetProxyMode(mode);
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                r.SetDWordValue(ClientRegKeys.CLOUD_PROXY_ENABLE, mode);
            }
        }

        public void SaveProxyServer(string server, int port)
        {
            SetProxyServer(server);
            SetProxyServerPort(port);
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                r.SetStringValue(ClientRegKeys.CLOUD_PROXY_MANUAL, string.Format("{0}:{1}", _server, _port));
            }
        }

        public void SaveUserName(string user)
        {
            SetUserName(user);
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                r.SetStringValue(ClientRegKeys.CLOUD_PROXY_USER, _user);
            }
        }

        public void SaveUserPwd(string pwd)
        {
            SetUserPwd(pwd);
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                r.SetStringValue(ClientRegKeys.CLOUD_PROXY_PASSWORD, _pwd);
            }
        }
    }
}
