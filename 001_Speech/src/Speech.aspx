<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Speech.aspx.cs" Inherits="Speech.Speech" %>
<!DOCTYPE html>
<html>
<head>
    <title>Speech</title>
</head>
<body>
    <form id="speech" runat="server">
    </form>
</body>
</html>
