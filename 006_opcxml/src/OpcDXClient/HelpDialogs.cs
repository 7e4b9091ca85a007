/*
 * Builds the client's help windows: a base form lays out a read-only, scrolling text box above a
 * Close button, and each subclass only supplies a fixed title and text for one topic, such as
 * usage, options, troubleshooting or one XML-DA call page. None of the forms keeps state beyond
 * its controls; a caller creates one and shows it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace OpcDXClient
{
	/// <summary>A help window: one text and a Close button.</summary>
	public class HelpForm : Form
	{
		/// <summary>
		/// Paragraphs in text are separated by '\n'. The constructor turns them into Windows line
		/// breaks and docks both controls, so the text grows with the window.
		/// </summary>
		public HelpForm(string title, string text)
		{
			Text = title;
			// With a manual start position the form appears at its Location, which nothing here
			// sets, so a caller that wants it elsewhere must set Location before showing it.
			StartPosition = FormStartPosition.Manual;
			ClientSize = new Size(460, 260);
			TextBox tb = new TextBox();
			tb.Multiline = true;
			tb.ReadOnly = true;
			tb.ScrollBars = ScrollBars.Vertical;
			tb.Dock = DockStyle.Fill;
			// A multiline TextBox breaks lines only at "\r\n", so a bare '\n' would leave each
			// paragraph run into the next.
			tb.Text = text.Replace("\n", "\r\n");
			Button close = new Button();
			close.Text = "Close";
			close.Dock = DockStyle.Bottom;
			// Clicking Close sets the form's DialogResult to Cancel, which ends a ShowDialog call
			// without needing a click handler.
			close.DialogResult = DialogResult.Cancel;
			// The Fill text box goes in first so it sits at the front of the z-order. Docking then
			// places the bottom button first, and the box fills what is left above it.
			Controls.AddRange(new Control[] { tb, close });
			// Makes Escape act like clicking Close.
			CancelButton = close;
		}
	}

	/// <summary>
	/// Usage topic with a fixed title and text and no parameters. The two '\n' in the text give
	/// three paragraphs in the box.
	/// </summary>
	public class HelpUsage : HelpForm
	{
		public HelpUsage() : base("Usage",
			"Enter or select the URL of an OPC XML-DA server at the top (Enter keeps it in the list).\n" +
			"An http: URL is called over SOAP, for example http://127.0.0.1/R320XMLSvr/opcxmldaserver.asmx; " +
			"any other URL, for example opcda://127.0.0.1/BF315OPCProvider, goes in process to an OPC DA server.\n" +
			"Each tab page runs one XML-DA call. Item lists: click a column header for the Add/Clear menu, " +
			"click a row to change it. Browse Tree fills the tree on the left; right-click a branch or " +
			"selected items to copy them into a list.") { }
	}

	/// <summary>
	/// Options topic. Its two '\n' breaks likewise make three paragraphs.
	/// </summary>
	public class HelpOptions : HelpForm
	{
		public HelpOptions() : base("Options",
			"File - Options sets the locale ID and client request handle sent with each call, the server " +
			"access timeout, and whether the server state is checked every 5 seconds.\n" +
			"The OPC DA settings (release delay, waits after connect and after adding items, all reads from " +
			"the device) apply to in-process URLs only.\n" +
			"The options and the URL list are saved in OpcDXClient.options.xml.") { }
	}

	/// <summary>
	/// Troubleshooting topic, also three paragraphs.
	/// </summary>
	public class HelpTrouble : HelpForm
	{
		public HelpTrouble() : base("Troubleshooting",
			"No reply: check the URL (with http:// for a web service), that the web server is running, " +
			"and the timeout in the options.\n" +
			"Access denied: set the credentials (File - Credentials); Basic sends user, password and domain.\n" +
			"Errors of single items are shown in the Error column; errors of the call in the text below the list.") { }
	}

	/// <summary>
	/// General topic on the protocol as a whole rather than on one tab page. It is a single
	/// paragraph with no breaks.
	/// </summary>
	public class HelpDA : HelpForm
	{
		public HelpDA() : base("OPC XML-DA",
			"OPC XML-DA is a web service for process data: GetStatus, Browse, GetProperties, Read, Write, " +
			"Subscribe, SubscriptionPolledRefresh and SubscriptionCancel. Items are named by item path and " +
			"item name; each value comes with a quality and a timestamp.") { }
	}

	/// <summary>
	/// Help for the GetStatus page.
	/// </summary>
	public class HelpGetStatus : HelpForm
	{
		public HelpGetStatus() : base("GetStatus",
			"GetStatus asks the server for its vendor, product version, state, start time, supported " +
			"interface versions and locale IDs, and shows when the request was received and replied to.") { }
	}

	/// <summary>
	/// Help for the Browse page.
	/// </summary>
	public class HelpBrowse : HelpForm
	{
		public HelpBrowse() : base("Browse",
			"Browse lists the elements below Item Path / Item Name (empty: the root), filtered by branches, " +
			"items or all and by the name filter. Max. Elements 0 fetches all pages. Branches are shown with " +
			"'+ '; click one to browse into it. 'with properties' also lists the properties checked on the " +
			"GetProperties page.") { }
	}

	/// <summary>
	/// Help for the Browse Tree page.
	/// </summary>
	public class HelpBrowseDA : HelpForm
	{
		public HelpBrowseDA() : base("Browse Tree",
			"Browse Tree shows the server's branches as a tree (one level at a time, or all at once with " +
			"'whole tree at once') and the items of the selected branch in the list below. Right-click to " +
			"copy or add them to the Read, Write, Subscribe or Properties list.") { }
	}

	/// <summary>
	/// Help for the Read page.
	/// </summary>
	public class HelpRead : HelpForm
	{
		public HelpRead() : base("Read",
			"Read reads all items of the list and shows value, error, quality and timestamp. MaxAge (ms) " +
			"lets the server answer from a cache not older than that; empty leaves it to the server.") { }
	}

	/// <summary>
	/// Help for the Write page.
	/// </summary>
	public class HelpWrite : HelpForm
	{
		public HelpWrite() : base("Write",
			"Click a row to enter the value and its type (and, unless 'values only', quality and timestamp). " +
			"Write sends every row that has a value; the result of each item is shown in the Error column.") { }
	}

	/// <summary>
	/// Help for the Subscribe page.
	/// </summary>
	public class HelpSubscriptions : HelpForm
	{
		public HelpSubscriptions() : base("Subscribe",
			"Subscribe creates a subscription for the items of the list with the ping rate (s), sampling rate " +
			"(ms), deadband and buffering given; 'values on return' shows the first values on the Polled " +
			"Refresh page. The server's handle is added to the handle box; Cancel ends the selected subscription.") { }
	}

	/// <summary>
	/// Help for the Polled Refresh page.
	/// </summary>
	public class HelpRefresh : HelpForm
	{
		public HelpRefresh() : base("Polled Refresh",
			"Refresh asks the server for the changed values of the checked subscriptions. Hold (s) delays the " +
			"reply, Wait (ms) waits for changes; 'all items' returns every item. Auto refresh repeats the " +
			"refresh at the interval given. Click a row to see its value.") { }
	}

	/// <summary>
	/// Help for the GetProperties page.
	/// </summary>
	public class HelpProperties : HelpForm
	{
		public HelpProperties() : base("GetProperties",
			"GetProperties reads the checked properties (or all) of the items in the list, with their values " +
			"if 'with values' is checked. One row is shown per property.") { }
	}

	/// <summary>
	/// About box, a one-line text in the same layout.
	/// </summary>
	public class HelpAbout : HelpForm
	{
		public HelpAbout() : base("About",
			"OpcDXClient - a test client for OPC XML-DA servers.") { }
	}
}
