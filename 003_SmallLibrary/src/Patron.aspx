<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.PatronPage" %>
<!DOCTYPE html>
<html>
<head>
    <title>Small Library - My books</title>
</head>
<body>
    <form id="frmPatron" runat="server">
        <h1>Books checked out to <asp:Label ID="lblName" runat="server" /></h1>
        <asp:DataGrid ID="gridPatron" runat="server" Visible="false" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="Title" HeaderText="Title" />
                <asp:BoundColumn DataField="Status" HeaderText="Status" />
                <asp:HyperLinkColumn DataNavigateUrlField="CheckInHyperlink" Text="Check in" />
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="lblNoRecords" runat="server" Visible="false" Text="You have no books checked out." />
        <p>
            <asp:Button ID="btnCollection" runat="server" Text="Collection" />
            <asp:Button ID="btnLogOut" runat="server" Text="Log out" />
        </p>
    </form>
</body>
</html>
