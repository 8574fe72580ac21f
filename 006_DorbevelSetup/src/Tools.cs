/*
 * Static helpers for a setup program that share global state. SetGlobals records the install
 * directory and derives server, SQL instance, SQL user and connection settings from the machine
 * name. Log appends entries to Setup.log in that directory, so SetGlobals must run first.
 * ProgressInitialize must also run before CompileSamples or any Progress method, because they
 * write to the stored label and bar. CompileSamples builds its batch path with ShortPathName, runs
 * the batch, logs the outcome and fills the bar on success.
 */
using System;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.DirectoryServices;

namespace Dorbevel.Setup
{
	public enum LogEntryType {Pass, Fail, Info, Mark}

	public class Tools
	{
		/// <summary>
		/// Set by ProgressInitialize; each Progress method and CompileSamples uses these without
		/// checking for null.
		/// </summary>
		private static Label _ProgressLabel;
		private static ProgressBar _ProgressBar;

		private static string _InstallDir;
		private static string _ServerName;
		private static string _SqlInstance;
		private static string _SqlUser;
		private static string _ConnectionString;

		[DllImport("Kernel32.dll")]
		private static extern int GetShortPathName(string LongPath, StringBuilder ShortPath, int	BufferSize);

		

		public static void Log(LogEntryType EntryType , string Message)
		{
			Log(EntryType, Message, null);
		}

		
		/// <summary>
		/// Every entry is appended to Setup.log in the install directory, so SetGlobals must run
		/// first or Path.Combine throws and the user sees a message box instead.
		/// </summary>
		public static void Log(LogEntryType EntryType , string Message, Exception Ex)
		{
			string FileName;
			// Pass and Fail assign a tag; Mark and Info append to the empty string. Mark gives six
			// spaces, matching the width of the bracketed tags so messages line up.
			string EntryTypeStr = String.Empty;
			// Starts as StreamWriter.Null so the finally block has something to close when
			// Path.Combine or opening the file throws.
			StreamWriter sw = StreamWriter.Null;
			
			try
			{
				FileName = Path.Combine(_InstallDir, "Setup.log");
			
				switch (EntryType)
				{
					case LogEntryType.Pass:
						EntryTypeStr = "[Pass]";
						break;
					case LogEntryType.Fail:
						EntryTypeStr = "[Fail]";
						break;
					case LogEntryType.Mark:				
						EntryTypeStr += "      ";
						break;
					case LogEntryType.Info:
						EntryTypeStr += "[Info]";
						break;
				}
			

				if (Ex!=null)
				{
					Message = Message + " : " + Ex.Message;
				}
			
				//Open and Write
				sw = new StreamWriter(FileName,true,Encoding.Default);
				// Appends a line such as "<timestamp>: [Fail] : Compilation failed with code 1".
				sw.WriteLine("{0}: {1} : {2}",DateTime.Now,EntryTypeStr,Message);

			} 
			catch (Exception ex)
			{
				//This is it bad, we've failed to write to the log, let's tell the user
				MessageBox.Show(ex.ToString());
			}
			finally
			{
				//Be sure to close the stream
				if (sw != null)
				{
					sw.Close();
				}
			}
		}


		public static string ShortPathName(string LongPath)
		{
			StringBuilder	builder = new StringBuilder(" ", 260); 
			// The API returns the copied length, or the required size when the buffer is too
			// small, or 0 on failure.
			int				shortPathLength = GetShortPathName(LongPath, builder, 260);
			
			
			// When the buffer is too small the returned size differs from the marshalled length,
			// so any mismatch is treated as failure and an empty string is returned.
			if (shortPathLength==0 || shortPathLength!=builder.Length)
			{
				//Error getting short file name
				string ErrorMessage = "Error generating short path for '" + LongPath + ".";
				
				if (shortPathLength==0)
					ErrorMessage += " GetShortPathName() API call returned 0.";
				
				Log(LogEntryType.Fail , ErrorMessage);

				return String.Empty;
			}

			return builder.ToString();
		}

