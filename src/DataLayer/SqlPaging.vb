' A paging bar for ASP.NET pages that fetches one page of rows through a stored procedure and
' binds it to a GridView or DataList found on the page by ID. The database settings and the
' current page are kept in view state. The child labels, text boxes and buttons are wired to click
' handlers that change CurrentPageIndex and then call DataBind. DataBind calls GoToPage, which
' runs the procedure, stores the record and page counts in view state, and returns the rows.
' Render then lays out the bar from those stored counts, so the counts shown come from the latest
' bind.
Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Collections

Namespace DataLayer
''' <summary>
''' Composite control whose children are built once in CreateChildControls and drawn by hand in
''' Render as a one-row, two-cell table. The navigation handlers depend on PageCount from the
''' previous DataBind, so a page must bind at least once before the navigation buttons have a real
''' page range to clamp to.
''' </summary>
<ToolboxData("<{0}:SqlPaging runat=""server""> </{0}:SqlPaging>"), _
DefaultProperty("PageInfo"), _
 AspNetHostingPermission(Security.Permissions.SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal), _
 AspNetHostingPermission(Security.Permissions.SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal)> _
 Public Class SqlPaging
    Inherits CompositeControl
    ''' <summary>
    ''' Created anew on each GoToPage call and disposed by its Using block, so it holds no open
    ''' connection between requests.
    ''' </summary>
    Private Conn As SqlConnection                   '  连接数据库
    Private _StoredProcedureName As String          '  存储过程作为数据源
    Private _ControlToDataBind As String            '  绑定控件名称
    ''' <summary>
    ''' Chooses whether Render shows the image button with a plain label, or the link button in the
    ''' label's place.
    ''' </summary>
    Private _GoToStyle As StyleGoTo = StyleGoTo.LinkButton          ' 跳转到风格
    Private intPageCount As Integer = 0             '  页数
    Private intRecordCount As Integer = 0           '  记录数
    Private intPageSize  As Integer                 '  页大小
    Private _DefaultImageUrl As String              ' ImageButton 图片
    Private _HoverImageUrl As String                ' ImageButton 图片
    Private _PressedImageUrl As String              ' ImageButton 图片
    ''' <summary>
    ''' Set by DataBind from Page.FindControl; it is only the lookup result for the current bind and
    ''' is not kept in view state.
    ''' </summary>
    Private _controlToPaginate As Control           ' 分页控件

    '+++ 页信息
    Private labPageInfo As System.Web.UI.WebControls.Label
    Private labPageInfoText_01 As System.Web.UI.WebControls.Label
    Private labPageInfoText_02 As System.Web.UI.WebControls.Label
    Private labPageInfoText_03 As System.Web.UI.WebControls.Label
    Private labPageInfoText_04 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the page size the user typed; the PageSize getter reads and repairs this text, so it
    ''' is the only store of the page size.
    ''' </summary>
    Private txtPageSize As System.Web.UI.WebControls.TextBox
    Private txtPageIndex As System.Web.UI.WebControls.TextBox
    Private ibGotoPage As System.Web.UI.WebControls.ImageButton
    Private lbGotoPage As System.Web.UI.WebControls.LinkButton
    Private lbFirstPage As System.Web.UI.WebControls.LinkButton
    Private lbPrevPage As System.Web.UI.WebControls.LinkButton
    Private lbNextPage As System.Web.UI.WebControls.LinkButton
    Private lbLastPage As System.Web.UI.WebControls.LinkButton
    '--- 页信息

    '+++ 事件
    Private Shared ReadOnly  EventibGotoPageClick As New Object          ' 跳转事件
    Private Shared ReadOnly  EventlbGotoPageClick As New Object

    ''' <summary>
    ''' Setting the page through the property stores 1 in view state and, through its
    ''' EnsureChildControls call, builds the child controls as soon as the control is created.
    ''' </summary>
    Public Sub New()
        CurrentPageIndex = 1
    End Sub

    ''' <summary>
    ''' Each label-text property calls EnsureChildControls before touching its label, so it can be
    ''' set from markup or code before the page builds the children.
    ''' </summary>
    <DefaultValue(""), _
    Category("PageInfo"), _
    Bindable(True), _
    Description("设置页的信息(例如：当前 100 条记录...).")> _
    Property PageInfoText() As String
        Get
            EnsureChildControls()
            Return labPageInfo.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            labPageInfo.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' Caption shown before the page-size box; CreateChildControls gives it a default that this
    ''' setter replaces.
    ''' </summary>
    <DefaultValue(""), _
    Category("PageInfo"), _
 Bindable(True), _
 Description("设置显示 每页 字符.")> _
