/*
 * Windows Forms front end that runs the sample configuration against the folder in the path box,
 * which defaults to the current directory. Configure checks that the folder and its Setup.xml
 * exist, then points Tools at that folder and the progress controls. It then runs virtual-root
 * setup, database creation, MakeAll.bat generation and compile, the default-page swap and
 * Custom.CustomSetup, in that order. Each result is ANDed into one flag, so a failure only changes
 * the closing message; later steps still run. That message links to Setup.log in the same folder.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;

namespace Dorbevel.Setup
{
	public class frmMain : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox txtPath;
		private System.Windows.Forms.Button btnConfigure;
		private System.Windows.Forms.Button btnCancel;
		/// <summary>
		/// The three option boxes are checked and disabled in the designer, so the user cannot turn
		/// any step off.
		/// </summary>
		private System.Windows.Forms.CheckBox chkDatabases;
		private System.Windows.Forms.CheckBox chkVRoots;
		private System.Windows.Forms.CheckBox chkCompile;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.ProgressBar prgTrace;
		private System.Windows.Forms.Label lblTrace;
		private System.Windows.Forms.LinkLabel lnkSetupLog;
		
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public frmMain()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// Set default path
			txtPath.Text = Directory.GetCurrentDirectory(); 
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.btnConfigure = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.txtPath = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.chkDatabases = new System.Windows.Forms.CheckBox();
			this.btnCancel = new System.Windows.Forms.Button();
			this.chkVRoots = new System.Windows.Forms.CheckBox();
			this.chkCompile = new System.Windows.Forms.CheckBox();
			this.label3 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.label5 = new System.Windows.Forms.Label();
			this.prgTrace = new System.Windows.Forms.ProgressBar();
			this.lblTrace = new System.Windows.Forms.Label();
			this.lnkSetupLog = new System.Windows.Forms.LinkLabel();
			this.SuspendLayout();
			// 
			// btnConfigure
			// 
			this.btnConfigure.Location = new System.Drawing.Point(496, 312);
			this.btnConfigure.Name = "btnConfigure";
			this.btnConfigure.Size = new System.Drawing.Size(72, 24);
			this.btnConfigure.TabIndex = 0;
			this.btnConfigure.Text = "Configure";
			this.btnConfigure.Click += new System.EventHandler(this.btnConfigure_Click);
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 64);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(72, 24);
			this.label1.TabIndex = 1;
			this.label1.Text = "Install Path:";
			// 
			// txtPath
			// 
			this.txtPath.Location = new System.Drawing.Point(136, 64);
			this.txtPath.Name = "txtPath";
			this.txtPath.Size = new System.Drawing.Size(432, 20);
			this.txtPath.TabIndex = 2;
			this.txtPath.Text = "";
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(16, 16);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(544, 16);
			this.label2.TabIndex = 3;
			this.label2.Text = "This program configures the samples for the Dorbevel Press book \'Professional ASP.NET" +
				"\' (11-861007-03-5).";
			// 
			// chkDatabases
			// 
			this.chkDatabases.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.chkDatabases.Checked = true;
			this.chkDatabases.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkDatabases.Enabled = false;
			this.chkDatabases.Location = new System.Drawing.Point(16, 152);
			this.chkDatabases.Name = "chkDatabases";
			this.chkDatabases.Size = new System.Drawing.Size(136, 24);
			this.chkDatabases.TabIndex = 5;
			this.chkDatabases.Text = "Create databases";
			// 
			// btnCancel
			// 
			this.btnCancel.Location = new System.Drawing.Point(408, 312);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.TabIndex = 6;
			this.btnCancel.Text = "Close";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// chkVRoots
			// 
			this.chkVRoots.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.chkVRoots.Checked = true;
			this.chkVRoots.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkVRoots.Enabled = false;
			this.chkVRoots.Location = new System.Drawing.Point(16, 112);
			this.chkVRoots.Name = "chkVRoots";
			this.chkVRoots.Size = new System.Drawing.Size(136, 24);
			this.chkVRoots.TabIndex = 8;
			this.chkVRoots.Text = "Create Virtual Roots";
			// 
			// chkCompile
			// 
			this.chkCompile.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.chkCompile.Checked = true;
			this.chkCompile.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkCompile.Enabled = false;
			this.chkCompile.Location = new System.Drawing.Point(16, 192);
			this.chkCompile.Name = "chkCompile";
			this.chkCompile.Size = new System.Drawing.Size(136, 24);
			this.chkCompile.TabIndex = 10;
			this.chkCompile.Text = "Compile Samples";
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(176, 112);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(392, 32);
			this.label3.TabIndex = 11;
			this.label3.Text = "Create virtual roots and applications required by the samples. Existing root will" +
				" be deleted first.";
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(176, 152);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(392, 32);
			this.label4.TabIndex = 12;
			this.label4.Text = "Create required databases, and associated users. Databases are created in the .NE" +
				"T SDK instance of SQL Server.";
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(176, 192);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(392, 32);
			this.label5.TabIndex = 13;
			this.label5.Text = "Recompile the samples. This can subsequently be performed by the MakeAll.bat file" +
				" in the samples root directory.";
			// 
			// prgTrace
			// 
			this.prgTrace.Location = new System.Drawing.Point(16, 264);
			this.prgTrace.Name = "prgTrace";
			this.prgTrace.Size = new System.Drawing.Size(552, 16);
			this.prgTrace.TabIndex = 15;
			this.prgTrace.Visible = false;
			// 
			// lblTrace
			// 
			this.lblTrace.Location = new System.Drawing.Point(16, 240);
			this.lblTrace.Name = "lblTrace";
			this.lblTrace.Size = new System.Drawing.Size(552, 23);
			this.lblTrace.TabIndex = 16;
			// 
			// lnkSetupLog
			// 
			this.lnkSetupLog.Location = new System.Drawing.Point(8, 312);
			this.lnkSetupLog.Name = "lnkSetupLog";
			this.lnkSetupLog.Size = new System.Drawing.Size(392, 23);
			this.lnkSetupLog.TabIndex = 17;
			this.lnkSetupLog.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkSetupLog_LinkClicked);
			// 
			// frmMain
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(576, 350);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.lnkSetupLog,
				this.lblTrace,
				this.prgTrace,
				this.label5,
				this.label4,
				this.label3,
				this.chkCompile,
				this.chkVRoots,
				this.btnCancel,
				this.chkDatabases,
				this.label2,
				this.txtPath,
				this.label1,
				this.btnConfigure});
			this.Name = "frmMain";
			this.Text = "Professional ASP.NET Samples Setup";
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			Application.Run(new frmMain());
		}

		/// <summary>
		/// Returns before logging anything when validation fails. A run that passes validation
		/// always reaches the closing message.
		/// </summary>
		private void btnConfigure_Click(object sender, System.EventArgs e)
		{
			// Check valid directory
			bool Ok = true;

			// Validate
			if (!Directory.Exists(txtPath.Text)) 
			{
				MessageBox.Show("Directory does not exist.");
				return;
			}

			if (!File.Exists(Path.Combine(txtPath.Text, "Setup.xml"))) 
			{
				MessageBox.Show("Configuration file (setup.xml) does not exist.");
				return;
			}
            
			// Clear feedback mechanism
			lnkSetupLog.Text = "";

			// Must come before any Tools.Log or step call, since the steps read the install
			// directory from Tools.
			Tools.SetGlobals(txtPath.Text);
			Tools.Log(LogEntryType.Mark, "-------------------------------------------");
			Tools.Log(LogEntryType.Mark, "Configuration started");

			Tools.ProgressInitialize(ref lblTrace, ref prgTrace);

			if (chkVRoots.Checked) 
			{
				// A plain assignment is enough here because Ok is still true at this point.
				Ok = IIS.CreateVirtualDirectories();
				Ok &= IIS.ConfigureFilePermissions();
			}

			if (chkDatabases.Checked) 
			{
				Ok &= DB.CreateDatabases();
			}

			// MakeAll.bat is always written. Compiling is attempted only after the write succeeds,
			// and a failed write sets Ok false without compiling.
			if (CreateMakeAll()) 
			{
				if (chkCompile.Checked) 
				{
					Ok &= Tools.CompileSamples(txtPath.Text);
				}
			}
			else 
			{
				Ok = false;
			}

			// change the default document
			try
			{
				// SwapDefault can throw from File.Move, for example when default.htm is missing.
				// The exception is logged here so CustomSetup still runs.
				SwapDefault();
			}
			catch (Exception ex)
			{
				Tools.Log(LogEntryType.Fail, "Cannot change the default document", ex);
				Ok = false;
			}

			// perform any setup not covered elsewhere
			Ok &= Custom.CustomSetup();
			
			// Update feedback mechanism
			string Result = "Configuration completed ";
			if (Ok) Result += "successfully."; else Result += "with errors.";
			Result += " View Setup.log for details.";            

			lnkSetupLog.Text = Result;
			// A bit of hardcoding here : the link is the 9 characters of the log file name
			lnkSetupLog.Links.Clear();
			// The link covers only the file name. With "successfully." the text starts at index
			// 43: 24 characters for "Configuration completed ", 13 for "successfully." and 6 for "
			// View ". With "with errors." it starts at 42.
			lnkSetupLog.Links.Add(Result.IndexOf("Setup.log"), 9);

			lblTrace.Visible = false;
			prgTrace.Visible = false;

			Tools.Log(LogEntryType.Mark, "Configuration complete");
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			Application.Exit();
		}

		private void lnkSetupLog_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			// Enable the new color for traversed links, then do navigate
			lnkSetupLog.Links[lnkSetupLog.Links.IndexOf(e.Link)].Visited = true;
			// Opens the log with whatever program the shell associates with .log files.
			Process.Start(Path.Combine(txtPath.Text, "Setup.log"));
		}

		/// <summary>
		/// Writes MakeAll.bat in the install folder, replacing any existing copy. The script runs
		/// "nmake clean" when its first argument is clean, and "nmake all" otherwise.
		/// </summary>
		private bool CreateMakeAll() 
		{
			string FileName = Path.Combine(txtPath.Text, "MakeAll.bat");
			if (FileName == string.Empty) 
			{
				Tools.Log(LogEntryType.Fail, "Cannot create MakeAll.bat"); 
				return false;
			}
            
			try 
			{ 
				// Remove previous content
				File.Delete(FileName); 
			} 
			catch {}

			try 
			{ 
				// Use short path to overcome spaces in path; ShortPathName logs its failure.
				string ShortPath = Tools.ShortPathName(txtPath.Text);
				// An empty short path means the conversion failed. The old batch file has already
				// been deleted, so none is left.
				if (ShortPath == String.Empty) return false;
				StreamWriter writer = File.CreateText(FileName);
				writer.WriteLine("@echo off");
				// Quoting the whole assignment keeps trailing spaces and special characters out of
				// the variable's value.
				writer.WriteLine("set \"WROXSAMPLEPATH=" + ShortPath + "\"");
				writer.WriteLine();
				writer.WriteLine(@"if ""%1"" == ""clean"" (");
				writer.WriteLine("echo Cleaning all samples");
				writer.WriteLine("nmake /nologo clean");
				writer.WriteLine(@") else (");
				writer.WriteLine("echo Making all samples");
				writer.WriteLine("nmake /nologo all");
				writer.WriteLine(@")");
				writer.Close();
			} 
			catch (Exception e)
			{ 
				Tools.Log(LogEntryType.Fail, "Cannot create MakeAll.bat", e); 
				return false;
			}

			return true;
		}


		/// <summary>
		/// Puts _default.htm in place as default.htm and keeps the old default.htm as
		/// temp_default.htm. A second run finds no _default.htm and does nothing. If
		/// temp_default.htm already exists, the first Move throws and nothing is swapped.
		/// </summary>
		private void SwapDefault() 
		{
			string TargetDefault = Path.Combine(txtPath.Text, "_default.htm");
			string DefaultFile = Path.Combine(txtPath.Text, "default.htm");
			string TempDefaultFile = Path.Combine(txtPath.Text, "temp_default.htm");

			// Without _default.htm there is nothing to swap in, as after an earlier run.
			if (!File.Exists(TargetDefault)) return;

			// rename the original default.htm file
			File.Move(DefaultFile, TempDefaultFile);

			// there is currently a file _default.htm, which overrides the inbuilt default.
			// rename this file to default.htm, and it will automatically become the default document
			File.Move(TargetDefault, DefaultFile);
		}
	}
}
