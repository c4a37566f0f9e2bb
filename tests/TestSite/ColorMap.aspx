<%@ Page Language="vb" AutoEventWireup="false" Inherits="BingMapsTestSite.ColorMapPage" %>
<!DOCTYPE html>
<html><head runat="server"><title>ColorMap</title></head><body><form id="form1" runat="server"></form></body></html>
