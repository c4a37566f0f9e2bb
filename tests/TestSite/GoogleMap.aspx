<%@ Page Language="vb" AutoEventWireup="false" Inherits="BingMapsTestSite.GoogleMapPage" %>
<!DOCTYPE html>
<html><head runat="server"><title>GoogleMap</title></head><body><form id="form1" runat="server"></form></body></html>