Property PageInfoText_01() As String
        Get
            EnsureChildControls()
            Return labPageInfoText_01.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            labPageInfoText_01.Text = Value
        End Set
    End Property


    <DefaultValue(""), _
    Category("PageInfo"), _
 Bindable(True), _
 Description("设置显示 条记录 字符.")> _
 Property PageInfoText_02() As String
        Get
            EnsureChildControls()
            Return labPageInfoText_02.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            labPageInfoText_02.Text = Value
        End Set
    End Property


    <DefaultValue(""), _
    Category("PageInfo"), _
 Bindable(True), _
 Description("设置显示 转到 字符.")> _
 Property PageInfoText_03() As String
        Get
            EnsureChildControls()
            Return labPageInfoText_03.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            labPageInfoText_03.Text = Value
        End Set
    End Property


    <DefaultValue(""), _
    Category("PageInfo"), _
 Bindable(True), _
 Description("设置显示 页 字符.")> _
 Property PageInfoText_04() As String
        Get
            EnsureChildControls()
            Return labPageInfoText_04.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            labPageInfoText_04.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' The setter styles both text boxes together, but the getter reads only the page-size box, so
    ''' the two agree only when set through this property.
    ''' </summary>
    <DefaultValue(""), _
   Category("Style"), _
Bindable(True), _
Description("页大小 Textbox 边框的宽度.")> _
Property TextboxBorderWidth() As Unit
        Get
            EnsureChildControls()
            Return txtPageSize.BorderWidth
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            txtPageSize.BorderWidth = Value
            txtPageIndex.BorderWidth = Value
        End Set
    End Property


    <DefaultValue(""), _
    Category("Style"), _
 Bindable(True), _
 Description("页大小 Textbox 边框的颜色.")> _
 Property TextboxBorderColor() As Drawing.Color
        Get
            EnsureChildControls()
            Return txtPageSize.BorderColor
        End Get
        Set(ByVal Value As Drawing.Color)
            EnsureChildControls()
            txtPageSize.BorderColor = Value
            txtPageIndex.BorderColor = Value
        End Set
    End Property


    <DefaultValue(""), _
       Category("Style"), _
    Bindable(True), _
    Description("页大小 Textbox 的SkinID.")> _
    Property TextboxSkinID() As String
        Get
            EnsureChildControls()
            Return txtPageSize.SkinID
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            txtPageSize.SkinID = Value
            txtPageIndex.SkinID = Value
        End Set
    End Property


    ''' <summary>
    ''' Only stored here; Render reads it each time to pick between the label-plus-image layout and
    ''' the link-button layout.
    ''' </summary>
    <DefaultValue(""), _
    Category("Style"), _
 Bindable(True), _
 Description("设置转到的的风格.")> _
 Property GoToStyle() As StyleGoTo
        Get
            EnsureChildControls()
            Return _GoToStyle
        End Get
        Set(ByVal Value As StyleGoTo)
            EnsureChildControls()
            _GoToStyle = Value
        End Set
    End Property


    ''' <summary>
    ''' Reads and writes the image button's own ImageUrl, and Render also uses it as the onmouseout
    ''' image to restore.
    ''' </summary>
    <DefaultValue(""), _
    Category("Style"), _
 Bindable(True), _
 Description("设置转到的按钮默认图片.")> _
    Property DefaultImageUrl() As String
        Get
            EnsureChildControls()
            Return ibGotoPage.ImageUrl
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ibGotoPage.ImageUrl = Value
        End Set
    End Property


    ''' <summary>
    ''' Held in a plain field, not view state, and used only by Render to build the onmouseover
    ''' script; the pressed image below works the same way.
    ''' </summary>
    <DefaultValue(""), _
    Category("Style"), _
 Bindable(True), _
 Description("设置当鼠标指针在按钮上时显示的图片.")> _
 Property HoverImageUrl() As String
        Get
            EnsureChildControls()
            Return _HoverImageUrl
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _HoverImageUrl = Value
        End Set
    End Property


    <DefaultValue(""), _
    Category("Style"), _
 Bindable(True), _
 Description("设置当鼠标按下时显示的图片.")> _
 Property PressedImageUrl() As String
        Get
            EnsureChildControls()
            Return _PressedImageUrl
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            _PressedImageUrl = Value
        End Set
    End Property


    <DefaultValue(""), _
   Category("Size"), _
