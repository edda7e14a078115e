Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DRMSystem.DataLayer

' The code of Default.aspx: binds the first page on the first load; the pager rebinds on its own clicks.
Public Class DefaultPage
    Inherits Page

    Protected Grid As GridView
    Protected Pager As SqlPaging

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Pager.DataBind()
        End If
    End Sub
End Class
