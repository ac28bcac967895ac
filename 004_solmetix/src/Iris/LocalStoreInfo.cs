/*
 * Wraps JSON node trees for team, integration and feature records so callers read and write typed
 * properties instead of raw keys. Every class extends JsonInfoExt and works on its inherited
 * _jsonNode: getters read one key and fall back to a default when it is absent, and setters write
 * only when the new value differs from what the getter currently returns. Nested objects, such as
 * the team's feature set and the integration's vault, are built from the serialized text of their
 * sub-node. FeatureList turns a JSON array into FeatureInfo items. Each ToJsonString override
 * decides what is emitted, which can be a literal null, an empty object or a rebuilt array.
 */
using System;
using System.Collections.Generic;

namespace solmetix.Iris
{
    /// <summary>
    /// Team membership record: seat, ownership, role, trial timers and expiry, plus a nested
    /// feature set that the role and SOS logic depend on.
    /// </summary>
    public class TeamInfo : Utilities.JsonInfoExt
    {
        /// <summary>
        /// Holds the parsed "feature_set" sub-object and is read by SosRole; the base serialization
        /// emits _jsonNode, not this field.
        /// </summary>
        public FeatureSetInfo FeatureSet;

        public TeamInfo(string jstr = null)
            : base(jstr)
        {
            // When "feature_set" is missing, the null-conditional passes null, so FeatureSetInfo
            // is built from a null string.
            this.FeatureSet = new FeatureSetInfo(_jsonNode["feature_set"]?.ToJsonString());
        }

        public bool EnableSeat
        {
            get { return (GetBooleanValue(_jsonNode["enabled_seat"], false)); }
            set
            {
                // Comparing with the getter first means assigning the value already in effect,
                // including the default false, leaves the node untouched, so no key is added.
                if (this.EnableSeat != value)
                {
                    _jsonNode["enabled_seat"] = value;
                }
            }
        }

        /// <summary>
        /// Maps the "kind" string to the enum by its position in TeamFeatureKindTable.Table,
        /// ignoring case.
        /// </summary>
        public solmetix.Common.TeamFeatureKind Kind
        {
            get
            {
                string kind = GetStringValue(_jsonNode["kind"], "");

                if (String.IsNullOrEmpty(kind))
                {
                    return Common.TeamFeatureKind.Unknown;
                }

                int i = 0;
                for (; i < TeamFeatureKindTable.Table.Length; i++)
                {
                    // Case-insensitive match, so "Basic" and "basic" resolve to the same index.
                    if (String.Compare(TeamFeatureKindTable.Table[i], kind, true) == 0)
                    {
                        break;
                    }
                }
                // Running off the end of the loop means no table entry matched, which is reported
                // as Unknown instead of an out-of-range enum.
                if (i >= TeamFeatureKindTable.Table.Length)
                {
                    return Common.TeamFeatureKind.Unknown;
                }

                // The enum value is the table index, so the enum members and the table entries
                // must stay in the same order; inserting an entry shifts every later kind.
                return (Common.TeamFeatureKind)i;
            }
            set
            {
                if (Kind != value)
                {
                    int i = (int)value;
                    // Values with no table entry are ignored and the stored "kind" keeps its
                    // previous text.
                    if (i < TeamFeatureKindTable.Table.Length)
                    {
                        _jsonNode["kind"] = TeamFeatureKindTable.Table[i];
                    }
                }
            }
        }

        public String OwnerEmail
        {
            get { return (GetStringValue(_jsonNode["owner_email"])); }
            set
            {
                if (this.OwnerEmail != value)
                {
                    _jsonNode["owner_email"] = value;
                }
            }
        }

        public Int64 Privilege
        {
            get { return (GetInt64Value(_jsonNode["privilege"], (Int64)0)); }
            set
            {
                if (this.Privilege != value)
                {
                    _jsonNode["privilege"] = value;
                }
            }
        }

