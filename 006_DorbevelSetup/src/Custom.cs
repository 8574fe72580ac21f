using System;
using System.Xml;
using System.IO;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.Security;


namespace Dorbevel.Setup
{
	public class Custom
	{
		/// <summary>
		/// Runs after all other setup steps. The result reflects the web.config write and, when the
		/// UserList database exists, the password updates. A missing UserList is only logged as
		/// Info and leaves the result unchanged.
		/// </summary>
		public static bool CustomSetup() 
		{
			bool Ok = CreateWebConfig();

			// if the user database exists
			if (DB.DatabaseExists("UserList"))
			{
				// hash passwords
				Ok &= AddUsersAndHashedPasswords();
			}
			else
			{
				// ignore the failure - its fairly safe to assume that we are not
				// going to install the samples dependent on a backup of the users
				Tools.Log(LogEntryType.Info, "UserList database does not exist - cannot update password hashes");

			}

			return Ok;
		}


		private static bool CreateWebConfig() 
		{
			string FileName = Path.Combine(Tools.InstallDir, "14 - Securing ASP.NET Applications\\windows\\web.config");
			try 
			{ 
				// remove any existing web.config file
				File.Delete(FileName);
			} 
			catch{}

			try 
			{ 
				// create the new web.config file
				string Machine = System.Environment.MachineName;
				string Users = Machine + "\\TestUser," + Machine + "\\Administrator";
				XmlTextWriter writer = new XmlTextWriter(FileName, null);
				writer.Formatting = Formatting.Indented;
				writer.Indentation = 4;
				writer.WriteStartElement("configuration");
				writer.WriteStartElement("system.web");

				// start of authentication
				writer.WriteStartElement("authentication");
				writer.WriteAttributeString("mode", "Windows");
				writer.WriteEndElement();
				// end of authentication

				// start of identity
				writer.WriteStartElement("identity");
				writer.WriteAttributeString("impersonate", "true");
				writer.WriteEndElement();
				// end of identity

				// start of authorization
				writer.WriteStartElement("authorization");
				
				writer.WriteStartElement("allow");
				writer.WriteAttributeString("roles", "BUILTIN\\Administrators");
				// Users becomes machine-qualified names; on machine PC1 it is
				// "PC1\TestUser,PC1\Administrator".
				writer.WriteAttributeString("users", Users);
				writer.WriteEndElement();
				
				// ASP.NET applies authorization rules in order and stops at the first match, so
				// this deny of all users must come after the allow above.
				writer.WriteStartElement("deny");
				writer.WriteAttributeString("users", "*");
				writer.WriteEndElement();

				writer.WriteEndElement();
				// end of authorization

				writer.WriteEndElement();
				writer.WriteEndElement();
				
				writer.Close();
			} 
			catch (Exception e)
			{ 
				Tools.Log(LogEntryType.Fail, "Cannot create " + FileName, e); 
				return false;
			}

			return true;
		}


		private static bool AddUsersAndHashedPasswords() 
		{
			bool Ok = true;
			
			// &= rather than && so that every user is updated even after an earlier one fails.
			Ok &= UpdateUser("sarahware");
			Ok &= UpdateUser("timtom");
			Ok &= UpdateUser("billygoat");
			
			return Ok;
		}


		private static bool UpdateUser(string User) 
		{
			SqlConnection Conn = null;

			try
			{
				// Open connection
				string Connect = "server=" + System.Environment.MachineName+"\\NetSDK;Trusted_Connection=yes;database=UserList" ;
				Conn = new SqlConnection(Connect);
				Conn.Open();

				// SQL Server executing a stored procedure
				SqlCommand UpdateCommand = new SqlCommand("sp_UpdateUser", Conn);
				UpdateCommand.CommandType = CommandType.StoredProcedure;
				UpdateCommand.Parameters.Add("@UserName", SqlDbType.VarChar, 50);
				UpdateCommand.Parameters.Add("@Password", SqlDbType.VarChar, 50);
				UpdateCommand.Parameters["@UserName"].Value = User; 
				// Every user gets the hash of the same password "test". A SHA1 hash is 40 hex
				// characters, which fits the 50-character parameter.
				UpdateCommand.Parameters["@Password"].Value = FormsAuthentication.HashPasswordForStoringInConfigFile("test", "sha1"); 
				UpdateCommand.ExecuteNonQuery();
			}
			catch(Exception e)
			{
				// Trap errors and send them to the log
				Tools.Log(LogEntryType.Fail, "Cannot update user " + User, e); 
				return false;
			}
			finally
			{
				// Close connection
				if (Conn.State == ConnectionState.Open) Conn.Close();
			}

			return true;
		}
	}
}
