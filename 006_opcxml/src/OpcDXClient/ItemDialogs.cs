using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using xmldanet.xmlda;

namespace OpcDXClient
{
	/// <summary>
	/// Edits the item path (Text) and item name (sub-item 1) of one row of a list view.
	/// </summary>
	public class ItemDialog : Form
	{
		protected ListView list;
		protected ListViewItem row;
		protected TextBox tbPath, tbName;
		protected int y = 10;

		public ItemDialog(ListView lv, int index, string title)
		{
			list = lv;
			row = lv.Items[index];
			while (row.SubItems.Count < 2) row.SubItems.Add("");
			Text = title;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.Manual;
			tbPath = Field("Item Path", row.Text);
			tbName = Field("Item Name", row.SubItems[1].Text);
		}

		protected TextBox Field(string text, string value)
		{
			TextBox t = new TextBox();
			t.Text = value;
			Add(text, t);
			return t;
		}

		protected void Add(string text, Control c)
		{
			Label l = new Label();
			l.Text = text;
			l.SetBounds(10, y + 3, 90, 18);
			c.SetBounds(105, y, 300, 20);
			Controls.AddRange(new Control[] { l, c });
			y += 28;
		}

		// OK and Cancel below the fields
		protected void Buttons()
		{
			AddOkCancel(this, 235, y + 6, new EventHandler(ok_Click));
			ClientSize = new Size(415, y + 40);
		}

		/// <summary>The OK and Cancel buttons of the client's dialogs, side by side from x at y.</summary>
		internal static void AddOkCancel(Form f, int x, int y, EventHandler okClick)
		{
			Button ok = new Button();
			ok.Text = "OK";
			ok.SetBounds(x, y, 80, 24);
			ok.Click += okClick;
			Button cancel = new Button();
			cancel.Text = "Cancel";
			cancel.SetBounds(x + 90, y, 80, 24);
			cancel.DialogResult = DialogResult.Cancel;
			f.Controls.AddRange(new Control[] { ok, cancel });
			f.AcceptButton = ok;
			f.CancelButton = cancel;
		}

		private void ok_Click(object sender, EventArgs e)
		{
			try
			{
				Apply();
				DialogResult = DialogResult.OK;
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, Text);
			}
		}

		protected virtual void Apply()
		{
			row.Text = tbPath.Text;
			row.SubItems[1].Text = tbName.Text;
		}
	}

	/// <summary>Changes an item of the Subscribe list.</summary>
	public class ItemNameChange : ItemDialog
	{
		public ItemNameChange(ref ListView lv, int index) : base(lv, index, "Subscription Item")
		{
			Buttons();
		}
	}

	/// <summary>Changes an item of the GetProperties list.</summary>
	public class GetPropChangeItem : ItemDialog
	{
		public GetPropChangeItem(ref ListView lv, int index) : base(lv, index, "Properties Item")
		{
			Buttons();
		}
	}

	/// <summary>
	/// Changes an item of the Read list ("r": path and name) or of the Write list ("w": also the
	/// value with its type, the quality and the timestamp to write; the typed value goes to the
	/// row's Tag, the texts to sub-items 2, 4 and 5).
	/// </summary>
	public class RWItemModify : ItemDialog
	{
		private static readonly Type[] types = { typeof(bool), typeof(byte), typeof(short), typeof(int), typeof(long),
			typeof(float), typeof(double), typeof(string), typeof(DateTime) };
		private bool write;
		private TextBox tbValue, tbTimestamp;
		private ComboBox cbType, cbQuality;

		public RWItemModify(ref ListView lv, string mode, int index) : base(lv, index, mode == "w" ? "Write Item" : "Read Item")
		{
			write = mode == "w";
			if (write)
			{
				while (row.SubItems.Count < 6) row.SubItems.Add("");
				tbValue = Field("Value", row.SubItems[2].Text);
				cbType = new ComboBox();
				cbType.DropDownStyle = ComboBoxStyle.DropDownList;
				foreach (Type t in types) cbType.Items.Add(t.Name);
				cbType.SelectedItem = (row.Tag == null ? typeof(double) : row.Tag.GetType()).Name;
				if (cbType.SelectedIndex < 0) cbType.SelectedItem = typeof(double).Name;
				Add("Type", cbType);
				cbQuality = new ComboBox();
				cbQuality.Items.Add("");
				cbQuality.Items.AddRange(Enum.GetNames(typeof(qualityBits)));
				cbQuality.Text = row.SubItems[4].Text;
				Add("Quality", cbQuality);
				tbTimestamp = Field("Timestamp", row.SubItems[5].Text);
			}
			Buttons();
		}

		/// <summary>The quality of a quality text (a qualityBits name), e.g. "good".</summary>
		public OPCQuality GetQuality(string text)
		{
			OPCQuality q = new OPCQuality();
			q.QualityField = (qualityBits)Enum.Parse(typeof(qualityBits), text.Trim(), true);
			return q;
		}

		protected override void Apply()
		{
			if (write)
			{
				Type t = types[cbType.SelectedIndex];
				object v = Convert.ChangeType(tbValue.Text, t, CultureInfo.InvariantCulture);
				if (cbQuality.Text != "") GetQuality(cbQuality.Text);
				if (tbTimestamp.Text != "") Convert.ToDateTime(tbTimestamp.Text);
				row.Tag = v;
				row.SubItems[2].Text = tbValue.Text;
				row.SubItems[4].Text = cbQuality.Text;
				row.SubItems[5].Text = tbTimestamp.Text;
			}
			base.Apply();
		}
	}

	/// <summary>Shows a value of the refresh list, an array element by element.</summary>
	public class EditObjectValue : Form
	{
		public EditObjectValue(object val)
		{
			Text = "Value (" + val.GetType().Name + ")";
			StartPosition = FormStartPosition.Manual;
			ClientSize = new Size(300, 260);
			string s = "";
			if (val is Array)
			{
				int i = 0;
				foreach (object o in (IEnumerable)val) s += "[" + (i++) + "]  " + o + "\r\n";
			}
			else s = val.ToString();
			TextBox tb = new TextBox();
			tb.Multiline = true;
			tb.ReadOnly = true;
			tb.ScrollBars = ScrollBars.Both;
			tb.Dock = DockStyle.Fill;
			tb.Text = s;
			Controls.Add(tb);
		}
	}
}