        /// <summary>
        /// Derived entirely from the feature set: any SOS session count above zero gives PlusAdmin,
        /// and zero or less gives PlusMember. It has no setter because nothing is stored for it.
        /// </summary>
        public Common.TeamUserRole SosRole
        {
            get
            {
                return (this.FeatureSet.SessionCountSos > 0) ?
                    Common.TeamUserRole.PlusAdmin : Common.TeamUserRole.PlusMember;
            }
        }

        /// <summary>
        /// Read-only: "owner", "admin" and "member" are matched ignoring case, and an absent, empty
        /// or unrecognised role yields Unknown.
        /// </summary>
        public Common.TeamUserRole Role
        {
            get
            {
                var r = GetStringValue(_jsonNode["role"], "");

                if (String.Compare(r, "owner", true) == 0)
                {
                    return Common.TeamUserRole.Owner;
                }
                else if (String.Compare(r, "admin", true) == 0)
                {
                    return Common.TeamUserRole.Admin;
                }
                else if (String.Compare(r, "member", true) == 0)
                {
                    return Common.TeamUserRole.Member;
                }
                
                return Common.TeamUserRole.Unknown;
            }
        }

        public int Seats
        {
            // An absent "seats" key counts as one seat, not zero.
            get { return ((int)GetInt64Value(_jsonNode["seats"], (Int64)1)); }
            set
            {
                if (this.Seats != value)
                {
                    _jsonNode["seats"] = value;
                }
            }
        }

        public int TeamId
        {
            get { return ((int)GetInt64Value(_jsonNode["team_id"], (Int64)0)); }
            set
            {
                if (this.TeamId != value)
                {
                    _jsonNode["team_id"] = value;
                }
            }
        }

        public int TeamMemberId
        {
            get { return ((int)GetInt64Value(_jsonNode["team_member_id"], (Int64)0)); }
            set
            {
                if (this.TeamMemberId != value)
                {
                    _jsonNode["team_member_id"] = value;
                }
            }
        }

        public String TeamName
        {
            get { return (GetStringValue(_jsonNode["team_name"])); }
            set
            {
                if (this.TeamName != value)
                {
                    _jsonNode["team_name"] = value;
                }
            }
        }

        public int TeamType
        {
            // An absent "team_type" reads as -1, so callers can tell it apart from a stored type
            // 0.
            get { return ((int)GetInt64Value(_jsonNode["team_type"], (Int64)(-1))); }
            set
            {
                if (this.TeamType != value)
                {
                    _jsonNode["team_type"] = value;
                }
            }
        }

        public Int64 TimeLeft
        {
            get { return (GetInt64Value(_jsonNode["time_left"], (Int64)0)); }
            set
            {
                if (this.TimeLeft != value)
                {
                    _jsonNode["time_left"] = value;
                }
            }
        }

        public Int64 SbaProTrialTimeLeft
        {
            get { return (GetInt64Value(_jsonNode["sba_pro_trial_time_left"], (Int64)0)); }
            set
            {
                if (this.SbaProTrialTimeLeft != value)
                {
                    _jsonNode["sba_pro_trial_time_left"] = value;
                }
            }
        }

        public Int64 SrsPremiumTrialTimeLeft
        {
            get { return (GetInt64Value(_jsonNode["srs_premium_trial_time_left"], (Int64)0)); }
            set
            {
                if (this.SrsPremiumTrialTimeLeft != value)
                {
                    _jsonNode["srs_premium_trial_time_left"] = value;
                }
            }
        }

        public bool NonCommercial
        {
            get { return (GetBooleanValue(_jsonNode["non_commercial"], false)); }
            set
            {
                if (this.NonCommercial != value)
                {
                    _jsonNode["non_commercial"] = value;
                }
            }
        }

