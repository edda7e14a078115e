Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DRMSystem.DataLayer
Imports Xunit

Public Class PagingTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly Server As StandInServer

    Public Sub New(server As StandInServer)
        Me.Server = server
    End Sub

    ' A page holding the target and the pager, bound as a page's first load binds it.
    Private Function Bind(target As Control, Optional configure As Action(Of SqlPaging) = Nothing) As SqlPaging
        Dim page As New Page With {.EnableEventValidation = False}
        page.Controls.Add(target)
        Dim pager As New SqlPaging With {.ID = "pager", .ControlToPaginate = target.ID, .SQLConnection = Server.ConnectionString,
            .StoredProcedureName = "sys_QuickSortPaging", .TableName = "Products", .PrimaryKeyField = "ProductID"}
        configure?.Invoke(pager)
        page.Controls.Add(pager)
        pager.DataBind()
        Return pager
    End Function

    Private Shared Function Column(grid As GridView, index As Integer) As String()
        Return grid.Rows.Cast(Of GridViewRow)().Select(Function(row) row.Cells(index).Text).ToArray()
    End Function

    <Fact>
    Public Sub GridShowsFirstPageInKeyOrder()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        Assert.Equal(Enumerable.Range(1, 10).Select(Function(id) id.ToString()), Column(grid, 0))
        Assert.Equal("Green Tea", grid.Rows(0).Cells(1).Text)
        Assert.Equal(23, pager.RecordCount)
        Assert.Equal(3, pager.PageCount)
    End Sub

    <Fact>
    Public Sub DataListGetsRowsOfThePage()
        Dim list As New DataList With {.ID = "list"}
        Dim pager = Bind(list, Sub(p)
                                   p.StoredProcedureName = "sys_SortDataPager"
                                   p.CurrentPageIndex = 3
                               End Sub)
        Dim rows = CType(list.DataSource, DataView)
        Assert.Equal({"21", "22", "23"}, rows.Cast(Of DataRowView)().Select(Function(row) row("ProductID")))
        Assert.Equal(3, list.Items.Count)
        Assert.Equal(23, pager.RecordCount)
    End Sub

    <Fact>
    Public Sub QuerySettingsShapeThePage()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid, Sub(p)
                                   p.Field = "ProductID, ProductName"
                                   p.Where = "Price > 20"
                                   p.OrderBy = "Price DESC"
                               End Sub)
        Assert.Equal({"18", "16", "15", "17", "11", "14", "20", "9"}, Column(grid, 0))
        Assert.Equal(2, grid.Rows(0).Cells.Count)
        Assert.Equal(8, pager.RecordCount)
        Assert.Equal(1, pager.PageCount)

        pager = Bind(grid, Sub(p)
                               p.StoredProcedureName = "sys_SortDataPager"
                               p.Field = "Category, COUNT(*) AS Items"
                               p.GroupBy = "Category"
                               p.OrderBy = "Category"
                           End Sub)
        Assert.Equal({"Beverages", "Condiments", "Seafood"}, Column(grid, 0))
        Assert.Equal({"7", "8", "8"}, Column(grid, 1))
        Assert.Equal(3, pager.RecordCount)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("missing")>
    Public Sub NothingToBindLeavesCountsAtZero(target As String)
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid, Sub(p) p.ControlToPaginate = target)
        Assert.Null(grid.DataSource)
        Assert.Equal(0, pager.RecordCount)
        Assert.Equal(0, pager.PageCount)
    End Sub
End Class
