using System;
using System.Drawing;
using System.Windows.Forms;

namespace OpcDXClient
{
	// The form's designer part: every control that Form1.cs, Form1.StatusReadWriteBrowse.cs and
	// Form1.SubscriptionsPropertiesTree.cs use, in a plain layout (server URL on top, browse tree on
	// the left, one tab page per XML-DA call), and the event wiring that the constructor does not do.
	public partial class Form1
	{
		// True until the first Form1 has created the shared options; while it is true the URL
		// combo box ignores its own changes.
		private static bool firstTime = true;

		private SubscriptionDefList SubscrDefs = new SubscriptionDefList();

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				stopAutoRefreshThread = true;
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.SuspendLayout();

			// ---- menus
			this.mainMenu1 = new MainMenu(this.components);
			this.menuFile = Mi("&File", null,
				this.menuOptions = Mi("&Options...", this.menuOptions_Click),
				this.menCredentials = Mi("&Credentials...", this.menCredentials_Click),
				this.menuItemWSE3 = Mi("SOAP Security", null,
					this.menuSOAPSecurityOFF = Mi("Off", null),
					this.menuSOAPSecurityON = Mi("On", null)),
				this.menuItem13 = Mi("-", null),
				this.menuExit = Mi("E&xit", null));
			this.menuBrowseOPC = Mi("Browse OPC DA Servers", null);
			this.menuHelp = Mi("&Help", null,
				this.menuHelpUsage = Mi("Usage", null),
				this.menuHelpOptions = Mi("Options", null),
				this.menuHelpTrouble = Mi("Troubleshooting", null),
				this.menuItem2 = Mi("-", null),
				this.menuHelpDA = Mi("XML-DA", this.menuHelpDA_Click),
				this.menuHelpGetStatus = Mi("GetStatus", null),
				this.menuHelpBrowse = Mi("Browse", null),
				this.menuHelpBrowseDA = Mi("Browse Tree", this.menuHelpBrowseDA_Click),
				this.menuHelpRead = Mi("Read", this.menuHelpRead_Click),
				this.menuHelpWrite = Mi("Write", null),
				this.menuHelpSubscriptions = Mi("Subscriptions", this.menuHelpSubscriptions_Click),
				this.menuHelpRefresh = Mi("Polled Refresh", this.menuHelpRefresh_Click),
				this.menuHelpProperties = Mi("GetProperties", this.menuHelpProperties_Click),
				this.menuItem9 = Mi("-", null),
				this.menuHelpAbout = Mi("About", null));
			this.mainMenu1.MenuItems.AddRange(new MenuItem[] { this.menuFile, this.menuHelp });

			this.ctxMenuRWDataItem = Ctx(this.menuRWItemAdd = Mi("Add Item", null), this.menuItem10 = Mi("-", null),
				this.menuRWItemClear = Mi("Clear Items", null));
			this.ctxMenuRWDataValue = Ctx(this.menuRWValueClear = Mi("Clear Values", null));
			this.ctxMenuRWDataError = Ctx(this.menuRWErrorClear = Mi("Clear Errors", null));
			this.ctxMenuWDataItem = Ctx(this.menuWItemAdd = Mi("Add Item", this.menuWItemAdd_Click), this.menuItem4 = Mi("-", null),
				this.menuWItemClear = Mi("Clear Items", this.menuWItemClear_Click));
			this.ctxMenuWDataValue = Ctx(this.menuWValueClear = Mi("Clear Values", this.menuWValueClear_Click));
			this.ctxMenuWDataError = Ctx(this.menuWErrorClear = Mi("Clear Errors", this.menuWErrorClear_Click));
			this.ctxAddSubscriptionItem = Ctx(this.menuAddSubsAdd = Mi("Add Item", null), this.menuItem7 = Mi("-", null),
				this.menuAddSubsClear = Mi("Clear Items", null));
			this.cmAddSubsErr = Ctx(this.menuAddSubsErrClear = Mi("Clear Results", null));
			this.ctxGetProperties = Ctx(this.menuGetPropAdd = Mi("Add Item", null), this.menuItem16 = Mi("-", null),
				this.menuGetPropClear = Mi("Clear Items", null));
			this.ctxSelectedItems = Ctx(
				this.miCopyRWList = Mi("Copy to Read list", this.miCopyRWList_Click),
				this.miAddRWList = Mi("Add to Read list", this.miAddRWList_Click),
				this.menuItem1 = Mi("-", null),
				this.miCopyWList = Mi("Copy to Write list", this.miCopyWList_Click),
				this.miAddWList = Mi("Add to Write list", this.miAddWList_Click),
				this.menuItem5 = Mi("-", null),
				this.miCopySubscrList = Mi("Copy to Subscribe list", this.miCopySubscrList_Click),
				this.miAddSubscrList = Mi("Add to Subscribe list", this.miAddSubscrList_Click),
				this.menuItem3 = Mi("-", null),
				this.miCopyPropertyList = Mi("Copy to Properties list", this.miCopyPropertyList_Click),
				this.miAddPropertyList = Mi("Add to Properties list", this.miAddPropertyList_Click));
			this.ctxSelectedBranches = Ctx(
				this.miBrCopyRead = Mi("Copy items to Read list", this.miBrCopyRead_Click),
				this.miBrAddRead = Mi("Add items to Read list", this.miBrAddRead_Click),
				this.menuItem8 = Mi("-", null),
				this.miBrCopyWrite = Mi("Copy items to Write list", this.miBrCopyWrite_Click),
				this.miBrAddWrite = Mi("Add items to Write list", this.miBrAddWrite_Click),
				this.menuItem12 = Mi("-", null),
				this.miBrCopySubscr = Mi("Copy items to Subscribe list", this.miBrCopySubscr_Click),
				this.miBrAddSubscr = Mi("Add items to Subscribe list", this.miBrAddSubscr_Click),
				this.menuItem19 = Mi("-", null),
				this.miBrCopyProp = Mi("Copy items to Properties list", this.miBrCopyProp_Click),
				this.miBrAddProp = Mi("Add items to Properties list", this.miBrAddProp_Click));