        /// <summary>
        /// Absence of "time_left" means no limit: a missing key gives NeverExpired, 3600 gives
        /// NotExpiredYet, and 0 or a negative value gives Expired. This differs from TimeLeft,
        /// which reports 0 for both a missing key and an expired team.
        /// </summary>
        public Common.TeamFeatureExpiration Expiration
        {
            get {
                if (_jsonNode["time_left"]?.GetValue<Int64>() == null)
                {
                    return Common.TeamFeatureExpiration.NeverExpired;
                }
                else if(this.TimeLeft > 0)
                {
                    return Common.TeamFeatureExpiration.NotExpiredYet;
                }

                return Common.TeamFeatureExpiration.Expired;
            }
        }

        /// <summary>
        /// When seats are disabled the whole team serializes as the JSON literal null, dropping
        /// every other field.
        /// </summary>
        public override String ToJsonString()
        {
            return (this.EnableSeat) ? base.ToJsonString() : "null";
        }
    }

    /// <summary>
    /// Vault subscription record holding status, start time and the web links for listing and
    /// adding credentials.
    /// </summary>
    public class SelronoVaultInfo : Utilities.JsonInfoExt
    {
        public SelronoVaultInfo(string jstr = null)
            : base(jstr)
        {
        }

        public bool Subscribed
        {
            // Subscription is inferred from "since": it counts as subscribed whenever Since is
            // anything other than the empty string.
            get { return ((this.Since != "") ? true : false); }
        }

        public int Status
        {
            get { return((int)GetInt64Value(_jsonNode["status"])); }
            set
            {
                if (this.Status != value)
                {
                    _jsonNode["status"] = value;
                }
            }
        }

        public String Since
        {
            get { return (GetStringValue(_jsonNode["since"])); }
            set
            {
                if (this.Since != value)
                {
                    _jsonNode["since"] = value;
                }
            }
        }

        /// <summary>
        /// Read from the nested "web_urls" object; the null-conditional returns through
        /// GetStringValue with a null node when "web_urls" is absent.
        /// </summary>
        public String ListCredentialUrls
        {
            get { return (GetStringValue(_jsonNode["web_urls"]?["list_credential"])); }
            set
            {
                if (this.ListCredentialUrls != value)
                {
                    // Creating "web_urls" on first write lets the URL be stored even when the
                    // record had no links object; an existing object is updated in place so its
                    // other link is kept.
                    if(_jsonNode["web_urls"] == null)
                    {
                        _jsonNode["web_urls"] = new System.Text.Json.Nodes.JsonObject
                        {
                            ["list_credential"] = value
                        };
                    }
                    else
                    {
                        _jsonNode["web_urls"]["list_credential"] = value;
                    }
                }
            }
        }

