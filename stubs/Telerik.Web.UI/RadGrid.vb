' Stand-in for Telerik's RadGrid, built on System.Web's GridView, which keeps its rows between postbacks.
Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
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

    Public Sub New(e As CommandEventArgs)
        MyBase.New(e)
    End Sub
End Class

Public Class RadGrid
    Inherits GridView

    Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
    Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)
    Public Event ItemCommand(source As Object, e As GridCommandEventArgs)

    Public Sub New()
        MasterTableView = New GridTableView(Me)
        AutoGenerateColumns = False
    End Sub

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property MasterTableView As GridTableView

    Public Property CurrentPageIndex As Integer
        Get
            Return PageIndex
        End Get
        Set(value As Integer)
            PageIndex = value
        End Set
    End Property

    ' The rows ticked in a GridClientSelectColumn.
    Public ReadOnly Property SelectedItems As IList(Of GridDataItem)
        Get
            Dim ticked As String() = (Page.Request.Form(UniqueID & "$select") & "").Split(","c)
            Return Rows.OfType(Of GridDataItem).Where(Function(row) ticked.Contains(row.RowIndex.ToString())).ToList()
        End Get
    End Property

    Public Sub Rebind()
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs())
        DataBind()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Not Page.IsPostBack Then Rebind()
    End Sub

    Protected Overrides Sub OnPageIndexChanging(e As GridViewPageEventArgs)
        PageIndex = e.NewPageIndex
        Rebind()
    End Sub

    Protected Overrides Function CreateRow(rowIndex As Integer, dataSourceIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState) As GridViewRow
        If rowType = DataControlRowType.DataRow Then Return New GridDataItem(Me, rowIndex, dataSourceIndex, rowType, rowState)
        Return New GridItem(Me, rowIndex, dataSourceIndex, rowType, rowState)
    End Function

    Protected Overrides Sub OnRowDataBound(e As GridViewRowEventArgs)
        MyBase.OnRowDataBound(e)
        RaiseEvent ItemDataBound(Me, New GridItemEventArgs(e.Row))
    End Sub

    Protected Overrides Sub OnRowCommand(e As GridViewCommandEventArgs)
        MyBase.OnRowCommand(e)
        RaiseEvent ItemCommand(Me, New GridCommandEventArgs(e))
    End Sub
End Class

Public Class GridTableView
    Private ReadOnly grid As RadGrid

    Friend Sub New(grid As RadGrid)
        Me.grid = grid
    End Sub

    Public Property DataKeyNames As String
        Get
            Return String.Join(",", grid.DataKeyNames)
        End Get
        Set(value As String)
            grid.DataKeyNames = value.Split(","c)
        End Set
    End Property

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Columns As DataControlFieldCollection
        Get
            Return grid.Columns
        End Get
    End Property

    Public ReadOnly Property DataKeyValues(index As Integer) As IOrderedDictionary
        Get
            Return grid.DataKeys(index).Values
        End Get
    End Property
End Class

Public Class GridItem
    Inherits GridViewRow

    Protected ReadOnly Grid As RadGrid

    Public Sub New(grid As RadGrid, rowIndex As Integer, dataItemIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState)
        MyBase.New(rowIndex, dataItemIndex, rowType, rowState)
        Me.Grid = grid
    End Sub

    Public ReadOnly Property ItemIndex As Integer
        Get
            Return RowIndex
        End Get
    End Property
End Class

Public Class GridDataItem
    Inherits GridItem

    Public Sub New(grid As RadGrid, rowIndex As Integer, dataItemIndex As Integer, rowType As DataControlRowType, rowState As DataControlRowState)
        MyBase.New(grid, rowIndex, dataItemIndex, rowType, rowState)
    End Sub

    Public ReadOnly Property OwnerTableView As GridTableView
        Get
            Return Grid.MasterTableView
        End Get
    End Property

    Public Function GetDataKeyValue(keyName As String) As Object
        Return OwnerTableView.DataKeyValues(ItemIndex)(keyName)
    End Function
End Class

Public Class GridBoundColumn
    Inherits BoundField

    Public Property UniqueName As String
End Class

Public Class GridTemplateColumn
    Inherits TemplateField
End Class

' A check box in each data row; RadGrid.SelectedItems reads the ticked ones.
Public Class GridClientSelectColumn
    Inherits DataControlField

    Protected Overrides Function CreateField() As DataControlField
        Return New GridClientSelectColumn()
    End Function

    Public Overrides Sub InitializeCell(cell As DataControlFieldCell, cellType As DataControlCellType, rowState As DataControlRowState, rowIndex As Integer)
        MyBase.InitializeCell(cell, cellType, rowState, rowIndex)
        If cellType = DataControlCellType.DataCell Then cell.Text = String.Format("<input type=""checkbox"" name=""{0}$select"" value=""{1}"" />", Control.UniqueID, rowIndex)
    End Sub
End Class

Public Module GridColumnExtensions
    <Extension()>
    Public Function FindByUniqueName(columns As DataControlFieldCollection, uniqueName As String) As DataControlField
        ' Only GridBoundColumn fields carry a UniqueName here, so template and select columns are
        ' never found, and an unknown name gives Nothing; Telerik's FindByUniqueName searches
        ' every column kind and throws when none matches, leaving null to FindByUniqueNameSafe.
        Return columns.OfType(Of GridBoundColumn)().FirstOrDefault(Function(column) column.UniqueName = uniqueName)
    End Function
End Module