			// ---- status bar
			this.statusBar1 = new StatusBar();
			this.statusBarAccess = new StatusBarPanel();
			this.statusBarSpace = new StatusBarPanel();
			this.statusBarURL = new StatusBarPanel();
			this.statusBarAccess.Width = 200;
			this.statusBarSpace.Width = 10;
			this.statusBarURL.AutoSize = StatusBarPanelAutoSize.Spring;
			this.statusBar1.Panels.AddRange(new StatusBarPanel[] { this.statusBarAccess, this.statusBarSpace, this.statusBarURL });
			this.statusBar1.ShowPanels = true;

			// ---- server URL
			this.panel1 = Pnl(DockStyle.Top, 32);
			this.label13 = Lbl("XML-DA Server URL:", 6, 8, 130);
			this.cbServiceUrl = new ComboBox();
			this.cbServiceUrl.Location = new Point(140, 5);
			this.cbServiceUrl.Width = 560;
			this.cbServiceUrl.SelectedIndexChanged += new EventHandler(this.cbServiceUrl_SelectedIndexChanged);
			this.cbServiceUrl.KeyPress += new KeyPressEventHandler(this.cbServiceUrl_KeyPress);
			this.panel1.Controls.AddRange(new Control[] { this.label13, this.cbServiceUrl });

			// ---- browse tree (left)
			this.panel20 = Pnl(DockStyle.Left, 300);
			this.panel21 = Pnl(DockStyle.Top, 32);
			this.btnBrowseTree = Btn("Browse Tree", 4, 4, this.btnBrowseTree_Click);
			this.chkBrowseAllInitially = Chk("whole tree at once", 110, 6, 170);
			this.panel21.Controls.AddRange(new Control[] { this.btnBrowseTree, this.chkBrowseAllInitially });
			this.panel22 = Pnl(DockStyle.Fill, 0);
			this.tvBrowseTree = new TreeView();
			this.tvBrowseTree.Dock = DockStyle.Top;
			this.tvBrowseTree.Height = 260;
			this.tvBrowseTree.HideSelection = false;
			this.tvBrowseTree.MouseDown += new MouseEventHandler(this.tvBrowseTree_MouseDown);
			this.splitter2 = new Splitter();
			this.splitter2.Dock = DockStyle.Top;
			this.lvBrowseItems = Lv(null, this.columnHeader39 = Col("Name", 120), this.columnHeader40 = Col("Item Name", 160));
			this.lvBrowseItems.MouseDown += new MouseEventHandler(this.lvBrowseItems_MouseDown);
			this.panel22.Controls.AddRange(new Control[] { this.lvBrowseItems, this.splitter2, this.tvBrowseTree });
			this.panel20.Controls.AddRange(new Control[] { this.panel22, this.panel21 });
			this.splitter1 = new Splitter();
			this.splitter1.Dock = DockStyle.Left;

