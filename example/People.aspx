<%@ Page Language="C#" Trace="true" %>
<%@ Import Namespace="People" %>
<script runat="server">
void Page_Load(object sender, EventArgs e) {
    Programmer programmer = new Programmer("Grace", "Hopper", 5);
    PersonTrace person = new PersonTrace();
    person.FirstName = "Alan";
    Result.Text = "Programmer: " + programmer.FirstName + " " + programmer.LastName + ", "
        + programmer.AvgHoursSleepPerNight + " hours of sleep. PersonTrace: " + person.FirstName;
}
</script>
<html><body><asp:Label id="Result" runat="server" /></body></html>
