using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Forms.Integration;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Models;
using XpTableInterOp = XPTable.Models;
using XpModels = ElvaRia.Data.Local;
using CvControls = ElvaRia.CvControls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	partial class MainView2
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Integration.ElementHost elementHost;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if(disposing && (components != null))
			{
				components.Dispose();
			}

			ReleaseResources();

			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainView2));
			this.elementHost = new System.Windows.Forms.Integration.ElementHost();
			this.SuspendLayout();
			// 
			// elementHost
			// 
			this.elementHost.BackColor = System.Drawing.Color.White;
			this.elementHost.Dock = System.Windows.Forms.DockStyle.Fill;
			this.elementHost.Location = new System.Drawing.Point(0, 0);
			this.elementHost.Name = "elementHost";
			this.elementHost.Size = new System.Drawing.Size(744, 442);
			this.elementHost.TabIndex = 0;
			this.elementHost.Text = "host";
			this.elementHost.Child = null;
			// 
			// MainView2
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(744, 442);
			this.Controls.Add(this.elementHost);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MinimumSize = new System.Drawing.Size(760, 480);
			this.Name = "MainView2";
			this.Text = "ElvaRia Publisher Binary Content Removal";
			this.Load += new System.EventHandler(this.MainView2_Load);
			this.ResumeLayout(false);

		}

		#endregion
	}
}
