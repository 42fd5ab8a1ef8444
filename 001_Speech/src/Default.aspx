<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="Speech.Default" %>
<!DOCTYPE html>
<html>
<head>
    <title>Speech</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ListBox ID="boxVozes" runat="server" Rows="8" OnSelectedIndexChanged="boxVozes_SelectedIndexChanged" />
        <br />
        <asp:TextBox ID="txtMensagem" runat="server" Columns="60" />
        <asp:Button ID="btnChamar" runat="server" Text="Chamar" OnClick="btnChamar_Click" />
    </form>
</body>
</html>