			// ---- tab pages
			this.ilTabPages = new ImageList(this.components);
			this.tpXmlDA = new TabControl();
			this.tpXmlDA.Dock = DockStyle.Fill;
			this.tpXmlDA.ImageList = this.ilTabPages;

			// GetStatus
			this.pageGetStatus = Page("GetStatus");
			this.panel12 = Pnl(DockStyle.Top, 36);
			this.buttGetStatus = Btn("GetStatus", 6, 6, null);
			this.panel12.Controls.Add(this.buttGetStatus);
			this.panel13 = Pnl(DockStyle.Fill, 0);
			this.tbCmdSrvStatus = Txt(DockStyle.Fill, 0);
			this.panel13.Controls.Add(this.tbCmdSrvStatus);
			this.pageGetStatus.Controls.AddRange(new Control[] { this.panel13, this.panel12 });

			// Browse (flat)
			this.pageBrowse = Page("Browse");
			this.panel15 = Pnl(DockStyle.Top, 120);
			this.label14 = Lbl("Item Path:", 6, 8, 80);
			this.tbBrowseItemPath = new TextBox();
			this.tbBrowseItemPath.SetBounds(90, 5, 200, 20);
			this.label4 = Lbl("Item Name:", 6, 34, 80);
			this.cbBrowseItemPath = new ComboBox();
			this.cbBrowseItemPath.SetBounds(90, 31, 200, 20);
			this.label5 = Lbl("Name Filter:", 6, 60, 80);
			this.tbBrowseNameFilter = new TextBox();
			this.tbBrowseNameFilter.SetBounds(90, 57, 200, 20);
			this.label12 = Lbl("Max. Elements:", 6, 86, 84);
			this.nudBrowseMaxElements = new NumericUpDown();
			this.nudBrowseMaxElements.SetBounds(90, 83, 80, 20);
			this.nudBrowseMaxElements.Maximum = 100000;
			this.groupBox4 = new GroupBox();
			this.groupBox4.Text = "Filter";
			this.groupBox4.SetBounds(300, 2, 110, 90);
			this.rbBrowseAll = Rb("all", 20, true);
			this.rbBrowseBranches = Rb("branches", 42, false);
			this.rbBrowseItem = Rb("items", 64, false);
			this.groupBox4.Controls.AddRange(new Control[] { this.rbBrowseAll, this.rbBrowseBranches, this.rbBrowseItem });
			this.cbBrowseFullNames = Chk("full names", 420, 8, 120);
			this.cbBrowseProperties = Chk("with properties", 420, 32, 120);
			this.cbBrowseProperties.CheckedChanged += new EventHandler(this.cbBrowseProperties_CheckedChanged);
			this.buttBrowse = Btn("Browse", 550, 4, null);
			this.btnBrowseClear = Btn("Clear", 550, 32, this.btnBrowseClear_Click);
			this.btnBrowseClearAll = Btn("Clear All", 550, 60, this.btnBrowseClearAll_Click);
			this.panel15.Controls.AddRange(new Control[] { this.label14, this.tbBrowseItemPath, this.label4, this.cbBrowseItemPath,
				this.label5, this.tbBrowseNameFilter, this.label12, this.nudBrowseMaxElements, this.groupBox4, this.cbBrowseFullNames,
				this.cbBrowseProperties, this.buttBrowse, this.btnBrowseClear, this.btnBrowseClearAll });
			this.panel14 = Pnl(DockStyle.Fill, 0);
			this.panel16 = Pnl(DockStyle.Bottom, 100);
			this.tbBrowseReply = Txt(DockStyle.Fill, 0);
			this.panel16.Controls.Add(this.tbBrowseReply);
			this.panel17 = Pnl(DockStyle.Fill, 0);
			this.tbBrowse = Txt(DockStyle.Fill, 0);
			this.panel17.Controls.Add(this.tbBrowse);
			this.panel14.Controls.AddRange(new Control[] { this.panel17, this.panel16 });
			this.pageBrowse.Controls.AddRange(new Control[] { this.panel14, this.panel15 });

