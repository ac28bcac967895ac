/*
 * Draws a rotated, tiled watermark of one to three text lines across the whole window and forwards
 * its window messages to an optional hook. OnSourceInitialized attaches WndProc. WndProc copies
 * each message into a reused WinForms Message, calls WndProcHook, and marks the message handled
 * only when the hook leaves a non-zero Result. Each render first calls Init, which computes
 * colours, fonts, pen, formatted lines and tile geometry from WatermarkInfo once and then sets
 * _inited. OnRender then repeats the text block over a lattice in coordinates rotated by
 * _rotateAngle.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using static solmetix.Cloud.ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken;
using solmetix.PageControls;

namespace solmetix.Controls
{
    /// <summary>
    /// WatermarkWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class WatermarkWindow : Window
    {
        /// <summary>
        /// A single Message is reused for every call, with Msg, WParam and LParam refreshed and Result cleared.
        /// </summary>
        private System.Windows.Forms.Message _msg;

        private WatermarkInfo _info;
        private Color _textColor = Colors.Black;
        private Color _backgroundColor = Colors.Black;
        private bool _inited;

        private FormattedText _textMajor;
        private FormattedText _textSrsName;
        private FormattedText _textSrcName;
        /// <summary>
        /// Size of one text block before rotation: _oriWidth is the widest line and _oriHeight the
        /// sum of line heights; Init later scales both by density.
        /// </summary>
        private double _oriWidth = 0;
        private double _oriHeight = 0;

        /// <summary>
        /// Defaults for FontSize values other than "large" or "small", including null.
        /// </summary>
        private double _limitWidth = 520;
        private byte _fontSizeMajor = 36;
        private byte _fontSizeMinor = 24;

        /// <summary>
        /// In degrees; with WPF's downward y axis a negative angle tilts the text
        /// counter-clockwise.
        /// </summary>
        private double _rotateAngle = -30;
        /// <summary>
        /// _rotateWidth and _rotateHeight are the loop steps in rotated space, _shiftX2Y and
        /// _shiftY2X the extra offsets per column and per row, and _startX, _startY the first tile
        /// position.
        /// </summary>
        private double _rotateWidth = 0;
        private double _rotateHeight = 0;
        private double _shiftX2Y = 0;
        private double _shiftY2X = 0;
        private double _startX = 0;
        private double _startY = 0;

        private Pen _pen;

        /// <summary>
        /// WndProc reads this on every message, so it can be set or cleared at any time;
        /// WatermarkControl assigns it before Show.
        /// </summary>
        public WndProcMsgDelegate WndProcHook = null;

        public WatermarkWindow(WatermarkInfo info)
        {
            InitializeComponent();

            this._info = info;
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // The HwndSource exists only once the source is initialised, so this override is the
            // earliest point at which the hook can be attached.
            HwndSource source = PresentationSource.FromVisual(this) as HwndSource;
            source.AddHook(this.WndProc);
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (WndProcHook != null)
            {
                _msg.Msg = msg;
                _msg.WParam = wParam;
                _msg.LParam = lParam;
                _msg.Result = IntPtr.Zero;

                WndProcHook(ref _msg);
                // A hook that handles a message but leaves Result zero makes it count as
                // unhandled, so WPF processes it as well.
                handled = _msg.Result != IntPtr.Zero;
                return _msg.Result;
            }

            return IntPtr.Zero;
        }

        protected void Init()
        {
            // With no info, _inited stays false; OnRender draws nothing, and Init is retried on
            // every render.
            if (_info == null)
                return;

            // With no Text but a server name or user, the first line becomes the ideographic space
            // U+3000, so the block still has a first line with a height.
            if (_info.Text == null)
            {
                if (_info.SrcUser == null && _info.SrsName == null)
                    return;

                _info.Text = "\u3000";
            }

            // Everything below runs at most once; later changes to _info are not picked up.
            if (_inited)
                return;

            TextOptions.SetTextFormattingMode(this, TextFormattingMode.Display);

            byte tA = 0xa6; // 65%
            byte tR = 0xff;
            byte tG = 0xff;
            byte tB = 0xff;
            // FontColor is read only when it has exactly 9 characters, parsed as #RRGGBBAA with
            // alpha last; the first character is skipped whatever it is. For example, "#FF000080"
            // gives R 255, G 0, B 0, A 128. A non-hex pair makes Convert.ToByte throw; any other
            // length keeps white at alpha 0xa6.
            if (_info.FontColor != null && _info.FontColor.Length == 9)
            {
                tR = Convert.ToByte(_info.FontColor.Substring(1, 2), 16);
                tG = Convert.ToByte(_info.FontColor.Substring(3, 2), 16);
                tB = Convert.ToByte(_info.FontColor.Substring(5, 2), 16);
                tA = Convert.ToByte(_info.FontColor.Substring(7, 2), 16);
            }
            _textColor = Color.FromArgb(tA, tR, tG, tB);

            byte bA = 179;   // 70%
            byte bR = 0x0;
            byte bG = 0x0;
            byte bB = 0x0;
            // FontBorderColor is parsed the same way and defaults to black at alpha 179;
            // _backgroundColor feeds only the outline pen.
            if (_info.FontBorderColor != null && _info.FontBorderColor.Length == 9)
            {
                bR = Convert.ToByte(_info.FontBorderColor.Substring(1, 2), 16);
                bG = Convert.ToByte(_info.FontBorderColor.Substring(3, 2), 16);
                bB = Convert.ToByte(_info.FontBorderColor.Substring(5, 2), 16);
                bA = Convert.ToByte(_info.FontBorderColor.Substring(7, 2), 16);
            }
            _backgroundColor = Color.FromArgb(bA, bR, bG, bB);

            // Pen thickness follows the font size: 1.5 for "large", 0.5 for "small", and 1.0
            // otherwise.
            if (_info.FontSize != null)
            {
                if (_info.FontSize == "large")
                {
                    _limitWidth = 960;
                    _fontSizeMajor = 64;
                    _fontSizeMinor = 48;

                    _pen = new Pen(new SolidColorBrush(_backgroundColor), 1.5d);
                }
                else if (_info.FontSize == "small")
                {
                    _limitWidth = 256;
                    _fontSizeMajor = 16;
                    _fontSizeMinor = 12;

                    _pen = new Pen(new SolidColorBrush(_backgroundColor), 0.5d);
                }
                else
                {
                    _pen = new Pen(new SolidColorBrush(_backgroundColor), 1.0d);
                }
            }
            else
            {
                _pen = new Pen(new SolidColorBrush(_backgroundColor), 1.0d);
            }

            // The major line first wraps at _limitWidth and is centred; its width starts the
            // running maximum kept in _oriWidth.
            _textMajor = new FormattedText(_info.Text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
               new Typeface("Segoe UI Semibold"), _fontSizeMajor, new SolidColorBrush(_textColor));
            _textMajor.MaxTextWidth = _limitWidth;
            _textMajor.TextAlignment = TextAlignment.Center;
            if (this._oriWidth < _textMajor.Width)
                this._oriWidth = _textMajor.Width;

            if (_info.SrsName != null && _info.SrsName.Length > 0)
            {
                string text = _info.SrsName ?? "";
                // When a public IP is given, it is appended to the name in parentheses.
                if (_info.SrsPublicIP != null && _info.SrsPublicIP.Length > 0)
                    text = _info.SrsName + "(" + _info.SrsPublicIP + ")";

                _textSrsName = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                   new Typeface("Segoe UI Semibold"), _fontSizeMinor, new SolidColorBrush(_textColor));
                _textSrsName.MaxTextWidth = _limitWidth;
                _textSrsName.TextAlignment = TextAlignment.Left;
                if (this._oriWidth < _textSrsName.Width)
                    this._oriWidth = _textSrsName.Width;
            }
            if (_info.SrcUser != null && _info.SrcUser.Length > 0)
            {
                string text = _info.SrcUser ?? "";
                if (_info.SrcPublicIP != null && _info.SrcPublicIP.Length > 0)
                    text = _info.SrcUser + "(" + _info.SrcPublicIP + ")";

                _textSrcName = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                  new Typeface("Segoe UI Semibold"), _fontSizeMinor, new SolidColorBrush(_textColor));
                _textSrcName.MaxTextWidth = _limitWidth;
                _textSrcName.TextAlignment = TextAlignment.Left;
                if (this._oriWidth < _textSrcName.Width)
                    this._oriWidth = _textSrcName.Width;
            }

            // Once the widest line is known, every line wraps at that width. Heights are read
            // after this change, so any rewrapping is counted in _oriHeight.
            _textMajor.MaxTextWidth = this._oriWidth;
            this._oriHeight += _textMajor.Height;
            if (_textSrsName != null)
            {
                _textSrsName.MaxTextWidth = this._oriWidth;
                this._oriHeight += _textSrsName.Height;
            }
            if (_textSrcName != null)
            {
                _textSrcName.MaxTextWidth = this._oriWidth;
                this._oriHeight += _textSrcName.Height;
            }

            // At the -30 degree angle, tanA is 1/tan 30°, about 1.732, and sinA is 1/sin 30°,
            // exactly 2.
            double tanA = 1.0d / Math.Tan(Math.Abs(_rotateAngle) * Math.PI / 180.0d);
            double sinA = 1.0d / Math.Sin(Math.Abs(_rotateAngle) * Math.PI / 180.0d);
            double density = 0.0d;
            // "high" shrinks the block by 25%, packing tiles closer; "low" enlarges it by 33%;
            // null and other values leave it unchanged.
            if (_info.LayoutDensity != null)
            {
                if (_info.LayoutDensity == "high")
                    density = -0.25d;
                else if (_info.LayoutDensity == "low")
                    density = 0.33f;
            }
            this._oriWidth = (1 + density) * this._oriWidth;
            this._oriHeight = (1 + density) * this._oriHeight;
            // Worked example for a 300×100 block at density 0: the X-to-Y shift is
            // 300/2·1.732+100/2 = 309.8, and the Y-to-X shift is 100/2·1.732+300/2 = 236.6.
            // _startX is -75 and _startY 129.9. _rotateWidth is 300-75+43.3 = 268.3, and
            // _rotateHeight is (236.6+150)/2·1.732-129.9 = 204.9. _shiftX2Y is 154.9 and _shiftY2X
            // is -118.3.
            double rotateShiftX2Y = _oriWidth / sinA * tanA + _oriHeight / sinA;
            double rotateShiftY2X = _oriHeight / sinA * tanA + _oriWidth / sinA;
            _startX = 0 - _oriWidth / sinA / sinA;
            _startY = _oriWidth / sinA / sinA * tanA;
            _rotateWidth = this._oriWidth - (_oriWidth / sinA / sinA) + (_oriHeight / sinA / sinA * tanA);
            _rotateHeight = (rotateShiftY2X + _oriWidth / sinA) / sinA * tanA - _startY;
            _shiftX2Y = rotateShiftX2Y / sinA;
            _shiftY2X = 0 - rotateShiftY2X / sinA;

            // Set last, so a render only draws after every geometry field has been computed.
            this._inited = true;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);

            this.Init();

            if (!this._inited)
                return;

            // All drawing happens in the rotated coordinate space; the loop bounds compare the
            // unshifted x and y with the window's actual size.
            drawingContext.PushTransform(new RotateTransform(_rotateAngle));
            {
                int indY = 0;
                // Both steps work out to 0.75W+0.433H and 0.75H+0.433W at 30°, so they stay
                // positive for any block with a size and the loops end.
                for (double y = _startY; y < this.ActualHeight; y += _rotateHeight)
                {
                    int indX = 0;
                    for (double x = _startX; x < this.ActualWidth; x += _rotateWidth)
                    {
                        // Each row moves tiles left by _shiftY2X and each column moves them down
                        // by _shiftX2Y, turning the grid into a slanted lattice.
                        double realX = x + _shiftY2X * indY;
                        double realY = y + _shiftX2Y * indX;

                        drawingContext.DrawText(_textMajor, new Point(realX, realY));
                        // Every line is drawn twice at the same origin: filled text first, then
                        // its outline geometry stroked with _pen.
                        drawingContext.DrawGeometry(null, _pen, _textMajor.BuildGeometry(new Point(realX, realY)));

                        // Lines stack downward by their own heights, so the block is as tall as
                        // _oriHeight before density scaling.
                        realY += _textMajor.Height;
                        if (_textSrsName != null)
                        {
                            drawingContext.DrawText(_textSrsName, new Point(realX, realY));
                            drawingContext.DrawGeometry(null, _pen, _textSrsName.BuildGeometry(new Point(realX, realY)));

                            realY += _textSrsName.Height;
                        }
                        if (_textSrcName != null)
                        {
                            drawingContext.DrawText(_textSrcName, new Point(realX, realY));
                            drawingContext.DrawGeometry(null, _pen, _textSrcName.BuildGeometry(new Point(realX, realY)));

                            realY += _textSrcName.Height;
                        }

                        indX++;
                    }
                    indY++;
                }
            }
        }
    }
}