		public static bool CompileSamples(string InstallDir)
		{
		
			//Get path to Make.bat file
			string BatFile = ShortPathName(Path.Combine(InstallDir,"MakeAll.bat"));

			try
			{
				// ShortPathName returns an empty string on failure, and File.Exists is false for
				// it, so a failed conversion is also reported here.
				if (!File.Exists(BatFile))
				{
					Log(LogEntryType.Fail, "Cannot make samples: MakeAll.bat does not exist");
					return false;
				}

				//Update label and progress bar
				ProgressSet("Compiling samples",1);
				Log(LogEntryType.Mark , "Compilation started");

				#region Start Process and Wait to Exit

				//Make sure we're in the right directory
				ProcessStartInfo psi = new ProcessStartInfo(BatFile);
				// Relative paths inside the batch file resolve against the install directory.
				psi.WorkingDirectory = InstallDir;
				psi.WindowStyle = ProcessWindowStyle.Normal;

				Process proc = Process.Start(psi);
				// Blocks until the batch exits. ProgressSet refreshes the label explicitly, so its
				// text is shown before this wait.
				proc.WaitForExit();

				#endregion

				if (proc.ExitCode==0)
				{
					//It worked
					Log(LogEntryType.Pass , "Compilation suceeded.");
				}
				else
				{
					Log(LogEntryType.Fail , "Compilation failed with code " + proc.ExitCode);
					return false;
				}
			}
			catch (Exception ex)
			{
				Log(LogEntryType.Fail, "Failure compiling samples.", ex);
				return false;
			}

			// ProgressSet set the maximum to 1, so this fills the bar; it is reached only on
			// success.
			ProgressUpdate(1);
			return true;
		}

		public static void SetGlobals(string InstallDir)
		{
			//Path
			_InstallDir = InstallDir;

			//Machine, instance,user
			_ServerName			= System.Environment.MachineName;
			// With machine name BUILD01 this gives instance BUILD01\NetSDK and user
			// BUILD01\ASPNET.
			_SqlInstance		= _ServerName + @"\NetSDK";
			_SqlUser			= _ServerName + @"\ASPNET";
			
			//Connection String
			_ConnectionString	= "server=" + _SqlInstance + ";Trusted_Connection=yes;database=";
		}

		public static string InstallDir
		{
			get { return _InstallDir; }
		}
		public static string ServerName
		{
			get { return _ServerName; }
		}
		public static string SqlInstance
		{
			get { return _SqlInstance; }
		}
		public static string SqlUser
		{
			get { return _SqlUser; }
		}
		/// <summary>
		/// Ends with "database=", so callers append a name, e.g.
		/// "server=BUILD01\NetSDK;Trusted_Connection=yes;database=MyDb".
		/// </summary>
		public static string ConnectionString
		{
			get { return _ConnectionString; }
		}
		

		/// <summary>
		/// The ref parameters are only read; the method keeps references to the caller's controls.
		/// </summary>
		public static void ProgressInitialize(ref Label lbl , ref ProgressBar progress)
		{
			_ProgressLabel	= lbl;
			_ProgressBar	= progress;			
		}

		public static void ProgressSet(string LabelText , Int32 MaximumValue)
		{
			_ProgressLabel.Text	= LabelText;
			_ProgressBar.Maximum				= MaximumValue;
			_ProgressBar.Value					= 0;
			_ProgressBar.Visible				= true;

			_ProgressLabel.Refresh();
		}

		public static void ProgressUpdate(int Value , string Message)
		{
			_ProgressLabel.Text	= Message;
			_ProgressLabel.Refresh();
			// Value must lie within the range set by ProgressSet, or ProgressBar throws
			// ArgumentOutOfRangeException.
			_ProgressBar.Value = Value;
		}

		public static void ProgressUpdate(int Value)
		{
			_ProgressBar.Value = Value;
		}

	}
}