			// Read
			this.pageReadWrite = Page("Read");
			this.panel31 = Pnl(DockStyle.Top, 36);
			this.buttRead = Btn("Read", 6, 6, this.buttRead_Click);
			this.label8 = Lbl("MaxAge (ms):", 110, 10, 80);
			this.tbMaxAge = new TextBox();
			this.tbMaxAge.SetBounds(192, 7, 70, 20);
			this.panel31.Controls.AddRange(new Control[] { this.buttRead, this.label8, this.tbMaxAge });
			this.panel33 = Pnl(DockStyle.Fill, 0);
			this.lvRWData = Lv(null, this.colPath = Col("Item Path", 90), this.columnHeader4 = Col("Item Name", 160),
				this.columnHeader5 = Col("Value", 100), this.columnHeader6 = Col("Error", 80),
				this.columnHeader7 = Col("Quality", 70), this.columnHeader8 = Col("Timestamp", 90));
			this.panel33.Controls.Add(this.lvRWData);
			this.panel30 = Pnl(DockStyle.Bottom, 100);
			this.panel32 = Pnl(DockStyle.Fill, 0);
			this.tbCmdResult = Txt(DockStyle.Fill, 0);
			this.panel32.Controls.Add(this.tbCmdResult);
			this.panel30.Controls.Add(this.panel32);
			this.splitter5 = new Splitter();
			this.splitter5.Dock = DockStyle.Bottom;
			this.pageReadWrite.Controls.AddRange(new Control[] { this.panel33, this.splitter5, this.panel30, this.panel31 });

			// Write
			this.pageWrite = Page("Write");
			this.panel37 = Pnl(DockStyle.Top, 36);
			this.buttWrite = Btn("Write", 6, 6, this.ButtonWrite_Click);
			this.chkWriteValuesOnly = Chk("values only", 110, 8, 120);
			this.panel37.Controls.AddRange(new Control[] { this.buttWrite, this.chkWriteValuesOnly });
			this.lvWData = Lv(null, this.columnHeader35 = Col("Item Path", 90), this.columnHeader32 = Col("Item Name", 160),
				this.columnHeader33 = Col("Value", 100), this.columnHeader34 = Col("Error", 80),
				this.columnHeader16 = Col("Quality", 70), this.columnHeader17 = Col("Timestamp", 90));
			this.lvWData.Click += new EventHandler(this.lvWData_Click);
			this.lvWData.ColumnClick += new ColumnClickEventHandler(this.lvWData_ColClick);
			this.panel5 = Pnl(DockStyle.Bottom, 100);
			this.tbWriteResult = Txt(DockStyle.Fill, 0);
			this.panel5.Controls.Add(this.tbWriteResult);
			this.pageWrite.Controls.AddRange(new Control[] { this.lvWData, this.panel5, this.panel37 });

			// Subscribe
			this.pageSubscriptions = Page("Subscribe");
			this.panel34 = Pnl(DockStyle.Top, 90);
			this.buttSubscriptionAdd = Btn("Subscribe", 6, 6, null);
			this.label1 = Lbl("Handle:", 110, 10, 50);
			this.cbSelHandle = new ComboBox();
			this.cbSelHandle.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbSelHandle.SetBounds(162, 7, 200, 20);
			this.buttSubscriptionCancel = Btn("Cancel", 370, 6, null);
			this.label2 = Lbl("Ping rate (s):", 6, 40, 80);
			this.tbPingrate = new TextBox();
			this.tbPingrate.SetBounds(88, 37, 50, 20);
			this.tbPingrate.Text = "10";
			this.label7 = Lbl("Sampling (ms):", 146, 40, 84);
			this.tbSamplingRate = new TextBox();
			this.tbSamplingRate.SetBounds(232, 37, 60, 20);
			this.tbSamplingRate.Text = "1000";
			this.label3 = Lbl("Deadband (%):", 300, 40, 84);
			this.tbDeadband = new TextBox();
			this.tbDeadband.SetBounds(386, 37, 50, 20);
			this.cbBuffering = Chk("buffering", 6, 64, 100);
			this.cbValuesOnReturn = Chk("values on return", 110, 64, 140);
			this.cbValuesOnReturn.Checked = true;
			this.panel34.Controls.AddRange(new Control[] { this.buttSubscriptionAdd, this.label1, this.cbSelHandle, this.buttSubscriptionCancel,
				this.label2, this.tbPingrate, this.label7, this.tbSamplingRate, this.label3, this.tbDeadband, this.cbBuffering, this.cbValuesOnReturn });
			this.panel36 = Pnl(DockStyle.Fill, 0);
			this.lvSubscriptionAdd = Lv(null, this.columnHeader37 = Col("Item Path", 90), this.columnHeader9 = Col("Item Name", 200),
				this.columnHeader10 = Col("Result", 120));
			this.panel36.Controls.Add(this.lvSubscriptionAdd);
			this.panel35 = Pnl(DockStyle.Bottom, 100);
			this.tbSubscriptionRslt = Txt(DockStyle.Fill, 0);
			this.panel35.Controls.Add(this.tbSubscriptionRslt);
			this.pageSubscriptions.Controls.AddRange(new Control[] { this.panel36, this.panel35, this.panel34 });

