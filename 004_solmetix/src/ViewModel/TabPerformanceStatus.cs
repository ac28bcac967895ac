/*
 * Keeps a bindable list of name/value rows showing session performance figures, filled in by
 * listener callbacks that each format one figure and pass it to SetItemValue. The rows follow a
 * fixed layout: FPS rows, then video rate rows, then ten single rows from audio rate to color
 * space, then resolution rows. SetItemValue finds a row by arithmetic on that layout rather than
 * by name. In mode 1, once a display id list is known, the FPS, video and resolution groups hold
 * one row per monitor; otherwise each group holds one row. OnSwitchTMMMode strips and rebuilds
 * those groups, and one lock guards the rows, the mode and the monitor list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows;
using System.Windows.Data;
using solmetix.Properties;
using solmetix.Sessions.Info;

namespace solmetix.ViewModel
{
    public class TabPerformanceStatus : TabBase, IStandAloneWndModel, IPerformanceStatusListener
    {
        /// <summary>
        /// Builds twelve rows in _performanceAttributes order, each starting at "--", with no
        /// resolution row. Resolution updates are therefore dropped until a mode switch appends
        /// that row.
        /// </summary>
        public TabPerformanceStatus()
        {
            ModelName = "TabPerformanceStatus";
            Items = new ObservableCollection<PerformanceProperty>();

            foreach (var tr in _performanceAttributes)
            {
                // Compares array references, so only the resolution entry of the table is skipped.
                if (tr != _performanceAttributes[(int)ItemIndex.Resolution])
                {
                    Items.Add(new PerformanceProperty { Name = tr[0], Value = "--", AutomationIdName = tr[1], AutomationIdValue = tr[1] + "Value" });
                }
            }
        }

        /// <summary>
        /// Refresh captor and HardwareAccelSrs
        /// </summary>
        public void OnUpdateSrsInfo(string captor, string hwAcceleration)
        {
            // Null or empty strings show as "--".
            SetItemValue(ItemIndex.Captor, 0, string.IsNullOrEmpty(captor) ? "--" : captor);
            SetItemValue(ItemIndex.HardwareAccelerationSrs, 0, string.IsNullOrEmpty(hwAcceleration) ? "--" : hwAcceleration);
        }

        public void OnUpdateDisplayIdList(List<uint> dispIdList)
        {
            // Copies the ids into a new list, so later changes the caller makes to its own list do
            // not alter the stored one.
            var monitorList = new List<uint>();
            foreach (var id in dispIdList)
            {
                monitorList.Add(id);
            }
            lock (_lockObj)
            {
                // Mode 1 with no list yet means the groups were built with single rows. Resetting
                // _tmmMode to -1 gets past the equality check in OnSwitchTMMMode, so the groups
                // are rebuilt per monitor. The nested lock there works because C# locks are
                // re-entrant on one thread. A list that arrives when one is already stored
                // triggers no rebuild.
                var rebuild = _tmmMode == 1 && null == _monitorList;
                _monitorList = monitorList;
                if (rebuild)
                {
                    var mode = _tmmMode;
                    _tmmMode = -1;
                    OnSwitchTMMMode((uint)mode);
                }
            }
        }

        public void OnUpdateResolution(uint uiIdx, System.Drawing.Size resolution)
        {
            // A 1920 by 1080 size gives "1920 * 1080".
            var res = $"{resolution.Width} * {resolution.Height}";

            if (null != _monitorList)
            {
                // An index past the known monitors falls back to the first monitor's row;
                // SetItemValue clamps again against the group size it expects.
                if (uiIdx >= (uint)_monitorList.Count)
                {
                    uiIdx = 0;
                }
            }
            SetItemValue(ItemIndex.Resolution, (int)uiIdx, res);
        }

        public void OnSwitchTMMMode(uint tmmMode)
        {
            // This check runs outside the lock and compares an int with a uint, so the starting
            // value -1 never equals any mode and the first call always rebuilds.
            if (_tmmMode == tmmMode)
            {
                return;
            }

            lock (_lockObj)
            {
                _tmmMode = (int)tmmMode;

                // Removes FPS and video rows from the front and resolution rows from the back
                // until neither end matches, leaving the ten fixed rows. Rows match when their
                // name contains the table name, so per-monitor names with a suffix still match.
                do
                {
                    if (Items[0].Name.Contains(_performanceAttributes[(int)ItemIndex.Fps][0]) || Items[0].Name.Contains(_performanceAttributes[(int)ItemIndex.VideoBps][0]))
                    {
                        Items.RemoveAt(0);
                        continue;
                    }
                    else if (Items[Items.Count - 1].Name.Contains(_performanceAttributes[(int)ItemIndex.Resolution][0]))
                    {
                        Items.RemoveAt(Items.Count - 1);
                        continue;
                    }

                    break;
                } while (Items.Count > 0);

                // Re-adds the groups for the new mode while the lock is still held.
                AppendTMMItems();
            }
        }

        /// <summary>
        /// Codes 0 to 2 use localized text, codes 3 and 4 share one text, and any other code gives
        /// "--".
        /// </summary>
        public void OnUpdatePerformanceProfile(uint profile)
        {
            var prof = "--";
            switch (profile)
            {
                case 0:
                    prof = Resources.IDS_OPTIMIZATION_QUALITY_ORIGINAL;
                    break;
                case 1:
                    prof = Resources.IDS_OPTIMIZATION_QUALITY_BEST_QUALITY;
                    break;
                case 2:
                    prof = Resources.IDS_OPTIMIZATION_QUALITY_BEST_SPEED;
                    break;
                case 3:
                case 4:
                    prof = @"Best Quality(with YUV444 support)"; // not localized
                    break;
            }
            SetItemValue(ItemIndex.Profile, 0, prof);
        }

        public void OnUpdateConnectionType(uint type)
        {
            // Codes 0 to 3 are named; any other code gives "--".
            var strType = "--";
            switch (type)
            {
                case 0:
                    strType = @"Local"; // not localized
                    break;
                case 1:
                    strType = @"Relay"; // not localized
                    break;
                case 2:
                    strType = @"QUIC"; // not localized
                    break;
                case 3:
                    strType = @"WSS Relay"; // not localized
                    break;
            }
            SetItemValue(ItemIndex.ConnectionType, 0, strType);
        }

        public void OnBenchmark(int audioBps, int ping)
        {
            // Divides by 1024 twice and multiplies by 8, so 131072 gives "1.00 Mbps".
            SetItemValue(ItemIndex.AudioBps, 0, $"{audioBps / 1024.0 / 1024.0 * 8:0.00} Mbps"); // not localized
            SetItemValue(ItemIndex.Ping, 0, $"{ping} ms"); // not localized
            // PerformanceProperty raises no change notification, so the default view over Items is
            // refreshed to make bound controls re-read the row values.
            CollectionViewSource.GetDefaultView(Items).Refresh();
        }

        /// <summary>
        /// Sets the FPS and video rate rows of one monitor; the video rate uses the same conversion
        /// as the audio rate in OnBenchmark.
        /// </summary>
        public void OnBenchmark2(uint uiIdx, int fps, int videoBps)
        {
            if (null != _monitorList)
            {
                if (uiIdx >= (uint)_monitorList.Count)
                {
                    uiIdx = 0;
                }
            }

            SetItemValue(ItemIndex.Fps, (int)uiIdx, $"{fps}");
            SetItemValue(ItemIndex.VideoBps, (int)uiIdx, $"{videoBps / 1024.0 / 1024.0 * 8:0.00} Mbps"); // not localized
        }
        /// <summary>
        /// -1 means no mode has been set yet; 1 selects per-monitor groups.
        /// </summary>
        private int _tmmMode = -1;

        /// <summary>
        /// Fills four rows from one call. An RDP codec forces the rendering text to "RDP" and the
        /// color space to "--", whatever renderer and color format are passed.
        /// </summary>
        public void OnUpdateVideoAttributes(AlbeNix.VIDEO_RENDERER_TYPE renderingOpt, AlbeNix.VIDEO_CODEC_TYPE codec, AlbeNix.VIDEO_DECODER_TYPE decoderType, int colorFormat)
        {
            var val = "--";

            if (AlbeNix.VIDEO_CODEC_TYPE.RDP == codec)
            {
                val = "RDP"; // not localized
            }
            else
            {
                val = RenderingOpt2String(renderingOpt);
            }
            SetItemValue(ItemIndex.RenderingOption, 0, val);

            switch (codec)
            {
                case AlbeNix.VIDEO_CODEC_TYPE.H264:
                    val = "H264"; // not localized
                    break;
                case AlbeNix.VIDEO_CODEC_TYPE.H265:
                    val = "H265"; // not localized
                    break;
                case AlbeNix.VIDEO_CODEC_TYPE.RDP:
                    val = "RDP"; // not localized
                    break;
                default:
                    val = "--";
                    break;
            }
            SetItemValue(ItemIndex.DataFormat, 0, val);

            val = DecoderType2String(decoderType);
            SetItemValue(ItemIndex.HardwareAccelerationSrc, 0, val);

            if (AlbeNix.VIDEO_CODEC_TYPE.RDP == codec)
            {
                val = "--";
            }
            else
            {
                switch (colorFormat)
                {
                    case 0:
                        val = "YUV 420"; // not localized
                        break;
                    case 1:
                        val = "YUV 444"; // not localized
                        break;
                    default:
                        val = "--";
                        break;
                }
            }

            SetItemValue(ItemIndex.ColorSpace, 0, val);
        }

        /// <summary>
        /// FFMPEG and RDP share the text "Software-2", and unlisted types give "--".
        /// </summary>
        public static string DecoderType2String(AlbeNix.VIDEO_DECODER_TYPE decoderType)
        {
            var val = string.Empty;
            switch (decoderType)
            {
                case AlbeNix.VIDEO_DECODER_TYPE.NVIDIA:
                    val = "NVIDIA"; // not localized
                    break;
                case AlbeNix.VIDEO_DECODER_TYPE.AMD:
                    val = "AMD"; // not localized
                    break;
                case AlbeNix.VIDEO_DECODER_TYPE.INTEL:
                    val = "INTEL"; // not localized
                    break;
                case AlbeNix.VIDEO_DECODER_TYPE.FFMPEG:
                case AlbeNix.VIDEO_DECODER_TYPE.RDP:
                    val = @"Software-2"; // not localized
                    break;
                default:
                    val = "--";
                    break;
            }
            return val;
        }

        /// <summary>
        /// GDI shares the "Software-2" text used for the software decoders; unlisted renderers give
        /// "--".
        /// </summary>
        public static string RenderingOpt2String(AlbeNix.VIDEO_RENDERER_TYPE renderingOpt)
        {
            var val = string.Empty;
            switch (renderingOpt)
            {
                case AlbeNix.VIDEO_RENDERER_TYPE.D3D11:
                    val = @"Optimized"; // not localized
                    break;
                case AlbeNix.VIDEO_RENDERER_TYPE.GDI:
                    val = @"Software-2"; // not localized
                    break;
                default:
                    val = "--";
                    break;
            }

            return val;
        }

        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        /// <summary>
        /// Row list bound to the view. Its order is the layout that SetItemValue indexes into, so
        /// rows must only be added or removed in that pattern.
        /// </summary>
        public ObservableCollection<PerformanceProperty> Items { get; set; }

        public override string ModuleName
        {
            get
            {
                return "TabPerformanceStatus";
            }
        }

        /// <summary>
        /// In mode 1 it adds one FPS, video and resolution row per monitor. In any other mode it
        /// adds a single row of each. If mode 1 is set before any display id list arrives, a single
        /// row of each is added.
        /// </summary>
        private void AppendTMMItems()
        {
            lock (_lockObj)
            {
                // Inserting FPS at last and video at last*2+1 keeps both groups contiguous. With
                // two monitors, the first pass puts F1 and V1 at rows 0 and 1. The second pass
                // puts F2 at row 1 and V2 at row 3, giving F1,F2,V1,V2 ahead of the fixed rows,
                // with R1 and R2 appended at the end.
                if (_tmmMode == 1 && null != _monitorList)
                {
                    var no = 1;
                    int last = 0;
                    foreach (var tmm in _monitorList)
                    {
                        // Monitor numbers start at 1; the same number is added to each automation
                        // id, and SetItemValue appends offset+1 to the value id to match.
                        var name = string.Format("({0}-{1})", Resources.IDS_SESSION_CAPTION_TMM_MNTR, no);
                        var tempName = string.Format("{0} {1}", _performanceAttributes[(int)ItemIndex.Fps][0], name);
                        Items.Insert(last, new PerformanceProperty { Name = tempName, Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.Fps][1] + no });

                        tempName = string.Format("{0} {1}", _performanceAttributes[(int)ItemIndex.VideoBps][0], name);
                        Items.Insert((last * 2) + 1, new PerformanceProperty { Name = tempName, Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.VideoBps][1] + no });

                        tempName = string.Format("{0} {1}", _performanceAttributes[(int)ItemIndex.Resolution][0], name);
                        Items.Add(new PerformanceProperty { Name = tempName, Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.Resolution][1] + no });

                        last = no++;
                    }
                }
                else
                {
                    // FPS and video go to the front and resolution to the end, matching the layout
                    // with a group size of one.
                    Items.Insert(0, new PerformanceProperty { Name = _performanceAttributes[(int)ItemIndex.Fps][0], Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.Fps][1] });
                    Items.Insert(1, new PerformanceProperty { Name = _performanceAttributes[(int)ItemIndex.VideoBps][0], Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.VideoBps][1] });
                    Items.Add(new PerformanceProperty { Name = _performanceAttributes[(int)ItemIndex.Resolution][0], Value = "", AutomationIdName = _performanceAttributes[(int)ItemIndex.Resolution][1] });
                }
            }
        }

        /// <summary>
        /// Finds a row by position. With tmms rows per group, FPS is at offset, video at
        /// tmms+offset, fixed rows at tmms*2+(idx-2), and resolution at tmms*2+10+offset. With two
        /// monitors, Profile lands at 4+8=12 and the second resolution row at 4+10+1=15.
        /// </summary>
        private void SetItemValue(ItemIndex idx, int offset, string value)
        {
            // Count and any larger value have no row and are ignored.
            if (idx >= ItemIndex.Count)
            {
                return;
            }

            lock (_lockObj)
            {
                // The group size is the monitor count only in mode 1 with a known list. An offset
                // outside the group is sent to the first row of the group.
                var tmms = (1 == _tmmMode && _monitorList != null) ? _monitorList.Count : 1;
                if (offset < 0 || offset >= tmms)
                {
                    offset = 0;
                }

                var idxItem = 0;
                // Per-monitor rows get the 1-based monitor number appended to this id; fixed rows
                // keep the plain "Value" suffix set by the constructor.
                var automationIdValue = _performanceAttributes[(int)idx][1] + "Value";

                switch (idx)
                {
                    case ItemIndex.Fps:
                        idxItem = offset;
                        automationIdValue += (offset + 1).ToString();
                        break;
                    case ItemIndex.VideoBps:
                        idxItem = tmms + +offset;
                        automationIdValue += (offset + 1).ToString();
                        break;
                    case ItemIndex.Resolution:
                        idxItem = (tmms * 2) + 10 + offset;
                        automationIdValue += (offset + 1).ToString();
                        break;
                    default:
                        idxItem = (tmms * 2) + ((int)idx - 2);
                        break;
                }

                // Updates that land past the current row count are dropped. This happens for
                // resolution before any mode switch.
                if (idxItem < Items.Count)
                {
                    Items[idxItem].Value = value;
                    Items[idxItem].AutomationIdValue = automationIdValue;
                }
            }
        }

        /// <summary>
        /// The order must match the entries of _performanceAttributes and the fixed-row order in
        /// Items, since members are cast to table indices and used in row arithmetic. Count is the
        /// bound checked in SetItemValue.
        /// </summary>
        private enum ItemIndex
        {
            Fps,
            VideoBps,
            AudioBps,
            Ping,
            ConnectionType,
            RenderingOption,
            Captor,
            HardwareAccelerationSrc,
            HardwareAccelerationSrs,
            DataFormat,
            Profile,
            ColorSpace,
            Resolution,
            Count
        }

        /// <summary>
        /// Plain row holder with no change notification; bound views see new values only after a
        /// refresh.
        /// </summary>
        public class PerformanceProperty
        {
            public string Name { get; set; }
            public string Value { get; set; }
            public string AutomationIdName { get; set; }
            public string AutomationIdValue { get; set; }
        }

        private string[][] _s = new string[][]
        {
            new string[] { "", "" },
        };

        /// <summary>
        /// Each entry holds a display name and an automation id base, indexed by ItemIndex.
        /// OnSwitchTMMMode also matches the names by substring when it removes rows.
        /// </summary>
        private string[][] _performanceAttributes = new string[][] {
            new string[]{Resources.IDS_PERFORMANCE_FPS,"CellFps"},
            new string[]{$"{Resources.IDS_PERFORMANCE_VIDEO} {Resources.IDS_PERFORMANCE_BPS}","CellVideoBps" },
            new string[]{$"{Resources.IDS_PERFORMANCE_AUDIO} {Resources.IDS_PERFORMANCE_BPS}","CellAudioBps" },
            new string[]{Resources.IDS_PERFORMANCE_PING,"CellPing" },
            new string[]{Resources.IDS_PERFORMANCE_CONNECTION_TYPE,"CellConnectionType" },
            new string[]{ Resources.IDS_PERFORMANCE_RENDERING_OPT,"CellRenderingOpt"},
            new string[]{ Resources.IDS_PERFORMANCE_CAPTOR,"CellCaptor"},
            new string[] { Resources.IDS_PERFORMANCE_HW_ACC_SRC,"CellHwAccSrc"},
            new string[] { Resources.IDS_PERFORMANCE_HW_ACC_SRS,"CellHwAccSrs"},
            new string[] { Resources.IDS_PERFORMANCE_DATA_FORMAT,"CellDataFormat"},
            new string[]{ Resources.IDS_PERFORMANCE_PROFILE,"CellProfile"},
            new string[]{ Resources.IDS_PERFORMANCE_COLOR_SPACE,"CellColorSpace"},
            new string[]{ Resources.IDS_PERFORMANCE_RESOLUTION,"CellResolution"},
        };

        /// <summary>
        /// Guards Items, _tmmMode and _monitorList across the callbacks.
        /// </summary>
        private readonly object _lockObj = new object();

        /// <summary>
        /// Stays null until the first display id list arrives; while it is null, every group has
        /// one row.
        /// </summary>
        private List<uint> _monitorList;
    }
}
