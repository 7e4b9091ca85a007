/*
 * Runs XmlServer's XML-DA calls against the items OpcFixture puts on its device. Most theories run
 * twice: once over HTTP through the web server child process, and once in process through
 * InProcUrl. xUnit shares one OpcFixture across every test in the class, so a value written by one
 * test or data row is still there for the next. That is why the writing tests take a different
 * value per row, and why DataBind_TextBox resets its item first.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Xunit;
using xmldanet;
using xmldanet.xmlda;

namespace xmldanet.Tests
{
	/// <summary>
	/// The XML-DA jobs of xmldanet.XmlServer, each over HTTP (IIS stand-in, web service, daGateway,
	/// OPCDA.NET, provider) and in process (daGateway, OPCDA.NET, provider).
	/// </summary>
	public class XmlDaTests : IClassFixture<OpcFixture>
	{
		/// <summary>
		/// The shared fixture, reached through Value and Set for direct reads and writes of the
		/// device, bypassing the server.
		/// </summary>
		private OpcFixture fx;

		public XmlDaTests(OpcFixture f)
		{
			fx = f;
		}

		/// <summary>
		/// The http flag picks between the fixture's web service URL and the in-process URL; every
		/// call made through the returned server goes the chosen way.
		/// </summary>
		private XmlServer Server(bool http)
		{
			XmlServer s = new XmlServer(http ? fx.HttpUrl : OpcFixture.InProcUrl);
			s.Timeout = 60000;
			return s;
		}

		/// <summary>
		/// Read asserts on ItemName and TimestampSpecified in the reply, and both depend on these
		/// options.
		/// </summary>
		private static RequestOptions Opt()
		{
			RequestOptions o = new RequestOptions();
			o.ReturnItemName = true;
			o.ReturnItemTime = true;
			o.LocaleID = "en-us";
			return o;
		}

		// The watchdog (001) and clsBF315Unit (005) ask with BeginGetStatus / EndGetStatus.
		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void GetStatus(bool http)
		{
			XmlServer s = Server(http);
			ManualResetEvent done = new ManualResetEvent(false);
			// The callback only signals the event; EndGetStatus is called once the wait succeeds,
			// and it collects the reply and the out status.
			IAsyncResult ar = s.BeginGetStatus("en-us", "0", delegate { done.Set(); }, s);
			Assert.True(done.WaitOne(30000));
			ServerStatus st;
			ReplyBase r = s.EndGetStatus(ar, out st);
			Assert.Equal("Running", st.StatusInfo);
			Assert.Equal(serverState.running, r.ServerState);
			Assert.Equal(interfaceVersion.XML_DA_Version_1_0, st.SupportedInterfaceVersions[0]);
		}

		[Fact]
		public void GetStatus_OpcServerUnreachable_IsCommFault()
		{
			// Nothing is registered under this name, so the unreachable server is expected to show
			// up as commFault in the reply, not as an exception.
			XmlServer s = new XmlServer("opcda://127.0.0.1/NoSuchServer");
			ServerStatus st;
			ReplyBase r = s.GetStatus("en-us", "0", out st);
			Assert.Equal(serverState.commFault, r.ServerState);
			Assert.NotEqual("Running", st.StatusInfo);
		}

		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void Read(bool http)
		{
			XmlServer s = Server(http);
			ReadRequestItemList l = new ReadRequestItemList();
			l.Items = new ReadRequestItem[4];
			// The fixture never adds the third name, so its reply item must carry
			// E_UNKNOWNITEMNAME and errs must list that error; the fourth name holds a float
			// array.
			string[] names = { "BF315.Loop1.PV", "BF315.UnitName", "BF315.NoSuchItem", "BF315.DLog.PV" };
			for (int i = 0; i < 4; i++)
			{
				l.Items[i] = new ReadRequestItem();
				l.Items[i].ItemName = names[i];
				l.Items[i].ClientItemHandle = i.ToString();
			}
			IAsyncResult ar = s.BeginRead(Opt(), l, null, s);
			ReplyItemList rl;
			OPCError[] errs;
			s.EndRead(ar, out rl, out errs);
			// Compared with the device's current value rather than a literal, so the check holds
			// whatever another test left on handle 1.
			Assert.Equal(fx.Value(1), rl.Items[0].Value);
			Assert.Equal("Unit1", rl.Items[1].Value);
			Assert.Equal(new float[] { 1.5f, 2.5f }, rl.Items[3].Value);
			Assert.Equal(qualityBits.good, rl.Items[0].Quality.QualityField);
			Assert.Equal("BF315.Loop1.PV", rl.Items[0].ItemName);
			Assert.True(rl.Items[0].TimestampSpecified);
			Assert.Null(rl.Items[0].ResultID);
			Assert.Equal("E_UNKNOWNITEMNAME", rl.Items[2].ResultID.Name);
			Assert.Contains(errs, e => e.ID.Name == "E_UNKNOWNITEMNAME");
		}

		[Theory]
		[InlineData(true, 40.5f)]
		[InlineData(false, 41.5f)]
		public void Write(bool http, float sp)
		{
			XmlServer s = Server(http);
			WriteRequestItemList l = new WriteRequestItemList();
			// SP was added with access 3 and PV with access 1; the write to PV is expected to fail
			// with E_READONLY.
			l.Items = new ItemValue[2];
			l.Items[0] = new ItemValue();
			l.Items[0].ItemName = "BF315.Loop1.SP";
			l.Items[0].Value = sp;
			l.Items[1] = new ItemValue();
			l.Items[1].ItemName = "BF315.Loop1.PV";
			l.Items[1].Value = 99f;
			ReplyItemList rl;
			OPCError[] errs;
			IAsyncResult ar = s.BeginWrite(Opt(), l, true, null, s);
			s.EndWrite(ar, out rl, out errs);
			// The new setpoint must reach the device and also appear in the reply.
			Assert.Equal(sp, fx.Value(2));
			Assert.Equal(sp, rl.Items[0].Value);
			Assert.Null(rl.Items[0].ResultID);
			Assert.Equal("E_READONLY", rl.Items[1].ResultID.Name);
			// PV still holds 37.0, so the rejected write never reached the device.
			Assert.Equal(37.0f, fx.Value(1));
		}

		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void Browse(bool http)
		{
			XmlServer s = Server(http);
			// The continuation point starts null and is passed by ref, so each paged call hands
			// back where the next one resumes.
			string cp = null;
			BrowseElement[] el;
			OPCError[] errs;
			bool more;
			// A null item name browses the root, where all items share the single branch BF315.
			s.Browse(null, "en-us", "0", null, null, ref cp, 0, browseFilter.all, "*", "", false, false, true,
				out el, out errs, out more);
			Assert.Single(el);
			Assert.Equal("BF315", el[0].Name);
			Assert.True(el[0].HasChildren);
			Assert.Equal("BF315", el[0].ItemPath);

			s.Browse(null, "en-us", "0", null, "BF315", ref cp, 0, browseFilter.all, "*", "", false, false, true,
				out el, out errs, out more);
			// The expected order follows the fixture's AddItem order by first segment: Loop1
			// (three items), Loop2, UnitName, Loop3, DLog.
			Assert.Equal(new[] { "Loop1", "Loop2", "UnitName", "Loop3", "DLog" }, el.Select(e => e.Name).ToArray());
			BrowseElement unit = el[2];
			Assert.True(unit.IsItem);
			// Joining ItemPath and ItemName must give the full item ID.
			Assert.Equal("BF315.UnitName", unit.ItemPath + unit.ItemName);

			// paged: two elements, then the rest through the continuation point
			s.Browse(null, "en-us", "0", null, "BF315.Loop1", ref cp, 2, browseFilter.item, "*", "", false, false, true,
				out el, out errs, out more);
			// Loop1 has three items (PV, SP, Mode), and the limit is 2, so the first page is PV
			// and SP with more set.
			Assert.True(more);
			Assert.Equal(new[] { "PV", "SP" }, el.Select(e => e.Name).ToArray());
			s.Browse(null, "en-us", "0", null, "BF315.Loop1", ref cp, 2, browseFilter.item, "*", "", false, false, true,
				out el, out errs, out more);
			// The second call resumes from cp and returns only Mode, ending the browse.
			Assert.False(more);
			Assert.Equal("BF315.Loop1.Mode", el.Single().ItemName);

			// cp is cleared so the leftover continuation point is not sent with an unrelated
			// browse.
			cp = null;
			s.Browse(null, "en-us", "0", null, "BF315.Nothing", ref cp, 0, browseFilter.all, "*", "", false, false, true,
				out el, out errs, out more);
			Assert.Empty(el);
			Assert.Equal("E_UNKNOWNITEMNAME", errs.Single().ID.Name);
		}

		[Theory]
		[InlineData(true, 21f)]
		[InlineData(false, 22f)]
		public void Subscribe_PolledRefresh_Cancel(bool http, float newValue)
		{
			XmlServer s = Server(http);
			SubscribeRequestItemList l = new SubscribeRequestItemList();
			l.RequestedSamplingRate = 100;
			l.RequestedSamplingRateSpecified = true;
			l.Items = new SubscribeRequestItem[2];
			string[] names = { "BF315.Loop2.PV", "BF315.Loop1.Mode" };
			for (int i = 0; i < 2; i++)
			{
				l.Items[i] = new SubscribeRequestItem();
				l.Items[i].ItemName = names[i];
				l.Items[i].ClientItemHandle = i.ToString();
			}
			SubscribeReplyItemList sr;
			OPCError[] errs;
			string handle;
			IAsyncResult ar = s.BeginSubscribe(Opt(), l, true, 30000, null, s);
			s.EndSubscribe(ar, out sr, out errs, out handle);
			Assert.NotNull(handle);
			// The subscribe reply already carries the current value of handle 4.
			Assert.Equal(fx.Value(4), sr.Items[0].ItemValue.Value);

			string[] invalid;
			SubscribePolledRefreshReplyItemList[] pr;
			bool overflow;
			// the group's first check brings the initial values of both items
			System.Collections.Generic.HashSet<string> initial = new System.Collections.Generic.HashSet<string>();
			// Polls up to 20 times with a 1000 wait until client handles "0" and "1" have both
			// appeared, since the initial values may not arrive on the first poll.
			for (int i = 0; i < 20 && initial.Count < 2; i++)
			{
				s.SubscriptionPolledRefresh(Opt(), new[] { handle }, DateTime.MinValue, false, 1000, false,
					out invalid, out pr, out errs, out overflow);
				foreach (SubscribePolledRefreshReplyItemList rl in pr ?? new SubscribePolledRefreshReplyItemList[0])
					foreach (ItemValue iv in rl.Items) initial.Add(iv.ClientItemHandle);
			}
			// all items
			ar = s.BeginSubscriptionPolledRefresh(Opt(), new[] { handle }, DateTime.MinValue, false, 0, true, null, s);
			// With the all-items flag set, both items come back under the subscription's handle
			// even though nothing changed.
			s.EndSubscriptionPolledRefresh(ar, out invalid, out pr, out errs, out overflow);
			Assert.Equal(2, pr[0].Items.Length);
			Assert.Equal(handle, pr[0].SubscriptionHandle);

			// changed items only
			fx.Set(4, newValue);
			// Only handle 4 changes, so this changed-only refresh must return just client handle
			// "0" with the new value; Mode stays out.
			ar = s.BeginSubscriptionPolledRefresh(Opt(), new[] { handle }, DateTime.MinValue, false, 5000, false, null, s);
			s.EndSubscriptionPolledRefresh(ar, out invalid, out pr, out errs, out overflow);
			ItemValue v = pr[0].Items.Single();
			Assert.Equal("0", v.ClientItemHandle);
			Assert.Equal(newValue, v.Value);
			Assert.Empty(invalid ?? new string[0]);

			// nothing changed since: no reply list (the clients take a list as holding items)
			ar = s.BeginSubscriptionPolledRefresh(Opt(), new[] { handle }, DateTime.MinValue, false, 0, false, null, s);
			// A poll with no changes may return null or an empty array; the assertion accepts
			// either.
			s.EndSubscriptionPolledRefresh(ar, out invalid, out pr, out errs, out overflow);
			Assert.Empty(pr ?? new SubscribePolledRefreshReplyItemList[0]);

			string crh = "0";
			s.SubscriptionCancel(handle, ref crh);
			// After cancel, polling the same handle must report it as invalid.
			s.SubscriptionPolledRefresh(Opt(), new[] { handle }, DateTime.MinValue, false, 0, true,
				out invalid, out pr, out errs, out overflow);
			Assert.Equal(new[] { handle }, invalid);
		}

		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void GetProperties(bool http)
		{
			XmlServer s = Server(http);
			ItemIdentifier id = new ItemIdentifier();
			id.ItemName = "BF315.Loop1.PV";
			ItemIdentifier bad = new ItemIdentifier();
			bad.ItemName = "BF315.NoSuchItem";
			PropertyReplyList[] pl;
			OPCError[] errs;
			// For PV the five default properties come back in this order: an xs:float data type,
			// the 37.0 value, good quality, and "readable" rights, since the item was added with
			// access 1.
			s.GetProperties(new[] { id, bad }, null, "en-us", "0", null, true, true, true, out pl, out errs);
			ItemProperty[] p = pl[0].Properties;
			Assert.Equal(new[] { "dataType", "value", "quality", "timestamp", "accessRights" }, p.Select(x => x.Name.Name).ToArray());
			Assert.Equal(new XmlQualifiedName("float", "http://www.w3.org/2001/XMLSchema"), p[0].Value);
			Assert.Equal(37.0f, p[1].Value);
			Assert.Equal(qualityBits.good, ((OPCQuality)p[2].Value).QualityField);
			Assert.Equal("readable", p[4].Value);
			Assert.Null(pl[0].ResultID);

			// only the named properties
			s.GetProperties(new[] { id }, new[] { new XmlQualifiedName("accessRights", "http://opcfoundation.org/webservices/XMLDA/1.0/") },
				"en-us", "0", null, false, false, true, out pl, out errs);
			Assert.Equal("accessRights", pl[0].Properties.Single().Name.Name);
			Assert.Null(pl[0].Properties[0].Value);
		}

		// Data binding: a subscribed item is shown in a TextBox of the owner form, and follows changes.
		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void DataBind_TextBox(bool http)
		{
			// An earlier data row leaves handle 6 at 5, so it is reset to 1 before the first value
			// is checked.
			fx.Set(6, 1);
			Form form = null;
			TextBox tb = null;
			ManualResetEvent shown = new ManualResetEvent(false);
			// The form runs its own message loop on an STA thread; Load signals that the form and
			// TextBox exist before the binding starts.
			Thread gui = new Thread(() =>
			{
				form = new Form();
				tb = new TextBox();
				form.Controls.Add(tb);
				form.Load += delegate { shown.Set(); };
				Application.Run(form);
			});
			gui.SetApartmentState(ApartmentState.STA);
			gui.Start();
			Assert.True(shown.WaitOne(20000));
			XmlServer s = new XmlServer(form, http ? fx.HttpUrl : OpcFixture.InProcUrl);
			DataBind db = new DataBind(s, 200);
			try
			{
				db.Add(new DataBindSubscription("BF315.Loop3.PV", tb, null));
				// WaitText polls the TextBox until the bound value shows or the wait runs out.
				Assert.True(WaitText(form, tb, "1"), "initial value");
				fx.Set(6, 5);
				Assert.True(WaitText(form, tb, "5"), "changed value");
			}
			finally
			{
				db.Dispose();
				// Close runs on the GUI thread through Invoke, which ends Application.Run so the
				// thread can be joined.
				form.Invoke(new MethodInvoker(form.Close));
				gui.Join(5000);
			}
		}

		/// <summary>
		/// Binding target reached by the property name "Values".
		/// </summary>
		public class Holder
		{
			public double[] Values { get; set; }
		}

		// A scalar item bound to an array property gets the value as the array's one element.
		[Fact]
		public void DataBind_ScalarToArrayProperty()
		{
			Holder h = new Holder();
			DataBind db = new DataBind(Server(false), 200);
			try
			{
				db.Add(new DataBindSubscription("BF315.Loop1.PV", h, "Values"));
				for (int i = 0; i < 100 && h.Values == null; i++) Thread.Sleep(100);
				// The scalar 37.0f arrives as a one-element double array.
				Assert.Equal(new double[] { 37.0 }, h.Values);
			}
			finally
			{
				db.Dispose();
			}
		}

		// With the web server not yet started, the binding keeps trying and shows the value once it
		// answers.
		[Fact]
		public void DataBind_ServerStartedLater_ShowsValue()
		{
			// A fresh free port with nothing listening; the URL keeps the fixture's path but
			// points at this port.
			int port = OpcFixture.FreePort();
			UriBuilder url = new UriBuilder(fx.HttpUrl);
			url.Port = port;
			Holder h = new Holder();
			DataBind db = new DataBind(new XmlServer(url.ToString()), 200);
			System.Diagnostics.Process iis = null;
			try
			{
				db.Add(new DataBindSubscription("BF315.Loop1.PV", h, "Values"));
				// The binding first runs for a second with no server answering.
				Thread.Sleep(1000);
				iis = fx.StartWebServer(port);
				// Waits up to 300 × 100 ms once the server starts on the chosen port.
				for (int i = 0; i < 300 && h.Values == null; i++) Thread.Sleep(100);
				Assert.Equal(new double[] { 37.0 }, h.Values);
			}
			finally
			{
				db.Dispose();
				// The extra server is killed here; its files sit under the fixture's Dir, which
				// Dispose deletes.
				if (iis != null) iis.Kill();
			}
		}

		/// <summary>
		/// Reads the text through Invoke because the TextBox belongs to the GUI thread; up to 100
		/// tries 100 ms apart.
		/// </summary>
		private static bool WaitText(Form f, TextBox tb, string text)
		{
			for (int i = 0; i < 100; i++)
			{
				string t = (string)f.Invoke(new Func<string>(() => tb.Text));
				if (t == text) return true;
				Thread.Sleep(100);
			}
			return false;
		}
	}
}
