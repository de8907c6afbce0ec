/*
 * Declares the setup page builder on top of clsPageBuilder, keeping per-instance string and flag
 * state and handing its page name to the base constructor.
 */
using System.Net.Sockets;
using System.Reflection;
using HomeSeer.PluginSdk.Logging;
using Scheduler.PageBuilderAndMenu;
using Scheduler;
using System.Web;

using System.Management;
using Scheduler.Classes;
using System.Security.Principal;
using System.Security.Cryptography.X509Certificates;

namespace SyvoNia
{
    [System.Reflection.Obfuscation(Exclude = true, ApplyToMembers = true)]
	partial class WebUISetup : clsPageBuilder
	{
		#region "private vars"

		/// <summary>
		/// Kept as CSS declaration text, ready to place in a style attribute.
		/// </summary>
		const string LEFT_CELL_WIDTH = "width:300px";

		public const string PAGE_NAME = "setup";

		SetupLayout.TabLayoutHolder TabLayout;
		string new_user = "";
		string new_pass = "";
		string user_rights_new = "";
		bool upload_complete = false;
		bool WIFI_Installed = false;
		bool found_gateway = false;
		bool found_netmask = false;
		bool found_ipaddress = false;
		string gLogColorMessage = "";

		#endregion
		/// <summary>
		/// Only forwards the name, so every field keeps its initializer: strings start empty and
		/// flags start false.
		/// </summary>
		public WebUISetup(string pagename) :
			base(pagename)
		{
		}
	}
}
