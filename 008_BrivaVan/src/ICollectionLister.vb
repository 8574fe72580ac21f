' Templated control that renders the heading template once and then the item template once for
' each element of an ICollection. Data binding rebuilds the children from DataSource and saves the
' number of items it created in ViewState. On a later request CreateChildControls reads that count
' back and builds the same number of empty item containers, so that the children can restore their
' saved state without the data source.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections

Public Class ICollectionLister
    Inherits WebControl
    Implements INamingContainer

    Private _datasource As ICollection
    Private _headingStyle As ITemplate
    Private _itemStyle As ITemplate

    Public Property DataSource() As ICollection
        Get
            Return _datasource
        End Get
        Set(ByVal Value As ICollection)
            _datasource = Value
        End Set
    End Property

    ''' <summary>
    ''' The heading template binds against the lister itself, while items bind against a
    ''' CollectionItem.
    ''' </summary>
    <TemplateContainer(GetType(ICollectionLister))> _
    Public Property HeadingStyle() As ITemplate
        Get
            Return _headingStyle
        End Get
        Set(ByVal Value As ITemplate)
            _headingStyle = Value
        End Set
    End Property

    <TemplateContainer(GetType(CollectionItem))> _
    Public Property ItemStyle() As ITemplate
        Get
            Return _itemStyle
        End Get
        Set(ByVal Value As ITemplate)
            _itemStyle = Value
        End Set
    End Property

    Protected Overrides Sub CreateChildControls()
        Dim count, i As Integer
        count = 0

        If Not _headingStyle Is Nothing Then _headingStyle.InstantiateIn(Me)

        ' When no count has been saved yet, the value is Nothing and CInt gives 0, so only the
        ' heading is built.
        count = CInt(ViewState("count"))

        For i = 0 To count - 1
            If Not _itemStyle Is Nothing Then
                ' The data item is Nothing here because the data is not rebound; the item's
                ' content comes back from view state.
                Dim li As New CollectionItem(Nothing)
                _itemStyle.InstantiateIn(li)
                Controls.Add(li)
            End If
        Next
    End Sub

    Protected Overrides Sub OnDataBinding(ByVal args As EventArgs)
        MyBase.OnDataBinding(args)

        If _datasource Is Nothing Then
            Throw New Exception("Control requires a data source")
        End If
        ' Dropping the old children and their saved state first keeps stale items from surviving a
        ' rebind.
        ClearChildViewState()
        Controls.Clear()

        Dim enumerator As IEnumerator
        Dim count As Integer = 0
        If Not _headingStyle Is Nothing Then _headingStyle.InstantiateIn(Me)

        ' An empty collection yields only the heading.
        enumerator = _datasource.GetEnumerator

        While enumerator.MoveNext
            If Not _itemStyle Is Nothing Then
                Dim li As New CollectionItem(enumerator.Current)
                _itemStyle.InstantiateIn(li)
                Controls.Add(li)
                count += 1
            End If
        End While
        ' The count covers only the containers actually created, so it is 0 when ItemStyle is not
        ' set.
        ViewState("count") = count

        ' Marking the children as created keeps CreateChildControls from building a second copy of
        ' them.
        ChildControlsCreated = True
        TrackViewState()
    End Sub
End Class