Bindable(True), _
Description("设置 PageSize 文本框宽度.")> _
Property PageSizeWidth() As Unit
        Get
            EnsureChildControls()
            Return txtPageSize.Width
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            txtPageSize.Width = Value
        End Set
    End Property

    <DefaultValue(""), _
   Category("Size"), _
Bindable(True), _
Description("设置 PageIndex 文本框宽度.")> _
Property PageIndexWidth() As Unit
        Get
            EnsureChildControls()
            Return txtPageIndex.Width
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            txtPageIndex.Width = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Size"), _
 Description("设置 转到 按钮的宽度.")> _
 Property ibGotoPageWidth() As Unit
        Get
            EnsureChildControls()
            Return ibGotoPage.Width
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            ibGotoPage.Width = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Size"), _
 Description("设置 转到 按钮的高度.")> _
 Property ibGotoPageHeight() As Unit
        Get
            EnsureChildControls()
            Return ibGotoPage.Height
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            ibGotoPage.Height = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Text"), _
 Description("设置 转到 链接按钮的文字.")> _
    Property lbGotoPageText() As String
        Get
            EnsureChildControls()
            Return lbGotoPage.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lbGotoPage.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' This and the other Database properties live in view state, so the procedure gets the same
    ''' inputs on every postback click without the page setting them again.
    ''' </summary>
    <DefaultValue(""), _
  Bindable(True), _
  Category("Database"), _
