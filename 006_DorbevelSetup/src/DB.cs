/*
 * Creates the sample databases listed in Setup.xml on the SQL Server instance whose registry setup
 * key exists, and grants logins and database access to the accounts the samples use.
 * CreateDatabases checks for the instance, grants server logins to the default SQL user and to the
 * server's IUSR account, and gives that account access to pubs. It then runs one
 * Setup/DataBase/Item element at a time, skipping names already in master's sysdatabases. For each
 * remaining name it runs the item's script through osql.exe and makes the default user a db_owner.
 * Every method logs its own failure through Tools and returns false rather than throwing.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using System.IO;
using System.Diagnostics;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Win32;

namespace Dorbevel.Setup
{
	public class DB
	{
		/// <summary>
		/// Returns false only when the instance check fails or an exception escapes the loop.
		/// Per-database failures in CreateDb or AddDatabaseUser are logged but do not change the
		/// result.
		/// </summary>
		public static bool CreateDatabases() 
		{
			// Check for SQL server first
			if (!SQLExists()) return false;

			try
			{
				// Load Xml data
				XmlDocument Doc = new XmlDocument();
				Doc.Load(Path.Combine(Tools.InstallDir, "Setup.xml"));

				// Create Xml document navigator
				XPathNavigator n = Doc.CreateNavigator();
				n.MoveToRoot();

				// Select relevant Xml data
				XPathNodeIterator xpni = n.Select("child::Setup/DataBase/Item");

				Tools.Log(LogEntryType.Mark, "Installing databases");
				// The progress maximum is the item count. Each item reports its 1-based
				// CurrentPosition, so three items report 1, 2 and 3.
				Tools.ProgressSet("Installing databases", xpni.Count);

				// Make sure full login exists
				AddSqlUser();

				// Specific users
				string DBName;
				// For a server named X this builds the account name X\IUSR_X.
				string User = Tools.ServerName + @"\IUSR_" + Tools.ServerName;
				AddSqlUser(User);
				
				// Give the anonymous web user access to pubs
				AddDatabaseUser("pubs", User);

				while (xpni.MoveNext())
				{
					// Parse each row, creating the databases and users
					DBName = xpni.Current.GetAttribute("Name", xpni.Current.NamespaceURI);
					Tools.ProgressUpdate(xpni.CurrentPosition, "Adding database " + DBName);

					// Existing databases are left untouched and get no AddDatabaseUser call, so
					// rerunning setup does not rebuild them.
					if (DatabaseExists(DBName))
					{
						Tools.Log(LogEntryType.Info , "Database '" + DBName + "' already exists.");
					}
					else
					{
						// Script is a file name under the install directory's databases folder.
						// DefaultData and DefaultLog are file names checked under SQL Server's
						// Data folder.
						CreateDb(DBName,
							xpni.Current.GetAttribute("Script", xpni.Current.NamespaceURI),
							xpni.Current.GetAttribute("DefaultData", xpni.Current.NamespaceURI),
							xpni.Current.GetAttribute("DefaultLog", xpni.Current.NamespaceURI));
		
						AddDatabaseUser(DBName);
					}
				}
			} 
			catch (Exception e)
			{ 
				Tools.Log(LogEntryType.Fail, "Create databases", e);
				return false;
			}
			finally
			{
				// This runs on both the success and the failure path, so the closing log mark
				// always follows the opening one.
				Tools.Log(LogEntryType.Mark, "Database installation complete");
			}

			return true;
		}

		/// <summary>
		/// Reports whether the SQL Server instance exists by looking for its setup key under HKLM;
		/// a missing key or a registry exception both yield false.
		/// </summary>
		private static bool SQLExists() 
		{
			bool Success = true;
			try 
			{
				// is SQL installed with the .NET instance name
				if (Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server\NetSDK\Setup") == null)
				{
					Tools.Log(LogEntryType.Fail, 
						"SQL Server instance '" + Tools.SqlInstance + "' does not exist.");
					Success = false;
				}
			} 
			catch (Exception e) 
			{ 
				Tools.Log(LogEntryType.Fail, 
					"Failure checking for SQL Service instance '" + Tools.SqlInstance + "'", e);
				Success = false;
			}

			return Success;
		}

		/// <summary>
		/// Returns true only when a row named DBName is found in master's sysdatabases. A
		/// connection or query failure is logged and also returns false, so callers cannot tell
		/// "absent" from "unreachable".
		/// </summary>
		public static bool DatabaseExists(string DBName) 
		{
			// Try to create connection object
			SqlConnection Conn = new SqlConnection(Tools.ConnectionString + "master");
			SqlCommand Command = new SqlCommand(
				"select name from sysdatabases where name=@name", Conn);
			// The name is passed as a parameter, so DBName is never spliced into the SQL text.
			Command.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = DBName;

			try
			{
				Conn.Open();
				// ExecuteScalar returns null when the query yields no rows.
				if (Command.ExecuteScalar() == null) return false;
			}
			catch(Exception e)
			{
				Tools.Log(LogEntryType.Fail, "Failure checking for existence of database '" + DBName + "'", e);
				return false;
			}
			finally
			{
				if (Conn.State == System.Data.ConnectionState.Open) Conn.Close();
			}

			return true;
		}

		/// <summary>
		/// Runs the database's creation script with osql.exe, after making sure the target data and
		/// log files are not already in place.
		/// </summary>
		private static bool CreateDb(string Name, string Script, string Data, string Log) 
		{
			try
			{
				// Valid registry indicates path
				RegistryKey InstallKey = Registry.LocalMachine.OpenSubKey(
					@"SOFTWARE\Microsoft\Microsoft SQL Server\NetSDK\Setup");
				RegistryKey ClientKey = Registry.LocalMachine.OpenSubKey(
					@"SOFTWARE\Microsoft\Microsoft SQL Server\80\Tools\ClientSetup", true);

				// The data folder comes from SQLDataRoot on the instance key, and the osql folder
				// from SqlPath on the client tools key, with Binn appended.
				string DefaultPath = Path.Combine(
					(string)InstallKey.GetValue("SQLDataRoot"), @"Data");
				string SqlPath = Path.Combine((string)ClientKey.GetValue("SqlPath"), @"Binn");

				// Check to see if the files exist
				if (File.Exists(Path.Combine(DefaultPath, Data)) || 
					File.Exists(Path.Combine(DefaultPath, Log)))
				{
					// Stops before running osql, so an existing file is never overwritten.
					Tools.Log(LogEntryType.Fail, 
						"Data or log file exists for '" + Name + "'. Edit " + 
						Path.Combine(Tools.InstallDir, "setup.xml") + " and try again.");
					return false;
				}

				// Unfortunately the ProcessStartInfo object does not like the directory with spaces
				string OsqlPath = Path.Combine(Tools.ShortPathName(SqlPath), "osql.exe");

				string FilePath = Path.Combine("databases", Script);
				// For Script "x.sql" this yields " -S <instance> -E -i \"<short install
				// dir>\databases\x.sql\"". -E uses a trusted connection and -i names the input
				// file.
				string Arguments = @" -S " + Tools.SqlInstance + " -E -i \"" + 
					Path.Combine(Tools.ShortPathName(Tools.InstallDir), FilePath) + "\"";

				ProcessStartInfo SqlStart = new ProcessStartInfo(OsqlPath, Arguments);
				SqlStart.WindowStyle = ProcessWindowStyle.Hidden;
				Process Sql = Process.Start(SqlStart);
				// Blocks until osql exits; only an exit code of 0 counts as success.
				Sql.WaitForExit();

				if (Sql.ExitCode == 0) 
				{
					// installation successful
					Tools.Log(LogEntryType.Pass, "Database installation of '" + Script + "' suceeded.");
				}
				else 
				{
					Tools.Log(LogEntryType.Fail, 
						"Database installation of '" + Script + "' failed with code " + Sql.ExitCode);
					return false;
				}
			}
			catch (Exception e)
			{
				Tools.Log(LogEntryType.Fail, "Failure installing database '" + Name + "'" , e); 
				return false;
			}

			return true;
		}
		
		private static bool AddSqlUser() 
		{
			return AddSqlUser(Tools.SqlUser);
		}

		/// <summary>
		/// Grants the Windows account UserName a login on the server through sp_grantlogin,
		/// connecting to master.
		/// </summary>
		private static bool AddSqlUser(string UserName) 
		{
			// Powerful call this, sp_grantlogin, to add users to SQL server
			// sp_adduser matches a db user to an existing sql user. In this
			// case, we're mimicking the create user command to create a
			// new sql user, then adding the account to every db.

			SqlConnection Conn = null;

			try
			{
				// Open connection
				Conn = new SqlConnection(Tools.ConnectionString + "master");
				Conn.Open();

				// SQL Server
				SqlCommand Command = new SqlCommand("sp_grantlogin", Conn);
				Command.CommandType = CommandType.StoredProcedure;
				Command.Parameters.Add("@loginame", SqlDbType.VarChar, 128);
				Command.Parameters["@loginame"].Value = UserName; 
				Command.ExecuteNonQuery();

				Tools.Log(LogEntryType.Pass, "Added user '" + UserName + "' to " + Tools.SqlInstance);
			}
			catch(Exception e)
			{
				// Trap any user errors here
				Tools.Log(LogEntryType.Fail, "Error adding user '" + UserName + "' to " + Tools.SqlInstance, e); 
				return false;
			}
			finally
			{
				// Close connection
				if (Conn.State == ConnectionState.Open) Conn.Close();
			}


			return true;
		}

		private static bool AddDatabaseUser(string DBName) 
		{
			return AddDatabaseUser(DBName, Tools.SqlUser);
		}
		
		/// <summary>
		/// Grants UserName access to DBName with sp_grantdbaccess, then adds it to db_owner.
		/// </summary>
		private static bool AddDatabaseUser(string DBName, string UserName) 
		{
			// Try to create connection object
			SqlConnection Conn = null;

			try
			{
				Conn = new SqlConnection(Tools.ConnectionString + DBName);
				Conn.Open();

				// Grant database login
				SqlCommand Command = new SqlCommand("sp_grantdbaccess", Conn);
				Command.CommandType = CommandType.StoredProcedure;
				Command.Parameters.Add("@loginame", SqlDbType.VarChar, 128);
				Command.Parameters["@loginame"].Value = UserName; 
				Command.ExecuteNonQuery();

				// Add db_owner to new login
				Command.CommandText = "sp_addrolemember";
				// The same command object is reused for sp_addrolemember. Clearing drops
				// @loginame, which that procedure does not take.
				Command.Parameters.Clear();
				Command.Parameters.Add("@rolename", SqlDbType.VarChar, 22);
				Command.Parameters.Add("@membername", SqlDbType.VarChar, 128);
				Command.Parameters["@rolename"].Value = "db_owner"; 
				Command.Parameters["@membername"].Value = UserName; 
				Command.ExecuteNonQuery();

				Tools.Log(LogEntryType.Pass, "Added user '" + UserName + "' to " + DBName);
			}
			catch(SqlException e)
			{
				// A SqlException numbered 15023 falls through to return true, so it counts as
				// success; any other SQL error number fails.
				if (e.Number != 15023)
				{
					Tools.Log(LogEntryType.Fail, "Error adding user '" + UserName + "' to " + DBName, e);
					return false;
				}
			}
			catch(Exception e)
			{
				Tools.Log(LogEntryType.Fail, "Error adding user '" + UserName + "' to " + DBName, e); 
				return false;
			}
			finally
			{
				if (Conn.State == ConnectionState.Open) Conn.Close();
			}
			
			return true;
		}
	}
}
