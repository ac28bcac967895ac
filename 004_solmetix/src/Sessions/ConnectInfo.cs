using System.Windows;
using static solmetix.JalbeLio.QUIC;

namespace solmetix.Sessions
{
    /// <summary>
    /// Connection settings for one session, covering relay, TLS, QUIC and WebSocket options.
    /// </summary>
    public class ConnectInfo
    {
        public SRS_CONNECT_TYPE ConnectionType { get; set; }
        public string Host { get; set; } = string.Empty;
        public string RelayKey { get; set; } = string.Empty;
        /// <summary>
        /// Port is a ushort, so it ranges from 0 to 65535; 0 is the unset default.
        /// </summary>
        public ushort Port { get; set; } = 0;
        public bool EnableFIPS { get; set; }
        public bool EnableTls13 { get; set; }
        public bool CloudRelayBridge { get; set; }
        public bool EnableSSLSNI { get; set; } = false;
        public bool EnableIPV6 { get; set; } = false;
        public bool EnableWebSocket { get; set; } = false;
        public string WebSocketPath { get; set; } = string.Empty;
        public bool QuicSendKibanaStun { get; set; } = false;
        public VERSION QuicVersion { get; set; }
        public bool QuicEnableTurn { get; set; } = false;
        public bool QuicEnableStun { get; set; } = true;
        public bool QuicEnableDirect { get; set; } = true;
        /// <summary>
        /// QUIC timeout in milliseconds: 3000 means three seconds.
        /// </summary>
        public int QuicTimeoutMSec { get; set; } = 3000;
        public string QuicServerHost { get; set; } = "";
        public int QuicServerPort { get; set; } = 0;
        public string QuicKey { get; set; } = "";

        /// <summary>
        /// Returns a new instance with the listed fields. The strings are shared references, which
        /// is harmless because strings are immutable.
        /// </summary>
        public ConnectInfo Copy()
        {
            return new ConnectInfo()
            {
                ConnectionType = ConnectionType,
                Host = Host,
                Port = Port,
                RelayKey = RelayKey,
                EnableFIPS = EnableFIPS,
                EnableTls13 = EnableTls13,
                EnableIPV6 = EnableIPV6,
                CloudRelayBridge = CloudRelayBridge,
                EnableWebSocket = EnableWebSocket,
                WebSocketPath = WebSocketPath,
                QuicVersion = QuicVersion,
                QuicEnableTurn = QuicEnableTurn,
                QuicEnableStun = QuicEnableStun,
                QuicEnableDirect = QuicEnableDirect,
                QuicTimeoutMSec = QuicTimeoutMSec,
                QuicServerHost = QuicServerHost,
                QuicServerPort = QuicServerPort,
                QuicKey = QuicKey
            };
        }
        /// <summary>
        /// Only WAN_RELAY counts as relay; every other connect type returns false.
        /// </summary>
        public bool IsRelayType()
        {
            return ConnectionType == SRS_CONNECT_TYPE.WAN_RELAY;
        }

    }
}
