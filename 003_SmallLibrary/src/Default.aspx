<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.DefaultPage" %>
<!DOCTYPE html>
<html>
<head>
    <title>Small Library</title>
</head>
<body>
    <form id="frmDefault" runat="server">
        <h1>Small Library</h1>
        <p>
            Name: <asp:TextBox ID="txtLogIn" runat="server" />
            <asp:Button ID="btnLogIn" runat="server" Text="Log in" />
        </p>
        <p>
            <asp:Label ID="lblTooShort" runat="server" Visible="false" Text="The name is too short: it needs at least 2 characters." />
            <asp:Label ID="lblTooLong" runat="server" Visible="false" Text="The name is too long: it may have at most 100 characters." />
            <asp:Label ID="lblSpelling" runat="server" Visible="false" Text="No patron has that name. Check its spelling, or open an account." />
        </p>
        <p>
            <asp:Label ID="lblNewAccount" runat="server" Text="New to the library?" />
            <asp:HyperLink ID="linkNewAccount" runat="server" Text="Open an account" />
        </p>
    </form>
</body>
</html>
