<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="WebForm1.aspx.vb" Inherits="BingMapsExample.WebForm1" %>
<%@ Register Assembly="BingMapsBingMaps" Namespace="BingMaps.BingMaps" TagPrefix="bm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>BingMaps example</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="btnPrint" runat="server" Text="Print" />
        <bm:BingMap ID="BingMap1" runat="server" />
    </form>
</body>
</html>