        public String AddCredentialUrls
        {
            get { return (GetStringValue(_jsonNode["web_urls"]?["add_credential"])); }
            set
            {
                if (this.AddCredentialUrls != value)
                {
                    // Same first-write handling as ListCredentialUrls, keeping any existing
                    // "list_credential" entry.
                    if (_jsonNode["web_urls"] == null)
                    {
                        _jsonNode["web_urls"] = new System.Text.Json.Nodes.JsonObject
                        {
                            ["add_credential"] = value
                        };
                    }
                    else
                    {
                        _jsonNode["web_urls"]["add_credential"] = value;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Integration settings whose only typed member is the vault sub-record.
    /// </summary>
    public class IntegrationInfo : Utilities.JsonInfoExt
    {
        public IntegrationInfo(string jstr = null)
            : base(jstr)
        {
            // The vault is parsed from the text of "selrono_vault", so its edits reach this object
            // only when ToJsonString writes its root back.
            this.SelronoVault = new SelronoVaultInfo(_jsonNode["selrono_vault"]?.ToJsonString());
        }
        public SelronoVaultInfo SelronoVault { get; private set; }

        public override String ToJsonString()
        {
            // Only a subscribed vault is written back into "selrono_vault" before serializing.
            if(this.SelronoVault.Subscribed)
            {
                _jsonNode["selrono_vault"] = this.SelronoVault.GetRoot();

                return (base.ToJsonString());
            }

            // An unsubscribed vault makes the whole integration serialize as an empty object, so
            // other keys under this node are not emitted.
            return ("{}");
        }
    }

    /// <summary>
    /// One feature entry: code, kind, remaining time, purchase and candidate flags, capacity and
    /// renewal time.
    /// </summary>
    public class FeatureInfo : Utilities.JsonInfoExt
    {
        public FeatureInfo(string jstr = null)
            : base(jstr)
        {

        }

        public String Code
        {
            get { return (GetStringValue(_jsonNode["code"])); }
            set
            {
                if (this.Code != value)
                {
                    _jsonNode["code"] = value;
                }
            }
        }

        public String Kind
        {
            get { return (GetStringValue(_jsonNode["kind"])); }
            set
            {
                if (this.Kind != value)
                {
                    _jsonNode["kind"] = value;
                }
            }
        }

        public long TimeLeft
        {
            get { return ((int)GetInt64Value(_jsonNode["time_left"], (Int64)0)); }
            set
            {
                if (this.TimeLeft != value)
                {
                    _jsonNode["time_left"] = value;
                }
            }
        }

        public bool Purchasable
        {
            get { return (GetBooleanValue(_jsonNode["purchasable"], false)); }
            set
            {
                if (this.Purchasable != value)
                {
                    _jsonNode["purchasable"] = value;
                }
            }
        }

        public bool Candidate
        {
            get { return (GetBooleanValue(_jsonNode["candidate"], false)); }
            set
            {
                if (this.Candidate != value)
                {
                    _jsonNode["candidate"] = value;
                }
            }
        }

        public int Capacity
        {
            get { return ((int)GetInt64Value(_jsonNode["capacity"], (Int64)0)); }
            set
            {
                if (this.Capacity != value)
                {
                    _jsonNode["capacity"] = value;
                }
            }
        }

        public String RenewalTime
        {
            // An absent "renew_at" reads as an empty string, so callers can test for no renewal
            // time with an empty check.
            get { return (GetStringValue(_jsonNode["renew_at"], "")); }
            set
            {
                if (this.RenewalTime != value)
                {
                    _jsonNode["renew_at"] = value;
                }
            }
        }
    }

    /// <summary>
    /// List of features whose Items, not _jsonNode, is the source used when serializing.
    /// </summary>
    public class FeatureList : Utilities.JsonInfoExt
    {
        public List<FeatureInfo> Items;
        public FeatureList(string jstr = null)
            : base(jstr)
        {
            Items = new List<FeatureInfo>();
            // Only an array root is read; an object, a scalar or null input leaves Items empty
            // instead of throwing.
            System.Text.Json.Nodes.JsonArray items = (_jsonNode is System.Text.Json.Nodes.JsonArray) ? _jsonNode.AsArray() : null;
            if (items != null)
            {
                foreach (var jsonInfo in items)
                {
                    // Each element is re-serialized and parsed into its own FeatureInfo, so Items
                    // holds separate wrappers, one per array element, in array order.
                    FeatureInfo info = new FeatureInfo(jsonInfo.ToJsonString());
                    Items.Add(info);
                }
            }
        }

        /// <summary>
        /// Rebuilds the array from Items, so added or removed items are reflected. For example, two
        /// items produce "[a,b]" and an empty list produces "[]".
        /// </summary>
        public override string ToJsonString()
        {
            String json = "[";
            foreach (FeatureInfo info in Items)
            {
                // A length above one means at least one element follows the opening bracket, so
                // the comma goes only between elements and never leads.
                if (json.Length > 1)
                {
                    json += ",";
                }
                json += String.Format("{0}", info.ToJsonString());
            }
            json += "]";
            return json;
        }
    }
}
