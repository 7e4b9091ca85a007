using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace OpcDXClient
{
	/// <summary>
	/// The client's settings, saved by ConfigOptions.persist() as XML.
	/// </summary>
	public class ConfigData
	{
		public string ServiceURL = "http://127.0.0.1/R320XMLSvr/opcxmldaserver.asmx";
		/// <summary>The URLs listed in the server URL box.</summary>
		public string[] ServiceURLs = new string[0];
		/// <summary>Send a GetStatus every 5 seconds while a server is in use.</summary>
		public bool CheckServerState = false;
		public string LocaleID = "en-us";
		public string ClientHandle = "";
		/// <summary>Access timeout of the web service (ms).</summary>
		public int XmlServerAccessTimeout = 100000;
		/// <summary>In-process URLs only: idle seconds until the OPC DA server is released.</summary>
		public int OpcServerReleaseDelay = 60;
		/// <summary>In-process URLs only: ms to wait after connecting the OPC DA server.</summary>
		public int OpcWaitAfterConnect = 0;
		/// <summary>In-process URLs only: ms to wait after adding items to an OPC group.</summary>
		public int OpcWaitAfterAddItems = 0;
		/// <summary>In-process URLs only: every read goes to the device, not to the cache.</summary>
		public bool OpcAllReadsFromDevice = false;
	}

	/// <summary>
	/// The Options dialog. The settings are read at start from OpcDXClient.options.xml in the
	/// working folder, and persist() writes them back together with the URL list of the main form.
	/// </summary>
	public class ConfigOptions : Form
	{
		public ConfigData config;

		private TextBox tbLocaleID, tbClientHandle;
		private NumericUpDown nudTimeout, nudReleaseDelay, nudWaitConnect, nudWaitAddItems;
		private CheckBox chkCheckState, chkReadFromDevice;

		public ConfigOptions()
		{
			config = new ConfigData();
			if (File.Exists(FileName))
			{
				try
				{
					using (FileStream fs = File.OpenRead(FileName))
						config = (ConfigData)new XmlSerializer(typeof(ConfigData)).Deserialize(fs);
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message, "Options not read from " + FileName);
				}
			}
			ComboBox cb = Form1.MainForm.cbServiceUrl;
			foreach (string url in config.ServiceURLs) cb.Items.Add(url);
			cb.Text = config.ServiceURL;

			Text = "Options";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.Manual;
			ClientSize = new Size(360, 300);
			int y = 10;
			tbLocaleID = new TextBox();
			Row("Locale ID", tbLocaleID, ref y);
			tbClientHandle = new TextBox();
			Row("Client request handle", tbClientHandle, ref y);
			nudTimeout = Num();
			Row("Server access timeout (ms)", nudTimeout, ref y);
			chkCheckState = new CheckBox();
			Row("Check server state every 5 s", chkCheckState, ref y);
			nudReleaseDelay = Num();
			Row("OPC DA server release delay (s)", nudReleaseDelay, ref y);
			nudWaitConnect = Num();
			Row("Wait after connect (ms)", nudWaitConnect, ref y);
			nudWaitAddItems = Num();
			Row("Wait after adding items (ms)", nudWaitAddItems, ref y);
			chkReadFromDevice = new CheckBox();
			Row("All reads from the device", chkReadFromDevice, ref y);
			ItemDialog.AddOkCancel(this, 180, y + 10, new EventHandler(ok_Click));
			ClientSize = new Size(360, y + 44);
		}

		/// <summary>The options file.</summary>
		public static string FileName
		{
			get { return Path.Combine(Directory.GetCurrentDirectory(), "OpcDXClient.options.xml"); }
		}

		/// <summary>Saves the options and the URL list of the main form.</summary>
		public void persist()
		{
			ComboBox cb = Form1.MainForm.cbServiceUrl;
			config.ServiceURLs = new string[cb.Items.Count];
			cb.Items.CopyTo(config.ServiceURLs, 0);
			try
			{
				using (FileStream fs = File.Create(FileName))
					new XmlSerializer(typeof(ConfigData)).Serialize(fs, config);
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Options not saved to " + FileName);
			}
		}

		// The dialog is shown again and again; each time it shows the current settings.
		protected override void OnVisibleChanged(EventArgs e)
		{
			if (Visible)
			{
				tbLocaleID.Text = config.LocaleID;
				tbClientHandle.Text = config.ClientHandle;
				nudTimeout.Value = config.XmlServerAccessTimeout;
				chkCheckState.Checked = config.CheckServerState;
				nudReleaseDelay.Value = config.OpcServerReleaseDelay;
				nudWaitConnect.Value = config.OpcWaitAfterConnect;
				nudWaitAddItems.Value = config.OpcWaitAfterAddItems;
				chkReadFromDevice.Checked = config.OpcAllReadsFromDevice;
			}
			base.OnVisibleChanged(e);
		}

		private void ok_Click(object sender, EventArgs e)
		{
			config.LocaleID = tbLocaleID.Text;
			config.ClientHandle = tbClientHandle.Text;
			config.XmlServerAccessTimeout = (int)nudTimeout.Value;
			config.CheckServerState = chkCheckState.Checked;
			config.OpcServerReleaseDelay = (int)nudReleaseDelay.Value;
			config.OpcWaitAfterConnect = (int)nudWaitConnect.Value;
			config.OpcWaitAfterAddItems = (int)nudWaitAddItems.Value;
			config.OpcAllReadsFromDevice = chkReadFromDevice.Checked;
			persist();
			DialogResult = DialogResult.OK;
		}

		private void Row(string text, Control c, ref int y)
		{
			Label l = new Label();
			l.Text = text;
			l.SetBounds(10, y + 3, 200, 18);
			c.SetBounds(215, y, 135, 20);
			Controls.AddRange(new Control[] { l, c });
			y += 28;
		}

		private static NumericUpDown Num()
		{
			NumericUpDown n = new NumericUpDown();
			n.Maximum = int.MaxValue;
			return n;
		}
	}
}
