/*
 * Handles changes posted from the setup web page for email, location, the remote-access service,
 * the config database, registration, icon sets, time zone, WIFI and Ethernet. Each bool handler
 * takes a field name, its new value and a post flag. With post true it saves the value through
 * SettingsManager and runs side effects: restarting services, reloading the config, copying files
 * and writing system or NetworkManager files. It then queues browser updates in propertySet, which
 * adds or removes the disabled attribute on SETRESET inputs, and in pageCommands, which carries
 * popmessage or newpage. With post false the bool handlers change nothing and only answer whether
 * the named field is enabled.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;
using Scheduler;
using Scheduler.PageBuilderAndMenu;
using static Scheduler.clsJQuery;

namespace SyvoNia
{
    internal partial class WebUISetup : clsPageBuilder
    {
        // output any response to the build form as page commands add aoout the next page to switch to

        // Setup Page functions
        public bool PostEmailChange(string varName, string value, bool post)
        {
            // Email settings come in two modes that exclude each other: the Gmail user and
            // password, or the SMTP and POP fields. A posted change saves the field, re-enables
            // one group and disables the other, then restarts the POP client. A non-post call
            // reports whether the field belongs to the active mode.
            bool ReturnValue = true;


            if (post)
            {
                // Only gPOPPassword is saved with the fourth argument true; every other email
                // field uses the three-argument setVar call.
                if (varName == "gPOPPassword")
                {
                    SettingsManager.setVar("Settings", varName, value, true);
                }
                else
                {
                    SettingsManager.setVar("Settings", varName, value);
                }

                // The flag is read after the save, so the field states follow whatever value it
                // holds once this save is done. Gmail on enables the 2 Gmail fields and disables
                // all 11 SMTP and POP fields. Gmail off does the reverse.
                if (Global_Vars.gEmailUseGmail)
                {
                    this.propertySet.Add("SETRESET_gGmailUser_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gGmailPass_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPServer_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPPortNumber_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPUserName_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPPassword_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPDomain_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPFrom_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPUseSSL_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gPOPServer_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gPOPPort_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gPOPUsername_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gPOPPassword_ID598385", "addattr=disabled=disabled");
                }
                else
                {
                    this.propertySet.Add("SETRESET_gGmailUser_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gGmailPass_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gSMTPServer_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPPortNumber_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPUserName_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPPassword_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPDomain_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPFrom_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gSMTPUseSSL_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gPOPServer_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gPOPPort_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gPOPUsername_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gPOPPassword_ID598385", "removeattr=disabled");
                }
                // Runs after every posted email field, whichever one changed, including the Gmail
                // ones.
                Global_Vars2.gPOPMail.InitPOPClient();
            }
            else
            {
                // Gmail fields are enabled only while gEmailUseGmail is true, and the 11 SMTP and
                // POP fields only while it is false. Any other name keeps the default true.
                switch (varName)
                {
                    case "gGmailUser":
                    case "gGmailPass":
                        ReturnValue = Global_Vars.gEmailUseGmail;
                        break;
                    case "gSMTPServer":
                    case "gSMTPPortNumber":
                    case "gSMTPUserName":
                    case "gSMTPPassword":
                    case "gSMTPDomain":
                    case "gSMTPFrom":
                    case "gSMTPUseSSL":
                    case "gPOPServer":
                    case "gPOPPort":
                    case "gPOPUsername":
                    case "gPOPPassword":
                        ReturnValue = !Global_Vars.gEmailUseGmail;
                        break;
                }
            }
            return ReturnValue;
        }

        public bool PostLocationChange(string varName, string value, bool post)
        {
            // A location post saves the field, derives coordinates from the saved selection unless
            // it is the manual choice, and sets the longitude and latitude inputs to match. It
            // then recomputes sun times and reloads /setup. A non-post call disables longitude and
            // latitude unless the selection is manual.
            bool ReturnValue = true;


            if (post)
            {
                SettingsManager.setVar("Settings", varName, value, true);

                // The default is the manual choice, so an unset selection counts as manual and the
                // coordinates are left as typed.
                String strRet = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude");

                // The test lowercases the text first, so "Manually" and "manually" both match. A
                // non-manual selection is a comma-separated string: the pieces MidString returns
                // for positions 3 and 4 become longitude and latitude. They are set in Global_Vars
                // and saved with the fourth argument true.
                if (!(strRet.ToLower().Contains("manually")))
                {
                    Global_Vars.gLongitude = Global_Utils.stripLatLong(Global_Utils.MidString(strRet, 3, ","));
                    Global_Vars.gLatitude = Global_Utils.stripLatLong(Global_Utils.MidString(strRet, 4, ","));
                    SettingsManager.setVar("Settings", "gLongitude", Global_Vars.gLongitude, true);
                    SettingsManager.setVar("Settings", "gLatitude", Global_Vars.gLatitude, true);
                }
                if (strRet.ToLower().Contains("manually"))
                {
                    this.propertySet.Add("SETRESET_gLongitude_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gLatitude_ID598385", "removeattr=disabled");
                }
                else
                {
                    this.propertySet.Add("SETRESET_gLongitude_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gLatitude_ID598385", "addattr=disabled=disabled");
                }

                // Called only after any new coordinates are stored, so it runs with the values
                // just set.
                Global_Utils.GetSunRiseSunSet();

                pageCommands.Add("newpage", "/setup"); // just do it always ? in case the location changes ?
            }
            else
            {
                // Reads the same setting with the same default as the post path, so both paths
                // agree on what counts as manual.
                if (!Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude").ToLower().Contains("manually") && (varName == "gLongitude" || varName == "gLatitude"))
                {
                    ReturnValue = false;
                }
            }

            return ReturnValue;
        }

        public bool PostMyHomeSeerChanged(string varName, string value, bool post)
        {
            // The value is converted with the VB ToBoolean rules, so "True" or "False" in any case
            // works. Other text throws, and with no catch here the exception leaves the method.
            // The method returns true whatever post is.
            if (post)
            {
                SettingsManager.setVar("Settings", varName, value, true);

                if (Conversions.ToBoolean(value))
                {
                    Global_Vars2.gPISC_Ref.MyHSStartStop(true);
                }
                else
                {
                    Global_Vars2.gPISC_Ref.MyHSStartStop(false);
                }
            }
            return true;
        }

        public bool PostASCIIEnabledChanged(string varname, string value, bool post)
        {
            try
            {
                // The value itself is not saved here; each post only calls StartASCII, and any
                // exception it throws turns into false.
                if (post)
                {
                    Global_Vars2.gPISC_Ref.StartASCII();
                }
            }
            catch (Exception ex)
            {
                return false;
            }

            return true;
        }

        public bool PostHomePageTitleChanged(string varName, string value, bool post)
        {
            try
            {
                if (post)
                {
                    // The remote-access service is stopped and restarted with a two-second pause
                    // so it picks up the new home page title; an error returns false.
                    Global_Vars2.gPISC_Ref.MyHSStartStop(false);
                    System.Threading.Thread.Sleep(2000);
                    Global_Vars2.gPISC_Ref.MyHSStartStop(true);
                }
            }
            catch (Exception ex)
            {
                return false;
            }

            return true;
        }

        public bool PostConfigFileChange(string varName, string value, bool post)
        {
            // Runs three checks in order before saving anything: value not null, not blank after
            // Trim, and the trimmed path after FixPath exists. Each failure shows a popmessage and
            // returns false. After the save, a failed LoadConfig restores the previous database. A
            // non-post call always returns true.
            bool ReturnValue = true;
            if (post)
            {
                try
                {
                    if (value == null)
                    {
                        pageCommands.Add("popmessage", "A configuration database file must be chosen.");
                        ReturnValue = false;
                        return ReturnValue;
                    }

                    if (string.IsNullOrEmpty(value.Trim()))
                    {
                        pageCommands.Add("popmessage", "A configuration database file must be chosen.");
                        ReturnValue = false;
                        return ReturnValue;
                    }

                    if (!File.Exists(Global_Utils.FixPath(value.Trim())))
                    {
                        pageCommands.Add("popmessage", "The configuration database file chosen no longer exists - please try again.");
                        ReturnValue = false;
                        return ReturnValue;
                    }

                    // Taken before setVar overwrites the setting; it is the value restored if the
                    // new database fails to load.
                    string strROld = Conversions.ToString(SettingsManager.getVar(varName));

                    SettingsManager.setVar("Settings", varName, value, false);

                    // LoadConfig is given Global_Vars.gConfigFilename, not value, so the load uses
                    // whatever that global holds after setVar.
                    if (Global_Vars2.HSDB.LoadConfig(Global_Vars.gConfigFilename) == false)
                    {
                        // Rollback: the global goes back to the old name and that database is
                        // loaded again, with no check that this second load succeeds.
                        Global_Vars.gConfigFilename = strROld;
                        Global_Vars2.HSDB.LoadConfig(Global_Vars.gConfigFilename);
                        // Only the file name part of the restored path is saved back into the
                        // setting.
                        SettingsManager.setVar("Settings", varName, Path.GetFileName(Global_Vars.gConfigFilename));
                        pageCommands.Add("popmessage", "System was NOT successful in changing to the configuration database " + Path.GetFileName(Global_Utils.FixPath(value.Trim())) + ". The previous one has been restored. Please choose another.");
                        ReturnValue = false;
                        return ReturnValue;
                    }
                }
                catch (Exception ex)
                {
                    // Any exception from the checks, setVar or LoadConfig ends here with a generic
                    // message and false.
                    pageCommands.Add("popmessage", "There was an error validating the configuration database selection.  Please retry.");
                    ReturnValue = false;
                    return ReturnValue;
                }
            }

            return ReturnValue;
        }

        public string PostHSRegistrationChange(string varName, string value, bool post)
        {
            // Builds and returns an HTML fragment rather than a bool. When licensed it shows the
            // edition and license ID, and otherwise the trial days left. The result depends only
            // on the registration state read from clsRegister.
            StringBuilder sb = new StringBuilder();
            jqButton btn;

            if (clsRegister.get_GetRegistrationStatus("hs4", false, false, false, "") == HomeSeerAPI.Enums.REGISTRATION_MODES.LICENSED)
            {
                sb.Append("<b>Licensed as " + clsRegister.GetHSEditionString() + " (LicenseID=" + clsRegister.get_GetLicenseID("hs4").ToString() + ")</b>");
                // Only the Basic edition adds the upgrade button, which opens in a new window;
                // every other edition adds nothing here.
                switch (clsRegister.GetHSEdition())
                {
                    case clsRegister.editions.Basic:
                        jqButton urlbtn = new jqButton("prolink", "Upgrade to PRO", PageName, false);
                        urlbtn.url = "http://store.example";
                        urlbtn.urlNewWindow = true;
                        sb.Append(urlbtn.Build());
                        break;
                }
            }
            else
            {
                // Every registration mode other than LICENSED takes this branch, so it shows trial
                // days.
                sb.Append("<b>Trial with " + clsRegister.get_DaysLeftOnTrial("hs4").ToString() + " days left</b>");
            }
            // The register button is appended in both branches.
            btn = new jqButton("registerhs3", "Register Online", PageName, false);
            sb.Append(btn.Build());

            return sb.ToString();
        }

        public bool PostIconSetChanged(string varName, string value, bool post)
        {
            try
            {
                if (post)
                {
                    // Finds the icon set whose name matches value and copies its folder over the
                    // status images folder, overwriting files that already exist. Any exception,
                    // including finding no match, returns false. A non-post call returns true.
                    var setfolder = "";
                    string dstdir = Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\images\\HomeSeer\\status");
                    var sd = Directory.GetDirectories(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\images\\HomeSeer\\"));
                    foreach (var dir in sd)
                    {
                        var fa = Directory.GetFiles(dir);
                        foreach (var f in fa)
                        {
                            // Only a file named exactly setname.txt identifies a set.
                            if (Path.GetFileName(f) == "setname.txt")
                            {
                                var setname = File.ReadAllText(f);
                                // The whole file text is compared lowercased with the lowercased
                                // value, without trimming. So a file holding "Classic" matches
                                // "classic", but one holding "Classic" plus a newline does not. An
                                // empty file never matches.
                                if (setname != "" && setname.ToLower() == value.ToLower())
                                {
                                    setfolder = dir;
                                    // This break leaves only the file loop; the check below then
                                    // leaves the folder loop. The first matching folder in the
                                    // order GetDirectories returns wins.
                                    break;
                                }
                            }
                        }
                        if (setfolder != "")
                        {
                            break;
                        }
                    }
                    try
                    {
                        // If no set matched, setfolder is still empty and the copy throws; false
                        // is returned then, without the cache message.
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(setfolder, dstdir, true);
                    }
                    catch (Exception ex)
                    {
                        return false;
                    }
                    // Shown only after the copy succeeded.
                    pageCommands.Add("popmessage", "You may need to clear your browser cache or refresh your web browser to see the new icon set");
                }
            }
            catch (Exception ex)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Accepts every change and does nothing, whatever post is.
        /// </summary>
        public bool PostTunnelServerSetChanged(string varName, string value, bool post)
        {
            return true;
        }

        // Time Zone
        private void GetTimeZoneSetting()
        {
            // Reads the system time zone name and removes every CR and LF, so "Europe/Paris\n"
            // becomes "Europe/Paris". Any failure, such as a missing file, is swallowed, and the
            // global keeps its previous value.
            try
            {
                Global_Vars.gLocationTimeZone = File.ReadAllText("/etc/timezone");
                Global_Vars.gLocationTimeZone = Global_Vars.gLocationTimeZone.Replace("\r", "");
                Global_Vars.gLocationTimeZone = Global_Vars.gLocationTimeZone.Replace("\n", "");
            }
            catch (Exception ex)
            {
            }
        }

        public bool PostTimeZoneChange(string varName, string value, bool post)
        {
            // Only gLocationTimeZone is acted on. The zone name goes into /etc/timezone, and the
            // matching zoneinfo file is copied over /etc/localtime. Every path returns true,
            // including rejected names and errors.
            bool ReturnValue = true;
            if (post)
            {
                if (varName == "gLocationTimeZone")
                {
                    try
                    {
                        string zoneFile = "";
                        if (!string.IsNullOrEmpty(value))
                        {
                            // GetFullPath resolves ".." and keeps the trailing slash, so a name
                            // like "Europe/Paris" becomes "/usr/share/zoneinfo/Europe/Paris" and
                            // passes the prefix check below.
                            string zoneinfoDir = Path.GetFullPath("/usr/share/zoneinfo/");
                            zoneFile = Path.GetFullPath(Path.Combine(zoneinfoDir, value));
                            // "../x" resolves to "/usr/share/x". An absolute name like "/tmp/zone"
                            // is returned unchanged by Path.Combine. Both fail this check, are
                            // logged, and return before either system file is touched.
                            if (!zoneFile.StartsWith(zoneinfoDir, StringComparison.Ordinal))
                            {
                                Global_Utils.WriteMon("Error", "Setting system timezone: invalid time zone " + value);
                                return ReturnValue;
                            }
                        }
                        // Written before the copy, so if the copy throws, /etc/timezone already
                        // holds the new name and the error is only logged.
                        File.WriteAllText("/etc/timezone", value);
                        // An empty value writes an empty /etc/timezone and leaves /etc/localtime
                        // unchanged.
                        if (!string.IsNullOrEmpty(value))
                        {
                            Console.WriteLine("Copy: /usr/share/zoneinfo/" + value);
                            File.Copy(zoneFile, "/etc/localtime", true);
                        }
                        // Reached only when both the write and the copy succeed.
                        pageCommands.Add("popmessage", "The system will need to be restarted before any Time Zone changes will take affect.");
                    }
                    catch (Exception e1)
                    {
                        Global_Utils.WriteMon("Error", "Setting system timezone: " + e1.Message);
                    }
                }
            }
            return ReturnValue;
        }


		// WIFI 
        public bool PostWIFISettingsChange(string varName, string value, bool post)
        {
            // A post saves the field and sets the four static address inputs to match gWIFIDHCP.
            // It then writes the WIFI keyfile and shows a restart notice. A non-post call decides
            // whether the field is enabled.
            bool ReturnValue = true; // always refresh this setteings page - so out true by default

			if (post)
            {
				SettingsManager.setVar("Settings", varName, value);

				// disable those settings if dhcp is enabled and vice versa for manivual settings

                if (Global_Vars.gWIFIDHCP)
                {
                    this.propertySet.Add("SETRESET_gWIFIIPAddress_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gWIFIIPSubnetMask_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gWIFIIPGateway_ID598385", "addattr=disabled=disabled");
					this.propertySet.Add("SETRESET_gWIFIIPDNS_ID598385", "addattr=disabled=disabled");
                }
                else
                {
                    this.propertySet.Add("SETRESET_gWIFIIPAddress_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gWIFIIPSubnetMask_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gWIFIIPGateway_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gWIFIIPDNS_ID598385", "removeattr=disabled");
				}


				// These run after setVar. SaveWIFIIPSetting builds every key from Global_Vars
				// rather than from its arguments. SaveEthernetSetting returns at once for any name
				// that is not an Ethernet field, so WIFI fields write nothing there.
				SaveWIFISettings();

				SaveWIFIIPSetting(varName, value);
				SaveEthernetSetting(varName, value);

				pageCommands.Add("popmessage", "The system will need to be restarted before any WIFI settings will take effect.");

				// The post path returns false in every case, after the notice is queued.
				return false;
			}

			// When dhcp is enabled disable web UI for all the static settings

			switch (varName)
			{
				case "gWIFIIPAddress":
				case "gWIFIIPSubnetMask":
				case "gWIFIIPGateway":
				case "gWIFIIPDNS":

					// The four static fields are enabled only while DHCP is off.
					if (Global_Vars.gWIFIDHCP)
					{
						ReturnValue = false;
					}
					else
					{
						ReturnValue = true;
					}

					break;

				default:
					// All WIFI fields other than the four static fields are enabled only
					// when WIFI_Installed is true.
					if (WIFI_Installed)
					{
						ReturnValue = true;
					}
					else
					{
						ReturnValue = false;
					}

					break;
			}

            return ReturnValue;
		}

		private void SaveWIFISettings()
		{
		}

        public bool PostEthernetSettingsChange(string varName, string value, bool post)
        {
            // A post saves the field, sets the four static inputs to match gEthDHCP, and writes
            // the wired keyfile. In manual mode it first writes any stored address values not yet
            // written. It then shows a restart notice and returns false.
            bool ReturnValue = true; // always refresh this setteings page - so out true by default

			if (post)
            {
                SettingsManager.setVar("Settings", varName, value);

				// disable those settings if dhcp is enabled and vice versa for manual settings

                if (Global_Vars.gEthDHCP)
                {
                    this.propertySet.Add("SETRESET_gIPAddress_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gIPSubnetMask_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gIPGateway_ID598385", "addattr=disabled=disabled");
                    this.propertySet.Add("SETRESET_gIPDNS_ID598385", "addattr=disabled=disabled");
                }
                else
                {
                    this.propertySet.Add("SETRESET_gIPAddress_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gIPSubnetMask_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gIPGateway_ID598385", "removeattr=disabled");
                    this.propertySet.Add("SETRESET_gIPDNS_ID598385", "removeattr=disabled");

                    // The found_ flags are read only here. On a manual-mode post, each one still
                    // false causes one extra write of its stored value. Setting all three to true
                    // afterwards means later posts skip these writes. Each call rebuilds address1
                    // from the globals.
                    if (found_ipaddress == false)
                    {
                        SaveEthernetSetting("gIPAddress", Global_Vars.gIPAddress);
                    }

                    if (found_gateway == false)
                    {
                        SaveEthernetSetting("gIPGateway", Global_Vars.gIPGateway);
                    }

                    if (found_netmask == false)
                    {
                        SaveEthernetSetting("gIPSubnetMask", Global_Vars.gIPSubnetMask);
                    }

                    found_ipaddress = true;
                    found_gateway = true;
                    found_netmask = true;
                }

                // Writes the changed field itself last. gIPDNS writes only the dns key, and the
                // other Ethernet names rewrite the method and address1.
                SaveEthernetSetting(varName, value);

                pageCommands.Add("popmessage", "The system will need to be restarted before any Ethernet settings will take affect.");

                return false;
            }

            // When dhcp is enabled disable web UI for all the static settings

            switch (varName)
            {
                // With Ethernet DHCP on, all four static fields, including DNS, are disabled.
                case "gIPAddress":
                case "gIPSubnetMask":
                case "gIPGateway":
                case "gIPDNS":

                    if (Global_Vars.gEthDHCP)
                    {
                        ReturnValue = false;
                    }
                    else
                    {
                        ReturnValue = true;
                    }

                    break;

                default:
                    // Non-static Ethernet fields are always enabled, unlike the WIFI handler,
                    // which checks WIFI_Installed.
                    ReturnValue = true;

                    break;
            }

            return ReturnValue;
        }

        private void SaveWIFIIPSetting(string setting, string value)
        {
            // Each WriteFile call updates one key in the NetworkManager connection file named
            // below; keys not written here are left unchanged.
            CiniFile INI = new CiniFile();

            INI.INIFile = "/etc/NetworkManager/system-connections/Wi-Fi connection 1";

            // SSID, key-mgmt and psk are written only when the SSID and the phrase are both
            // non-empty. gWIFISecurity is written as stored.
            if (Global_Vars.gWIFISSID != "" & Global_Vars.gWIFIPhrase != "")
            {
                INI.WriteFile("802-11-wireless", "ssid", Global_Vars.gWIFISSID);
                INI.WriteFile("802-11-wireless-security", "key-mgmt", Global_Vars.gWIFISecurity);
                INI.WriteFile("802-11-wireless-security", "psk", Global_Vars.gWIFIPhrase);
            }


            // With DHCP the method is set to auto, and any address1 or dns keys already in the
            // file are left as they were.
            if (Global_Vars.gWIFIDHCP)
            {
                INI.WriteFile("ipv4", "method", "auto");
            }
            else
            {
                INI.WriteFile("ipv4", "method", "manual");
                INI.WriteFile("ipv4", "psk", Global_Vars.gWIFISSID);

                var MASK = Global_Vars.gWIFIIPSubnetMask;

                string temp = Global_Vars.gWIFIIPAddress;

                if (MASK == "255.255.255.255")
                { temp = temp + "/32"; }
                else if (MASK == "255.255.255.0")
                { temp = temp + "/24"; }
                else if (MASK == "255.255.0.0")
                { temp = temp + "/16"; }
                else if (MASK == "255.0.0.0")
                { temp = temp + "/8"; }
                else
                { temp = temp + ConverMask(MASK); }

                temp = temp + "," + Global_Vars.gWIFIIPGateway;
                INI.WriteFile("ipv4", "address1", temp);

                INI.WriteFile("ipv4", "dns", Global_Vars.gWIFIIPDNS);
            }
        }

        private void SaveEthernetSetting(string setting, string value)
        {
            // The wired connection's keyfile, written like the Wi-Fi one above from the settings
            // already set; a name that is not an Ethernet field writes nothing.
            if (setting != "gEthDHCP" && setting != "gIPAddress" && setting != "gIPSubnetMask" && setting != "gIPGateway" && setting != "gIPDNS")
            {
                return;
            }

            CiniFile INI = new CiniFile();

            INI.INIFile = "/etc/NetworkManager/system-connections/Wired connection 1";

            if (Global_Vars.gEthDHCP)
            {
                INI.WriteFile("ipv4", "method", "auto");
            }
            else
            {
                INI.WriteFile("ipv4", "method", "manual");

                // In manual mode gIPDNS writes only dns. Every other accepted name, gEthDHCP
                // included, rewrites address1 from the globals.
                if (setting == "gIPDNS")
                {
                    INI.WriteFile("ipv4", "dns", value);
                }
                else
                {
                    INI.WriteFile("ipv4", "address1", Global_Vars.gIPAddress + ConverMask(Global_Vars.gIPSubnetMask) + "," + Global_Vars.gIPGateway);
                }
            }
        }

        private string ConverMask(string subnetmask)
        {
            string ReturnValue = "";
            try
            {
                // The mask must match exactly, with no extra spaces.
                if (subnetmask == "255.255.255.255")
                {
                    ReturnValue = "/32";
                }
                else if (subnetmask == "255.255.255.254")
                {
                    ReturnValue = "/31";
                }
                else if (subnetmask == "255.255.255.252")
                {
                    ReturnValue = "/30";
                }
                else if (subnetmask == "255.255.255.248")
                {
                    ReturnValue = "/29";
                }
                else if (subnetmask == "255.255.255.240")
                {
                    ReturnValue = "/28";
                }
                else if (subnetmask == "255.255.255.224")
                {
                    ReturnValue = "/27";
                }
                else if (subnetmask == "255.255.255.192")
                {
                    ReturnValue = "/26";
                }
                else if (subnetmask == "255.255.255.128")
                {
                    ReturnValue = "/25";
                }
                else if (subnetmask == "255.255.255.0")
                {
                    ReturnValue = "/24";
                }
                else if (subnetmask == "255.255.254.0")
                {
                    ReturnValue = "/23";
                }
                else if (subnetmask == "255.255.252.0")
                {
                    ReturnValue = "/22";
                }
                else if (subnetmask == "255.255.248.0")
                {
                    ReturnValue = "/21";
                }
                else if (subnetmask == "255.255.240.0")
                {
                    ReturnValue = "/20";
                }
                else if (subnetmask == "255.255.224.0")
                {
                    ReturnValue = "/19";
                }
                else if (subnetmask == "255.255.192.0")
                {
                    ReturnValue = "/18";
                }
                else if (subnetmask == "255.255.128.0")
                {
                    ReturnValue = "/17";
                }
                else if (subnetmask == "255.255.0.0")
                {
                    ReturnValue = "/16";
                }
                else if (subnetmask == "255.254.0.0")
                {
                    ReturnValue = "/15";
                }
                else if (subnetmask == "255.252.0.0")
                {
                    ReturnValue = "/14";
                }
                else if (subnetmask == "255.248.0.0")
                {
                    ReturnValue = "/13";
                }
                else if (subnetmask == "255.240.0.0")
                {
                    ReturnValue = "/12";
                }
                else if (subnetmask == "255.224.0.0")
                {
                    ReturnValue = "/11";
                }
                else if (subnetmask == "255.192.0.0")
                {
                    ReturnValue = "/10";
                }
                else if (subnetmask == "255.128.0.0")
                {
                    ReturnValue = "/9";
                }
                else if (subnetmask == "255.0.0.0")
                {
                    ReturnValue = "/8";
                }
                else if (subnetmask == "254.0.0.0")
                {
                    ReturnValue = "/7";
                }
                else if (subnetmask == "252.0.0.0")
                {
                    ReturnValue = "/6";
                }
                else if (subnetmask == "248.0.0.0")
                {
                    ReturnValue = "/5";
                }
                else if (subnetmask == "240.0.0.0")
                {
                    ReturnValue = "/4";
                }
                else if (subnetmask == "224.0.0.0")
                {
                    ReturnValue = "/3";
                }
                else if (subnetmask == "192.0.0.0")
                {
                    ReturnValue = "/2";
                }
                else if (subnetmask == "128.0.0.0")
                {
                    ReturnValue = "/1";
                }
                else if (subnetmask == "0.0.0.0")
                {
                    ReturnValue = "/0";
                }
            }
            catch (Exception e1)
            {
            }

            return ReturnValue;
        }
    }
}
