/*
 * A TextBlock that trims with a character ellipsis, keeps its maximum width equal to its parent's
 * actual width, and paints every case-insensitive occurrence of a highlight word in its own
 * colours. Text arrives either directly or through NativeText, whose change handler copies it into
 * Text and rebuilds the inlines; changes to the highlight properties also rebuild them. On load it
 * takes the initial text, starts tracking parent size changes and applies any highlight. On unload
 * it stops tracking.
 */
namespace solmetix.Controls;
using solmetix.Log;

using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Threading;

public class AutoEllipsTextBlock : TextBlock
{
    /// <summary>
    /// When true, load and NativeText changes write the text and highlight word to the log.
    /// </summary>
    public static readonly DependencyProperty ShowDebugLogProperty =
        DependencyProperty.Register(
            "ShowDebugLog",
            typeof(bool),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(default(bool)));

    /// <summary>
    /// Source text, mirrored into Text through OnTextChanged; defaults to null.
    /// </summary>
    public static readonly DependencyProperty NativeTextProperty =
        DependencyProperty.Register(
            "NativeText",
            typeof(string),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(null, OnTextChanged));

    public static readonly DependencyProperty HighlightWordProperty =
        DependencyProperty.Register(
            "HighlightWord",
            typeof(string),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(null, OnHighlightChanged));

    /// <summary>
    /// Defaults to transparent, so matched runs show no background unless one is set.
    /// </summary>
    public static readonly DependencyProperty HighlightBackgroundProperty =
        DependencyProperty.Register(
            "HighlightBackground",
            typeof(Brush),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(Brushes.Transparent, OnHighlightChanged));

    public static readonly DependencyProperty HighlightForegroundProperty =
        DependencyProperty.Register(
            "HighlightForeground",
            typeof(Brush),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(Brushes.Black, OnHighlightChanged));

    /// <summary>
    /// Defaults to true; when false, BindMaxWidth leaves MaxWidth alone.
    /// </summary>
    public static readonly DependencyProperty FillParentWidthProperty =
        DependencyProperty.Register(
            "FillParentWidth",
            typeof(bool),
            typeof(AutoEllipsTextBlock),
            new PropertyMetadata(true));
    private FrameworkElement? _parent;
    /// <summary>
    /// Created in the constructor with a 30 ms interval; its tick stops it before rebuilding the
    /// inlines, so it fires at most once per Start.
    /// </summary>
    private DispatcherTimer? _highlightTimer;
    public bool _isHighlightTimerStart;

    public bool FillParentWidth
    {
        get => (bool)GetValue(FillParentWidthProperty);
        set => SetValue(FillParentWidthProperty, value);
    }

    public bool ShowDebugLog
    {
        get => (bool)GetValue(ShowDebugLogProperty);
        set => SetValue(ShowDebugLogProperty, value);
    }

    public string NativeText
    {
        get => (string)GetValue(NativeTextProperty);
        set => SetValue(NativeTextProperty, value);
    }

    public string HighlightWord
    {
        get => (string)GetValue(HighlightWordProperty);
        set => SetValue(HighlightWordProperty, value);
    }

    public Brush HighlightBackground
    {
        get => (Brush)GetValue(HighlightBackgroundProperty);
        set => SetValue(HighlightBackgroundProperty, value);
    }

    public Brush HighlightForeground
    {
        get => (Brush)GetValue(HighlightForegroundProperty);
        set => SetValue(HighlightForegroundProperty, value);
    }

    /// <summary>
    /// Text captured on the first load, after NativeText has been applied.
    /// </summary>
    public string _originText = "";

    /// <summary>
    /// Limits the initial text capture in OnLoaded to the first load, not later reloads.
    /// </summary>
    private bool _initial = true;

    public AutoEllipsTextBlock()
    {
        // Single line with character trimming, so text beyond MaxWidth ends in an ellipsis.
        TextWrapping = TextWrapping.NoWrap;
        TextTrimming = TextTrimming.CharacterEllipsis;

        Loaded += OnLoaded;
        Unloaded += OnUnloaded;

        _highlightTimer = new DispatcherTimer
        {
            Interval = TimeSpan.FromMilliseconds(30)
        };
        _highlightTimer.Tick += HighlightTimer_Tick;
    }

