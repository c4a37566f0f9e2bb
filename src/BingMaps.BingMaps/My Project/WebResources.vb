' The scripts that BingMap registers with RegisterClientScriptResource, embedded under these names
' by the project file.
<Assembly: System.Web.UI.WebResource("jquery-1.8.3.min.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("gmap3.min.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("PrintElement.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("BingMaps.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("BingFromKML.js", "text/javascript")>
