' The scripts that BingMap registers with RegisterClientScriptResource, embedded under these names
' by the project file.
<Assembly: System.Web.UI.WebResource("BingMaps.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("BingFromKML.js", "text/javascript")>
