using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Net.NetworkInformation;
using System.Web;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Microsoft.Win32;

namespace ElvaRia.Cache.Manager
{
	public class WirelessLicenseSubmit : System.Windows.Forms.Form
	{
		#region Variables

		// flags
		private bool m_bValidLicense;
		private bool m_bCancelled;

		// result of validation
		private ElvaRiaWebLicense m_cwlLicense;
		private System.Net.IWebProxy m_iwpProxy;

		// the password passed to the licence validation
		private string m_strPassword = string.Empty;
		#endregion
		#region Form Controls

		private System.Windows.Forms.TextBox	m_txtLicenseName;
		private System.Windows.Forms.Label		m_lblLicenseName;
		private System.Windows.Forms.Label		m_lblLicenseKey;
		private System.Windows.Forms.TextBox	m_txtLicenseKey1;
		private System.Windows.Forms.TextBox	m_txtLicenseKey2;
		private System.Windows.Forms.TextBox	m_txtLicenseKey3;
		private System.Windows.Forms.TextBox	m_txtLicenseKey4;
		private System.Windows.Forms.TextBox	m_txtLicenseKey5;
		private System.Windows.Forms.Label		m_lblDash1;
		private System.Windows.Forms.Label		m_lblDash2;
		private System.Windows.Forms.Label		m_lblDash3;
		private System.Windows.Forms.Label		m_lblDash4;
		private System.Windows.Forms.Button		m_btnActivate;
		private System.Windows.Forms.Button		m_btnCancel;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		#endregion

        #region  Constructor and Destructor

        public WirelessLicenseSubmit()
		{
			InitializeComponent();
		}

