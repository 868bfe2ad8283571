<%@ Page Language="C#" AutoEventWireup="false" Inherits="SmallLibrary.ContactPage" %>
<!DOCTYPE html>
<html>
<head>
    <title>Small Library - Account</title>
</head>
<body>
    <form id="frmContact" runat="server">
        <h1>Your account</h1>
        <p>
            Name: <asp:TextBox ID="txtPatronName" runat="server" /><asp:Label ID="lblPatronName" runat="server" />
        </p>
        <p>
            E-mail: <asp:TextBox ID="txtEmail" runat="server" />
        </p>
        <p>
            <asp:Label ID="lblShortName" runat="server" Visible="false" Text="The name is too short: it needs at least 2 characters." />
            <asp:Label ID="lblLongName" runat="server" Visible="false" Text="The name is too long: it may have at most 100 characters." />
            <asp:Label ID="lblDuplicate" runat="server" Visible="false" Text="That name is already taken: choose another." />
            <asp:Label ID="lblShortEmail" runat="server" Visible="false" Text="The e-mail is too short: it needs at least 6 characters." />
            <asp:Label ID="lblLongEmail" runat="server" Visible="false" Text="The e-mail is too long: it may have at most 100 characters." />
            <asp:Label ID="lblInvalidEmail" runat="server" Visible="false" Text="The e-mail is not well formed: it needs an @ with a period after it." />
        </p>
        <p>
            <asp:Button ID="btnSave" runat="server" Text="Save" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
        </p>
    </form>
</body>
</html>
