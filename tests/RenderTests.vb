Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DRMSystem.DataLayer
Imports Xunit

''' <summary>
''' Renders a SqlPaging, with nothing bound, inside a bare page to HTML and checks its markup. The
''' default link style shows the info text, two half-width cells, the page-size and page-index boxes
''' and five postback links. The image style instead shows a caption and an image button whose src
''' swaps with the mouse. The class also checks the page-size fallback and the design-time
''' converters, through a minimal ITypeDescriptorContext.
''' </summary>
Public Class RenderTests
    Private Shared Function Render(pager As SqlPaging) As String
        Dim page As New Page With {.EnableEventValidation = False}
        page.Controls.Add(pager)
        Dim writer As New StringWriter()
        ' Renders straight away, outside any page lifecycle and with no data bound, which is why
        ' the counts in the info text stay at zero and the current page shows as 1.
        pager.RenderControl(New HtmlTextWriter(writer))
        Return writer.ToString()
    End Function

    <Fact>
    Public Sub LinkStyleRendersInfoBoxesAndLinks()
        Dim html = Render(New SqlPaging With {.ID = "pager"})
        Assert.Contains("共 0条记录 共 0 页 当前第1页", html)
        ' Splitting on the cell markup yields one more part than there are matches, so subtracting
        ' one leaves the number of half-width cells, which must be two.
        Assert.Equal(2, html.Split({"<td style=""width:50%;"">"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("name=""pager$txtPageSize""", html)
        Assert.Contains("name=""pager$txtPageIndex""", html)
        For Each link In {"lbGotoPage'"">转到", "lbFirstPage'"">首页", "lbPrevPage'"">上页", "lbNextPage'"">下页", "lbLastPage'"">末页"}
            ' Turns "lbFirstPage'\">首页" into "lbFirstPage&#39;,&#39;&#39;)\">首页", the HTML-encoded
            ' end of the link's postback call followed by its caption. Each link text is thereby
            ' checked right next to its own child's postback.
            Assert.Contains(link.Replace("'", "&#39;,&#39;&#39;)"), html)
        Next
        Assert.DoesNotContain("ibGotoPage", html)

        html = Render(New SqlPaging With {.ID = "pager", .PageInfoText_01 = "Show", .PageInfoText_02 = "rows",
            .PageInfoText_04 = "page", .lbGotoPageText = "Go", .PageSizeWidth = Unit.Pixel(30), .PageIndexWidth = Unit.Pixel(40),
            .TextboxBorderWidth = Unit.Pixel(2), .TextboxBorderColor = Drawing.Color.Red})
        For Each caption In {"<span>Show</span>", "<span>rows</span>", "<span>page</span>", ">Go</a>",
                             "style=""border-color:Red;border-width:2px;border-style:solid;width:30px;""", "style=""border-color:Red;border-width:2px;border-style:solid;width:40px;"""}
            Assert.Contains(caption, html)
        Next
    End Sub

    <Fact>
    Public Sub ImageStyleRendersLabelAndSwappingImageButton()
        Dim html = Render(New SqlPaging With {.ID = "pager", .GoToStyle = StyleGoTo.ImageButton,
            .DefaultImageUrl = "go.gif", .HoverImageUrl = "hover.gif", .PressedImageUrl = "down.gif"})
        Assert.DoesNotContain("lbGotoPage", html)
        Dim button = html.IndexOf("<input type=""image"" name=""pager$ibGotoPage""")
        ' In the image style the caption comes first, then the page-index box, then the image
        ' button.
        Assert.True(html.IndexOf("<span>转到</span>") < html.IndexOf("pager$txtPageIndex"))
        Assert.True(html.IndexOf("pager$txtPageIndex") < button)
        ' Cuts out the button's tag, from its start up to the first "/>" after it, so the
        ' attribute checks cannot match other markup.
        Dim tag = html.Substring(button, html.IndexOf("/>", button) - button)
        Assert.Contains("onmouseover=""this.src=&#39;hover.gif&#39;;""", tag)
        Assert.Contains("onmouseout=""this.src=&#39;go.gif&#39;;""", tag)
        Assert.Contains("onmouseDown=""this.src=&#39;down.gif&#39;;""", tag)
        Assert.Contains("src=""go.gif""", tag)
    End Sub

    <Theory>
    <InlineData("abc", 10)>
    <InlineData("0", 10)>
    <InlineData("5", 5)>
    Public Sub PageSizeBoxFallsBackToTen(typed As String, expected As Integer)
        Dim pager As New SqlPaging
        ' The boxes can be found before the pager joins any page.
        Dim box = CType(pager.FindControl("txtPageSize"), TextBox)
        box.Text = typed
        ' Reading PageSize parses the box: text that is not a number, or zero, gives 10 and writes
        ' "10" back into the box, while 5 is kept. The box is checked only after this read.
        Assert.Equal(expected, pager.PageSize)
        Assert.Equal(expected.ToString(), box.Text)
    End Sub

    ''' <summary>
    ''' Only Container matters to the converters tested here: it holds the page whose controls they
    ''' list. Instance and PropertyDescriptor stay Nothing, and GetService returns Nothing.
    ''' </summary>
    Private Class DesignerContext
        Implements ITypeDescriptorContext
        Public ReadOnly Property Container As IContainer = New Container() Implements ITypeDescriptorContext.Container
        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub DesignTimeConvertersListTargetsAndProcedures()
        Dim page As New Page
        Dim pager As New SqlPaging With {.ID = "pager"}
        For Each child As Control In {New GridView With {.ID = "grid"}, New Label With {.ID = "caption"}, New DataList With {.ID = "list"}, pager}
            page.Controls.Add(child)
        Next
        Dim context As New DesignerContext()
        context.Container.Add(page)
        Dim properties = TypeDescriptor.GetProperties(pager)

        Dim targets = properties("ControlToPaginate").Converter
        Assert.True(targets.GetStandardValuesSupported(context))
        ' Only the grid and the data list are offered, not the label or the pager itself. The list
        ' is not exclusive, so another name may still be typed.
        Assert.Equal({"grid", "list"}, targets.GetStandardValues(context).Cast(Of String)())
        Assert.False(targets.GetStandardValuesExclusive(context))

        Dim procedures = properties("StoredProcedureName").Converter
        Assert.Equal({"sys_QuickSortPaging", "sys_SortDataPager"}, procedures.GetStandardValues(context).Cast(Of String)())
        ' Exactly the two paging procedures are offered, and no other name may be chosen.
        Assert.True(procedures.GetStandardValuesExclusive(context))
    End Sub
End Class