		public WirelessLicenseSubmit(string strLicenseName, string strPassword)
		{
			InitializeComponent();
			LicenseName = strLicenseName;
			Password = strPassword;
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
        #endregion

        #region  InitializeComponent

        private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(WirelessLicenseSubmit));
			this.m_txtLicenseName = new System.Windows.Forms.TextBox();
			this.m_lblLicenseName = new System.Windows.Forms.Label();
			this.m_lblLicenseKey = new System.Windows.Forms.Label();
			this.m_txtLicenseKey1 = new System.Windows.Forms.TextBox();
			this.m_txtLicenseKey2 = new System.Windows.Forms.TextBox();
			this.m_txtLicenseKey3 = new System.Windows.Forms.TextBox();
			this.m_txtLicenseKey4 = new System.Windows.Forms.TextBox();
			this.m_txtLicenseKey5 = new System.Windows.Forms.TextBox();
			this.m_lblDash1 = new System.Windows.Forms.Label();
			this.m_lblDash2 = new System.Windows.Forms.Label();
			this.m_lblDash3 = new System.Windows.Forms.Label();
			this.m_lblDash4 = new System.Windows.Forms.Label();
			this.m_btnActivate = new System.Windows.Forms.Button();
			this.m_btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// m_txtLicenseName
			// 
			this.m_txtLicenseName.BackColor = System.Drawing.SystemColors.Window;
			this.m_txtLicenseName.Location = new System.Drawing.Point(104, 80);
			this.m_txtLicenseName.Name = "m_txtLicenseName";
			this.m_txtLicenseName.ReadOnly = true;
			this.m_txtLicenseName.Size = new System.Drawing.Size(264, 20);
			this.m_txtLicenseName.TabIndex = 0;
			this.m_txtLicenseName.Text = "";
			// 
			// m_lblLicenseName
			// 
			this.m_lblLicenseName.BackColor = System.Drawing.Color.Transparent;
			this.m_lblLicenseName.Location = new System.Drawing.Point(12, 84);
			this.m_lblLicenseName.Name = "m_lblLicenseName";
			this.m_lblLicenseName.Size = new System.Drawing.Size(88, 16);
			this.m_lblLicenseName.TabIndex = 1;
			this.m_lblLicenseName.Text = "Licence Name :";
			this.m_lblLicenseName.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_lblLicenseKey
			// 
			this.m_lblLicenseKey.BackColor = System.Drawing.Color.Transparent;
			this.m_lblLicenseKey.Location = new System.Drawing.Point(12, 108);
			this.m_lblLicenseKey.Name = "m_lblLicenseKey";
			this.m_lblLicenseKey.Size = new System.Drawing.Size(88, 16);
			this.m_lblLicenseKey.TabIndex = 2;
			this.m_lblLicenseKey.Text = "Licence Key :";
			this.m_lblLicenseKey.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_txtLicenseKey1
			// 
			this.m_txtLicenseKey1.Location = new System.Drawing.Point(104, 104);
			this.m_txtLicenseKey1.MaxLength = 4;
			this.m_txtLicenseKey1.Name = "m_txtLicenseKey1";
			this.m_txtLicenseKey1.Size = new System.Drawing.Size(40, 20);
			this.m_txtLicenseKey1.TabIndex = 3;
			this.m_txtLicenseKey1.Text = "";
			this.m_txtLicenseKey1.TextChanged += new System.EventHandler(this.m_txtLicenseKey1_TextChanged);
			// 
			// m_txtLicenseKey2
			// 
			this.m_txtLicenseKey2.Location = new System.Drawing.Point(160, 104);
			this.m_txtLicenseKey2.MaxLength = 4;
			this.m_txtLicenseKey2.Name = "m_txtLicenseKey2";
			this.m_txtLicenseKey2.Size = new System.Drawing.Size(40, 20);
			this.m_txtLicenseKey2.TabIndex = 4;
			this.m_txtLicenseKey2.Text = "";
			this.m_txtLicenseKey2.TextChanged += new System.EventHandler(this.m_txtLicenseKey2_TextChanged);
			// 
			// m_txtLicenseKey3
			// 
			this.m_txtLicenseKey3.Location = new System.Drawing.Point(216, 104);
			this.m_txtLicenseKey3.MaxLength = 4;
			this.m_txtLicenseKey3.Name = "m_txtLicenseKey3";
			this.m_txtLicenseKey3.Size = new System.Drawing.Size(40, 20);
			this.m_txtLicenseKey3.TabIndex = 5;
			this.m_txtLicenseKey3.Text = "";
			this.m_txtLicenseKey3.TextChanged += new System.EventHandler(this.m_txtLicenseKey3_TextChanged);
			// 
			// m_txtLicenseKey4
			// 
			this.m_txtLicenseKey4.Location = new System.Drawing.Point(272, 104);
			this.m_txtLicenseKey4.MaxLength = 4;
			this.m_txtLicenseKey4.Name = "m_txtLicenseKey4";
			this.m_txtLicenseKey4.Size = new System.Drawing.Size(40, 20);
			this.m_txtLicenseKey4.TabIndex = 6;
			this.m_txtLicenseKey4.Text = "";
			this.m_txtLicenseKey4.TextChanged += new System.EventHandler(this.m_txtLicenseKey4_TextChanged);
			// 
			// m_txtLicenseKey5
			// 
			this.m_txtLicenseKey5.Location = new System.Drawing.Point(328, 104);
			this.m_txtLicenseKey5.MaxLength = 4;
			this.m_txtLicenseKey5.Name = "m_txtLicenseKey5";
			this.m_txtLicenseKey5.Size = new System.Drawing.Size(40, 20);
			this.m_txtLicenseKey5.TabIndex = 7;
			this.m_txtLicenseKey5.Text = "";
			this.m_txtLicenseKey5.TextChanged += new System.EventHandler(this.m_txtLicenseKey5_TextChanged);
			// 
			// m_lblDash1
			// 
			this.m_lblDash1.BackColor = System.Drawing.Color.Transparent;
			this.m_lblDash1.Location = new System.Drawing.Point(144, 104);
			this.m_lblDash1.Name = "m_lblDash1";
			this.m_lblDash1.Size = new System.Drawing.Size(16, 20);
			this.m_lblDash1.TabIndex = 8;
			this.m_lblDash1.Text = "-";
			this.m_lblDash1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// m_lblDash2
			// 
			this.m_lblDash2.BackColor = System.Drawing.Color.Transparent;
			this.m_lblDash2.Location = new System.Drawing.Point(200, 104);
			this.m_lblDash2.Name = "m_lblDash2";
			this.m_lblDash2.Size = new System.Drawing.Size(16, 20);
			this.m_lblDash2.TabIndex = 9;
			this.m_lblDash2.Text = "-";
			this.m_lblDash2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// m_lblDash3
			// 
			this.m_lblDash3.BackColor = System.Drawing.Color.Transparent;
			this.m_lblDash3.Location = new System.Drawing.Point(256, 104);
			this.m_lblDash3.Name = "m_lblDash3";
			this.m_lblDash3.Size = new System.Drawing.Size(16, 20);
			this.m_lblDash3.TabIndex = 10;
			this.m_lblDash3.Text = "-";
			this.m_lblDash3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// m_lblDash4
			// 
			this.m_lblDash4.BackColor = System.Drawing.Color.Transparent;
			this.m_lblDash4.Location = new System.Drawing.Point(312, 104);
			this.m_lblDash4.Name = "m_lblDash4";
			this.m_lblDash4.Size = new System.Drawing.Size(16, 20);
			this.m_lblDash4.TabIndex = 11;
			this.m_lblDash4.Text = "-";
			this.m_lblDash4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// m_btnActivate
			// 
			this.m_btnActivate.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.m_btnActivate.Location = new System.Drawing.Point(168, 136);
			this.m_btnActivate.Name = "m_btnActivate";
			this.m_btnActivate.Size = new System.Drawing.Size(96, 24);
			this.m_btnActivate.TabIndex = 12;
			this.m_btnActivate.Text = "Activate";
			this.m_btnActivate.Click += new System.EventHandler(this.btnActivate_Click);
			// 
			// m_btnCancel
			// 
			this.m_btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.m_btnCancel.Location = new System.Drawing.Point(272, 136);
			this.m_btnCancel.Name = "m_btnCancel";
			this.m_btnCancel.Size = new System.Drawing.Size(96, 24);
			this.m_btnCancel.TabIndex = 13;
			this.m_btnCancel.Text = "Cancel";
			this.m_btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// WirelessLicenseSubmit
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
			this.ClientSize = new System.Drawing.Size(504, 176);
			this.Controls.Add(this.m_btnCancel);
			this.Controls.Add(this.m_btnActivate);
			this.Controls.Add(this.m_lblDash4);
			this.Controls.Add(this.m_lblDash3);
			this.Controls.Add(this.m_lblDash2);
			this.Controls.Add(this.m_lblDash1);
			this.Controls.Add(this.m_txtLicenseKey5);
			this.Controls.Add(this.m_txtLicenseKey4);
			this.Controls.Add(this.m_txtLicenseKey3);
			this.Controls.Add(this.m_txtLicenseKey2);
			this.Controls.Add(this.m_txtLicenseKey1);
			this.Controls.Add(this.m_txtLicenseName);
			this.Controls.Add(this.m_lblLicenseKey);
			this.Controls.Add(this.m_lblLicenseName);
			this.Cursor = System.Windows.Forms.Cursors.Default;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Name = "WirelessLicenseSubmit";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "ElvaRia Wireless Licence Key";
			this.ResumeLayout(false);

		}
		#endregion

