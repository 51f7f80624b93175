<%@ Page Debug="True" Language="VB" AutoEventWireup="false" CodeBehind="default.aspx.vb" Inherits="ASP.logins_saml_default_aspx" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
        <div>
        </div>
    </form>
</body>
</html>
