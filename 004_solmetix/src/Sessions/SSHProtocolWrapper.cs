/*
 * Keeps the SSH credential state for one OSC setup and turns it into JSON. The mode set through
 * SetOscMode picks between a single embedded login held in OSC and an indexed credential list
 * loaded by SetUsers. PackAuthJson builds the verify request, PackRegOSCInfo builds the object to
 * persist, and UpdateCredentialList reads such an object back into OSC or the list. PackAuthJson
 * and the embedded branch of UpdateCredentialList use OSC without a null check, so it must be
 * assigned first; PackRegOSCInfo instead logs and returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Iris;
using solmetix.Log;
using solmetix.JalbeLio;
using solmetix.Utilities;

namespace solmetix.Sessions;

public class SSHProtocolWrapper : ILogSource {

    /// <summary>
    /// Stays Unknown until SetOscMode receives a defined value; the pack methods treat every mode
    /// other than Embedded, Unknown included, as the credential-list case, while
    /// UpdateCredentialList reads the list only for Inpage.
    /// </summary>
    private SSHDef.OscMode _mode = SSHDef.OscMode.Unknown;
    /// <summary>
    /// Keyed by each credential's Index, but lookups scan the values rather than using the key.
    /// </summary>
    private Dictionary<int, SSHDef.Credential> _credentials = new Dictionary<int, SSHDef.Credential>();

    public string ModuleName => "SSHPrtcl";

    public OSCredential OSC { get; set; }

    public SSHProtocolWrapper() {
    }

    public void SetOscMode(SSHDef.OscMode mode) {
        // An int cast to OscMode that names no member is ignored, and the previous mode is kept.
        if (Enum.IsDefined(typeof(SSHDef.OscMode), mode)) {
            _mode = mode;
        }
    }

    public void SetUsers(FTCJsonInfo.Destinations credentials) {

        foreach (var cred in credentials.Collection) {
            // A missing Index becomes 0 and a missing Type becomes fixed mode 0.
            SSHDef.Credential credential = new SSHDef.Credential(cred.Host, cred.Name, cred.User, cred.Index ?? 0, (SSHDef.OscFixedMode)(cred.Type ?? 0));
            // Add throws on a repeated key, so two destinations with the same or missing index
            // raise an exception part way through; the earlier entries stay added.
            _credentials.Add(credential.Index, credential);
        }
    }

    public List<SSHDef.Credential> ExportUsers() {
        return _credentials.Values.ToList();
    }

    private SSHDef.Credential Search(int index) {
        foreach (var cred in _credentials.Values) {
            if (cred.Index == index) {
                return cred;
            }
        }

        return null;
    }

    private SSHDef.Credential Search(string account) {
        foreach (var cred in _credentials.Values) {
            if (cred.Account == account) {
                return cred;
            }
        }

        return null;
    }

    public string PackAuthJson(short col, short row) {
        JsonObject root = new JsonObject {
            ["request"] = "sshOSCVerify",
            ["mode"] = (int)_mode,
        };

        if (_mode == SSHDef.OscMode.Embedded) {
            // Port 0 means no suffix: IP "h" with Port 22 gives "h:22", and with Port 0 just "h".
            string destination = $"{OSC.IP}{(OSC.Port == 0 ? "" : ":")}{(OSC.Port == 0 ? "" : OSC.Port.ToString())}";
            root["host"] = destination;
            root["user"] = OSC.Account;
            root["password"] = OSC.Password;
            root["col"] = col;
            root["row"] = row;
        } else {
            int index = 0;
            SSHDef.OscFixedMode fixedMode = SSHDef.OscFixedMode.NoUsernamePassword;
            SSHDef.Credential credential = null;

            // A negative selected index skips straight to matching by account.
            if (OSC.SelectedCredentialIndex >= 0) {
                credential = Search(OSC.SelectedCredentialIndex);
            }

            if (credential == null) {
                credential = Search(OSC.Account);
            }    

            // With no match the request carries index 0 and the NoUsernamePassword rule.
            if (credential != null) {
                index = credential.Index;
                fixedMode = credential.FixedMode;
            }

            root["index"] = index;

            bool sendUserName = false;
            bool sendPassword = false;
            // NoUsernamePassword sends both user and password, NoPassword sends only the password,
            // and WithPrivateKey or any other value sends neither; empty values are always left
            // out.
            switch (fixedMode) {
                case SSHDef.OscFixedMode.NoUsernamePassword:
                    sendUserName = true;
                    sendPassword = true;
                    break;
                case SSHDef.OscFixedMode.NoPassword:
                    sendPassword = true;
                    break;
                case SSHDef.OscFixedMode.WithPrivateKey:
                    break;
                default:
                    break;
            }
            if (sendUserName && !string.IsNullOrEmpty(OSC.Account)) {
                root["user"] = OSC.Account;
            }

            if (sendPassword && !string.IsNullOrEmpty(OSC.Password)) {
                root["password"] = OSC.Password;
            }

            root["col"] = col;
            root["row"] = row;


            // parse host from u11spc. for inpage mode
            if (credential != null) {
                // Split always returns at least one element, so IP is always replaced. "srv:2222"
                // sets IP "srv" and Port 2222, while "srv" or a non-numeric port leaves Port as it
                // was. The JSON is already built, so only later readers of OSC see this.
                var destinationSplit = credential.Host.Split(':');
                if (destinationSplit.Length > 0) {
                    OSC.IP = destinationSplit[0];
                }

                if (destinationSplit.Length > 1 && int.TryParse(destinationSplit[1], out int port)) {
                    OSC.Port = port;
                }
            }
        }

        return root.ToJsonString();
    }

    public JsonNode PackRegOSCInfo() {
        if (OSC == null) {
            CLogger.LOG_ERR(ModuleName, "No account was assigned");
            return null;
        }

        JsonObject root = new JsonObject() {
            ["mode"] = (int)_mode
        };

        if (_mode == SSHDef.OscMode.Embedded) {
            root["ip"] = OSC.IP;
            root["port"] = OSC.Port;
            root["account"] = OSC.Account;
            if (OSC.SaveCredential) {
                root["password"] = OSC.Password;
            }
        } else {
            var list = new JsonArray();
            foreach (var cred in _credentials.Values) {
                var credJson = new JsonObject {
                    ["name"] = cred.Name,
                };
                if (!string.IsNullOrEmpty(cred.Account)) {
                    credJson["account"] = cred.Account;
                }

                // A typed password for the current account wins over the stored one. With
                // SaveCredential off, nothing is set, so the check below drops the entry even if
                // it had a stored password.
                if (OSC.Account == cred.Account && !string.IsNullOrEmpty(OSC.Password)) {
                    if (OSC.SaveCredential) {
                        credJson["password"] = OSC.Password;
                    } else {
                        credJson.Remove("password");
                    }
                } else if (!string.IsNullOrEmpty(cred.Password)) {
                    credJson["password"] = cred.Password;
                }

                if (credJson["password"] != null) { // do not save credentials  without password
                    list.Add(credJson);
                }
            }
            root["list"] = list;
        }

        return root;
    }

    /// <summary>
    /// Expects the shape PackRegOSCInfo writes; a missing or unknown mode changes nothing.
    /// </summary>
    public void UpdateCredentialList(string jsonOSCInfo) {
        JsonInfoExt oscJson = new JsonInfoExt(jsonOSCInfo);
        CLogger.LOG_DEBUG(ModuleName, " osc valid:{0}", oscJson.IsDataValid);
        if (!oscJson.IsDataValid) {
            return;
        }

        JsonNode root = oscJson.GetRoot();
        int mode = root["mode"]?.GetValue<int>() ?? -1;
        if (mode == (int)SSHDef.OscMode.Embedded) {  // embedded mode
            string account = root["account"]?.GetValue<string>() ?? "";
            // The password is taken only for the account already in OSC, and a missing password
            // clears it to an empty string.
            if (OSC.Account == account) {
                OSC.Password = root["password"]?.GetValue<string>() ?? "";
            }
        } else if (mode == (int)SSHDef.OscMode.Inpage) { // dest list
            if (root["list"] == null) {
                return;
            }

            // Entries without a name or password are skipped, and unknown names are ignored, so
            // this never adds credentials. The first credential with a matching Name gets the
            // account, which may be null, and the password.
            foreach (var destJson in root["list"].AsArray()) {
                string name = destJson["name"]?.GetValue<string>();
                string account = destJson["account"]?.GetValue<string>();
                string password = destJson["password"]?.GetValue<string>();
                if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(password)) {
                    var pair = _credentials.FirstOrDefault(o => o.Value.Name == name);
                    if (pair.Value != null) {
                        pair.Value.Account = account;
                        pair.Value.Password = password;
                    }
                }
            }
        }
    }
}
