/*
 * Holds the V4 interface setting as reported by several sources and merges the copies into one
 * effective value. Each V4Setting turns a team policy's integer fields into nullable values, where
 * a negative number means "not given" and becomes null. EICSetting keeps one V4Setting per source
 * in an array indexed by the source enum. Callers store each source's copy through SetV4Setting,
 * and GetV4Setting then resolves each field, with the CLI copy overriding the Backend copy.
 */
namespace solmetix.Iris
{
    public class V4Setting
    {
        public V4Setting()
        {
        }

        /// <summary>
        /// If teamSetting is null, or its SessionInterfaceV4 is negative, every property stays
        /// null, because the option fields are read only after Available has a value.
        /// </summary>
        public V4Setting(PolicyExperimentTeam? teamSetting)
        {
            if (teamSetting != null) {
                if (teamSetting.SessionInterfaceV4 < 0)
                    Available = null;
                else
                    Available = teamSetting.SessionInterfaceV4 == 0 ? false : true;

                if (Available != null)
                {
                    if (teamSetting.V4Options.Enabled < 0)
                        Enabled = null;
                    else
                        Enabled = teamSetting.V4Options.Enabled == 0 ? false : true;

                    if (teamSetting.V4Options.Visibility < 0)
                        Visible = null;
                    else
                        Visible = teamSetting.V4Options.Visibility == 0 ? false : true;
                    
                    if (teamSetting.V4Options.Theme < 0)
                        Theme = null;
                    else
                        Theme = teamSetting.V4Options.Theme;

                    if (teamSetting.V4Options.View < 0)
                        View = null;
                    else
                        View = teamSetting.V4Options.View;
                }
            }
        }

        /* V4 Settings */
        public bool? Available { get; set; }
        public bool? Enabled { get; set; }
        public bool? Visible { get; set; }
        public int? Theme { get; set; }
        public int? View { get; set; }
    }

    public class EICSetting
    {
        public V4Setting[] V4Settings { get; set; }

        /// <summary>
        /// Fills every slot with an all-null setting, so GetV4Setting can read the CLI and Backend
        /// slots before any source has been stored.
        /// </summary>
        public EICSetting()
        {
            // The array length comes from Max cast to int, and each source's slot is its enum
            // value cast to int.
            V4Settings = new V4Setting[(int)EICSource.Max];
            for (int source = 0; source < V4Settings.Length; source++) 
                V4Settings[source] = new V4Setting();
        }

        public void SetV4Setting(EICSource source, V4Setting v4Setting)
        {
            V4Settings[(int)source] = v4Setting;
        }

        /// <summary>
        /// For each field, a non-null CLI value wins, then the Backend value; if neither is set,
        /// the field stays null. Enabled and Visible are forced to false whenever the resolved
        /// Available is false or null. For example, CLI Available null, Backend Available true, CLI
        /// Enabled false and Backend Enabled true give Available true and Enabled false.
        /// </summary>
        public V4Setting GetV4Setting()
        {
            V4Setting setting = new V4Setting();

            if (V4Settings[(int)EICSource.CLI].Available != null)
                setting.Available = V4Settings[(int)EICSource.CLI].Available;
            else if (V4Settings[(int)EICSource.Backend].Available != null)
                setting.Available = V4Settings[(int)EICSource.Backend].Available;

            if (setting.Available != true)
            {
                setting.Enabled = false;
            }
            else
            {
                if (V4Settings[(int)EICSource.CLI].Enabled != null)
                    setting.Enabled = V4Settings[(int)EICSource.CLI].Enabled;
                else if (V4Settings[(int)EICSource.Backend].Enabled != null)
                    setting.Enabled = V4Settings[(int)EICSource.Backend].Enabled;
            }

            if (setting.Available != true)
            {
                setting.Visible = false;
            }
            else
            {
                if (V4Settings[(int)EICSource.CLI].Visible != null)
                    setting.Visible = V4Settings[(int)EICSource.CLI].Visible;
                else if (V4Settings[(int)EICSource.Backend].Visible != null)
                    setting.Visible = V4Settings[(int)EICSource.Backend].Visible;
            }

            // Default fallback
            if (V4Settings[(int)EICSource.CLI].Theme != null)
                setting.Theme = V4Settings[(int)EICSource.CLI].Theme;
            else if (V4Settings[(int)EICSource.Backend].Theme != null)
                setting.Theme = V4Settings[(int)EICSource.Backend].Theme;

            // Default fallback
            if (V4Settings[(int)EICSource.CLI].View != null)
                setting.View = V4Settings[(int)EICSource.CLI].View;
            else if (V4Settings[(int)EICSource.Backend].View != null)
                setting.View = V4Settings[(int)EICSource.Backend].View;

            // Theme and View are not gated by Available, and they stay null when neither source
            // gave one.
            return setting;
        }

        /// <summary>
        /// True only when the Backend copy has Available true; a Backend Available of false or null
        /// both return false.
        /// </summary>
        public bool IsBackendSettingReceived()
        {
            return (V4Settings[(int)EICSource.Backend].Available == true ? true : false);
        }

    }
}
