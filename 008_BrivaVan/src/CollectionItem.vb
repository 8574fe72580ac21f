' Wraps one data object as a naming container, so that a template instantiated inside it can bind
' to that object through DataItem.
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class CollectionItem
    Inherits WebControl
    Implements INamingContainer

    Private _dataitem As Object

    Public ReadOnly Property DataItem() As Object
        Get
            Return _dataitem
        End Get
    End Property

    Public Sub New(ByVal value As Object)
        _dataitem = value
    End Sub
End Class
