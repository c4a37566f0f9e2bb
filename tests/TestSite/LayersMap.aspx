<%@ Page Language="vb" AutoEventWireup="false" Inherits="BingMapsTestSite.LayersMapPage" %>
<!DOCTYPE html>
<html><head runat="server"><title>LayersMap</title></head><body><form id="form1" runat="server"></form></body></html>
