/*
 * Drives the setup form in a fresh temporary directory seeded with Setup.xml and two default
 * pages, pressing Configure three times. It then checks the batch file, the page swap, web.config
 * and the log that the runs leave behind.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Dorbevel.Setup;
using Xunit;

// Needs an X display, MONO_IOMAP=all and stubs/ on PATH, as the README's test command gives.
public class SetupTests
{
    [Fact]
    public void ConfigureRunsEveryStepItCanAndLinksTheLog()
    {
        // The GUID suffix gives each run its own directory, so older files cannot affect the
        // assertions.
        string dir = Path.Combine(Path.GetTempPath(), "setup-" + Guid.NewGuid().ToString("N"));
        // These folders give the web.config step and the data write-permission step their targets.
        Directory.CreateDirectory(Path.Combine(dir, "14 - Securing ASP.NET Applications", "windows"));
        Directory.CreateDirectory(Path.Combine(dir, "data", "images"));
        File.WriteAllText(Path.Combine(dir, "Setup.xml"),
            "<Setup><VirtualDirectory><Item Name='Samples' Path='' Rooted='yes'/></VirtualDirectory>" +
            "<WritePermissions><Item Path='data'/></WritePermissions>" +
            "<DataBase><Item Name='UserList' Script='UserList.sql' DefaultData='UserList.mdf' DefaultLog='UserList.ldf'/></DataBase></Setup>");
        File.WriteAllText(Path.Combine(dir, "default.htm"), "plain");
        File.WriteAllText(Path.Combine(dir, "_default.htm"), "samples");

        frmMain form = new frmMain();
        form.Show();
        form.Controls["txtPath"].Text = dir;
        ((Button)form.Controls["btnConfigure"]).PerformClick();
        string link = form.Controls["lnkSetupLog"].Text;
        // Configure again, with the default pages already swapped.
        ((Button)form.Controls["btnConfigure"]).PerformClick();
        string secondLink = form.Controls["lnkSetupLog"].Text;
        // With _default.htm back, default.htm can't be moved onto the former one.
        File.WriteAllText(Path.Combine(dir, "_default.htm"), "new samples");
        ((Button)form.Controls["btnConfigure"]).PerformClick();
        string thirdLink = form.Controls["lnkSetupLog"].Text;
        form.Close();

        Assert.Equal("Configuration completed with errors. View Setup.log for details.", link);
        string makeAll = File.ReadAllText(Path.Combine(dir, "MakeAll.bat"));
        Assert.Contains("set \"WROXSAMPLEPATH=" + dir + "\"", makeAll);
        Assert.Contains("nmake /nologo clean", makeAll);
        Assert.Contains("nmake /nologo all", makeAll);
        // Equal link texts show that each rerun ends with the same summary, even when the page
        // swap can no longer be done.
        Assert.Equal(link, secondLink);
        Assert.Equal(link, thirdLink);
        // The third run's new _default.htm did not replace default.htm, which still holds the
        // first swap's content.
        Assert.Equal("samples", File.ReadAllText(Path.Combine(dir, "default.htm")));
        Assert.Equal("plain", File.ReadAllText(Path.Combine(dir, "temp_default.htm")));
        string webConfig = File.ReadAllText(Path.Combine(dir, "14 - Securing ASP.NET Applications", "windows", "web.config"));
        string machine = Environment.MachineName;
        // Both users are qualified with the machine name, as in HOST\TestUser,HOST\Administrator.
        Assert.Contains("users=\"" + machine + "\\TestUser," + machine + "\\Administrator\"", webConfig);
        Assert.Contains("<deny users=\"*\" />", webConfig);
        string log = File.ReadAllText(Path.Combine(dir, "Setup.log"));
        // Missing IIS and the blocked page swap are logged as failures, while the data permission
        // step still passes.
        Assert.Contains("[Fail] : IIS does not exist.", log);
        Assert.Contains("[Fail] : Cannot change the default document", log);
        Assert.Contains("[Pass] : Added write permission for ASPNET to data", log);
        Assert.DoesNotContain("Permission change failed", log);
    }
}
