/*
 * Defines the inbox popup's view model and the per-message item view model that its list binds to.
 * AddMessage turns raw notification fields into an InboxMessageDataViewModel, working out link
 * visibility from the link style and text, and hands only the collection change to
 * AsyncHelper.RunInUIThread. The item view model takes its fonts from application resources and
 * switches the title weight and unread marker on IsRead. ResetMessages empties the list the same
 * way, and ApplySettingTo copies the popup's size and layout settings onto a Border.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.Notifications;
using solmetix.Iris;
using System.Windows.Threading;
using System.Windows.Controls.Primitives;

namespace solmetix.ViewModel
{
  public class InboxMessageDataViewModel : ObservableObject
  {
    public InboxMessageDataViewModel()
    {
    }

    public RelayCommand<string> CommandAction
    {
      get;
      set;
    }

    public string? Title
    {
      get;
      set;
    }

    public string? Message
    {
      get;
      set;
    }

    public DateTime SinceTime
    {
      get; set;
    }

    /// <summary>
    /// Year-month-day only, with no time part, so messages from the same day show the same text.
    /// </summary>
    public string DisplayTime
    {
      get
      {
        return SinceTime.ToString("yyyy-MM-dd");
      }
    }

    public string? ImageUrl
    {
      get; 
      set;
    }

    public bool IsRead { get; set; }

    /// <summary>
    /// Hidden rather than Collapsed, so the unread marker keeps its layout space when read and the
    /// row does not shift. IsRead raises no change notification itself.
    /// </summary>
    public Visibility UnReadVisibility
    {
      get
      {
        if (IsRead == false)
        {
          return Visibility.Visible;
        }
        return Visibility.Hidden;
      }
    }

    #region link link link

    public string? URL
    {
      get;
      set;
    }

    public string? LinkText
    {
      get;
      set;
    }

    /// <summary>
    /// Collapsed for both null and empty text, so a title-only message takes no space for its body.
    /// </summary>
    public Visibility MessageVisibility
    {
      get
      {
        if (string.IsNullOrEmpty(Message) == false)
          return Visibility.Visible;

        return Visibility.Collapsed;
      }
    }

    public Visibility ButtonVisibility
    {
      get;
      set;
    }
    public Visibility TextStyleVisibility
    {
      get;
      set;
    }

    /// <summary>
    /// Built from URL on every read; with URL null the result is just the prefix and the two
    /// backticks.
    /// </summary>
    public string LinkCommand
    {
      get
      {
        return $"OpenUrl``{URL}";
      }
    }

    #endregion

    #region Font

    /// <summary>
    /// FindResource throws if the key is missing, and the cast throws if the resource is of another
    /// type, so each key here must exist in application resources.
    /// </summary>
    public double TitleFontSize
    {
      get
      {
        return (double)Application.Current.FindResource("Text.Heading.06.FontSize");
      }
    }

    public FontFamily TitleFontFamily
    {
      get
      {
        return (FontFamily)Application.Current.FindResource("Text.Heading.06.FontFamily");
      }
    }

    /// <summary>
    /// Read messages use the body weight and unread ones the heading weight, so unread titles stand
    /// out.
    /// </summary>
    public FontWeight TitleFontWeight
    {
      get
      {
        if (IsRead == true)
          return (FontWeight)Application.Current.FindResource("Text.Body.01.FontWeight");
        else
          return (FontWeight)Application.Current.FindResource("Text.Heading.06.FontWeight");
      }
    }

    public double MessageFontSize
    {
      get
      {
        return (double)Application.Current.FindResource("Text.Body.02.FontSize");
      }
    }

    public FontFamily MessageFontFamily
    {
      get
      {
        return (FontFamily)Application.Current.FindResource("Text.Body.02.FontFamily");
      }
    }

    public FontWeight MessageFontWeight
    {
      get
      {
        return (FontWeight)Application.Current.FindResource("Text.Body.02.FontWeight");
      }
    }

    public double DisplayTimeFontSize
    {
      get
      {
        return (double)Application.Current.FindResource("Text.Body.03.FontSize");
      }
    }

    public FontFamily DisplayTimeFontFamily
    {
      get
      {
        return (FontFamily)Application.Current.FindResource("Text.Body.03.FontFamily");
      }
    }

    public FontWeight DisplayTimeFontWeight
    {
      get
      {
        return (FontWeight)Application.Current.FindResource("Text.Body.03.FontWeight");
      }
    }

    #endregion
  }

  /// <summary>
  /// Popup with an 8-pixel corner radius and a 407 by 512 size, set in the constructor and applied
  /// by ApplySettingTo.
  /// </summary>
  public class InboxViewModel : BubbleDialogViewModel
  {
    public InboxViewModel()
    {
      CornerRadiusSetting = new CornerRadius(8);
      PopupWidth = 407;
      PopupHeight = 512;

      // Keeps the popup open when the user clicks inside it.
      CloseUponClick = false;

      Messages = new ObservableCollection<InboxMessageDataViewModel>();
    }

    public bool IsOpened { get; set; }

    public ObservableCollection<InboxMessageDataViewModel> Messages
    {
      get;
      set;
    }

    public void AddMessage(string title, string message, DateTime sinceTime, string linkText, NotificationLinkStyle linkStyle, string linkUrl, string imageUrl, bool isRead)
    {
      // Each item gets the same CommandAction as this dialog. For linkStyle Button with linkText
      // "More", ButtonVisibility is Visible and TextStyleVisibility is Collapsed; with empty
      // linkText both are Collapsed whatever the style.
      InboxMessageDataViewModel msg = new InboxMessageDataViewModel
      {
        CommandAction = CommandAction,
        Title = title,
        Message = message,
        SinceTime = sinceTime,
        ImageUrl = imageUrl,
        LinkText = linkText,
        ButtonVisibility = linkStyle == NotificationLinkStyle.Button && string.IsNullOrEmpty(linkText) == false ? Visibility.Visible : Visibility.Collapsed,
        TextStyleVisibility = linkStyle == NotificationLinkStyle.Text && string.IsNullOrEmpty(linkText) == false ? Visibility.Visible : Visibility.Collapsed,
        URL = linkUrl,
        IsRead = isRead
      };
      // The item is built on the caller's thread; only the change to the bound collection goes
      // through the helper.
      AsyncHelper.RunInUIThread(() =>
      {
        Messages.Add(msg);
      });
    }

    public void ResetMessages()
    {
      AsyncHelper.RunInUIThread(() =>
      {
        Messages.Clear();
      });
    }

    /// <summary>
    /// Uses the stored setting values and not the Border's current ones, so calling it again resets
    /// any later changes to that Border.
    /// </summary>
    public override void ApplySettingTo(Border border)
    {
      border.CornerRadius = CornerRadiusSetting;
      border.Width = PopupWidth;
      border.Height = PopupHeight;

      border.Margin = ContentMargin;
      border.HorizontalAlignment = LayerHorizontalAlignment;
      border.VerticalAlignment = LayerVerticalAlignment;
    }
  }

}
