/*
 * Backs a full-page dialog for editing and choosing invitation templates. It holds a template
 * list, an editor (name, subject, body) that mirrors the selected entry, and two menus: a template
 * picker and an operations menu with Duplicate and Delete. Import takes backend results and
 * rebuilds the list, drops a deleted entry, or adds or updates one. Each rebuild goes through
 * InitTemplateMenu on the UI thread, which fills the picker and applies the most recently updated
 * template. The editor setters record edits as bits in Modified, and those bits drive CanSave,
 * CanSend and whether the operations menu is enabled; SelectedTemplateIndex -1 marks new-template
 * mode.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows.Threading;
using System.Windows.Documents;
using System.Windows.Data;
using solmetix.Log;
using solmetix.Cloud;
using solmetix.Properties;
using solmetix.Utilities;
using common.Utilities;


namespace solmetix.ViewModel
{
    /// <summary>
    /// LayerName, PopupWidth, PopupHeight, MessageBoxClick, SetProperty and OnPropertyChanged are
    /// used here but not declared in this class, so they come from FullPageDialogViewModel.
    /// </summary>
    public class SosInviteViewModel : FullPageDialogViewModel, ILogSource
    {
        #region Const
        /// <summary>
        /// Every picker entry shares this radio group, so checking one entry unchecks the others.
        /// </summary>
        public const string GROUP_TEMPLATES = @"Templates";
        /// <summary>
        /// Marks the "new template" picker entry; DuplicateCurrentTemplate finds that entry by this
        /// ModelName.
        /// </summary>
        public const string MODELNAME_NEW_TEMPLATE = @"NewTemplate";
        /// <summary>
        /// What the dialog hands its handler (MessageBoxClick) to delete the current template at
        /// the backend.
        /// </summary>
        public const string CMD_REMOVE_CURRENT_TEMPLATE = @"SosInviteTemplateRemoveCurrent";

        /// <summary>
        /// The editor setters enforce these limits by truncating, not by rejecting. For example, a
        /// 3005-character body paste keeps its first 3000 characters.
        /// </summary>
        public const int MAX_LEN_TEMPLATE_NAME = 80;
        public const int MAX_LEN_SUBJECT = 255;
        public const int MAX_LEN_BODY = 3000;
        /// <summary>
        /// Tells ApplyTemplate how to read its id: as a position in InvitationTemplates, or as a
        /// template's backend Id.
        /// </summary>
        public enum IdType
        {
            InternalIndex = 0,
            BackendIndex = 1,
        }
        #endregion

        #region IModuleViewMode
        /// <summary>
        /// Tag passed to CLogger by SaveLastTemplateId and GetLastTemplateId.
        /// </summary>
        public string ModuleName
        {
            get
            {
                return @"SosInviteVM";
            }
        }
        #endregion

        #region Constructor
        public SosInviteViewModel()
        {
            LayerName = @"SosInviteDialog";
            PopupWidth = 407;
            PopupHeight = 580;

            // At this point AllowCustomization is false and Body is empty, so the operations root
            // and its Delete entry start disabled until later calls enable them.
            InitTopMenu();
        }
        #endregion
        /// <summary>
        /// The last-used template id can only be saved and read when this is a TabCommonSession.
        /// </summary>
        public TabSos ParentTab { get; set; }

        /// <summary>
        /// Index 0 always holds the default (the first team template, or a built-in one).
        /// Customized templates follow in backend order, and newly created ones are appended.
        /// </summary>
        public List<SosInviteTemplate> InvitationTemplates { get; private set; } = new List<SosInviteTemplate>();
        /// <summary>
        /// ReachMaxItems compares this against the whole list, default included. The value stays at
        /// 5 until Import sets it from account data.
        /// </summary>
        public int MaxCustomizationCount { get; set; } = 5;

        /// <summary>
        /// Gives 0 in new-template mode (index -1) and also for a default that carries Id 0.
        /// </summary>
        public int TemplateId
        {
            get
            {
                if (_selectedTemplateIndex >= 0 && _selectedTemplateIndex < InvitationTemplates.Count)
                {
                    return InvitationTemplates[_selectedTemplateIndex].Id;
                }

                return 0;
            }
        }

        private String _templateName = string.Empty;
        /// <summary>
        /// Truncates the value, stores it and flags the edit. The flag is then cleared if the value
        /// matches the selected template's stored name again, so typing "AB" and going back to "A"
        /// leaves no TemplateName edit.
        /// </summary>
        public string TemplateName
        {
            get { return _templateName; }
            set
            {
                if (value != _templateName)
                {
                    if (value.Length > MAX_LEN_TEMPLATE_NAME)
                    {
                        value = value.Substring(0, MAX_LEN_TEMPLATE_NAME);
                    }

                    SetProperty(ref _templateName, value);
                    Modified |= ModifiedFlag.TemplateName;

                    // In new-template mode there is no stored template to compare with, so any
                    // change stays flagged.
                    if (_selectedTemplateIndex >= 0 && _selectedTemplateIndex < InvitationTemplates.Count)
                    {
                        var inviteTemplate = InvitationTemplates[_selectedTemplateIndex];
                        if (inviteTemplate.Name.Equals(value))
                        {
                            Modified &= ~ModifiedFlag.TemplateName;
                        }
                    }
                }
            }
        }

        public string TemplateBackgroundTips { get; set; }

        private String _subject = string.Empty;
        /// <summary>
        /// Follows the same rules as TemplateName, but against the stored Subject and the
        /// 255-character limit.
        /// </summary>
        public string Subject
        {
            get { return _subject; }
            set {
                if (value != _subject)
                {
                    if (value.Length > MAX_LEN_SUBJECT)
                    {
                        value = value.Substring(0, MAX_LEN_SUBJECT);
                    }

                    SetProperty(ref _subject, value);
                    Modified |= ModifiedFlag.Subject;

                    if (_selectedTemplateIndex >= 0 && _selectedTemplateIndex < InvitationTemplates.Count)
                    {
                        var inviteTemplate = InvitationTemplates[_selectedTemplateIndex];
                        if (inviteTemplate.Subject.Equals(value))
                        {
                            Modified &= ~ModifiedFlag.Subject;
                        }
                    }
                }
            }
        }

        private String _body = string.Empty;
        /// <summary>
        /// Follows the same rules as TemplateName, but against the stored Body and the
        /// 3000-character limit.
        /// </summary>
        public string Body
        {
            get { return _body; }
            set {
                if (value != _body)
                {
                    if (value.Length > MAX_LEN_BODY)
                    {
                        value = value.Substring(0, MAX_LEN_BODY);
                    }

                    SetProperty(ref _body, value);
                    Modified |= ModifiedFlag.Body;

                    if (_selectedTemplateIndex >= 0 && _selectedTemplateIndex < InvitationTemplates.Count)
                    {
                        var inviteTemplate = InvitationTemplates[_selectedTemplateIndex];
                        if (inviteTemplate.Body.Equals(value))
                        {
                            Modified &= ~ModifiedFlag.Body;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Null in new-template mode, or when the index is past the list.
        /// </summary>
        public SosInviteTemplate CurrentTemplate
        {
            get
            {
                SosInviteTemplate currentTemplate = null;
                if (_selectedTemplateIndex >= 0 && _selectedTemplateIndex < InvitationTemplates.Count)
                {
                    currentTemplate = InvitationTemplates[_selectedTemplateIndex];
                }

                return currentTemplate;
            }
        }

        /// <summary>
        /// Hint shown in an empty body box; SwitchPlaceHolder4Body clears it once Body has text.
        /// </summary>
        private String _placeHolder4Body = Resources.IDS_INVITE_USER_BODY_PLACEHOLDER;
        public string PlaceHolder4Body
        {
            get { return _placeHolder4Body; }
            set
            {
                SetProperty(ref _placeHolder4Body, value);
            }
        }

        /// <summary>
        /// -1 means new-template mode, 0 the default, and higher values a customized template.
        /// </summary>
        private int _selectedTemplateIndex = 0;
        public int SelectedTemplateIndex
        {
            get { return _selectedTemplateIndex; }
            set
            {
                SetProperty(ref _selectedTemplateIndex, value);
                // IsCustomizedTemplate and IsSaveButtonVisible are computed from this index, so
                // the bindings must be told they changed too.
                OnPropertyChanged(@"IsCustomizedTemplate");
                OnPropertyChanged(nameof(IsSaveButtonVisible));
            }
        }

        /// <summary>
        /// Builds both menus. Existing collections are cleared and reused rather than replaced, so
        /// anything already bound to them sees the change through collection notifications.
        /// </summary>
        public void InitTopMenu()
        {
            if (TemplateMenuItems == null)
            {
                TemplateMenuItems = new ObservableCollection<ToolMenuItem>();
            }
            else
            {
                TemplateMenuItems.Clear();
            }

            // Root of the template picker; InitTemplateMenu adds its children.
            var newMItem = new TextBetweenTwoIconsMenuItem(Resources.IDS_INVITE_USER_CUSTOMIZED_TEMPLATE, "sos_invite_more", "sos_invite_down_arrow")
            {
                ModelName = @"TemplateMenu",
                AutomationId = @"TemplateMenu",
                Height = 24,
                ImageWidth = 0,
                ImageHeight = 0,
                ImageMargin = new Thickness(4, 0, 0, 0),

                ImageWidth2 = 16,
                ImageHeight2 = 16,
                ImageMargin2 = new Thickness(4, 4, 4, 4),
                ToolTip = Resources.IDS_INVITE_USER_CUSTOMIZED_TEMPLATE,
                CommandAction = this.CommandAction,
            };
            TemplateMenuItems.Add(newMItem);
            
            if (TemplateOperationMenuItems == null)
            {
                TemplateOperationMenuItems = new ObservableCollection<ToolMenuItem>();
            }
            else
            {
                TemplateOperationMenuItems.Clear();
            }

            // Root of the operations menu. The order of its children matters: Duplicate is
            // Children[0] and Delete is Children[1], which SetMenuMore addresses by position.
            TemplateOperationMenuItems.Add(new IconMenuItem(Resources.IDS_SOS_INVITATION_MORE, "sos_invite_more")
            {
                ModelName = @"TemplateOpMenu",
                AutomationId = @"TemplateOpMenu",
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0, 0, 0, 0),
                IsEnabled = AllowCustomization,
                CommandAction = this.CommandAction,
            });

            var subnewMItem = new DrawIconAndText(Resources.IDS_INVITE_USER_DUPLICATE, "sos_invite_duplicate")
            {
                IsCheckable = false,
                CommandAction = this.CommandAction,
                Action = @"SosInviteTemplateDuplicate",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            TemplateOperationMenuItems[0].Children.Add(subnewMItem);

            subnewMItem = new DrawIconAndText(Resources.IDS_SOS_INVITATION_DELETE, "sos_invite_delete")
            {
                IsCheckable = false,
                CommandAction = this.CommandAction,
                Action = @"SosInviteTemplateDelete",
                IsEnabled = !string.IsNullOrEmpty(Body),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            TemplateOperationMenuItems[0].Children.Add(subnewMItem);
        }

        public System.Collections.ObjectModel.ObservableCollection<ToolMenuItem> TemplateMenuItems { get; set; }
        public System.Collections.ObjectModel.ObservableCollection<ToolMenuItem> TemplateOperationMenuItems { get; set; }
        public string WebUrl { get; set; }

        /// <summary>
        /// Rebuilds the picker from InvitationTemplates, then applies the chosen template. Example:
        /// for [built-in default, A updated in March, B updated in January], the default is left
        /// out, A and B are listed, and A (index 1) is applied because it is the latest.
        /// </summary>
        public void InitTemplateMenu()
        {
            // Runs on the UI thread because it changes bound collections and view-model
            // properties.
            AsyncHelper.RunInUIThread(() =>
            {
                if (TemplateMenuItems == null)
                {
                    InitTopMenu();
                }
                else if (TemplateMenuItems.Count > 0)
                {
                    // Only the children are cleared; the root entry and its title stay.
                    TemplateMenuItems[0].Children.Clear();
                }

                var lastIndex = 0;
                var actionId = String.Empty;
                // Floor for the recency search. Index 0 never takes part in it, so the default is
                // applied only when no customized entry is dated later than this.
                var lastDate = new System.DateTime(2000, 1, 1);
                for (var idx = 0; idx < InvitationTemplates.Count; idx++)
                {
                    var template = InvitationTemplates[idx];
                    actionId = string.Format("{0}{1}{2}", @"SosInviteTemplateCustomize", @"``", template.Id);

                    if (idx == 0)
                    {
                        // A built-in default at index 0 is never listed. Without customization the
                        // loop stops here, so lastIndex stays 0 and the default is applied.
                        if (template.Id == 0)//Built-in default
                        {
                            if (AllowCustomization == false)
                            {
                                break;
                            }
                            continue;
                        }

                        // A team template at index 0 is listed. When customization is off it is
                        // the only entry listed and the one applied.
                        TemplateMenuItems[0].Children.Add(new DrawIconAndText(template.Name)
                        {
                            Parent = TemplateMenuItems[0],
                            ModelName = template.Id.ToString(),
                            IsCheckable = true,
                            RadioGroup = GROUP_TEMPLATES,
                            CommandAction = this.CommandAction,
                            Action = actionId,
                            IsTextVisible = Visibility.Visible,
                        });
                        //if customized template is not allowed, the template(the earliest one) is activated.
                        if (AllowCustomization == false)
                        {
                            lastIndex = idx;
                            break;
                        }
                        continue;
                    }

                    TemplateMenuItems[0].Children.Add(new DrawIconAndText(template.Name)
                    {
                        Parent = TemplateMenuItems[0],
                        ModelName = template.Id.ToString(),
                        IsCheckable = true,
                        RadioGroup = GROUP_TEMPLATES,
                        CommandAction = this.CommandAction,
                        Action = actionId,
                        IsTextVisible = Visibility.Visible,
                    });

                    // Strictly greater, so on equal dates the earlier entry wins.
                    if (template.UpdatedAt > lastDate)
                    {
                        lastDate = template.UpdatedAt;
                        lastIndex = idx;
                    }
                }

                // Selects and shows the chosen entry; ApplyTemplate also checks its picker entry
                // and sets the root title when that entry is listed.
                ApplyTemplate(lastIndex, IdType.InternalIndex);

                // A separator, then the "new template" entry, always appended last; Reset relies
                // on that entry being the final child.
                TemplateMenuItems[0].Children.Add(new SplitMenuItem());
                TemplateMenuItems[0].Children.Add(new DrawIconAndText(Resources.IDS_INVITE_USER_NEW_TEMPLATE)
                {
                    Parent = TemplateMenuItems[0],
                    ModelName = MODELNAME_NEW_TEMPLATE,
                    IsCheckable = true,
                    IsEnabled = AllowCustomization,
                    RadioGroup = GROUP_TEMPLATES,
                    CommandAction = this.CommandAction,
                    Action = @"SosInviteTemplateNew",
                    IsTextVisible = Visibility.Visible,
                });
                // Clears any flags that applying the template left behind.
                Modified = ModifiedFlag.None;

                // These override the menu state ApplyTemplate just set. Without customization the
                // root is disabled. With two entries or fewer (the default plus at most one
                // customized template), the root is enabled but Delete is disabled.
                if (AllowCustomization == false)
                {
                    SetMenuMore(false, true);
                }
                else if(InvitationTemplates.Count <= 2)//Ignore built-in default
                {
                    SetMenuMore(true, false);
                }
            });
        }

        /// <summary>
        /// Besides showing the title, this matters for IsCustomizedTemplate, CanSave and CanSend,
        /// which detect new-template mode by comparing the root title with the new-template string.
        /// </summary>
        public void SetTemplateMenuTitle(String title)
        {
            if (TemplateMenuItems?.Count > 0)
            {
                TemplateMenuItems[0].Title = title;
                TemplateMenuItems[0].ToolTip = title;
            }
        }

        /// <summary>
        /// Uses the selected list index directly as a child position in the picker.
        /// </summary>
        public void SetTitleOfCurrentTemplateMenuItem(String title)
        {
            if (TemplateMenuItems?.Count > 0 && TemplateMenuItems[0].Children.Count > 0 &&
                _selectedTemplateIndex >= 0 && _selectedTemplateIndex < TemplateMenuItems[0].Children.Count)
            {
                TemplateMenuItems[0].Children[_selectedTemplateIndex].Title = title;
                TemplateMenuItems[0].Children[_selectedTemplateIndex].ToolTip = title;
            }
        }

        public void SwitchPlaceHolder4Body()
        {
            PlaceHolder4Body = string.IsNullOrEmpty(Body) ? Resources.IDS_INVITE_USER_BODY_PLACEHOLDER : string.Empty;
        }

        /// <summary>
        /// With InternalIndex the id is clamped into range: 7 with four templates becomes 3, and -2
        /// becomes 0. With BackendIndex it searches by Id and returns -1, changing nothing, when no
        /// template matches. On success it selects the index, enables the operations root if
        /// customization is allowed, and enables Delete for any index above 0.
        /// </summary>
        public int ApplyTemplate(int id, IdType type)
        {
            var retIndex = -1;
            //Apply template, including update entry, if any
            if (type == IdType.InternalIndex)
            {
                if (id < 0)
                {
                    id = 0;
                }
                else if (id >= InvitationTemplates.Count)
                {
                    id = InvitationTemplates.Count - 1;
                }

                retIndex = id;
                ApplyTemplate(InvitationTemplates[id]);
            }
            else
            {
                SosInviteTemplate tmp = null;
                for (var idx = 0; idx < InvitationTemplates.Count; idx++)
                {
                    if (InvitationTemplates[idx].Id == id)
                    {
                        tmp = InvitationTemplates[idx];
                        retIndex = idx;
                        break;
                    }
                }

                if (tmp != null)
                {
                    ApplyTemplate(tmp);
                }
            }

            if (retIndex >= 0)
            {
                SelectedTemplateIndex = retIndex;
                var isDelete = false;
                var isRootEnabled = false;
                if (AllowCustomization)
                {
                    isRootEnabled = true;
                }
                if (SelectedTemplateIndex > 0)
                {
                    isDelete = true;
                }
                SetMenuMore(isRootEnabled, isDelete);
            }

            return retIndex;
        }

        /// <summary>
        /// The field setters still compare against the previously selected template, because the
        /// public overload changes SelectedTemplateIndex only after this returns; that is why
        /// Modified is reset below.
        /// </summary>
        private void ApplyTemplate(SosInviteTemplate template)
        {
            TemplateName = template.Name;
            Subject = template.Subject;
            Body = template.Body;

            //Otherwise, textbox won't be updated, because WaterMarkTextBox sets the flag TriggeredByUser which blocks two-way binding
            OnApplyBody?.Invoke(Body);

            Modified = ModifiedFlag.None;

            if (TemplateMenuItems.Count > 0)
            {
                var actionId = string.Format("{0}{1}{2}", @"SosInviteTemplateCustomize", @"``", template.Id);
                // The action string matches the one InitTemplateMenu gave the entry, so a template
                // that isn't listed (a built-in default) gets no checked entry and no title
                // change.
                var itemEntry = ToolMenuItem.FindWithAction(TemplateMenuItems[0].Children, actionId);
                if (itemEntry != null)
                {
                    itemEntry.IsChecked = true;
                    SetTemplateMenuTitle(template.Name);
                }
            }
        }

        /// <summary>
        /// Switches to new-template mode. It clears the editor, sets the root title that
        /// new-template detection relies on, checks the last picker child, and ends with index -1.
        /// </summary>
        public void Reset()
        {
            TemplateName = string.Empty;
            Subject = string.Empty;
            Body = string.Empty;
            OnApplyBody?.Invoke(Body);
            Modified = ModifiedFlag.None;

            SetTemplateMenuTitle(Resources.IDS_INVITE_USER_NEW_TEMPLATE);
            if (TemplateMenuItems?.Count > 0)
            {
                //The last index is new template
                if (TemplateMenuItems[0].Children.Count > 2)
                {
                    var newTemplateIndex = TemplateMenuItems[0].Children.Count - 1;
                    TemplateMenuItems[0].Children[newTemplateIndex].IsChecked = true;
                }
            }

            // The operations root is disabled, so the Delete flag passed here has no visible
            // effect until the root is enabled again.
            SetMenuMore(false, true);
            SelectedTemplateIndex = -1;
        }

        /// <summary>
        /// A new template: the editor in new-template mode (Reset).
        /// </summary>
        public void AddNewTemplate()
        {
            Reset();
        }

        /// <summary>
        /// Deletes the current template: the handler of the dialog deletes it at the backend and
        /// imports the list that comes back.
        /// </summary>
        public void RemoveCurrentTemplate()
        {
            // The deletion itself happens in whatever handles MessageBoxClick; this only sends the
            // command and the view model.
            MessageBoxClick?.Invoke(CMD_REMOVE_CURRENT_TEMPLATE, this);
        }

        /// <summary>
        /// Marks the editor as edited in every field, or as holding no edits (after a save).
        /// </summary>
        public void SetModified(bool modified)
        {
            Modified = modified ? (ModifiedFlag.TemplateName | ModifiedFlag.Subject | ModifiedFlag.Body) : ModifiedFlag.None;
        }

        /// <summary>
        /// Delete is addressed as Children[1]; the guards leave things as they are when the menu
        /// hasn't been built yet.
        /// </summary>
        public void SetMenuMore(bool enableRoot, bool enableDelete = true)
        {
            if (TemplateOperationMenuItems != null && TemplateOperationMenuItems.Count > 0)
            {
                TemplateOperationMenuItems[0].IsEnabled = enableRoot;
                if (TemplateOperationMenuItems[0].Children.Count > 1)
                {
                    TemplateOperationMenuItems[0].Children[1].IsEnabled = enableDelete;
                }
            }
        }

        /// <summary>
        /// Branches on what the result carries. A DeletedId means a deletion; a null TeamId means a
        /// single saved template; anything else is a full account load.
        /// </summary>
        public void Import(ApiResultSosInvitation result)
        {
            if (result == null)
                return;

            if (result.DeletedId != null)
            {
                if (result.DeletedId != null)
                {
                    InvitationTemplates.RemoveAll(
                        (SosInviteTemplate o) => { return (o.Id == result.DeletedId); }   
                        );
                }
                // The rebuild applies the latest-updated template, so the selection moves off the
                // deleted one.
                InitTemplateMenu();
            }
            else if (result.Data.TeamId == null)
            {
                if (result.UpdatedOrNewTemplate?.ID != null)
                {
                    var index = InvitationTemplates.FindIndex(
                        (SosInviteTemplate o) => { return (o.Id == result.UpdatedOrNewTemplate.ID); }
                        );
                    if (index < 0)
                    {
                        // The index set here is replaced by whichever template InitTemplateMenu
                        // then finds to be the most recently updated.
                        InvitationTemplates.Add(new SosInviteTemplate(result.UpdatedOrNewTemplate));
                        SelectedTemplateIndex = InvitationTemplates.Count - 1;
                        InitTemplateMenu();
                    }
                    else
                    {
                        // An existing entry is updated in place, with no menu rebuild.
                        InvitationTemplates[index].Name = result.UpdatedOrNewTemplate.Name;
                        InvitationTemplates[index].Subject = result.UpdatedOrNewTemplate.Subject;
                        InvitationTemplates[index].Body = result.UpdatedOrNewTemplate.Text;
                        // A missing backend timestamp falls back to the local time, which makes
                        // the entry count as the newest in the next rebuild.
                        InvitationTemplates[index].UpdatedAt = result.UpdatedOrNewTemplate.UpdatedAt ?? DateTime.Now;
                    }
                }
            }
            else
            {
                //It's a new account.
                AllowCustomization = result.Data.AllowCustomization;
                // Read by ReachMaxItems.
                MaxCustomizationCount = result.Data.MaxCustomizationCount;

                // A full load replaces the whole list.
                InvitationTemplates.Clear();

                //Refine default template
                if (result.Data.TeamTemplates.Count > 0)
                {
                    // Only the first team template is used, renamed to the global label; any other
                    // team templates are not kept.
                    var teamTemp = new SosInviteTemplate(result.Data.TeamTemplates[0]);
                    teamTemp.Name = Resources.IDS_INVITE_USER_GLOBAL_TEMPLATE;
                    InvitationTemplates.Add(teamTemp);
                }
                else
                {
                    // InitTemplateMenu leaves an index-0 entry with Id 0 out of the picker.
                    InvitationTemplates.Add(new SosInviteTemplate()
                    {
                        Subject = result.Data.SelronoTemplateSubject,
                        Body = result.Data.SelronoTemplateBody,
                    });
                }

                foreach (var template in result.Data.CustomizedTemplates)
                {
                    InvitationTemplates.Add(new SosInviteTemplate(template));
                }

                InitTemplateMenu();
            }
        }

        /// <summary>
        /// Copies the editor into the selected template object, in memory only. Returns false in
        /// new-template mode. An empty name is replaced by the default customized label. Menu
        /// titles are updated only when the name was edited, and Modified is left unchanged.
        /// </summary>
        public bool PopulateCurrentToIntrenal()
        {
            var inviteTemplate = CurrentTemplate;
            if (inviteTemplate == null)
            {
                return false;
            }

            if(string.IsNullOrEmpty(TemplateName))
            {
                TemplateName = Resources.IDS_INVITE_USER_CUSTOMIZED_TEMPLATE;
            }
            inviteTemplate.Name = TemplateName;
            if((Modified & ModifiedFlag.TemplateName) != 0)
            {
                SetTemplateMenuTitle(TemplateName);
                SetTitleOfCurrentTemplateMenuItem(TemplateName);
            }

            inviteTemplate.Subject = Subject;
            inviteTemplate.Body = Body;

            return true;
        }

        /// <summary>
        /// Enters new-template mode while keeping the current subject and body. For a template
        /// named "Support", the name becomes "Support" plus a space and the copy suffix. With the
        /// index at -1, that name change stays flagged and the operations root is not re-enabled.
        /// </summary>
        public void DuplicateCurrentTemplate()
        {
            if (TemplateMenuItems.Count > 0)
            {
                var itemNew = TemplateMenuItems[0].Children.TryFinding((o) => { return o.ModelName == MODELNAME_NEW_TEMPLATE; } );
                if (itemNew != null)
                {
                    itemNew.IsChecked = true;

                    SetTemplateMenuTitle(Resources.IDS_INVITE_USER_NEW_TEMPLATE);
                    SetMenuMore(false, true);
                    SelectedTemplateIndex = -1;
                    TemplateName = string.Format(@"{0} {1}", TemplateName, Resources.IDS_SOS_INVITE_COPY);
                }
            }
        }

        public void SaveLastTemplateId(int templateId)
        {
            // Ids of 0 or below are not stored, so neither a default with Id 0 nor new-template
            // mode is ever saved.
            if(templateId <= 0)
            {
                CLogger.LOG_INFO(ModuleName, @"Incorrect template ID:{0}", templateId);
                return;
            }

            var parent = ParentTab;
            if(parent is TabCommonSession tabSession)
            {
                tabSession.SessionData.Preference.SaveOption( SessionPreference.PreferenceOptionId.LastInviteTemplateId, templateId);
                return;
            }
            CLogger.LOG_ERR(ModuleName, @"Error saving template ID, parent:{0}");
        }

        /// <summary>
        /// Returns the stored id when it is read, the negative result from GetOption when the read
        /// fails, and -3 when the parent isn't a session tab. A positive value therefore means a
        /// usable id.
        /// </summary>
        public int GetLastTemplateId()
        {
            var templateId = -3;
            var parent = ParentTab;
            if (parent is TabCommonSession tabSession)
            {
                var result = tabSession.SessionData.Preference.GetOption( SessionPreference.PreferenceOptionId.LastInviteTemplateId, out object v);
                if ( result >= 0)
                {
                    templateId = (int)v;
                }
                else
                {
                    templateId = result;
                    CLogger.LOG_INFO(ModuleName, @"Error reading template ID, resulc:{0}", result);
                }
                
                return templateId;
            }

            CLogger.LOG_ERR(ModuleName, @"Error reading template ID, parent:{0}");
            return templateId;
        }

        /// <summary>
        /// Assigns each root item's icon to itself, then refreshes the default collection views so
        /// that bound menus re-read their items.
        /// </summary>
        public void InvalidateInvitationDialogMenus()
        {
            if (TemplateMenuItems?.Count > 0)
            {
                if (TemplateMenuItems[0] is TextBetweenTwoIconsMenuItem itemWithSecondIcon)
                {
                    var tmp = itemWithSecondIcon.ContentIconUri2;
                    itemWithSecondIcon.ContentIconUri2 = tmp;
                }
                CollectionViewSource.GetDefaultView(TemplateMenuItems)?.Refresh();
            }

            if (TemplateOperationMenuItems?.Count > 0)
            {
                {
                    ToolMenuItem itemRootBtn = TemplateOperationMenuItems[0];
                    var tmp = itemRootBtn.IconUri;
                    itemRootBtn.IconUri = tmp;
                }
                CollectionViewSource.GetDefaultView(TemplateOperationMenuItems)?.Refresh();
            }
        }

        public System.Action<bool> OnShowLoading { get; set; }
        /// <summary>
        /// Called with the new body after every apply or reset, to push it into the text box.
        /// </summary>
        public System.Action<String> OnApplyBody { get; set; }
        public UIElement FocusedControl { get; set; }

        /// <summary>
        /// One bit per editor field. Edits combine by OR, so Subject plus Body is 0x6.
        /// </summary>
        [Flags]
        public enum ModifiedFlag
        {
            None = 0x0,
            TemplateName = 0x1,
            Subject = 0x2,
            Body = 0x4,
        }

        private ModifiedFlag _modified = ModifiedFlag.None;
        public bool IsModified
        {
            get
            {
                return (_modified != ModifiedFlag.None);
            }
        }
        public ModifiedFlag Modified
        {
            get
            {
                return _modified;
            }
            set
            {
                SetProperty(ref _modified, value);
                // Any edit on a selected template while customization is allowed turns the menu
                // root back on, and delete too unless the default at index 0 is selected.
                if(_modified != ModifiedFlag.None && _allowCustomization && _selectedTemplateIndex >= 0)
                {
                    SetMenuMore(true, _selectedTemplateIndex > 0);
                }
                // CanSave and CanSend both depend on the edit flags, so their bindings are told to
                // re-read on every change.
                OnPropertyChanged(nameof(CanSave));
                OnPropertyChanged(nameof(CanSend));
            }
        }

        private bool _allowCustomization;
        public bool AllowCustomization
        {
            get
            {
                return _allowCustomization;
            }
            set
            {
                SetProperty(ref _allowCustomization, value);
            }
        }

        /// <summary>
        /// The count includes the default. With the maximum at 5, this turns true at 6 entries,
        /// i.e. five customized templates plus the default.
        /// </summary>
        public bool ReachMaxItems
        {
            get
            {
                if (InvitationTemplates != null && InvitationTemplates.Count > MaxCustomizationCount)
                {
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// True in new-template mode, detected through the picker title, or when anything other
        /// than the default at index 0 is selected.
        /// </summary>
        public bool IsCustomizedTemplate
        {
            get
            {
                bool isNewTemplate = false;

                if (TemplateMenuItems != null && TemplateMenuItems.Count > 0 &&
                    TemplateMenuItems[0].Title == Resources.IDS_INVITE_USER_NEW_TEMPLATE)
                {
                    isNewTemplate = true;
                }

                return (isNewTemplate || _selectedTemplateIndex > 0);
            }
        }

        public bool IsCustomTemplate => IsCustomizedTemplate;

        /// <summary>
        /// The background colour of the invitation being edited.
        /// </summary>
        public string BgColor { get; set; } = string.Empty;

        /// <summary>
        /// Shown only when customization is allowed and something other than the default is being
        /// edited.
        /// </summary>
        public bool IsSaveButtonVisible
        {
            get
            {
                return (AllowCustomization) && (IsCustomizedTemplate);
            }
        }

        /// <summary>
        /// An existing template can be saved after any edit. A new template also needs a subject or
        /// a body, so typing only a name leaves this false.
        /// </summary>
        public bool CanSave
        {
            get
            {
                bool isNewTemplate = false;

                if (TemplateMenuItems != null && TemplateMenuItems.Count > 0 &&
                    TemplateMenuItems[0].Title == Resources.IDS_INVITE_USER_NEW_TEMPLATE)
                {
                    isNewTemplate = true;
                }

                if (IsModified)
                {
                    if (!isNewTemplate)
                    {
                        return true;
                    }

                    if (((!string.IsNullOrEmpty(Subject)) |
                        (!string.IsNullOrEmpty(Body))))//Body is typed in advance
                    {
                        return true;
                    }
                }
                
                return false;
            }
        }

        /// <summary>
        /// Does not look at the edit flags. A new template needs a subject or a body; an existing
        /// one needs both, so an existing template with an empty subject can't be sent.
        /// </summary>
        public bool CanSend
        {
            get
            {
                bool isNewTemplate = false;

                if (TemplateMenuItems != null && TemplateMenuItems.Count > 0 &&
                    TemplateMenuItems[0].Title == Resources.IDS_INVITE_USER_NEW_TEMPLATE)
                {
                    isNewTemplate = true;
                }

                if (isNewTemplate)
                {
                    return (!string.IsNullOrEmpty(Subject) ||
                        (!string.IsNullOrEmpty(Body)));
                }
                else
                {
                    return (!string.IsNullOrEmpty(Subject) &&
                        (!string.IsNullOrEmpty(Body)));
                }
            }
        }
    }//end class SosInviteViewModel
}
