' Builds a composite control whose children are a Simple control, a heading literal and a bordered
' ten-by-five table of text boxes, all created in CreateChildControls under one naming container.
Option Strict On
Option Explicit On 

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CompositeTableControl
    Inherits Control
    Implements INamingContainer

    Private _table As Table

    Protected Overrides Sub OnInit(e As EventArgs)
    End Sub


    Protected Overrides Sub CreateChildControls()

        Controls.Add(New Simple)


        Context.Trace.Write("CompositeTableControl", "CreateChildControls()")
        Dim literal As New LiteralControl( _
                "<h1>ASP.NET Control Development in C#</h1>")
        Controls.Add(literal)

        _table = New Table
        _table.BorderWidth = New Unit(2)
        Controls.Add(_table)

        Dim row As TableRow
        Dim cell As TableCell
        ' Rows 0 to 9 and cells 0 to 4 give fifty text boxes; the last one reads "Row: 9 Cell: 4".
        For rowCount As Integer = 0 To 9
            row = New TableRow
            _table.Rows.Add(row)

            For cellCount As Integer = 0 To 4
                Dim txt As New TextBox()
                ' Text is set only on the first request, so on a postback the boxes take their
                ' values from the posted data instead.
                If Not Page.IsPostBack Then
                    txt.Text = "Row: " & rowCount & " Cell: " & _
                            cellCount
                End If
                cell = New TableCell()
                row.Cells.Add(cell)
                cell.Controls.Add(txt)
            Next
        Next
    End Sub
End Class
