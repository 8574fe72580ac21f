Imports System.Text.RegularExpressions
Imports Xunit

Public Class ExampleSiteTests
    ''' <summary>
    ''' Group 1 captures a text box's value and group 2 its name; only inputs whose attributes come
    ''' in this order match.
    ''' </summary>
    Const TextBox As String = "<input type=""text"" value=""([^""]*)"" name=""([^""]*)"""

    <Fact>
    Public Sub TableShowsEveryCellAndKeepsAnEditedValueOnPostBack()
        Dim page As String = GetPage()
        Dim boxes As MatchCollection = Regex.Matches(page, TextBox)
        Assert.Equal(50, boxes.Count)
        For n As Integer = 0 To 49
            ' The 50 boxes run row by row with five cells per row, so box 17 reads "Row: 3 Cell:
            ' 2".
            Assert.Equal("Row: " & n \ 5 & " Cell: " & n Mod 5, boxes(n).Groups(1).Value)
        Next

        Dim posted As MatchCollection = Regex.Matches(PostBack(page, boxes(17).Groups(2).Value, "Edited"), TextBox)
        Assert.Equal(50, posted.Count)
        Assert.Equal("Edited", posted(17).Groups(1).Value)
        ' Box 17 takes the posted edit while its neighbour, box 18, keeps its generated value.
        Assert.Equal("Row: 3 Cell: 3", posted(18).Groups(1).Value)
    End Sub

    <Fact>
    Public Sub AdaptiveControlPraisesInternetExplorerOnly()
        ' Only the MSIE user agent should bring the praise; a Firefox agent must not.
        Assert.Contains("IE rocks!", GetPage("Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"))
        Assert.DoesNotContain("IE rocks!", GetPage("Mozilla/5.0 (X11; Linux x86_64; rv:128.0) Gecko/20100101 Firefox/128.0"))
    End Sub

    <Fact>
    Public Sub ListerShowsHeadingAndItemsAndKeepsThemOnPostBack()
        Const Listed As String = "<span id=""Lister""><h2>Fruit</h2><span><p>Apple</p></span><span><p>Banana</p></span><span><p>Cherry</p></span></span>"
        Dim page As String = GetPage()
        Assert.Contains(Listed, page)
        ' Passing Nothing posts the form's inputs unchanged, and the list must render the same
        ' after the postback.
        Assert.Contains(Listed, PostBack(page, Nothing, Nothing))
    End Sub
End Class
