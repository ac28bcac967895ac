/*
 * Listener for remote-session performance data: server info, display list and resolutions, mode
 * and profile switches, connection type, benchmark figures and video decoding attributes.
 */
using System.Collections.Generic;
using AlbeNix;

namespace solmetix.Sessions.Info
{
    public interface IPerformanceStatusListener
    {
        void OnUpdateSrsInfo(string captor, string hwAcceleration);
        void OnUpdateDisplayIdList(List<uint> dispIdList);
        void OnUpdateResolution(uint uiIdx, System.Drawing.Size resolution);
        void OnSwitchTMMMode(uint tmmMode);
        void OnUpdatePerformanceProfile(uint profile);
        void OnUpdateConnectionType(uint type /*SRS_CONNECT_TYPE*/);
        void OnBenchmark(int audioBps, int ping);
        /// <summary>
        /// Takes a uiIdx, as OnUpdateResolution does.
        /// </summary>
        void OnBenchmark2(uint uiIdx, int fps, int videoBps);

        // add Iris callback function for video attribute (decoder, wnd, timestamp)
        void OnUpdateVideoAttributes(VIDEO_RENDERER_TYPE renderingOpt, VIDEO_CODEC_TYPE codec, VIDEO_DECODER_TYPE decoderType, int colorFormat);
    }
}