Description("设置链接数据库的字符串.")> _
    Property SQLConnection() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("SQLConnection"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("SQLConnection") = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("设置表名.")> _
 Property TableName() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("TableName"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("TableName") = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("设置分页数据的主键.")> _
    Property PrimaryKeyField() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("PrimaryKeyField"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("PrimaryKeyField") = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("设置返回的字段.")> _
 Property Field() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("Field"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("Field") = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("设置 WHERE 条件.")> _
 Property Where() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("Where"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("Where") = Value
        End Set
    End Property


    <DefaultValue(""), _
    Bindable(True), _
    Browsable(True), _
    Category("Database"), _
    Description("设置排序方式.")> _
    Property OrderBy() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("OrderBy"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("OrderBy") = Value
        End Set
    End Property


    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("设置分组方式.")> _
 Property GroupBy() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("GroupBy"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("GroupBy") = Value
        End Set
    End Property


    ''' <summary>
    ''' An ID that DataBind passes to Page.FindControl; an empty or unset value makes DataBind
    ''' return without binding anything.
    ''' </summary>
    <DefaultValue(""), _
    Bindable(True), _
    Category("Database"), _
    Description("设置要分页的控件."), _
    TypeConverter(GetType(ControlToDataBindConverter))> _
    Property ControlToPaginate() As String
        Get
            EnsureChildControls()
            Return CType(ViewState("ControlToPaginate"), String)
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ViewState("ControlToPaginate") = Value
        End Set
    End Property


    ''' <summary>
    ''' A missing view-state entry converts to 0, but the constructor always stores 1 first, so a
    ''' fresh control starts on page 1.
    ''' </summary>
    <DefaultValue(1), _
       Bindable(True), _
       Category("Database"), _
       Description("设置当前页.")> _
       Property CurrentPageIndex() As Integer
        Get
            EnsureChildControls()
            Return CType(ViewState("CurrentPageIndex"), Integer)
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            ViewState("CurrentPageIndex") = Value
        End Set
    End Property


    ''' <summary>
    ''' Repairs bad input in place: text such as "abc", or a value below 1 such as "0", is rewritten
    ''' to 10 before the value is returned, so callers always get at least 1.
    ''' </summary>
    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("每页显示数据的大小.")> _
 Property PageSize() As Integer
        Get
            EnsureChildControls()
            ' IsNumeric is checked before CInt so that non-numeric text never reaches the
            ' conversion.
            If IsNumeric(txtPageSize.Text) = False Then
                txtPageSize.Text = 10
            ElseIf CInt(txtPageSize.Text) < 1 Then
                txtPageSize.Text = 10
            End If
            Return CInt(txtPageSize.Text)
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            txtPageSize.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' Raw text of the go-to box; the go-to handlers validate it and clamp it before it becomes
    ''' CurrentPageIndex.
    ''' </summary>
    <DefaultValue(""), _
 Bindable(True), _
 Category("Database"), _
 Description("将要转到的页数.")> _
 Property PageIndex() As String
        Get
            EnsureChildControls()
            Return txtPageIndex.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            txtPageIndex.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' Kept in a field rather than view state; the designer offers its choices through
    ''' StoredProcedureNameConverter.
    ''' </summary>
    <DefaultValue(""), _
    Description("选择存储过程。"), _
    TypeConverter(GetType(StoredProcedureNameConverter)), _
    Category("Database"), _
   Bindable(False)> _
   Property StoredProcedureName() As String
        Get
            Return _StoredProcedureName
        End Get
        Set(ByVal Value As String)
            _StoredProcedureName = Value
        End Set
    End Property


    <DefaultValue(""), _
    Bindable(False), _
    Category("About"), _
    Description("作者：王五 QQ:10001" & vbCrLf & "主页：http://paging.example")> _
   ReadOnly Property About() As String
        Get
            Return "作者：王五 QQ:10001" & vbCrLf & "主页：http://paging.example"
        End Get
    End Property


    ''' <summary>
    ''' Written only by GoToPage, so it reads 0 until the first bind has stored a count.
    ''' </summary>
    <Browsable(False)> _
   ReadOnly Property PageCount() As Integer
        Get
            EnsureChildControls()
            Return CType(ViewState("PageCount"), Integer)
        End Get
    End Property


    <Browsable(False)> _
    ReadOnly Property RecordCount() As Integer
        Get
            EnsureChildControls()
            Return CType(ViewState("RecordCount"), Integer)
        End Get
    End Property

    '单击转到按钮执行。
    Private Sub ibGotoPage_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' Clamps the typed page before using it: text that is not numeric falls back to the
        ' current page, and a number is held between 1 and PageCount. For example, with 3 pages,
        ' typing "7" gives 3 and typing "0" gives 1.
        If IsNumeric(PageIndex) = False Then
            PageIndex = CurrentPageIndex
        ElseIf PageIndex < 1 Then
            PageIndex = 1
        ElseIf PageIndex > PageCount Then
            PageIndex = PageCount
        End If
        CurrentPageIndex = CType(PageIndex, Integer)
        DataBind()
    End Sub

    '单击转到按钮执行。
    Private Sub lbGotoPage_Click(ByVal source As Object, ByVal e As EventArgs)
        ' Same validation as the image button's handler, so both go-to styles behave alike. The
        ' clamped text is written back into the box, so the box shows the page that was actually
        ' loaded.
        If IsNumeric(PageIndex) = False Then
            PageIndex = CurrentPageIndex
        ElseIf PageIndex < 1 Then
            PageIndex = 1
        ElseIf PageIndex > PageCount Then
            PageIndex = PageCount
        End If
        CurrentPageIndex = CType(PageIndex, Integer)
        DataBind()

    End Sub

    '单击首页按钮执行。
    Private Sub lbFirstPage_Click(ByVal source As Object, ByVal e As EventArgs)
        ' Sets the first page and rebinds at once, so the grid and the counts refresh in the same
        ' postback.
        CurrentPageIndex = 1
        DataBind()
    End Sub

    '单击上页按钮执行。
    Private Sub lbPrevPage_Click(ByVal source As Object, ByVal e As EventArgs)
        ' Stays on page 1 instead of going to 0; the rebind still runs, so the data refreshes even
        ' when the page does not change.
        If CurrentPageIndex > 1 Then
            CurrentPageIndex -= 1
        End If
        DataBind()
    End Sub

    '单击下页按钮执行。
    Private Sub lbNextPage_Click(ByVal source As Object, ByVal e As EventArgs)
        ' The upper bound is the PageCount stored by the previous bind; on the last page the click
        ' only rebinds the same page.
        If CurrentPageIndex < PageCount Then
            CurrentPageIndex += 1
        End If
        DataBind()
    End Sub

    '单击末页按钮执行。
    Private Sub lbLastPage_Click(ByVal source As Object, ByVal e As EventArgs)
        ' Uses the stored PageCount; if the page size has changed since then, GoToPage pulls the
        ' page back within the new count.
        CurrentPageIndex = PageCount
        DataBind()
    End Sub

    '创建页导航
    Protected Overrides Sub CreateChildControls()
        ' Clearing first keeps repeated calls from adding a second set of children.
        Controls.Clear()
        labPageInfo = New Label
        labPageInfoText_01 = New Label
        labPageInfoText_01.Text = "每页"
        txtPageSize = New TextBox
        ' Fixed IDs let posted text and button clicks map back to the same children on each
        ' postback.
        txtPageSize.ID = "txtPageSize"
        txtPageSize.Width = 66
        labPageInfoText_02 = New Label
        labPageInfoText_02.Text = "条记录"
        labPageInfoText_03 = New Label
        labPageInfoText_03.Text = "转到"
        labPageInfoText_04 = New Label
        labPageInfoText_04.Text = "页"
        txtPageIndex = New TextBox
        txtPageIndex.ID = "txtPageIndex"
        txtPageIndex.Width = 66
        ibGotoPage = New ImageButton
        ibGotoPage.ID = "ibGotoPage"
        ibGotoPage.Width = 60
        ibGotoPage.Height = 20
        ' Handlers are attached when the children are built, so the clicks are handled on postback
        ' as soon as the children exist.
        AddHandler ibGotoPage.Click, AddressOf ibGotoPage_Click
        lbGotoPage = New LinkButton
        lbGotoPage.ID = "lbGotoPage"
        lbGotoPage.Text = "转到"
        AddHandler lbGotoPage.Click, AddressOf lbGotoPage_Click
        lbFirstPage = New LinkButton
        lbFirstPage.ID = "lbFirstPage"
        lbFirstPage.Text = "首页"
        AddHandler lbFirstPage.Click, AddressOf lbFirstPage_Click
        lbPrevPage = New LinkButton
        lbPrevPage.ID = "lbPrevPage"
        lbPrevPage.Text = "上页"
        AddHandler lbPrevPage.Click, AddressOf lbPrevPage_Click
        lbNextPage = New LinkButton
        lbNextPage.ID = "lbNextPage"
        lbNextPage.Text = "下页"
        AddHandler lbNextPage.Click, AddressOf lbNextPage_Click
        lbLastPage = New LinkButton
        lbLastPage.ID = "lbLastPage"
        lbLastPage.Text = "末页"
        AddHandler lbLastPage.Click, AddressOf lbLastPage_Click

        ' Adding the children to Controls lets them take part in postback and view state; their
        ' order on screen comes from Render, not from this order.
        Controls.Add(labPageInfo)
        Controls.Add(labPageInfoText_01)
        Controls.Add(txtPageSize)
        Controls.Add(labPageInfoText_02)
        Controls.Add(labPageInfoText_03)
        Controls.Add(txtPageIndex)
        Controls.Add(ibGotoPage)
        Controls.Add(lbGotoPage)
        Controls.Add(lbFirstPage)
        Controls.Add(lbPrevPage)
        Controls.Add(lbNextPage)
        Controls.Add(lbLastPage)
    End Sub

    '呈现控件。控件外观布局
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        ' Writes the control's own attributes onto the outer table before the fixed padding and
        ' width are added.
        AddAttributesToRender(writer)
        writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "1", False)
        writer.AddAttribute(HtmlTextWriterAttribute.Width, "100%", False)
        writer.RenderBeginTag(HtmlTextWriterTag.Table)
        writer.RenderBeginTag(HtmlTextWriterTag.Tr)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "50%")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        ' Rebuilt on each render from view state, so any text set through PageInfoText is replaced
        ' by the counts and the current page. For example, 25 rows at 10 per page show 3 pages.
        labPageInfo.Text = "共 " + CStr(RecordCount) + "条记录 共 " + CStr(PageCount) + " 页 当前第" + CStr(CurrentPageIndex) + "页"
        labPageInfo.RenderControl(writer)
        writer.RenderEndTag()
        writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "50%")
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        labPageInfoText_01.RenderControl(writer)
        writer.WriteLine(" ")
        txtPageSize.RenderControl(writer)
        writer.WriteLine(" ")
        labPageInfoText_02.RenderControl(writer)
        writer.WriteLine(" ")
        ' In ImageButton mode the plain caption stands before the page box; otherwise the
        ' clickable link takes its place.
        If GoToStyle = StyleGoTo.ImageButton Then
            labPageInfoText_03.RenderControl(writer)
        Else
            lbGotoPage.RenderControl(writer)
        End If
        writer.WriteLine(" ")
        txtPageIndex.RenderControl(writer)
        writer.WriteLine(" ")
        labPageInfoText_04.RenderControl(writer)
        If GoToStyle = StyleGoTo.ImageButton Then
            ' Each script swaps the button's src to the configured URL; the URLs are placed inside
            ' single quotes in the script.
            ibGotoPage.Attributes.Add("onmouseover", "this.src='" & HoverImageUrl & "';")
            ibGotoPage.Attributes.Add("onmouseout", "this.src='" & DefaultImageUrl & "';")
            ibGotoPage.Attributes.Add("onmouseDown", "this.src='" & PressedImageUrl & "';")
            ibGotoPage.RenderControl(writer)
        End If
        ' Non-breaking spaces keep the four navigation links apart in the HTML output.
        writer.WriteLine("&nbsp;")
        lbFirstPage.RenderControl(writer)
        writer.WriteLine("&nbsp;")
        lbPrevPage.RenderControl(writer)
        writer.WriteLine("&nbsp;")
        lbNextPage.RenderControl(writer)
        writer.WriteLine("&nbsp;")
        lbLastPage.RenderControl(writer)
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.RenderEndTag()
    End Sub

    Protected Overrides Sub RecreateChildControls()
        ' Builds the children only if they do not exist yet, so existing children and their wiring
        ' are kept instead of being rebuilt.
        EnsureChildControls()
    End Sub

    '执行存储过程，返回 DataTable
    Protected Function GoToPage() As DataTable
        Dim dt As New DataTable
        ' The connection string comes from view state; the connection opens here, before the Using
        ' block that later disposes it.
        Conn = New SqlConnection(SQLConnection)
        Conn.Open()
        Dim cmd As SqlCommand
        Dim da As SqlDataAdapter
        Dim parm As SqlParameter

        ' The connection is disposed when the block ends, including when the return leaves it
        ' early.
        Using Conn
            cmd = New SqlCommand()
            cmd.Connection = Conn
            cmd.CommandText = StoredProcedureName
            cmd.CommandType = CommandType.StoredProcedure

            parm = cmd.Parameters.Add("@Table", SqlDbType.NVarChar)
            parm.Value = TableName

            parm = cmd.Parameters.Add("@PrimaryKeyField", SqlDbType.NVarChar)
            parm.Value = PrimaryKeyField

            parm = cmd.Parameters.Add("@Field", SqlDbType.NVarChar)
            parm.Value = Field

            parm = cmd.Parameters.Add("@Where", SqlDbType.NVarChar)
            parm.Value = Where

            parm = cmd.Parameters.Add("@GroupBy", SqlDbType.NVarChar)
            parm.Value = GroupBy

            parm = cmd.Parameters.Add("@OrderBy", SqlDbType.NVarChar)
            parm.Value = OrderBy

            ' The page number and page size are passed in NVarChar parameters, so the procedure
            ' receives their values as text.
            parm = cmd.Parameters.Add("@PageNumber", SqlDbType.NVarChar)
            parm.Value = CurrentPageIndex

            parm = cmd.Parameters.Add("@PageSize", SqlDbType.NVarChar)
            parm.Value = PageSize

            ' An output parameter that the procedure fills with the total count of matching rows,
            ' independent of the page.
            parm = cmd.Parameters.Add("@RecordCount", SqlDbType.Int)
            parm.Direction = ParameterDirection.Output

            ' This first run only collects @RecordCount, so the page count is known before any
            ' rows are fetched.
            cmd.ExecuteNonQuery()

            intRecordCount = CInt(cmd.Parameters("@RecordCount").Value)
            ViewState("RecordCount") = intRecordCount
            ' Fix truncates toward zero. With 25 rows and size 10: Fix(24/10)=2, plus 1 gives 3
            ' pages. With 0 rows: Fix(-1/10)=0, plus 1 gives 1 page, so an empty result still
            ' counts as one page.
            ViewState("PageCount") = (Fix((intRecordCount - 1) / PageSize)) + 1
            ' The clicks check the page against the count of the previous bind, which a new page
            ' size makes stale: a page past the new count becomes the last page.
            If CurrentPageIndex > PageCount Then
                CurrentPageIndex = PageCount
                cmd.Parameters("@PageNumber").Value = CurrentPageIndex
            End If

            ' Fill runs the same command a second time, now with the clamped page number, to get
            ' that page's rows.
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

            Return dt
        End Using
    End Function

    ' 把数据绑定到控件
    Public Overrides Sub DataBind()
        Dim GridView As GridView
        Dim DataList As DataList

        ' In Visual Basic an unset (Nothing) string also equals "", so an unset target leaves the
        ' call silently.
        If ControlToPaginate = "" Then
            Exit Sub
        Else
            ' Page.FindControl searches at the page level, so the ID must be reachable from there.
            _controlToPaginate = Page.FindControl(ControlToPaginate)
            If _controlToPaginate Is Nothing Then
                Exit Sub
            End If
            ' A GridView takes the DataTable directly; a target of any other type than the two
            ' checked here gets no data.
            If TypeOf _controlToPaginate Is GridView Then
                GridView = _controlToPaginate
                GridView.DataSource = GoToPage()
                GridView.DataBind()
            End If
            ' A DataList is given the table's DefaultView as its source.
            If TypeOf _controlToPaginate Is DataList Then
                DataList = _controlToPaginate
                DataList.DataSource = GoToPage().DefaultView
                DataList.DataBind()
            End If
        End If
    End Sub

End Class

''' <summary>
''' Gives the designer a fixed dropdown of procedure names for the StoredProcedureName property.
''' </summary>
Public Class StoredProcedureNameConverter
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Returns the two procedure names listed here as the dropdown entries.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Dim values As New ArrayList()
        values.Add("sys_QuickSortPaging")
        values.Add("sys_SortDataPager")
        Return New TypeConverter.StandardValuesCollection(values)
    End Function


    ''' <summary>
    ''' Exclusive values limit the property grid to the listed names, so other names cannot be typed
    ''' there.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
End Namespace
