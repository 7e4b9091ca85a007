/*
 * Main window of a test client for OPC XML-DA servers. It keeps one shared XmlServer object,
 * configures it from the saved options and the chosen credentials, and reacts when the user
 * changes the service URL. CreateServerInstance is the only code here that creates the server
 * object or reapplies its settings: it sets authentication, timeouts, OPC-specific options and
 * proxy on every call. GetServiceURL supplies the configured URL and, on first use, starts a
 * thread that requests the server status every five seconds through CreateServerInstance.
 * Selecting a new URL disposes the server and clears the browse views, asking first when
 * subscription handles are listed. Form1_Load must run before CreateServerInstance because it
 * creates the credentials object that method reads.
 */
using System;
using System.Threading;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using xmldanet;
using xmldanet.xmlda;

namespace OpcDXClient
/// <summary>
/// Test Client for OPC-XML-DA Servers
/// </summary>
{
	[System.Security.Permissions.ReflectionPermission(System.Security.Permissions.SecurityAction.Demand, Unrestricted=true)]
	[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, Flags=System.Security.Permissions.SecurityPermissionFlag.AllFlags)]
	public partial class Form1 : System.Windows.Forms.Form
	{
		/// <summary>
		/// The control fields below are created and laid out by InitializeComponent, which the
		/// constructor calls before it attaches any handlers.
		/// </summary>
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.MenuItem menuItem15;
		private System.Windows.Forms.MenuItem menuHelp;
		private System.Windows.Forms.MenuItem menuHelpUsage;
		private System.Windows.Forms.MenuItem menuHelpGetStatus;
		private System.Windows.Forms.MenuItem menuHelpBrowse;
		private System.Windows.Forms.MenuItem menuHelpRead;
		private System.Windows.Forms.MenuItem menuHelpWrite;
		private System.Windows.Forms.MenuItem menuHelpAbout;
		private System.Windows.Forms.ContextMenu ctxMenuRWDataItem;
		private System.Windows.Forms.MenuItem menuRWItemAdd;
		private System.Windows.Forms.MenuItem menuRWItemClear;
		private System.Windows.Forms.ContextMenu ctxMenuRWDataValue;
		private System.Windows.Forms.MenuItem menuRWValueClear;
		private System.Windows.Forms.ContextMenu ctxMenuRWDataError;
		private System.Windows.Forms.MenuItem menuRWErrorClear;
		private System.Windows.Forms.StatusBar statusBar1;
		/// <summary>
		/// The same panel is also exposed through the static statusBarAccessInfo field, which the
		/// constructor assigns.
		/// </summary>
		public System.Windows.Forms.StatusBarPanel statusBarAccess;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.MenuItem menuHelpTrouble;
		private System.Windows.Forms.MenuItem menuItem2;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.MenuItem menuItem7;
		private System.Windows.Forms.MenuItem menuAddSubsAdd;
		private System.Windows.Forms.MenuItem menuAddSubsClear;
		private System.Windows.Forms.ContextMenu ctxAddSubscriptionItem;
		private System.Windows.Forms.ContextMenu cmAddSubsErr;
		private System.Windows.Forms.MenuItem menuAddSubsErrClear;
		private System.Windows.Forms.ContextMenu ctxGetProperties;
		private System.Windows.Forms.MenuItem menuGetPropAdd;
		private System.Windows.Forms.MenuItem menuItem16;
		private System.Windows.Forms.MenuItem menuGetPropClear;
		private System.Windows.Forms.StatusBarPanel statusBarSpace;
		/// <summary>
		/// Shows the configured service URL; it is set at construction and again whenever a new URL
		/// is accepted.
		/// </summary>
		private System.Windows.Forms.StatusBarPanel statusBarURL;
		private System.Windows.Forms.ColumnHeader lvRWcolName;
		private System.Windows.Forms.ColumnHeader lvRWcolValue;
		private System.Windows.Forms.ColumnHeader lvRWcolErrors;
		private System.Windows.Forms.ColumnHeader lvRWcolQuality;
		private System.Windows.Forms.ColumnHeader lvRWcolTimestamp;
		private System.Windows.Forms.ColumnHeader chSubsMgtItemName;
		private System.Windows.Forms.ColumnHeader chSubsMgtError;
		private System.Windows.Forms.ColumnHeader chRefreshName;
		private System.Windows.Forms.ColumnHeader chRefreshValues;
		private System.Windows.Forms.ColumnHeader chRefreshErrors;
		private System.Windows.Forms.ColumnHeader chRefreshQuality;
		private System.Windows.Forms.ColumnHeader chRefreshTimestamp;
		private System.Windows.Forms.MenuItem menuFile;
		private System.Windows.Forms.MenuItem menuItem13;
		private System.Windows.Forms.MenuItem menuExit;
		private System.Windows.Forms.SaveFileDialog saveFileDialog1;
		private System.Windows.Forms.OpenFileDialog openFileDialog1;
		private System.Windows.Forms.MenuItem menuItem10;
		private System.Windows.Forms.ContextMenu ctxSelectedItems;
		private System.Windows.Forms.MenuItem miCopyRWList;
		private System.Windows.Forms.MenuItem miAddRWList;
		private System.Windows.Forms.MenuItem miCopySubscrList;
		private System.Windows.Forms.MenuItem miAddSubscrList;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem miCopyPropertyList;
		private System.Windows.Forms.MenuItem miAddPropertyList;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Panel panel20;
		private System.Windows.Forms.Label label13;
		private System.Windows.Forms.Panel panel22;
		private System.Windows.Forms.Panel panel21;
		/// <summary>
		/// The trimmed and normalized text of this combo box is compared with the connected
		/// server's URL to detect a change of server. URLs the user enters are inserted at the top
		/// of its list.
		/// </summary>
		public System.Windows.Forms.ComboBox cbServiceUrl;
		private System.Windows.Forms.ImageList ilTabPages;
		private System.Windows.Forms.MenuItem menuOptions;
		private System.Windows.Forms.ColumnHeader columnHeader16;
		private System.Windows.Forms.ColumnHeader columnHeader17;
		private System.Windows.Forms.ColumnHeader columnHeader18;
		private System.Windows.Forms.ColumnHeader columnHeader19;
		private System.Windows.Forms.ColumnHeader columnHeader20;
		private System.Windows.Forms.ColumnHeader columnHeader21;
		private System.Windows.Forms.ColumnHeader columnHeader22;
		private System.Windows.Forms.ColumnHeader columnHeader23;
		private System.Windows.Forms.ColumnHeader columnHeader24;
		private System.Windows.Forms.ColumnHeader columnHeader25;
		private System.Windows.Forms.ColumnHeader columnHeader26;
		private System.Windows.Forms.ColumnHeader columnHeader27;
		private System.Windows.Forms.ColumnHeader columnHeader28;
		private System.Windows.Forms.ColumnHeader columnHeader29;
		private System.Windows.Forms.ColumnHeader columnHeader30;
		private System.Windows.Forms.ColumnHeader columnHeader31;
		private System.Windows.Forms.ContextMenu ctxMenuWDataItem;
		private System.Windows.Forms.MenuItem menuWItemAdd;
		private System.Windows.Forms.MenuItem menuItem4;
		private System.Windows.Forms.MenuItem menuWItemClear;
		private System.Windows.Forms.ContextMenu ctxMenuWDataValue;
		private System.Windows.Forms.MenuItem menuWValueClear;
		private System.Windows.Forms.ContextMenu ctxMenuWDataError;
		private System.Windows.Forms.MenuItem menuWErrorClear;
		private System.Windows.Forms.MenuItem miCopyWList;
		private System.Windows.Forms.MenuItem menuItem5;
		private System.Windows.Forms.MenuItem miAddWList;
		private System.Windows.Forms.MenuItem menuHelpOptions;
		private System.Windows.Forms.ContextMenu ctxSelectedBranches;
		private System.Windows.Forms.MenuItem miBrCopyRead;
		private System.Windows.Forms.MenuItem miBrAddRead;
		private System.Windows.Forms.MenuItem menuItem8;
		private System.Windows.Forms.MenuItem miBrCopyWrite;
		private System.Windows.Forms.MenuItem miBrAddWrite;
		private System.Windows.Forms.MenuItem menuItem12;
		private System.Windows.Forms.MenuItem miBrCopySubscr;
		private System.Windows.Forms.MenuItem miBrAddSubscr;
		private System.Windows.Forms.MenuItem menuItem19;
		private System.Windows.Forms.MenuItem miBrCopyProp;
		private System.Windows.Forms.MenuItem miBrAddProp;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem menuItem9;
		private System.Windows.Forms.MenuItem menuHelpSubscriptions;
		private System.Windows.Forms.MenuItem menuHelpProperties;
		private System.Windows.Forms.MenuItem menuHelpRefresh;
		private System.Windows.Forms.MenuItem menuHelpBrowseDA;
		private System.Windows.Forms.MenuItem menuHelpDA;
		private System.Windows.Forms.Button btnBrowseTree;
		private System.Windows.Forms.TabControl tpXmlDA;
		private System.Windows.Forms.TabPage pageReadWrite;
		private System.Windows.Forms.Panel panel33;
		private System.Windows.Forms.ListView lvRWData;
		private System.Windows.Forms.ColumnHeader colPath;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		private System.Windows.Forms.ColumnHeader columnHeader8;
		private System.Windows.Forms.Panel panel30;
		private System.Windows.Forms.Panel panel32;
		private System.Windows.Forms.TextBox tbCmdResult;
		private System.Windows.Forms.Panel panel31;
		private System.Windows.Forms.Button buttRead;
		private System.Windows.Forms.TabPage pageSubscriptions;
		private System.Windows.Forms.Panel panel36;
		private System.Windows.Forms.ListView lvSubscriptionAdd;
		private System.Windows.Forms.ColumnHeader columnHeader37;
		private System.Windows.Forms.ColumnHeader columnHeader9;
		private System.Windows.Forms.ColumnHeader columnHeader10;
		private System.Windows.Forms.Panel panel34;
		private System.Windows.Forms.CheckBox cbValuesOnReturn;
		private System.Windows.Forms.TextBox tbPingrate;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.TextBox tbDeadband;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.TextBox tbSamplingRate;
		private System.Windows.Forms.CheckBox cbBuffering;
		private System.Windows.Forms.Button buttSubscriptionCancel;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox cbSelHandle;
		private System.Windows.Forms.Button buttSubscriptionAdd;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TabPage pageWrite;
		private System.Windows.Forms.ListView lvWData;
		private System.Windows.Forms.ColumnHeader columnHeader35;
		private System.Windows.Forms.ColumnHeader columnHeader32;
		private System.Windows.Forms.ColumnHeader columnHeader33;
		private System.Windows.Forms.ColumnHeader columnHeader34;
		private System.Windows.Forms.Panel panel5;
		private System.Windows.Forms.TextBox tbWriteResult;
		private System.Windows.Forms.Panel panel37;
		private System.Windows.Forms.Button buttWrite;
		private System.Windows.Forms.TabPage pageSubscriptionPoll;
		private System.Windows.Forms.Panel panel29;
		private System.Windows.Forms.ListView lvRefresh;
		private System.Windows.Forms.ColumnHeader columnHeader36;
		private System.Windows.Forms.ColumnHeader columnHeader11;
		private System.Windows.Forms.ColumnHeader columnHeader12;
		private System.Windows.Forms.ColumnHeader columnHeader13;
		private System.Windows.Forms.ColumnHeader columnHeader14;
		private System.Windows.Forms.ColumnHeader columnHeader15;
		private System.Windows.Forms.Panel panel25;
		private System.Windows.Forms.Panel panel28;
		private System.Windows.Forms.TextBox tbRefreshRslt;
		private System.Windows.Forms.Panel panel27;
		private System.Windows.Forms.CheckBox chkKeepOld;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.NumericUpDown numAutoRefreshInterval;
		private System.Windows.Forms.CheckBox chkAutoRefresh;
		private System.Windows.Forms.Button btnRefreshClear;
		private System.Windows.Forms.Button buttRefreshCancel;
		private System.Windows.Forms.TextBox tbWaitTime;
		private System.Windows.Forms.Label label10;
		private System.Windows.Forms.TextBox tbHoldTime;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.Button buttRefresh;
		private System.Windows.Forms.Panel panel26;
		/// <summary>
		/// A non-zero item count here makes both URL-change paths ask for confirmation before the
		/// server is replaced.
		/// </summary>
		public System.Windows.Forms.CheckedListBox clSubsHandles;
		private System.Windows.Forms.CheckBox cbAllItems;
		private System.Windows.Forms.Label label11;
		private System.Windows.Forms.TabPage pageGetStatus;
		private System.Windows.Forms.Panel panel13;
		private System.Windows.Forms.TextBox tbCmdSrvStatus;
		private System.Windows.Forms.Panel panel12;
		private System.Windows.Forms.Button buttGetStatus;
		private System.Windows.Forms.TabPage tpGetProperties;
		private System.Windows.Forms.Panel panel11;
		private System.Windows.Forms.ListView lvProperties;
		private System.Windows.Forms.ColumnHeader columnHeader38;
		private System.Windows.Forms.ColumnHeader coluPropItem;
		private System.Windows.Forms.ColumnHeader coluPropId;
		private System.Windows.Forms.ColumnHeader coluPropValErr;
		private System.Windows.Forms.ColumnHeader coluPropDescr;
		private System.Windows.Forms.Panel panel7;
		private System.Windows.Forms.Panel panel10;
		private System.Windows.Forms.TextBox tbGetPropertiesResult;
		private System.Windows.Forms.Panel panel9;
		private System.Windows.Forms.CheckBox cbPropertyValues;
		private System.Windows.Forms.CheckBox cbAllProperties;
		private System.Windows.Forms.Button buttGetProperties;
		private System.Windows.Forms.Panel panel8;
		private System.Windows.Forms.CheckedListBox clbPropertyIds;
		private System.Windows.Forms.TabPage pageBrowse;
		private System.Windows.Forms.Panel panel17;
		private System.Windows.Forms.TextBox tbBrowse;
		private System.Windows.Forms.Panel panel14;
		private System.Windows.Forms.Panel panel16;
		private System.Windows.Forms.TextBox tbBrowseReply;
		private System.Windows.Forms.Panel panel15;
		private System.Windows.Forms.CheckBox cbBrowseProperties;
		private System.Windows.Forms.ComboBox cbBrowseItemPath;
		private System.Windows.Forms.GroupBox groupBox4;
		private System.Windows.Forms.RadioButton rbBrowseAll;
		private System.Windows.Forms.RadioButton rbBrowseItem;
		private System.Windows.Forms.RadioButton rbBrowseBranches;
		private System.Windows.Forms.CheckBox cbBrowseFullNames;
		private System.Windows.Forms.TextBox tbBrowseNameFilter;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.Button buttBrowse;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.Panel panel2;
		/// <summary>
		/// Cleared together with lvBrowseItems whenever the server object is dropped for another
		/// URL.
		/// </summary>
		public System.Windows.Forms.TreeView tvBrowseTree;
		private System.Windows.Forms.Panel panel4;
		private System.Windows.Forms.Splitter splitter5;
		private System.Windows.Forms.Splitter splitter1;
		private System.Windows.Forms.TextBox tbSubscriptionRslt;
		private System.Windows.Forms.Panel panel35;
		private System.Windows.Forms.Splitter splitter2;
		private System.Windows.Forms.ListView lvBrowseItems;
		private System.Windows.Forms.Button btnBrowseClearAll;
		private System.Windows.Forms.Button btnBrowseClear;
		private System.Windows.Forms.CheckBox chkBrowseAllInitially;
		private System.Windows.Forms.MenuItem menCredentials;
		private System.Windows.Forms.MenuItem menuBrowseOPC;
		private System.Windows.Forms.CheckBox chkWriteValuesOnly;
		private System.Windows.Forms.TextBox tbMaxAge;
		private System.Windows.Forms.Label label8;
		private System.Windows.Forms.ColumnHeader columnHeader39;
		private System.Windows.Forms.ColumnHeader columnHeader40;
		private System.Windows.Forms.MenuItem menuItemWSE3;
		private System.Windows.Forms.MenuItem menuSOAPSecurityOFF;
		private System.Windows.Forms.MenuItem menuSOAPSecurityON;
		private System.Windows.Forms.TextBox tbBrowseItemPath;
		private System.Windows.Forms.Label label14;
		private System.Windows.Forms.ColumnHeader columnHeader41;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label label12;
		private System.Windows.Forms.NumericUpDown nudBrowseMaxElements;
		/// <summary>
		/// Set by the constructor. The static status thread uses it to call CreateServerInstance on
		/// this window.
		/// </summary>
		public static Form1 MainForm;
		/// <summary>
		/// The single XmlServer in use. It is created lazily by CreateServerInstance and disposed
		/// and set to null on a URL change or when the window closes. A null value also ends the
		/// status thread's loop.
		/// </summary>
		private XmlServer srv;

		public bool SecureServerAccess = true;

		/// <summary>
		/// Sets up the window in this order: callback security, designer controls, static
		/// references, then the shared options. The options must exist before the status bar reads
		/// the configured URL from them.
		/// </summary>
		public Form1() {
			WinApi.InitializeCallbackSecurity();
			InitializeComponent();
			menuItemWSE3.Visible = false;
			// Some things have to be done, wich each change of the configuration options...
			MainForm               = this;
			statusBarAccessInfo    = statusBarAccess;
			// ConfigOptions is built only while firstTime is set, and firstTime is then cleared.
			// Later constructions reuse the same static Options object.
			if(firstTime) {
				Options = new ConfigOptions();
				firstTime = false;
			}

			statusBarURL.Text      = Options.config.ServiceURL;

			// The tree and the browse item list share one image list, so image indexes mean the
			// same in both views.
			tvBrowseTree.ImageList = Images.Instance.ImageList;
			lvBrowseItems.SmallImageList = Images.Instance.ImageList;

			// event handling 
			buttGetStatus.Click        += new System.EventHandler(this.ButtonGetSrvStatus_Click);
			buttBrowse.Click           += new System.EventHandler(this.ButtonBrowse_Click);
			buttSubscriptionAdd.Click  += new System.EventHandler(this.ButtonSubscriptionAdd_Click);
			buttSubscriptionCancel.Click += new System.EventHandler(this.ButtonSubscriptionCancel_Click);
			buttRefresh.Click          += new System.EventHandler(this.ButtonRefresh_Click);
			buttRefreshCancel.Click    += new System.EventHandler(this.ButtonRefreshCancel_Click);
			buttGetProperties.Click    += new System.EventHandler(this.ButtonGetProperties_Click);

			menuExit.Click          += new System.EventHandler(this.menuItemExit_Click);
			menuHelpAbout.Click      += new System.EventHandler(this.menuHelpAbout_Click);
			menuHelpUsage.Click     += new System.EventHandler(this.menuHelpUsage_Click);
			menuHelpOptions.Click    += new System.EventHandler(this.menuHelpOptions_Click);
			menuHelpTrouble.Click	+= new System.EventHandler(this.menuHelpTrouble_Click);

			menuHelpGetStatus.Click  += new System.EventHandler(this.menuHelpGetStatus_Click);
			menuHelpBrowse.Click     += new System.EventHandler(this.menuHelpBrowse_Click);
			menuHelpWrite.Click     += new System.EventHandler(this.menuHelpWrite_Click);

			// FullRowSelect lets a click anywhere in a row select that row. Each list view gets
			// click and column-click handlers here.
			lvRWData.FullRowSelect = true;
			lvRWData.ColumnClick      += new System.Windows.Forms.ColumnClickEventHandler(this.lvRWData_ColClick);
			lvRWData.Click            += new System.EventHandler(this.lvRWData_Click);
			tbBrowse.Click            += new System.EventHandler(this.tbBrowse_Click); 
			cbBrowseItemPath.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.cbBrowseItemPath_KeyPress);
			menuRWItemAdd.Click       += new System.EventHandler(this.menuRWItemAdd_Click);
			menuRWItemClear.Click     += new System.EventHandler(this.menuRWItemClear_Click);
			menuRWValueClear.Click    += new System.EventHandler(this.menuRWValueClear_Click);
			menuRWErrorClear.Click    += new System.EventHandler(this.menuRWErrorClear_Click);

			lvSubscriptionAdd.FullRowSelect = true;
			lvSubscriptionAdd.ColumnClick  += new System.Windows.Forms.ColumnClickEventHandler(this.lvSubscriptionAdd_ColClick);
			lvSubscriptionAdd.Click        += new System.EventHandler(this.lvSubscriptionAdd_Click);
			menuAddSubsAdd.Click           += new System.EventHandler(this.menuAddSubsAdd_Click);
			menuAddSubsClear.Click         += new System.EventHandler(this.menuAddSubsClear_Click);
			menuAddSubsClear.Click         += new System.EventHandler(this.menuAddSubsClear_Click);
			menuAddSubsErrClear.Click      += new System.EventHandler(this.menuAddSubsErrClear_Click);	
			cbSelHandle.SelectedIndexChanged += new System.EventHandler(this.cbSelHandle_SelChanged);

			tpGetProperties.Paint          += new System.Windows.Forms.PaintEventHandler(this.tpGetProperties_Paint);
			lvProperties.FullRowSelect     = true;
			lvProperties.Click             += new System.EventHandler(this.lvProperties_Click);
			lvProperties.ColumnClick       += new System.Windows.Forms.ColumnClickEventHandler(this.lvProperties_ColClick);
			menuGetPropAdd.Click           += new System.EventHandler(this.menuGetPropAdd_Click);
			menuGetPropClear.Click         += new System.EventHandler(this.menuGetPropClear_Click);

		}

		/// <summary>
		/// Static copy of the statusBarAccess panel, assigned in the constructor.
		/// </summary>
		public static StatusBarPanel statusBarAccessInfo;
		/// <summary>
		/// Shared configuration form. Its config supplies the URL, locale, timeouts and OPC
		/// settings, and persist() saves changes.
		/// </summary>
		public static ConfigOptions Options;
		/// <summary>
		/// Filled with defaults in Form1_Load and edited through the credentials dialog.
		/// CreateServerInstance reads its Mode, User, Password and Domain on every call.
		/// </summary>
		public static AuthenticationCredentials ServerAccessCredentials;
		public static ProxyServer ServerAccessProxyServer;
		/// <summary>
		/// Started at most once by GetServiceURL, while this field is still null.
		/// </summary>
		private static Thread StatusCallThread;
		private object RefreshAsyncState = null;

		/// <summary>
		/// Returns the stored URL unchanged; callers normalize it themselves. The first call made
		/// while CheckServerState is on also starts the status thread. That is deferred to this
		/// point because Options must already exist.
		/// </summary>
		public static string GetServiceURL()
        {
			// start this here, as we need an instance of Options already
			if(Options.config.CheckServerState & StatusCallThread==null) {
				StatusCallThread = new Thread(new ThreadStart(PeriodicStatusCallsThread));
				StatusCallThread.Name = "Periodic Status Calls";
				StatusCallThread.Start();
			}
			return Options.config.ServiceURL;
		}
		/// <summary>
		/// Loops only while CheckServerState is on and the shared server reference is non-null. If
		/// the reference is null when the thread starts, the thread ends at once. Setting srv to
		/// null (on close or on a URL change) stops it at its next check.
		/// </summary>
		private static void PeriodicStatusCallsThread() {
			while(Options.config.CheckServerState & instanceHelper.srv!=null) {
				// Waits 5000 ms, i.e. five seconds, between status requests.
				Thread.Sleep(5000);
				// The conditions are tested again after the sleep, so a server dropped during the
				// wait skips the request.
				if(Options.config.CheckServerState & instanceHelper.srv!=null) {
					// Goes through CreateServerInstance instead of using the field directly, so
					// the current URL, credentials and timeouts are applied before each request.
					// The result is stored back into the shared reference.
					instanceHelper.srv = Form1.MainForm.CreateServerInstance();
					ServerStatus s;
					try {
						// The returned ServerStatus is not examined. Any exception is caught so
						// the loop keeps running after a failed request.
						instanceHelper.srv.GetStatus(Options.config.LocaleID, "Periodic Status Check", out s);
					}
					catch(Exception excp) {
						excp.ToString();
					}
				}
			}
		}
		/// <summary>
		/// Formats a time as hour:minute:second.milliseconds, with only the milliseconds padded.
		/// </summary>
		public string MsTimeString(System.DateTime time)
		{
			string ms = time.Millisecond.ToString();
			while(ms.Length < 3) ms = "0"+ms;
			// Hour, minute and second are not padded, so 09:05:03.007 is rendered as 9:5:3.007.
			return time.Hour.ToString() + ":" + time.Minute.ToString() + ":"
				+ time.Second.ToString()+ "." + ms;
		}

		/// <summary>
		/// Releases the server when the window closes. The null assignment also ends the status
		/// thread's loop, because instanceHelper refers to this same window.
		/// </summary>
		private void Form1_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if(srv!=null) {
				srv.Dispose();
				srv = null;
			}
		}

		/// <summary>
		/// Creates the static state that CreateServerInstance and the status thread depend on.
		/// Integrated mode with empty user, password and domain means the current Windows security
		/// context is used.
		/// </summary>
		private void Form1_Load(object sender, System.EventArgs e)
		{
			instanceHelper = this;
			ServerAccessCredentials = new AuthenticationCredentials();
			ServerAccessCredentials.Mode = AuthenticationMode.Integrated;
			ServerAccessCredentials.Domain = "";
			ServerAccessCredentials.Password = "";
			ServerAccessCredentials.User = "";

			ServerAccessProxyServer = new ProxyServer();
		}
		/// <summary>
		/// Set in Form1_Load. The static status thread reads and replaces the srv field of this
		/// instance.
		/// </summary>
		private static Form1 instanceHelper;

		private bool stopAutoRefreshThread = false;
		/// <summary>
		/// Browse tree helper; it is disposed whenever the server is replaced for another URL.
		/// </summary>
		private ShowBrowseTreeList btl;

		/// <summary>
		/// Returns the shared server, creating it on first use, and reapplies every connection
		/// setting on each call. When the URL in the combo box differs from the server's URL and
		/// subscriptions are listed, the user chooses between switching servers and restoring the
		/// old URL. Settings go to one of two paths. A URL starting with http: or net.tcp gets an
		/// unscaled timeout and proxy check. Any other URL gets OPC settings and may carry Basic
		/// credentials in its query string.
		/// </summary>
		public XmlServer CreateServerInstance()
		{
			// Create a new server, when not existing. However, when the
			// URL has been changed and there are subscriptions active, ask...
			if(srv == null) {
				// First call: the URL comes from the configuration, not from the combo box text.
				// GetServiceURL may start the status thread here.
				srv = new XmlServer(this, GetServiceURL());
				srv.Url = GetServiceURL();
			}
			else {
				string typedUrl = cbServiceUrl.Text.Trim();
				NormalizeUrl(ref typedUrl);
				// If the URL differs but no subscriptions are listed, the existing object is kept
				// at this point. Its Url is still overwritten further down with the configured
				// URL.
				if(srv.Url != typedUrl) {
					// URL was changed and there are subscriptions active. Ask...
					if(clSubsHandles.Items.Count>0) {
						DialogResult dr = MessageBox.Show("There are active subscription for a " +
							"different URL. Do you want to cancel the subscriptions and change to " +
							"the new server ?", "Server Access", MessageBoxButtons.YesNo,
							MessageBoxIcon.Question);
						// Yes: the browse views and the tree helper are discarded with the old
						// server, and a new XmlServer is built for the configured URL.
						if(dr==DialogResult.Yes) {
							tvBrowseTree.Nodes.Clear();
							lvBrowseItems.Items.Clear();
							if(btl != null) btl.Dispose();

							srv.Dispose();
							srv = new XmlServer(this, GetServiceURL());
						}	
						else {
							// No: the combo box shows the old server's URL again and the existing
							// object is kept.
							cbServiceUrl.Text = srv.Url;  // restore old value...							
						}
					}
				}
			}
			// support Basic and Integrated authentication
			if(ServerAccessCredentials.Mode==AuthenticationMode.Integrated) 
			{	
				// Integrated mode sends the credentials of the current Windows security context.
				srv.Credentials = System.Net.CredentialCache.DefaultCredentials;
			}
			else if(ServerAccessCredentials.Mode==AuthenticationMode.Basic)
			{		
				// Basic mode builds explicit network credentials from the values entered in the
				// credentials dialog.
				srv.Credentials = new System.Net.NetworkCredential(
					ServerAccessCredentials.User,ServerAccessCredentials.Password,
					ServerAccessCredentials.Domain);
			}
			// trying to encode Username, password and domain, when using Basic authentication
			string url = GetServiceURL();
			// Becomes true when the URL starts with neither http: nor net.tcp. It selects the
			// OPC-specific settings below in place of the HTTP timeout and proxy handling.
			bool udtcp = false;
			NormalizeUrl(ref url);
			// ToLower makes both prefix tests case-insensitive. The non-short-circuit & evaluates
			// both tests, which has no side effect here.
			if(!url.ToLower().StartsWith("http:") & !url.ToLower().StartsWith("net.tcp"))		// OPC specific network protocol ?
			{
				udtcp = true;
				// On this path the configured timeout is multiplied by 1000, so a setting of 30
				// becomes 30000.
				srv.Timeout = Options.config.XmlServerAccessTimeout*1000;
				// OPC connection options are copied from the configuration on every call, so
				// changes made in the Options dialog apply at the next server access.
				srv.OpcDaDisconnectIdleTime = Options.config.OpcServerReleaseDelay;
				srv.OpcDaWaitAfterConnect = Options.config.OpcWaitAfterConnect;
				srv.OpcDaWaitAfterAddItems = Options.config.OpcWaitAfterAddItems;
				srv.OpcDaReadFromDevice =  Options.config.OpcAllReadsFromDevice;
				// Credentials go into the query string only in Basic mode and only when the URL
				// has no '?' yet. A URL that already carries parameters is left unchanged.
				int pos = url.IndexOf("?");
				if(pos < 0 && ServerAccessCredentials.Mode==AuthenticationMode.Basic)
				{		
					string dom = null;
					if(ServerAccessCredentials.Domain!=null && ServerAccessCredentials.Domain!="") 
						dom= "&Domain="+ServerAccessCredentials.Domain;
					// Example: with user U, password P and domain D the URL gains
					// ?User=U&Password=P&Domain=D. With an empty domain the &Domain part is
					// omitted.
					url = url+"?User="+ServerAccessCredentials.User+"&Password="+
						ServerAccessCredentials.Password;
					if(dom!=null) url+=dom;
				}
			}
			// Assigned on every call, so the object ends up using the configured URL, plus any
			// credential query added above.
			srv.Url = url;
			// For http: and net.tcp URLs the configured timeout is used unscaled, and a proxy may
			// be set.
			if(!udtcp)
			{
				srv.Timeout = Options.config.XmlServerAccessTimeout;
				System.Net.WebProxy wp = new System.Net.WebProxy();
				// A proxy is set only when GetProxy returns an address different from the URL
				// itself. new Uri throws a UriFormatException for a string that is not an absolute
				// URI.
				System.Uri u = wp.GetProxy(new Uri(url));
				if(u.AbsoluteUri != url)
					srv.Proxy = new System.Net.WebProxy(u);
			}
			return srv;
		}
		public void NormalizeUrl(ref string url)
		{
			// User my have enterd the url minimized and teminated with asmx
			if(url.ToLower().EndsWith(".asmx") && !url.ToLower().StartsWith("http:"))
			{
				// prepend "//" if missing
				while(!url.ToLower().StartsWith("//")) url = url.Insert(0, "/");
				url = url.Insert(0, "http:");
			}
		}
		// Authetication credentials for Basic Authentication. If not required
		// just enter nothing...
		private void menCredentials_Click(object sender, System.EventArgs e)
		{
			// Passes the shared ServerAccessCredentials object to the dialog. CreateServerInstance
			// reads that object's fields on each call.
			Credentials crd = new Credentials(Form1.ServerAccessCredentials);
			// Placed 160 pixels right and 50 down from this window's top-left corner.
			crd.Location = this.Location + new System.Drawing.Size(160, 50);
			crd.ShowDialog();
		}
		private void menuItemExit_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		/// <summary>
		/// Enter adds the trimmed text to the front of the URL history, unless it is already
		/// listed, and saves the options. The server and the configured ServiceURL are not changed
		/// here.
		/// </summary>
		private void cbServiceUrl_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			// save the entered value in the URL list, but don't change the combo box
			if(e.KeyChar=='\r') 
			{
				if(isNewUrl(cbServiceUrl.Text.Trim()))
					cbServiceUrl.Items.Insert(0, cbServiceUrl.Text.Trim());
				Form1.Options.persist();
			}
		}

		/// <summary>
		/// Switches the configured service URL after a selection in the combo box. Any existing
		/// server is dropped so the next access connects to the new URL. Confirmation is asked only
		/// when subscription handles are listed for a server at a different URL.
		/// </summary>
		private void cbServiceUrl_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// don't even try when still initializing 
			if(!firstTime) {	
				// check if there is still a connection to this server...
				// If yes, ask the user
				bool cancelSubscriptions = true;
				// check notation
				string newUrl = cbServiceUrl.Text.Trim();
				NormalizeUrl(ref newUrl);
				// Asks only when a server object exists, its URL differs from the normalized new
				// one, and subscription handles are listed.
				if(srv!=null && srv.Url != newUrl && clSubsHandles.Items.Count>0) {
					DialogResult dr = MessageBox.Show("There are active subscription for a different URL. " +
						"Do you want to cancel the subscriptions and change to the new server ?","Server URL Change",
						MessageBoxButtons.YesNo,
						MessageBoxIcon.Question);
					// Yes: the browse views, tree helper, server and subscription handle list are
					// all cleared.
					if(dr==DialogResult.Yes) {
						tvBrowseTree.Nodes.Clear();
						lvBrowseItems.Items.Clear();
						if(btl != null) btl.Dispose();

						srv.Dispose();
						srv = null;
						clSubsHandles.Items.Clear();
					}
					else {
						// No: the steps below are skipped. The old server stays in use and the
						// configuration keeps the old URL, while the combo box shows the new
						// selection.
						cancelSubscriptions = false;
					}
				}

				// change the System.Windows.Forms.ComboBox entries only, after
				// a return in System.Windows.Forms.ComboBox, or after selection
				// of a new service URL. Don't call these functions when
				// called internally from the form designer !
				if(cancelSubscriptions) {
					// Also runs when no question was needed. Any existing server is disposed so
					// CreateServerInstance builds a new one, and the browse views are emptied.
					tvBrowseTree.Nodes.Clear();
					lvBrowseItems.Items.Clear();
					if(btl != null) btl.Dispose();

					if(srv!=null) {
						srv.Dispose();	// avoid too many connections later...
						srv = null;
					}
					// The normalized URL becomes the ServiceURL that GetServiceURL returns. It is
					// shown in the status bar, added to the history if new, and saved.
					statusBarURL.Text = newUrl;
					Options.config.ServiceURL = newUrl;
					if(isNewUrl(cbServiceUrl.Text.Trim()))
						cbServiceUrl.Items.Insert(0, newUrl);
					// save the changed options...
					Form1.Options.persist();
				}
			}
		}
	
		// returns true if the new value entered in the combo box is not
		// in the list of URLs
		private bool isNewUrl(string sel)
		{
			// Exact, case-sensitive match against each entry; an empty list returns true. foreach
			// casts every item to string, so a non-string item would throw InvalidCastException.
			foreach(string str in cbServiceUrl.Items)
				if(str==sel) return false;
			return true;
		}

		private void menuLocaleID_Click(object sender, System.EventArgs e)
		{

		}

		

		/// <summary>
		/// Shows the shared ConfigOptions form modally. Afterwards only the timeout is pushed to an
		/// existing server; the other settings take effect when CreateServerInstance next runs.
		/// </summary>
		private void menuOptions_Click(object sender, System.EventArgs e)
		{
			Options.Location = this.Location + new System.Drawing.Size(120, 50);
			Options.ShowDialog();
			// the new timeout works immediately...
			if(srv!=null) srv.Timeout = Form1.Options.config.XmlServerAccessTimeout;
		}
		// -------------------- menu help ------------------------------
		private void menuHelpOptions_Click(object sender, System.EventArgs e)
		{
			// Placed at the same 160 by 50 offset as the credentials dialog; the other help
			// windows use 120 by 50.
			HelpOptions hp = new HelpOptions();
			hp.Location = this.Location + new System.Drawing.Size(160, 50);
			hp.ShowDialog();
		}
		/// <summary>
		/// Each help handler from here on creates a new help form and places it 120 pixels right
		/// and 50 down from this window's top-left corner. It then shows the form modally.
		/// </summary>
		private void menuHelpTrouble_Click(object sender, System.EventArgs e)
		{
			HelpTrouble hl = new HelpTrouble();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}
		private void menuHelpDA_Click(object sender, System.EventArgs e)
		{
			HelpDA hl = new HelpDA();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}
		private void menuHelpSubscriptions_Click(object sender, System.EventArgs e)
		{
			HelpSubscriptions hl = new HelpSubscriptions();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}	
		private void menuHelpRefresh_Click(object sender, System.EventArgs e)
		{
			HelpRefresh hl = new HelpRefresh();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}
		private void menuHelpProperties_Click(object sender, System.EventArgs e)
		{
			HelpProperties hl = new HelpProperties();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}
		private void menuHelpBrowseDA_Click(object sender, System.EventArgs e)
		{
			HelpBrowseDA hl = new HelpBrowseDA();
			hl.Location = this.Location + new System.Drawing.Size(120, 50);
			hl.ShowDialog();
		}
		private void menuHelpGetStatus_Click(object sender, System.EventArgs e)
		{
			HelpGetStatus gh = new HelpGetStatus();
			gh.Location = this.Location + new System.Drawing.Size(120, 50);
			gh.ShowDialog();
		}
		private void menuHelpBrowse_Click(object sender, System.EventArgs e)
		{
			HelpBrowse hb = new HelpBrowse();
			hb.Location = this.Location + new System.Drawing.Size(120, 50);
			hb.ShowDialog();
		}
		private void menuHelpRead_Click(object sender, System.EventArgs e)
		{
			HelpRead hr1 = new HelpRead();
			hr1.Location = this.Location + new System.Drawing.Size(120, 50);
			hr1.ShowDialog();
		}
		private void menuHelpWrite_Click(object sender, System.EventArgs e)
		{
			HelpWrite hw1 = new HelpWrite();
			hw1.Location = this.Location + new System.Drawing.Size(120, 50);
			hw1.ShowDialog();
		}
		/// <summary>
		/// Same pattern: a new About form is created on each click, and input to the main window is
		/// blocked until it closes.
		/// </summary>
		private void menuHelpAbout_Click(object sender, System.EventArgs e)
		{
			HelpAbout ha1 = new HelpAbout();
			ha1.Location = this.Location + new System.Drawing.Size(120, 50);
			ha1.ShowDialog();
		}
		/// <summary>
		/// Like the other help items, this builds a fresh HelpUsage form each time, so no state is
		/// kept between openings.
		/// </summary>
		private void menuHelpUsage_Click(object sender, System.EventArgs e)
		{
			HelpUsage hu = new HelpUsage();
			hu.Location = this.Location + new System.Drawing.Size(120, 50);
			hu.ShowDialog();
		}
	}
}
