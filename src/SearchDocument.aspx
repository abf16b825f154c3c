<%@ Page AutoEventWireup="false" Inherits="Inventory_SearchDocument" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Search Document</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2><asp:Label ID="lt" runat="server" /></h2>
        <table border="1">
            <thead>
                <tr><th>#</th><th><asp:Label ID="lh1" runat="server" /></th><th><asp:Label ID="lh2" runat="server" /></th><th><asp:Label ID="lh3" runat="server" /></th></tr>
            </thead>
            <tbody><asp:Literal ID="tr1" runat="server" /></tbody>
        </table>
    </form>
</body>
</html>
