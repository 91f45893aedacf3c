' Stand-in for Telerik's RadGrid (Telerik.Web.UI): a GridView whose rows are GridItems and whose
' MasterTableView holds the key names and columns, with Telerik's ItemCommand and ItemDataBound events.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Enum GridItemType
    Header
    Item
    AlternatingItem
    Footer
    Pager
    EditItem
    SelectedItem
    Separator
    EmptyDataItem
End Enum

''' <summary>One row of the grid; the naming container of the controls in it.</summary>
Public Class GridItem
    Inherits GridViewRow

    Public Sub New(rowIndex As Integer, dataItemIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState)
        MyBase.New(rowIndex, dataItemIndex, rowType, rowState)
    End Sub

    Public ReadOnly Property ItemIndex As Integer
        Get
            Return RowIndex
        End Get
    End Property

    Public ReadOnly Property ItemType As GridItemType
        Get
            Select Case RowType
                Case DataControlRowType.Header : Return GridItemType.Header
                Case DataControlRowType.Footer : Return GridItemType.Footer
                Case DataControlRowType.Pager : Return GridItemType.Pager
                Case DataControlRowType.EmptyDataRow : Return GridItemType.EmptyDataItem
                Case DataControlRowType.Separator : Return GridItemType.Separator
            End Select
            ' Data rows come out only as Item or AlternatingItem. A row in edit or selected state
            ' never gives EditItem or SelectedItem here, though Telerik's grid reports those
            ' types.
            Return If((RowState And DataControlRowState.Alternate) <> 0, GridItemType.AlternatingItem, GridItemType.Item)
        End Get
    End Property
End Class

Public Class GridItemEventArgs
    Inherits EventArgs

    Public Sub New(item As GridItem)
        Me.Item = item
    End Sub

    Public ReadOnly Property Item As GridItem
End Class

Public Class GridCommandEventArgs
    Inherits CommandEventArgs

    Public Sub New(item As GridItem, commandSource As Object, e As CommandEventArgs)
        MyBase.New(e)
        Me.Item = item
        Me.CommandSource = commandSource
    End Sub

    Public ReadOnly Property Item As GridItem
    Public ReadOnly Property CommandSource As Object
End Class

Public Class GridBoundColumn
    Inherits BoundField
End Class

Public Class GridTemplateColumn
    Inherits TemplateField
End Class

''' <summary>The grid's table: its key names, key values by row and columns are the grid's own.</summary>
Public Class GridTableView
    Private ReadOnly _grid As RadGrid

    Friend Sub New(grid As RadGrid)
        _grid = grid
    End Sub

    <TypeConverter(GetType(StringArrayConverter))>
    Public Property DataKeyNames As String()
        Get
            Return _grid.DataKeyNames
        End Get
        Set(value As String())
            _grid.DataKeyNames = value
        End Set
    End Property

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Columns As DataControlFieldCollection
        Get
            Return _grid.Columns
        End Get
    End Property

    Public ReadOnly Property DataKeyValues As DataKeyArray
        Get
            Return _grid.DataKeys
        End Get
    End Property
End Class

Public Class RadGrid
    Inherits GridView

    Public Sub New()
        MasterTableView = New GridTableView(Me)
    End Sub

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property MasterTableView As GridTableView

    Public Event ItemCommand(sender As Object, e As GridCommandEventArgs)
    Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)

    Protected Overrides Function CreateRow(rowIndex As Integer, dataSourceIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState) As GridViewRow
        Return New GridItem(rowIndex, dataSourceIndex, rowType, rowState)
    End Function

    Protected Overrides Sub OnRowDataBound(e As GridViewRowEventArgs)
        MyBase.OnRowDataBound(e)
        RaiseEvent ItemDataBound(Me, New GridItemEventArgs(CType(e.Row, GridItem)))
    End Sub

    Protected Overrides Sub OnRowCommand(e As GridViewCommandEventArgs)
        MyBase.OnRowCommand(e)
        Dim source = TryCast(e.CommandSource, Control)
        While source IsNot Nothing AndAlso Not TypeOf source Is GridItem
            source = source.NamingContainer
        End While
        RaiseEvent ItemCommand(Me, New GridCommandEventArgs(CType(source, GridItem), e.CommandSource, e))
    End Sub
End Class