			// Polled refresh
			this.pageSubscriptionPoll = Page("Polled Refresh");
			this.panel27 = Pnl(DockStyle.Top, 64);
			this.buttRefresh = Btn("Refresh", 6, 6, null);
			this.buttRefreshCancel = Btn("Cancel", 110, 6, null);
			this.btnRefreshClear = Btn("Clear", 214, 6, this.btnRefreshClear_Click);
			this.label9 = Lbl("Hold (s):", 320, 10, 54);
			this.tbHoldTime = new TextBox();
			this.tbHoldTime.SetBounds(376, 7, 40, 20);
			this.tbHoldTime.Text = "0";
			this.label10 = Lbl("Wait (ms):", 424, 10, 60);
			this.tbWaitTime = new TextBox();
			this.tbWaitTime.SetBounds(486, 7, 50, 20);
			this.tbWaitTime.Text = "0";
			this.chkAutoRefresh = Chk("auto refresh every", 6, 38, 130);
			this.chkAutoRefresh.CheckedChanged += new EventHandler(this.chkAutoRefresh_CheckedChanged);
			this.numAutoRefreshInterval = new NumericUpDown();
			this.numAutoRefreshInterval.SetBounds(138, 36, 50, 20);
			this.numAutoRefreshInterval.DecimalPlaces = 1;
			this.numAutoRefreshInterval.Minimum = 0.1M;
			this.numAutoRefreshInterval.Value = 2;
			this.label6 = Lbl("s", 192, 40, 20);
			this.chkKeepOld = Chk("keep old values", 220, 38, 120);
			this.cbAllItems = Chk("all items", 350, 38, 100);
			this.panel27.Controls.AddRange(new Control[] { this.buttRefresh, this.buttRefreshCancel, this.btnRefreshClear, this.label9,
				this.tbHoldTime, this.label10, this.tbWaitTime, this.chkAutoRefresh, this.numAutoRefreshInterval, this.label6, this.chkKeepOld, this.cbAllItems });
			this.panel26 = Pnl(DockStyle.Left, 160);
			this.label11 = Lbl("Subscriptions:", 0, 0, 150);
			this.label11.Dock = DockStyle.Top;
			this.clSubsHandles = new CheckedListBox();
			this.clSubsHandles.Dock = DockStyle.Fill;
			this.clSubsHandles.CheckOnClick = true;
			this.panel26.Controls.AddRange(new Control[] { this.clSubsHandles, this.label11 });
			this.panel29 = Pnl(DockStyle.Fill, 0);
			this.lvRefresh = Lv(null, this.columnHeader36 = Col("Item Path", 80), this.columnHeader11 = Col("Item Name", 150),
				this.columnHeader12 = Col("Value", 90), this.columnHeader13 = Col("Error", 70),
				this.columnHeader14 = Col("Quality", 60), this.columnHeader15 = Col("Timestamp", 90));
			this.lvRefresh.Click += new EventHandler(this.lvRefresh_Click);
			this.panel29.Controls.Add(this.lvRefresh);
			this.panel25 = Pnl(DockStyle.Bottom, 90);
			this.panel28 = Pnl(DockStyle.Fill, 0);
			this.tbRefreshRslt = Txt(DockStyle.Fill, 0);
			this.panel28.Controls.Add(this.tbRefreshRslt);
			this.panel25.Controls.Add(this.panel28);
			this.pageSubscriptionPoll.Controls.AddRange(new Control[] { this.panel29, this.panel26, this.panel25, this.panel27 });

