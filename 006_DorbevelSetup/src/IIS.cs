/*
 * Creates IIS virtual directories and grants folders write access during setup, both driven by
 * Setup.xml in the install directory. CreateVirtualDirectories reads the VirtualDirectory items
 * and hands each to CreateVRoot, which deletes any same-named virtual directory, adds it again,
 * sets its properties and makes it an application. The item with an empty Path sets
 * _ApplicationRootName, which later non-rooted items are nested under, so that item must come
 * before them in the file. ConfigureFilePermissions reads the WritePermissions items and walks
 * each folder tree, running cacls on every directory.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.DirectoryServices;
using System.Xml;
using System.Xml.XPath;
using System.Diagnostics;

namespace Dorbevel.Setup
{
	/// <summary>
	/// Summary description for IIS.
	/// </summary>
	public class IIS
	{
		/// <summary>
		/// ADSI path of the root of IIS site 1; every virtual directory is added under it.
		/// </summary>
		const string IISRootPath = "IIS://localhost/w3svc/1/root";
		/// <summary>
		/// Null until the empty-Path item is read; a non-rooted item before it makes Path.Combine
		/// throw, which ends the loop through the outer catch.
		/// </summary>
		static string _ApplicationRootName;
		static string _InstallDirName;

		public static bool CreateVirtualDirectories()
		{
			bool bExists;
			// Where no IIS provider is installed, the check throws instead of answering false.
			try { bExists = DirectoryEntry.Exists(IISRootPath); } catch { bExists = false; }

			if(!bExists)
			{
				Tools.Log(LogEntryType.Fail,"IIS does not exist.");
				return false;
			}

			// Last segment of the install path, e.g. "C:\Apps\Dorbevel" gives "Dorbevel"; a
			// trailing backslash gives an empty string.
			_InstallDirName = Tools.InstallDir.Substring(Tools.InstallDir.LastIndexOf(@"\")+1);


			Tools.Log(LogEntryType.Mark,"Configuring IIS");

			bool bContinue = true;

			try
			{
				XmlDocument xdoc = new XmlDocument();
				xdoc.Load(System.IO.Path.Combine(Tools.InstallDir,"Setup.xml"));
				XPathNavigator navDoc = xdoc.CreateNavigator();

				navDoc.MoveToRoot();

				XPathNodeIterator nodeit = navDoc.Select("child::Setup/VirtualDirectory/Item");
				
				// CurrentPosition is 1-based, so the last update reaches the count set here.
				Tools.ProgressSet("Configuring IIS",nodeit.Count);
               
				while(nodeit.MoveNext())
				{
					bContinue = true;
					string sPath = nodeit.Current.GetAttribute("Path",nodeit.Current.NamespaceURI);
					Tools.ProgressUpdate(nodeit.CurrentPosition,"Adding vroot " + sPath);
					// The empty-Path item names the application root that non-rooted items are
					// combined under.
					if(sPath == string.Empty)
					{
						_ApplicationRootName=nodeit.Current.GetAttribute("Name",nodeit.Current.NamespaceURI);
					}


					if(!CreateVRoot(
						nodeit.Current.GetAttribute("Name",nodeit.Current.NamespaceURI),
						sPath,
						nodeit.Current.GetAttribute("Rooted",nodeit.Current.NamespaceURI) != ""))
					{
						bContinue = false;
					}
				}
			}
			catch (Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"Create Virtual Directories: ",ex);
				bContinue = false;			
			}
			finally
			{
				Tools.Log(LogEntryType.Mark,"IIS Configuration complete");
			}
			return bContinue;
		}


		private static bool CreateVRoot(string Name, string VirtualPath, bool IsRooted)
		{
			DirectoryEntry newVDir=null;


            // Taken before VirtualPath is overwritten below, e.g. install dir "C:\Apps\Dorbevel"
            // and Path "Web" give "C:\Apps\Dorbevel\Web"; only rooted items use it.
            string sFullpath = System.IO.Path.Combine(Tools.InstallDir,VirtualPath);
            if(IsRooted)
			{
				VirtualPath = Name;
			}
			else
			{
				// E.g. root "Dorbevel" and Path "Admin" give the nested name "Dorbevel\Admin".
				VirtualPath = System.IO.Path.Combine(_ApplicationRootName,VirtualPath);
			}

			DirectoryEntry parentEntry = new DirectoryEntry(IISRootPath);
			
			try
			{
				// Reaching Delete only when Find succeeds makes the rerun replace an existing
				// directory instead of failing on Add.
				parentEntry.Children.Find(VirtualPath,"IIsWebVirtualDir");

				string[] param={"IIsWebVirtualDir",VirtualPath};
				parentEntry.Invoke("Delete",param);
				Tools.Log(LogEntryType.Pass,"Virtual root deleted: " + VirtualPath);
			}
			catch(Exception ex)
			{
				// Find throws when the virtual directory is absent. This HRESULT, of "The system
				// cannot find the path specified." in any language, means there is nothing to
				// delete, so creation goes ahead.
				if(ex.HResult != unchecked((int)0x80070003))
				{
					Tools.Log(LogEntryType.Fail,"Cannot delete virtual root '" + VirtualPath + "'", ex);
					return false;
				}
			}

			try
			{
				// The entry is committed before its properties are set so it exists in the
				// metabase.
				newVDir = parentEntry.Children.Add(VirtualPath, "IIsWebVirtualDir");
				newVDir.CommitChanges();
				Tools.Log(LogEntryType.Pass,"Virtual root added at " + VirtualPath);

			}
			catch(System.Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"Creation of Virtual Root failed: " + VirtualPath, ex);
				return false;
			}

			try
			{
				newVDir.Properties["DontLog"][0]=true;
				newVDir.Properties["ContentIndexed"][0]=false;
				newVDir.Properties["EnableDefaultDoc"][0]=true;
				newVDir.Properties["KeyType"][0]="IIsWebVirtualDir";
				newVDir.Properties["EnableDirBrowsing"][0]=false;
				newVDir.Properties["AppFriendlyName"][0]=Name;
				newVDir.Properties["AccessWrite"][0]=false;
				newVDir.Properties["AccessRead"][0]=true;
				newVDir.Properties["AccessScript"][0]=true;
				newVDir.Properties["AuthBasic"][0]=true;
				newVDir.Properties["AuthNTLM"][0]=true;
				newVDir.Properties["AuthAnonymous"][0]=true;
				// Non-rooted entries get no Path set here.
				if(IsRooted)
				{
					newVDir.Properties["Path"][0]=sFullpath;
				}
				newVDir.CommitChanges();
			}
			catch(Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"Failure setting properties on " + VirtualPath,ex);
				return false;
			}

			try
			{
				object[] param={true};
				// The true argument asks AppCreate for an in-process application.
				newVDir.Invoke("AppCreate",param);
				newVDir.CommitChanges();
			}
			catch(Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"Creation of application failed on " + VirtualPath,ex);
				return false;
			}

			return true;			

		}

		public static bool ConfigureFilePermissions()
		{
			Tools.Log(LogEntryType.Mark,"Configuring file permissions");

			bool bContinue = true;

			try
			{
				XmlDocument xdoc = new XmlDocument();
				xdoc.Load(System.IO.Path.Combine(Tools.InstallDir,"Setup.xml"));
				XPathNavigator navDoc = xdoc.CreateNavigator();

				navDoc.MoveToRoot();

				XPathNodeIterator nodeit = navDoc.Select("child::Setup/WritePermissions/Item");
				
				Tools.ProgressSet("File permissions",nodeit.Count);
               
				while(nodeit.MoveNext())
				{
					string sPath = nodeit.Current.GetAttribute("Path",nodeit.Current.NamespaceURI);
					Tools.Log(LogEntryType.Pass,"Added write permission for ASPNET to " + sPath);
					Tools.ProgressUpdate(nodeit.CurrentPosition,"Setting file permissions on " + sPath);
					// Once false, the result stays false, but the remaining items are still
					// processed.
					bContinue &= RecursiveAllowWrite(sPath);
				}
			}
			catch (Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"File permissions",ex);
				bContinue = false;			
			}
			finally
			{
				Tools.Log(LogEntryType.Mark,"File permissions configuration complete");
			}

			return bContinue;
		}

		private static bool RecursiveAllowWrite(string path)
		{
			// Top-level paths are relative to the install dir; recursive calls pass full paths,
			// which Path.Combine returns unchanged because they are rooted.
			DirectoryInfo dir = new DirectoryInfo(System.IO.Path.Combine(Tools.InstallDir,path));
			DirectoryInfo[] subdir = dir.GetDirectories();
			int i;

			bool bContinue=true;
			bContinue &= AllowWrite(dir.FullName);

			for(i=0;i<subdir.Length;i++)
			{
				bContinue &= RecursiveAllowWrite(subdir[i].FullName);
			}
			return bContinue;
		}

        private static bool AllowWrite(string path)
		{
			try
			{
					string sProg = "cacls.exe";
					// /E edits the existing ACL instead of replacing it, /G grants ASPNET read and
					// write, and /C continues past access errors.
					string sArgs = "\"" + Tools.ShortPathName(path) + "\" /C /E /G ASPNET:RW";
					ProcessStartInfo psi = new ProcessStartInfo(sProg,sArgs);
					psi.WindowStyle = ProcessWindowStyle.Hidden;
					Process proc=Process.Start(psi);
					// Waiting is needed so the exit code can be read; a nonzero code counts as
					// failure.
					proc.WaitForExit();
					if(proc.ExitCode != 0)
					{
						Tools.Log(LogEntryType.Fail,"Permission change failed with code " + proc.ExitCode);
						return false;
					}
			}
			catch(Exception ex)
			{
				Tools.Log(LogEntryType.Fail,"Adding write permission",ex);
				return false;
			}
			return true;
		}

	}
}
