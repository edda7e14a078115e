<%@ Page Language="C#" Inherits="Example.DefaultPage" %>
<%@ Register TagPrefix="drm" Namespace="DRMSystem.DataLayer" Assembly="DRMSystem" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>Products</title></head>
<body>
    <form id="form" runat="server">
        <asp:GridView ID="Grid" runat="server" />
        <drm:SqlPaging ID="Pager" runat="server" ControlToPaginate="Grid" StoredProcedureName="sys_QuickSortPaging"
            TableName="Products" PrimaryKeyField="ProductID" OrderBy="ProductID" SQLConnection="<%$ ConnectionStrings:Products %>" />
    </form>
</body>
</html>