			// GetProperties
			this.tpGetProperties = Page("GetProperties");
			this.panel9 = Pnl(DockStyle.Top, 36);
			this.buttGetProperties = Btn("GetProperties", 6, 6, null);
			this.cbAllProperties = Chk("all properties", 110, 8, 110);
			this.cbPropertyValues = Chk("with values", 224, 8, 110);
			this.cbPropertyValues.Checked = true;
			this.panel9.Controls.AddRange(new Control[] { this.buttGetProperties, this.cbAllProperties, this.cbPropertyValues });
			this.panel8 = Pnl(DockStyle.Left, 150);
			this.clbPropertyIds = new CheckedListBox();
			this.clbPropertyIds.Dock = DockStyle.Fill;
			this.clbPropertyIds.CheckOnClick = true;
			this.panel8.Controls.Add(this.clbPropertyIds);
			this.panel11 = Pnl(DockStyle.Fill, 0);
			this.lvProperties = Lv(null, this.columnHeader38 = Col("Item Path", 80), this.coluPropItem = Col("Item Name", 150),
				this.coluPropId = Col("Property", 100), this.coluPropValErr = Col("Value / Error", 100), this.coluPropDescr = Col("Description", 200));
			this.panel11.Controls.Add(this.lvProperties);
			this.panel7 = Pnl(DockStyle.Bottom, 90);
			this.panel10 = Pnl(DockStyle.Fill, 0);
			this.tbGetPropertiesResult = Txt(DockStyle.Fill, 0);
			this.panel10.Controls.Add(this.tbGetPropertiesResult);
			this.panel7.Controls.Add(this.panel10);
			this.tpGetProperties.Controls.AddRange(new Control[] { this.panel11, this.panel8, this.panel7, this.panel9 });

			this.tpXmlDA.TabPages.AddRange(new TabPage[] { this.pageGetStatus, this.pageBrowse, this.pageReadWrite, this.pageWrite,
				this.pageSubscriptions, this.pageSubscriptionPoll, this.tpGetProperties });

			this.saveFileDialog1 = new SaveFileDialog();
			this.openFileDialog1 = new OpenFileDialog();

			// ---- form
			this.ClientSize = new Size(1020, 640);
			this.Controls.AddRange(new Control[] { this.tpXmlDA, this.splitter1, this.panel20, this.panel1, this.statusBar1 });
			this.Menu = this.mainMenu1;
			this.Name = "Form1";
			this.Text = "OPC XML-DA Test Client";
			this.Load += new EventHandler(this.Form1_Load);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.Form1_Closing);
			this.ResumeLayout(false);
		}

		private static MenuItem Mi(string text, EventHandler click, params MenuItem[] items)
		{
			MenuItem m = new MenuItem(text, items);
			if (click != null) m.Click += click;
			return m;
		}

		private ContextMenu Ctx(params MenuItem[] items)
		{
			return new ContextMenu(items);
		}

		private static Panel Pnl(DockStyle dock, int size)
		{
			Panel p = new Panel();
			p.Dock = dock;
			if (dock == DockStyle.Top || dock == DockStyle.Bottom) p.Height = size;
			else if (dock == DockStyle.Left) p.Width = size;
			return p;
		}

		private static Label Lbl(string text, int x, int y, int width)
		{
			Label l = new Label();
			l.Text = text;
			l.SetBounds(x, y, width, 18);
			return l;
		}

		private static Button Btn(string text, int x, int y, EventHandler click)
		{
			Button b = new Button();
			b.Text = text;
			b.SetBounds(x, y, 98, 24);
			if (click != null) b.Click += click;
			return b;
		}

		private static CheckBox Chk(string text, int x, int y, int width)
		{
			CheckBox c = new CheckBox();
			c.Text = text;
			c.SetBounds(x, y, width, 20);
			return c;
		}

		private static RadioButton Rb(string text, int y, bool isChecked)
		{
			RadioButton r = new RadioButton();
			r.Text = text;
			r.SetBounds(8, y, 95, 20);
			r.Checked = isChecked;
			return r;
		}

		private static TextBox Txt(DockStyle dock, int size)
		{
			TextBox t = new TextBox();
			t.Multiline = true;
			t.ScrollBars = ScrollBars.Both;
			t.WordWrap = false;
			t.Dock = dock;
			return t;
		}

		private static ColumnHeader Col(string text, int width)
		{
			ColumnHeader c = new ColumnHeader();
			c.Text = text;
			c.Width = width;
			return c;
		}

		private static ListView Lv(ContextMenu menu, params ColumnHeader[] columns)
		{
			ListView l = new ListView();
			l.Dock = DockStyle.Fill;
			l.View = View.Details;
			l.HideSelection = false;
			l.FullRowSelect = true;
			l.Columns.AddRange(columns);
			l.ContextMenu = menu;
			return l;
		}

		private static TabPage Page(string text)
		{
			return new TabPage(text);
		}
	}
}
