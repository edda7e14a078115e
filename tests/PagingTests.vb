Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DRMSystem.DataLayer
Imports Xunit

Public Class PagingTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' xUnit builds one StandInServer for the whole class, so every test here talks to the same
    ''' server process and the same data.
    ''' </summary>
    Private ReadOnly Server As StandInServer

    Public Sub New(server As StandInServer)
        Me.Server = server
    End Sub

    ' A page holding the target and the pager, bound as a page's first load binds it.
    Private Function Bind(target As Control, Optional configure As Action(Of SqlPaging) = Nothing) As SqlPaging
        Dim page As New Page With {.EnableEventValidation = False}
        page.Controls.Add(target)
        ' These defaults page Products by ProductID with the quick-sort procedure. Each test's
        ' configure changes them before the pager joins the page and binds, so its settings shape
        ' the first binding.
        Dim pager As New SqlPaging With {.ID = "pager", .ControlToPaginate = target.ID, .SQLConnection = Server.ConnectionString,
            .StoredProcedureName = "sys_QuickSortPaging", .TableName = "Products", .PrimaryKeyField = "ProductID"}
        configure?.Invoke(pager)
        page.Controls.Add(pager)
        pager.DataBind()
        Return pager
    End Function

    ''' <summary>
    ''' Reads the text of one cell from every row the grid rendered, so the grid must already be
    ''' bound.
    ''' </summary>
    Private Shared Function Column(grid As GridView, index As Integer) As String()
        Return grid.Rows.Cast(Of GridViewRow)().Select(Function(row) row.Cells(index).Text).ToArray()
    End Function

    ''' <summary>
    ''' Counts from first to last inclusive. Ids(21, 23) gives "21", "22", "23", since the count is
    ''' 23 - 21 + 1 = 3.
    ''' </summary>
    Private Shared Function Ids(first As Integer, last As Integer) As IEnumerable(Of String)
        Return Enumerable.Range(first, last - first + 1).Select(Function(id) id.ToString())
    End Function

    <Fact>
    Public Sub GridShowsFirstPageInKeyOrder()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        Assert.Equal(Ids(1, 10), Column(grid, 0))
        Assert.Equal("Green Tea", grid.Rows(0).Cells(1).Text)
        ' 23 records at ten per page give three pages, the last one holding only three rows.
        Assert.Equal(23, pager.RecordCount)
        Assert.Equal(3, pager.PageCount)
    End Sub

    <Fact>
    Public Sub DataListGetsRowsOfThePage()
        Dim list As New DataList With {.ID = "list"}
        Dim pager = Bind(list, Sub(p)
                                   p.StoredProcedureName = "sys_SortDataPager"
                                   ' Page indexes start at 1, so page 3 skips (3 - 1) * 10 = 20
                                   ' rows and leaves products 21 to 23.
                                   p.CurrentPageIndex = 3
                               End Sub)
        Dim rows = CType(list.DataSource, DataView)
        ' The server sends every column as text, so ProductID values compare equal to strings
        ' here.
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
        ' Eight products cost more than 20. They are listed by price, highest first, and all fit
        ' on one page of ten, so PageCount is 1.
        Assert.Equal({"18", "16", "15", "17", "11", "14", "20", "9"}, Column(grid, 0))
        Assert.Equal(2, grid.Rows(0).Cells.Count)
        Assert.Equal(8, pager.RecordCount)
        Assert.Equal(1, pager.PageCount)

        ' Binding again with GROUP BY counts groups rather than rows: three categories whose item
        ' counts, 7 + 8 + 8, add up to the 23 products.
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
    ' Raises a child's postback as ASP.NET does when that child posted the page.
    Private Shared Sub Click(pager As SqlPaging, child As String)
        ' Calls the child's handler directly with an empty argument, without a real HTTP postback.
        CType(pager.FindControl(child), IPostBackEventHandler).RaisePostBackEvent("")
    End Sub

    Private Shared Sub Type(pager As SqlPaging, box As String, text As String)
        CType(pager.FindControl(box), TextBox).Text = text
    End Sub

    <Fact>
    Public Sub NextAndPreviousStayWithinThePages()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        ' Each pair is a link and the page expected after clicking it. Next on page 3 stays at 3
        ' and Previous on page 1 stays at 1. Page 3 shows products 21 to Min(30, 23).
        For Each move In {("lbNextPage", 2), ("lbNextPage", 3), ("lbNextPage", 3), ("lbPrevPage", 2), ("lbPrevPage", 1), ("lbPrevPage", 1)}
            Click(pager, move.Item1)
            Assert.Equal(move.Item2, pager.CurrentPageIndex)
            Assert.Equal(Ids(move.Item2 * 10 - 9, Math.Min(move.Item2 * 10, 23)), Column(grid, 0))
        Next
    End Sub

    <Fact>
    Public Sub LastAndFirstJumpToTheEnds()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        Click(pager, "lbLastPage")
        Assert.Equal(3, pager.CurrentPageIndex)
        Assert.Equal(Ids(21, 23), Column(grid, 0))
        Click(pager, "lbFirstPage")
        Assert.Equal(Ids(1, 10), Column(grid, 0))
    End Sub

    <Theory>
    <InlineData("2", 2)>
    <InlineData("7", 3)>
    <InlineData("-2", 1)>
    <InlineData("abc", 2)>
    Public Sub GoToLinkClampsThePage(typed As String, expected As Integer)
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        Click(pager, "lbNextPage")
        Type(pager, "txtPageIndex", typed)
        Click(pager, "lbGotoPage")
        Assert.Equal(expected, pager.CurrentPageIndex)
        Assert.Equal(expected.ToString(), pager.PageIndex)
        Assert.Equal(Ids(expected * 10 - 9, Math.Min(expected * 10, 23)), Column(grid, 0))
    End Sub

    <Fact>
    Public Sub GoToImageButtonClampsThePage()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid, Sub(p) p.GoToStyle = StyleGoTo.ImageButton)
        Type(pager, "txtPageIndex", "7")
        Dim button = pager.FindControl("ibGotoPage")
        ' Feeds the x and y coordinates an image button posts, so LoadPostData takes the button as
        ' clicked before its click is raised.
        Dim posted As New Specialized.NameValueCollection From {{button.UniqueID & ".x", "12"}, {button.UniqueID & ".y", "8"}}
        CType(button, IPostBackDataHandler).LoadPostData(button.UniqueID, posted)
        CType(button, IPostBackEventHandler).RaisePostBackEvent("")
        Assert.Equal(3, pager.CurrentPageIndex)
        Assert.Equal("3", pager.PageIndex)
        Assert.Equal(Ids(21, 23), Column(grid, 0))
    End Sub

    <Fact>
    Public Sub TypedPageSizeRepagesOnTheNextClick()
        Dim grid As New GridView With {.ID = "grid"}
        Dim pager = Bind(grid)
        ' A page size of 5 takes effect on the next click: page 2 then holds products 6 to 10, and
        ' 23 / 5 rounds up to 5 pages. A size of 20 later gives 2 pages, and the last page skips
        ' 20 rows to show products 21 to 23.
        Type(pager, "txtPageSize", "5")
        Click(pager, "lbNextPage")
        Assert.Equal(Ids(6, 10), Column(grid, 0))
        Assert.Equal(5, pager.PageCount)
        Type(pager, "txtPageSize", "20")
        Click(pager, "lbLastPage")
        Assert.Equal(2, pager.CurrentPageIndex)
        Assert.Equal(Ids(21, 23), Column(grid, 0))
    End Sub
End Class
