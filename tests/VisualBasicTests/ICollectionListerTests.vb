Imports BrivaVan
Imports Xunit

Public Class ICollectionListerTests
    <Fact>
    Public Sub DataBindWithoutDataSourceThrows()
        Dim lister As New ICollectionLister
        ' Assert.Throws demands exactly the base Exception type, so a derived exception type would
        ' fail this test.
        Dim thrown As Exception = Assert.Throws(Of Exception)(Sub() lister.DataBind())
        Assert.Equal("Control requires a data source", thrown.Message)
    End Sub
End Class
