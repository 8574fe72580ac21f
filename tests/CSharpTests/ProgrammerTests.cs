/*
 * Checks that the three-argument Programmer constructor exposes both names and the sleep hours
 * unchanged.
 */
using People;
using Xunit;

public class ProgrammerTests
{
    [Fact]
    public void KeepsNamesAndHoursOfSleep()
    {
        Programmer programmer = new Programmer("Ada", "Lovelace", 6);

        Assert.Equal("Ada", programmer.FirstName);
        Assert.Equal("Lovelace", programmer.LastName);
        Assert.Equal(6, programmer.AvgHoursSleepPerNight);
    }
}