    private void OnLoaded(object sender, RoutedEventArgs e)
    {
        if (_initial)
        {
            // A non-empty NativeText overrides any Text set in markup; an empty one keeps that
            // Text.
            if (!string.IsNullOrEmpty(NativeText))
            {
                Text = NativeText;
            }

            _originText = Text;
            _initial = false;
        }

        if (ShowDebugLog)
        {
            CLogger.LOG_INFO("************", "OnLoaded: " + Text + " keyword: " + HighlightWord);
        }
        // Only a FrameworkElement parent is tracked; with any other parent, MaxWidth is never
        // bound.
        _parent = this.Parent as FrameworkElement;
        if (_parent != null)
        {
            BindMaxWidth();
            _parent.SizeChanged += Parent_SizeChanged;
        }

        if (!string.IsNullOrEmpty(HighlightWord))
        {
            UpdateInlines();
        }
    }

    private void OnUnloaded(object sender, RoutedEventArgs e)
    {
        if (_parent != null)
        {
            _parent.SizeChanged -= Parent_SizeChanged;
        }
    }

    private void Parent_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        // Queued to the dispatcher rather than setting MaxWidth inside the size notification, and
        // _parent is checked again when the queued call runs.
        this.Dispatcher.BeginInvoke(new Action(() =>
        {
            if (_parent != null)
            {
                BindMaxWidth();
            }
        }));
    }

    private void BindMaxWidth()
    {
        if (!this.FillParentWidth)
        {
            return;
        }

        // Clamped at 0; a parent 120 wide gives MaxWidth 120, and the text trims to fit it.
        MaxWidth = Math.Max(0, _parent!.ActualWidth);
        InvalidateMeasure();
        InvalidateArrange();
        InvalidateVisual();
    }

    private void DebounceTimer_Tick(object sender, EventArgs e)
    {
        if (_parent != null)
        {
            BindMaxWidth();
        }
    }

    private void HighlightTimer_Tick(object sender, EventArgs e)
    {
        _highlightTimer!.Stop();
        _isHighlightTimerStart = false;

        UpdateInlines();
    }

    static void OnTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is AutoEllipsTextBlock textBlock)
        {
            // Both values must be strings, so setting NativeText from null does nothing here;
            // OnLoaded copies that first value on the first load.
            if (e.OldValue is string oldValue)
            {
                if (e.NewValue is string newValue)
                {
                    if (textBlock.ShowDebugLog)
                    {
                        CLogger.LOG_INFO("************",
                            "oldValue: " + oldValue + " newValue: " + newValue);
                    }

                    textBlock.Text = newValue;
                    textBlock.UpdateInlines();
                }
            }
        }
    }

    static void OnHighlightChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is AutoEllipsTextBlock textBlock)
        {
            textBlock.UpdateInlines();
        }
    }

    public void UpdateInlines()
    {
        // With no text or no keyword, the current Inlines are left as they are.
        if (string.IsNullOrEmpty(Text) || string.IsNullOrEmpty(HighlightWord))
        {
            return;
        }

        string text = Text;
        string keyword = HighlightWord;

        int startIndex = 0;
        Inlines.Clear();
        while (startIndex < text.Length)
        {
            // Trace: for text "Order ORDER" and keyword "order", the match at 0 adds a highlighted
            // "Order", then a plain " ", then a highlighted "ORDER". Each matched run keeps the
            // text's own casing, and startIndex reaches 11, so the loop ends without a trailing
            // run.
            int index = text.IndexOf(keyword, startIndex, StringComparison.OrdinalIgnoreCase);
            if (index == -1)
            {
                Inlines.Add(new Run(text.Substring(startIndex)));
                break;
            }

            if (index > startIndex)
            {
                Inlines.Add(new Run(text.Substring(startIndex, index - startIndex)));
            }

            Inlines.Add(new Run(text.Substring(index, keyword.Length))
            {
                Foreground = this.HighlightForeground,
                Background = this.HighlightBackground,
            });
            // Skipping past the whole match leaves overlapping occurrences unmarked: "aaa" with
            // "aa" highlights the first two characters and adds the last "a" plain.
            startIndex = index + keyword.Length;
        }
    }
}
