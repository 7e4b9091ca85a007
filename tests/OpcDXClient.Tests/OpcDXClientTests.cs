/*
 * Creates a new Form1 for each test and drives it through fields read by reflection, as a user
 * would: selecting service URLs, switching to a button's tab page before clicking it, and
 * answering dialogs and message boxes from WinForms timers that tick while a modal loop runs. A
 * class-wide OpcFixture supplies an in-process URL, an HTTP URL, a working folder, and Set and
 * Value calls that change and inspect item values directly. Tests check the text boxes and list
 * view columns the form fills. One test answers with a hand-written SOAP reply from an
 * HttpListener.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using xmldanet.Tests;

namespace OpcDXClient.Tests
{
	// Drives the OpcDXClient main form as a user does: URL box, buttons, menus and dialogs.
	public class OpcDXClientTests : IClassFixture<OpcFixture>, IDisposable
	{
		/// <summary>
		/// IClassFixture shares one fixture, and so one server, across every test in the class.
		/// </summary>
		readonly OpcFixture fx;
		readonly Form1 form;

		public OpcDXClientTests(OpcFixture f)
		{
			fx = f;
			// the client's options file goes into its working folder: the fixture's folder
			Environment.CurrentDirectory = fx.Dir;
			form = new Form1();
			form.Show();
			// Lets the newly shown form handle its pending messages before a test starts using it.
			Application.DoEvents();
		}

		public void Dispose()
		{
			form.Close();
			form.Dispose();
		}

		T Get<T>(string name)
		{
			// Finds fields declared on Form1 itself. Fields of a dialog's base class need
			// Field<T>, which walks the base types.
			return (T)typeof(Form1).GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(form);
		}

		// the user opens the button's tab page and clicks it
		void Click(string button)
		{
			Button b = Get<Button>(button);
			// Every TabPage ancestor is made the selected page of tpXmlDA, so the button is on the
			// shown page when it is clicked.
			for (Control c = b.Parent; c != null; c = c.Parent)
				if (c is TabPage) Get<TabControl>("tpXmlDA").SelectedTab = (TabPage)c;
			Application.DoEvents();
			b.PerformClick();
		}

		string Text(string textBox)
		{
			return Get<TextBox>(textBox).Text;
		}

		// the URL is entered (Enter keeps it in the list) and selected
		void SelectUrl(string url)
		{
			ComboBox cb = form.cbServiceUrl;
			if (!cb.Items.Contains(url)) cb.Items.Add(url);
			// Clearing the selection first makes re-selecting the same URL a real change, so the
			// form's selection handling runs again.
			if ((string)cb.SelectedItem == url) cb.SelectedIndex = -1;
			cb.SelectedItem = url;
		}

		static void Pump(Func<bool> done, int ms = 10000)
		{
			// Processes messages every 20 ms until done() is true or the time runs out. A timeout
			// returns silently, and the caller's assert then reports it.
			DateTime end = DateTime.Now.AddMilliseconds(ms);
			while (!done() && DateTime.Now < end)
			{
				Application.DoEvents();
				Thread.Sleep(20);
			}
		}

		// opens a modal dialog with open(); act runs on the dialog once it shows and must close it
		static void WithDialog<T>(Action open, Action<T> act) where T : Form
		{
			// open() blocks in a modal loop that still pumps messages, so this timer can tick
			// inside it. The timer stops at the first visible dialog of type T, and it is stopped
			// again after open() returns in case no dialog appeared.
			System.Windows.Forms.Timer t = new System.Windows.Forms.Timer { Interval = 100 };
			t.Tick += (s, e) =>
			{
				T dlg = Application.OpenForms.OfType<T>().FirstOrDefault();
				if (dlg == null || !dlg.Visible) return;
				t.Stop();
				act(dlg);
			};
			t.Start();
			open();
			t.Stop();
		}

		static T Field<T>(object o, string name)
		{
			// GetField on a derived type does not return private fields declared by its base
			// classes, so every type up the chain is searched.
			for (Type t = o.GetType(); t != null; t = t.BaseType)
			{
				FieldInfo f = t.GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
				if (f != null) return (T)f.GetValue(o);
			}
			throw new MissingFieldException(name);
		}

		static void ClickOk(Form dlg)
		{
			// Searches only the dialog's direct child controls, and First throws if none of them
			// is an OK button.
			dlg.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
		}

		static void AddRow(ListView lv, string name)
		{
			// The first column stays empty and the item name goes into subitem 1, which is the
			// column the tests later read as the item name.
			lv.Items.Add("").SubItems.Add(name);
		}

		// runs work; every message box that shows is answered and its text kept
		static System.Collections.Generic.List<string> Answering(DialogResult answer, Action work)
		{
			System.Collections.Generic.List<string> texts = new System.Collections.Generic.List<string>();
			System.Windows.Forms.Timer t = new System.Windows.Forms.Timer { Interval = 100 };
			t.Tick += (s, e) =>
			{
				// Takes a snapshot with ToArray, because answering a box closes it and changes
				// OpenForms while the loop runs.
				foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
					if (f.GetType().Name == "MessageBoxForm" && f.Visible)
					{
						texts.Add(Field<string>(f, "msgbox_text"));
						// Setting DialogResult on a modal form closes it and returns this answer
						// to the code that opened it.
						f.DialogResult = answer;
					}
			};
			t.Start();
			work();
			t.Stop();
			return texts;
		}

		[Fact]
		public void ServerUrl_InProcessAndHttp_WithCredentials_GetStatus()
		{
			SelectUrl(OpcFixture.InProcUrl);
			Assert.Equal(OpcFixture.InProcUrl, Form1.Options.config.ServiceURL);
			Click("buttGetStatus");
			Assert.Contains("Server State :\trunning", Text("tbCmdSrvStatus"));

			// typed without http://
			SelectUrl(fx.HttpUrl.Substring("http://".Length));
			Assert.Equal(fx.HttpUrl, Form1.Options.config.ServiceURL);
			Click("buttGetStatus");
			Assert.Contains("Server State :\trunning", Text("tbCmdSrvStatus"));

			// Basic credentials: in process they go into the URL
			WithDialog<Credentials>(() => Get<MenuItem>("menCredentials").PerformClick(), d =>
			{
				Field<RadioButton>(d, "rbBasic").Checked = true;
				Field<TextBox>(d, "tbUser").Text = "op";
				Field<TextBox>(d, "tbPassword").Text = "pw";
				ClickOk(d);
			});
			Assert.Equal(AuthenticationMode.Basic, Form1.ServerAccessCredentials.Mode);
			SelectUrl(OpcFixture.InProcUrl);
			// With Basic mode in process, the user name and password are appended to the instance
			// URL as a query string.
			Assert.EndsWith("?User=op&Password=pw", form.CreateServerInstance().Url);
			Click("buttGetStatus");
			Assert.Contains("Server State :\trunning", Text("tbCmdSrvStatus"));
		}

		[Fact]
		public void Read_ShowsValueQualityTime_AndItemErrors()
		{
			SelectUrl(OpcFixture.InProcUrl);
			fx.Set(1, 37.0f);
			ListView lv = Get<ListView>("lvRWData");
			AddRow(lv, "BF315.Loop1.PV");
			AddRow(lv, "BF315.NoSuchItem");
			Click("buttRead");
			Assert.Contains("Server State:", Text("tbCmdResult"));
			// Columns read by the tests: 2 value, 3 error, 4 quality, 5 time.
			Assert.Equal("37", lv.Items[0].SubItems[2].Text);
			Assert.Equal("good", lv.Items[0].SubItems[4].Text);
			Assert.NotEqual("", lv.Items[0].SubItems[5].Text);
			Assert.Equal("", lv.Items[1].SubItems[2].Text);
			// The unknown item shows no value and an error code beginning with E_.
			Assert.StartsWith("E_", lv.Items[1].SubItems[3].Text);

			// Clear Errors (the error column's menu) leaves quality and time in their columns
			Get<MenuItem>("menuRWErrorClear").PerformClick();
			Assert.Equal("", lv.Items[1].SubItems[3].Text);
			Assert.Equal("good", lv.Items[0].SubItems[4].Text);
		}

		[Fact]
		public void Write_ValueEnteredInDialog_ReachesDevice_AndReadsBack()
		{
			SelectUrl(fx.HttpUrl);
			ListView lw = Get<ListView>("lvWData");
			AddRow(lw, "BF315.Loop1.SP");
			// Opens the edit dialog without a modal loop on row 0 of the write list. Clicking OK
			// stores the typed value, converted to the chosen type, in the row's Tag.
			RWItemModify dlg = new RWItemModify(ref lw, "w", 0);
			dlg.Show();
			Field<TextBox>(dlg, "tbValue").Text = "40.5";
			Field<ComboBox>(dlg, "cbType").SelectedItem = "Single";
			Field<ComboBox>(dlg, "cbQuality").Text = "good";
			ClickOk(dlg);
			dlg.Close();
			Assert.Equal(40.5f, lw.Items[0].Tag);

			Click("buttWrite");
			Assert.Contains("Server State:", Text("tbWriteResult"));
			Assert.Equal("", lw.Items[0].SubItems[3].Text);
			// Converted to double and compared to 3 decimal places, so the test does not depend on
			// the numeric type the device stores.
			Assert.Equal(40.5, Convert.ToDouble(fx.Value(2)), 3);

			// Clear Errors (the error column's menu) leaves the quality in its column
			Get<MenuItem>("menuWErrorClear").PerformClick();
			Assert.Equal("good", lw.Items[0].SubItems[4].Text);

			ListView lr = Get<ListView>("lvRWData");
			AddRow(lr, "BF315.Loop1.SP");
			Click("buttRead");
			Assert.Equal("40.5", lr.Items[0].SubItems[2].Text);
		}

		[Fact]
		public void Browse_FlatListsItems_TreeFillsItemListAndCopiesToReadList()
		{
			SelectUrl(OpcFixture.InProcUrl);
			Get<CheckBox>("cbBrowseFullNames").Checked = true;
			Click("buttBrowse");
			string flat = Text("tbBrowse");
			Assert.True(flat.Contains("BF315"), Text("tbBrowseReply") + flat);

			Click("btnBrowseTree");
			Get<CheckBox>("chkBrowseAllInitially").Checked = true;
			Click("btnBrowseTree");
			TreeView tv = form.tvBrowseTree;
			ListView items = Get<ListView>("lvBrowseItems");
			TreeNode withItems = null;
			// Selecting a node refills lvBrowseItems with that node's items. The search stops at
			// the first node that lists BF315.Loop1.PV.
			foreach (TreeNode n in All(tv.Nodes))
			{
				tv.SelectedNode = n;
				if (items.Items.Cast<ListViewItem>().Any(i => i.SubItems[1].Text == "BF315.Loop1.PV")) { withItems = n; break; }
			}
			Assert.NotNull(withItems);
			Get<MenuItem>("miBrCopyRead").PerformClick();
			Assert.Contains("BF315.Loop1.PV", Get<ListView>("lvRWData").Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text));
		}

		static System.Collections.Generic.IEnumerable<TreeNode> All(TreeNodeCollection nodes)
		{
			foreach (TreeNode n in nodes)
			{
				yield return n;
				foreach (TreeNode c in All(n.Nodes)) yield return c;
			}
		}

		[Fact]
		public void Subscribe_PolledRefresh_AutoRefresh_CancelRefresh_CancelSubscription()
		{
			SelectUrl(OpcFixture.InProcUrl);
			fx.Set(1, 37.0f);
			AddRow(Get<ListView>("lvSubscriptionAdd"), "BF315.Loop1.PV");
			Get<TextBox>("tbSamplingRate").Text = "100";
			Click("buttSubscriptionAdd");
			ComboBox handles = Get<ComboBox>("cbSelHandle");
			Assert.True(handles.Items.Count == 1, Text("tbSubscriptionRslt"));
			Assert.True(form.clSubsHandles.GetItemChecked(0));

			ListView lv = Get<ListView>("lvRefresh");
			TextBox rslt = Get<TextBox>("tbRefreshRslt");
			fx.Set(1, 38.0f);
			// With a 100 ms sampling rate, 300 ms gives the subscription time to pick up the new
			// value 38 before the refresh.
			Thread.Sleep(300);
			Click("buttRefresh");
			// The refresh reply arrives asynchronously. It is complete once the result text starts
			// with "Server State".
			Pump(() => rslt.Text.StartsWith("Server State"));
			Assert.Contains("38", lv.Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text));

			// auto refresh
			Get<NumericUpDown>("numAutoRefreshInterval").Value = 0.2M;
			Get<CheckBox>("chkAutoRefresh").Checked = true;
			fx.Set(1, 39.0f);
			Pump(() => lv.Items.Cast<ListViewItem>().Any(i => i.SubItems[2].Text == "39"));
			Get<CheckBox>("chkAutoRefresh").Checked = false;
			Assert.Contains("39", lv.Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text));
			// Pumping for 400 ms lets any auto refresh still in progress finish before the cancel
			// test starts.
			Pump(() => false, 400);

			// a refresh cancelled while it waits still shows its reply
			Get<TextBox>("tbWaitTime").Text = "1500";
			rslt.Text = "";
			Click("buttRefresh");
			Click("buttRefreshCancel");
			Assert.Equal("Refresh Request cancelled", rslt.Text);
			// Also stops on error text, so a failed reply is reported at once instead of after the
			// full timeout.
			Pump(() => rslt.Text.StartsWith("Server State") || rslt.Text.Contains("Exception") || rslt.Text.Contains("Object"));
			Assert.StartsWith("Server State", rslt.Text);

			Click("buttSubscriptionCancel");
			Assert.Empty(handles.Items);
			Assert.Empty(form.clSubsHandles.Items);
			Click("buttRefresh");
			Assert.Equal("No subscription selected.", rslt.Text);
		}

		[Fact]
		public void Subscribe_ValuesOnReturn_ServerAnswersFewerItemsThanRequested()
		{
			// a server that answers only the second of the two requested items
			int port = OpcFixture.FreePort();
			System.Net.HttpListener l = new System.Net.HttpListener();
			l.Prefixes.Add("http://127.0.0.1:" + port + "/");
			l.Start();
			// Serves exactly one request, which is the subscribe call. Any later request gets no
			// answer.
			l.BeginGetContext(ar =>
			{
				System.Net.HttpListenerContext c = l.EndGetContext(ar);
				// The reply lists only BF315.Loop1.SP, although two items are requested.
				byte[] b = System.Text.Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>"
					+ "<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""
					+ " xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body><SubscribeResponse xmlns=\"http://opcfoundation.org/webservices/XMLDA/1.0/\">"
					+ "<SubscribeResult ServerState=\"running\"/><RItemList><Items><ItemValue ItemName=\"BF315.Loop1.SP\">"
					+ "<Value xsi:type=\"xsd:string\">37.5</Value></ItemValue></Items></RItemList>"
					+ "<ServerSubHandle>Sub1</ServerSubHandle></SubscribeResponse></soap:Body></soap:Envelope>");
				c.Response.ContentType = "text/xml; charset=utf-8";
				c.Response.OutputStream.Write(b, 0, b.Length);
				c.Response.Close();
			}, null);
			try
			{
				SelectUrl("http://127.0.0.1:" + port + "/opcxmldaserver.asmx");
				AddRow(Get<ListView>("lvSubscriptionAdd"), "BF315.Loop1.PV");
				AddRow(Get<ListView>("lvSubscriptionAdd"), "BF315.Loop1.SP");
				Click("buttSubscriptionAdd");
				Assert.StartsWith("Server State", Text("tbSubscriptionRslt"));
				ListView lv = Get<ListView>("lvRefresh");
				// The form shows only the item the server returned, with its value.
				Assert.Single(lv.Items);
				Assert.Equal("BF315.Loop1.SP", lv.Items[0].SubItems[1].Text);
				Assert.Equal("37.5", lv.Items[0].SubItems[2].Text);
			}
			finally
			{
				l.Close();
			}
		}

		[Fact]
		public void Properties_GetPropertiesOneRowPerProperty_BrowseSendsChosenIds()
		{
			SelectUrl(OpcFixture.InProcUrl);
			ListView lv = Get<ListView>("lvProperties");
			AddRow(lv, "BF315.Loop1.SP");
			// This row in another list must survive, which shows that the properties request
			// clears only its own list.
			AddRow(Get<ListView>("lvRefresh"), "kept");
			Get<CheckBox>("cbAllProperties").Checked = true;
			Click("buttGetProperties");
			Assert.Contains("Server State:", Text("tbGetPropertiesResult"));
			Assert.Equal(1, lv.Items.Cast<ListViewItem>().Count(i => i.SubItems[1].Text == "BF315.Loop1.SP"));
			Assert.Contains("dataType", lv.Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text));
			Assert.Single(Get<ListView>("lvRefresh").Items);

			// a second request asks for the item once again
			Click("buttGetProperties");
			Assert.Equal(1, lv.Items.Cast<ListViewItem>().Count(i => i.SubItems[1].Text == "BF315.Loop1.SP"));

			// Browse with properties: the property IDs ticked in the list go with the request
			Get<CheckBox>("cbAllProperties").Checked = false;
			CheckedListBox ids = Get<CheckedListBox>("clbPropertyIds");
			// The property ID list is filled asynchronously, so the test waits until it has
			// entries.
			Pump(() => ids.Items.Count > 0);
			ids.SetItemChecked(ids.Items.IndexOf("dataType"), true);
			ids.SetItemChecked(ids.Items.IndexOf("accessRights"), true);
			Get<ComboBox>("cbBrowseItemPath").Text = "BF315.Loop1";
			Get<CheckBox>("cbBrowseProperties").Checked = true;
			Click("buttBrowse");
			string[] names = lv.Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text).ToArray();
			// Each browsed element gets one row per ticked ID: 3 elements × 2 IDs = 6 rows.
			Assert.True(names.Count(n => n == "dataType") == 3 && names.Count(n => n == "accessRights") == 3 && names.Length == 6,
				Text("tbBrowseReply") + "\n" + string.Join(",", names));
		}

		[Fact]
		public void Subscriptions_ServerUrlChanges()
		{
			ComboBox handles = Get<ComboBox>("cbSelHandle");
			TextBox subRslt = Get<TextBox>("tbSubscriptionRslt");
			TextBox rslt = Get<TextBox>("tbRefreshRslt");
			AddRow(Get<ListView>("lvSubscriptionAdd"), "BF315.Loop1.PV");

			// another server answers the handle of the only listed subscription
			SelectUrl("opcda://localhost/BF315OPCProvider");
			Click("buttSubscriptionAdd");
			Assert.Equal("Sub1", handles.Text);
			// Changing to another URL while a subscription is listed raises exactly one question,
			// which is answered Yes.
			Assert.Single(Answering(DialogResult.Yes, () => SelectUrl("opcda://127.0.0.1/BF315OPCProvider/")));
			Click("buttSubscriptionAdd");
			Assert.True(subRslt.Text.StartsWith("Server State"), subRslt.Text);
			Assert.Equal("Sub1", handles.Text);
			Click("buttRefresh");
			Pump(() => rslt.Text.StartsWith("Server State"));
			Assert.StartsWith("Server State", rslt.Text);
			Click("buttSubscriptionCancel");
			Assert.Empty(handles.Items);

			// an http URL typed without http:// is the server's URL: no question on refresh or on selecting it again
			string typed = fx.HttpUrl.Substring("http://".Length);
			SelectUrl(typed);
			Click("buttSubscriptionAdd");
			Assert.True(handles.Items.Count == 1, subRslt.Text);
			rslt.Text = "";
			Assert.Empty(Answering(DialogResult.Yes, () =>
			{
				Click("buttRefresh");
				Pump(() => rslt.Text.StartsWith("Server State"));
			}));
			Assert.StartsWith("Server State", rslt.Text);
			// Moving to the in-process URL asks once. Coming back to the typed URL afterwards asks
			// nothing.
			Assert.Single(Answering(DialogResult.No, () => SelectUrl(OpcFixture.InProcUrl)));
			Assert.Empty(Answering(DialogResult.No, () => SelectUrl(typed)));
		}
	}
}
