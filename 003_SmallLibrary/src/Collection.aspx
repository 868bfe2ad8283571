<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.CollectionPage" %>
<!DOCTYPE html>
<html>
<head>
    <title>Small Library - Collection</title>
</head>
<body>
    <form id="frmCollection" runat="server">
        <h1>The collection</h1>
        <asp:DataGrid ID="gridCollection" runat="server" AutoGenerateColumns="false" DataKeyField="Id">
            <Columns>
                <asp:BoundColumn DataField="Title" HeaderText="Title" />
                <asp:BoundColumn DataField="Author" HeaderText="Author" />
                <asp:BoundColumn DataField="Available" HeaderText="On the shelf" />
                <asp:ButtonColumn ButtonType="PushButton" CommandName="CheckOut" Text="Check out" />
                <asp:ButtonColumn ButtonType="PushButton" CommandName="Reserve" Text="Reserve" />
            </Columns>
        </asp:DataGrid>
        <p>
            <asp:Button ID="btnPatron" runat="server" Text="My books" />
            <asp:Button ID="btnContact" runat="server" Text="Change e-mail" />
        </p>
    </form>
</body>
</html>