		#region Textbox Events

		private void m_txtLicenseKey1_TextChanged(object sender, System.EventArgs e)
		{
			// automatically move to the next textbox when 4 characters are entered
			if (m_txtLicenseKey1.Text.Length == 4)
				m_txtLicenseKey2.Focus();
		}

		private void m_txtLicenseKey2_TextChanged(object sender, System.EventArgs e)
		{
			// automatically move to the next textbox when 4 characters are entered
			if (m_txtLicenseKey2.Text.Length == 4)
				m_txtLicenseKey3.Focus();
		}

		private void m_txtLicenseKey3_TextChanged(object sender, System.EventArgs e)
		{
			// automatically move to the next textbox when 4 characters are entered
			if (m_txtLicenseKey3.Text.Length == 4)
				m_txtLicenseKey4.Focus();
		}

		private void m_txtLicenseKey4_TextChanged(object sender, System.EventArgs e)
		{
			// automatically move to the next textbox when 4 characters are entered
			if (m_txtLicenseKey4.Text.Length == 4)
				m_txtLicenseKey5.Focus();
		}

		private void m_txtLicenseKey5_TextChanged(object sender, System.EventArgs e)
		{
			// automatically move to the activate button when 4 characters are entered
			if (m_txtLicenseKey5.Text.Length == 4)
				m_btnActivate.Focus();
		}
		#endregion

		#region Button Events

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// cancel button clicked - mark as cancelled and exit the form
			m_bCancelled = true;
			Close();
		}

		private void btnActivate_Click(object sender, System.EventArgs e)
		{
			// activate button clicked - validate the licence
			this.Cursor = Cursors.WaitCursor;

			string strLicenseName = HttpUtility.UrlEncode(LicenseName);
			m_cwlLicense = new ElvaRiaWebLicense(strLicenseName, LicenseKey, Password);
			m_cwlLicense.Proxy = m_iwpProxy;
			m_bValidLicense = m_cwlLicense.Validate();
			this.Cursor = Cursors.Default;

			ValidationChangedEventArgs clValidationChanged = new ValidationChangedEventArgs();

			clValidationChanged.LicenseName = LicenseName;
			clValidationChanged.LicenseKey = LicenseKey;
			clValidationChanged.Password = Password;
			clValidationChanged.ValidLicense = ValidLicense;

			OnValidationChanged(clValidationChanged);
		}
		#endregion

		#region Getter and Setter

		public bool ValidLicense
		{
			get { return m_bValidLicense; }
		}

		public bool Cancelled
		{
			get { return m_bCancelled; }
		}

		public System.Net.IWebProxy Proxy
		{
			set	{ m_iwpProxy = value; }
			get	{ return m_iwpProxy; }
		}

		public string Password
		{
			get { return m_strPassword; }
			set { m_strPassword = value; }
		}

		public string LicenseName
		{
			set { m_txtLicenseName.Text = value; }
			get 
			{
				if (m_txtLicenseName.Text != null)
					return m_txtLicenseName.Text;
				else
					return string.Empty; 
			}
		}

		public string LicenseKey
		{
			get 
			{
				return m_txtLicenseKey1.Text.ToString() + m_txtLicenseKey2.Text.ToString() + 
					m_txtLicenseKey3.Text.ToString() + m_txtLicenseKey4.Text.ToString() 
					+ m_txtLicenseKey5.Text.ToString();
			}
		}

		#endregion

		#region Validation Changed- Event Handler

		public event ValidationChangedHandler ValidationChanged;
		protected void OnValidationChanged(ValidationChangedEventArgs e)
		{
			if (ValidationChanged != null)
			{
				ValidationChanged(this, e);
			}
		}

		#endregion
    }
}
