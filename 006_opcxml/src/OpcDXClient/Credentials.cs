using System;
using System.Drawing;
using System.Windows.Forms;

namespace OpcDXClient
{
	/// <summary>How the client authenticates at the web server.</summary>
	public enum AuthenticationMode
	{
		/// <summary>The credentials of the logged-on user.</summary>
		Integrated,
		/// <summary>User, password and domain as entered in the Credentials dialog.</summary>
		Basic
	}

	/// <summary>The credentials that Form1.CreateServerInstance hands to the server.</summary>
	public class AuthenticationCredentials
	{
		public AuthenticationMode Mode = AuthenticationMode.Integrated;
		public string User = "";
		public string Password = "";
		public string Domain = "";
	}

	/// <summary>
	/// The Credentials dialog: integrated or basic authentication, and the user, password and
	/// domain for basic authentication.
	/// </summary>
	public class Credentials : Form
	{
		private AuthenticationCredentials crd;
		private RadioButton rbIntegrated, rbBasic;
		private TextBox tbUser, tbPassword, tbDomain;

		public Credentials(AuthenticationCredentials credentials)
		{
			crd = credentials;
			Text = "Credentials";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.Manual;
			ClientSize = new Size(320, 190);
			rbIntegrated = new RadioButton();
			rbIntegrated.Text = "Integrated (logged-on user)";
			rbIntegrated.SetBounds(10, 10, 300, 20);
			rbBasic = new RadioButton();
			rbBasic.Text = "Basic (user, password, domain)";
			rbBasic.SetBounds(10, 32, 300, 20);
			rbIntegrated.Checked = crd.Mode == AuthenticationMode.Integrated;
			rbBasic.Checked = crd.Mode == AuthenticationMode.Basic;
			tbUser = Field("User", crd.User, 62);
			tbPassword = Field("Password", crd.Password, 90);
			tbPassword.PasswordChar = '*';
			tbDomain = Field("Domain", crd.Domain, 118);
			Controls.AddRange(new Control[] { rbIntegrated, rbBasic });
			ItemDialog.AddOkCancel(this, 140, 155, new EventHandler(ok_Click));
		}

		private TextBox Field(string text, string value, int y)
		{
			Label l = new Label();
			l.Text = text;
			l.SetBounds(10, y + 3, 80, 18);
			TextBox t = new TextBox();
			t.Text = value;
			t.SetBounds(95, y, 215, 20);
			Controls.AddRange(new Control[] { l, t });
			return t;
		}

		private void ok_Click(object sender, EventArgs e)
		{
			crd.Mode = rbBasic.Checked ? AuthenticationMode.Basic : AuthenticationMode.Integrated;
			crd.User = tbUser.Text;
			crd.Password = tbPassword.Text;
			crd.Domain = tbDomain.Text;
			DialogResult = DialogResult.OK;
		}
	}
}
