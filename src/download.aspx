<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="download.aspx.vb" Inherits="ContaCynebexWebService.download" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>download</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Literal ID="Literal1" runat="server"></asp:Literal>
    </form>
</body>
</html>
