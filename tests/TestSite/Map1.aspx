<%@ Page Language="vb" AutoEventWireup="false" Inherits="BingMapsTestSite.Map1Page" %>
<!DOCTYPE html>
<html><head runat="server"><title>Map1</title></head><body><form id="form1" runat="server"></form></body></html>
