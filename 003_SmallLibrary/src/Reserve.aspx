<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.ReservePage" %>
<!DOCTYPE html>
<html>
<head>
    <title>Small Library - Reserved</title>
</head>
<body>
    <form id="frmReserve" runat="server">
        <h1>Reserved</h1>
        <p>
            <asp:Label ID="lblTitle" runat="server" /> by <asp:Label ID="lblAuthor" runat="server" />
            is reserved for you: you will hear by e-mail when a copy is checked in.
        </p>
        <p>
            <asp:Button ID="btnOK" runat="server" Text="OK" />
        </p>
    </form>
</body>
</html>
