<%@ Page AutoEventWireup="false" Inherits="Inventory_CountStockByAudit" %>
<%@ Register Src="~/UserControl/Footer.ascx" TagName="Footer" TagPrefix="uc1" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Count Stock By Audit</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2><asp:Label ID="lt" runat="server" /></h2>
        <div>
            <button id="btnCreateDocument" type="button" runat="server"></button>
            <button id="btnSeachDocument" type="button" runat="server"></button>
            <button id="btnUploadFile" type="button" runat="server"></button>
            <button id="btnDownloadFile" type="button" runat="server"></button>
            <button id="btnAppove" type="button" runat="server"></button>
            <button id="btnCancelDocment" type="button" runat="server"></button>
            <button id="btnLoadStockCountConfig" type="button" runat="server"></button>
        </div>
        <asp:HiddenField ID="hdfDocumentID" runat="server" />
        <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
        <asp:HiddenField ID="hdfIndexList" runat="server" />
        <table>
            <tr><td><asp:Label ID="lb1" runat="server" /></td><td><asp:Label ID="lbd1" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lb2" runat="server" /></td><td><asp:Label ID="lbd2" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lb3" runat="server" /></td><td><asp:Label ID="lbd3" runat="server" /></td></tr>
        </table>
        <table border="1">
            <thead>
                <tr><th>#</th><th><asp:Label ID="lh1" runat="server" /></th><th><asp:Label ID="lh2" runat="server" /></th><th><asp:Label ID="lh3" runat="server" /></th>
                    <th><asp:Label ID="lh4" runat="server" /></th><th><asp:Label ID="lh5" runat="server" /></th><th><asp:Label ID="lh6" runat="server" /></th><th></th></tr>
            </thead>
            <tbody>
                <asp:Label ID="tr1" runat="server" />
                <tr id="trEdit" runat="server">
                    <td><button id="btnDelete" type="button" runat="server">Delete</button><button id="btnCancelMaterial" type="button" runat="server">Cancel</button></td>
                    <td><asp:TextBox ID="txtCode" runat="server" /><span id="bts" runat="server"></span></td>
                    <td><asp:Label ID="lbMaterialName" runat="server" /></td>
                    <td><asp:Label ID="LbBalance" runat="server" /></td>
                    <td><asp:TextBox ID="txtAmount" runat="server" /></td>
                    <td><asp:Label ID="LbDiff" runat="server" /></td>
                    <td><asp:DropDownList ID="ddlUnit" runat="server" /></td>
                    <td><button id="btnSaveMaterial" type="button" runat="server">Save</button>
                        <asp:HiddenField ID="hdfMaterialID" runat="server" /><asp:HiddenField ID="hdfMaterialUnitID" runat="server" /><asp:HiddenField ID="hdfDocDetailID" runat="server" /></td>
                </tr>
                <asp:Label ID="tr2" runat="server" />
            </tbody>
            <asp:Label ID="ft" runat="server" />
        </table>
        <div id="responseText" runat="server"><asp:Label ID="msgResponse" runat="server" /></div>
        <uc1:Footer ID="Footer1" runat="server" />
    </form>
</body>
</html>
