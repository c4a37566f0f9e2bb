' Builds an ASP.NET server control that draws a Bing Maps map by writing an empty positioned div
' and then generating one JavaScript startup script for it. Callers set the map through
' properties, add layers holding pushpins, polygons and polylines, attach info boxes, and add
' helper functions as Script objects. Nothing is emitted until Render. OnPreRender settles the
' map's variable name and registers the includes. Render then walks the layers, info boxes, colour
' change, event handlers and scripts in that order, appending to one StringBuilder, and registers
' the result. The nested shape classes each write their own variable, options literal and
' show/hide functions into that builder, with JavaScript names derived from their IDs so later
' code can refer to them.
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Calls must follow the page lifecycle: the constructor creates the lists and makes this map's
''' info box list the thread's current one, configuration calls fill them, OnPreRender settles
''' BingMapVariableName, and Render emits everything; shapes added after Render never reach the page
''' because the script is already registered.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:BingMap runat=server></{0}:BingMap>")>
Public Class BingMap
    Inherits WebControl

    ''' <summary>
    ''' The map div's id is the map variable name and this, "mapDiv" for the default "map", so each
    ''' map on a page has its own div and startup script. printMap and printMap1 build it the same way.
    ''' </summary>
    Const ContainerIdSuffix As String = "Div"
    Const DefaultContainerTag As String = "div"
    ''' <summary>
    ''' Base name for the JavaScript map variable when BingMapVariableName is left empty; with
    ''' UseClientID the control's ClientID is appended so two maps on one page get distinct
    ''' variables.
    ''' </summary>
    Const BingMapRootName As String = "map"
    ''' <summary>
    ''' OnPreRender puts ApiVersion into the {0} slot before registering the include.
    ''' </summary>
    Const BingMapControlHref As String = "https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v={0}"
    Const JQuery As String = "https://ajax.aspnetcdn.com/ajax/jQuery/jquery-1.6.2.min.js"

    ''' <summary>
    ''' Collects the whole startup script for this control; Render appends to it, and the nested
    ''' classes receive it as a parameter and append their own parts in place, so order of calls is
    ''' order of output.
    ''' </summary>
    Dim js As StringBuilder
    ''' <summary>
    ''' Layers in the order added; Render emits them in this order, so a later layer's collection is
    ''' pushed onto the map after earlier ones.
    ''' </summary>
    Dim Layers As List(Of Layer)

    ''' <summary>
    ''' Holds the script from the last PolygonChangeColor call, since each call replaces it; Render
    ''' emits it after all layers so the polygon variable it names is already declared.
    ''' </summary>
    Dim ChangeColor As String = ""
    ''' <summary>
    ''' The list of the map that this thread built last: each BingMap constructor starts a new one,
    ''' which that map keeps and renders, and PushPin.AddInfoBox adds to it through the class name
    ''' rather than through a map instance. So each request's pins reach the map that it built, and
    ''' a map keeps its boxes when others are built.
    ''' </summary>
    Public Shared Property InfoBoxes() As List(Of InfoBox)
        Get
            If _threadInfoBoxes Is Nothing Then _threadInfoBoxes = New List(Of InfoBox)
            Return _threadInfoBoxes
        End Get
        Set(ByVal value As List(Of InfoBox))
            _threadInfoBoxes = value
        End Set
    End Property
    ''' <summary>
    ''' ThreadStatic gives each thread its own field, so requests running on different threads do
    ''' not share a list; the field starts as Nothing on every thread, which the getter covers by
    ''' creating a list on first read.
    ''' </summary>
    <ThreadStatic> Private Shared _threadInfoBoxes As List(Of InfoBox)
    ''' <summary>
    ''' This instance's own list, still held after another map replaces the thread's list; Render
    ''' reads this one, not the shared property.
    ''' </summary>
    Dim _infoBoxes As List(Of InfoBox)
    Public Property CustomizeOverlays() As Boolean = False
    Public Property DisableKeyboardInput() As Boolean = False
    ''' <summary>
    ''' When set, Render emits a load of the traffic module whose callback creates a TrafficLayer on
    ''' the map variable and shows it.
    ''' </summary>
    Public Property ShowTraffic() As Boolean = False
    ''' <summary>
    ''' When set, GetOptions adds a BingTheme entry and Render wraps the entire generated script in
    ''' the theme module's load callback.
    ''' </summary>
    Public Property UseBingTheme() As Boolean = False
    Public Property Animate() As Boolean = True
    ''' <summary>
    ''' Only a true value adds an entry to the options; false leaves the map's label overlay at its
    ''' default.
    ''' </summary>
    Public Property LabelOverlayOff() As Boolean = False
    Public Property DisableBirdseye() As Boolean = False
    Public Property ShowBreadcrumb() As Boolean = False
    Public Property DisableZooming() As Boolean = False
    Public Property DisablePanning() As Boolean = False
    Public Property ShowMapTypeSelector() As Boolean = True
    Public Property EnableSearchLogo() As Boolean = False
    Public Property EnableClickableLogo() As Boolean = False
    Public Property Padding() As Integer = 1
    Public Property AddPinAtClickPosition() As Boolean = False
    Public Property DefaultPushPinOffset() As String = "0, 0"
    ''' <summary>
    ''' Shared, so it applies to every map and every nested renderer in the process, not one
    ''' control; when false no line breaks are written and statements follow each other directly.
    ''' </summary>
    Public Shared Property UseNewLine() As Boolean = True
    Public Property ShowDashboard() As Boolean = True
    Public Property DisableMouseInput() As Boolean = False
    ''' <summary>
    ''' Unlike the other input switches this one defaults to True, so touch input is disabled unless
    ''' a caller clears it.
    ''' </summary>
    Public Property DisableTouchInput() As Boolean = True
    Public Property DisableUserInput() As Boolean = False
    Public Property FixedMapPosition() As Boolean = False
    Public Property ShowCopyright() As Boolean = True
    Public Property UseInertia() As Boolean = False
    ''' <summary>
    ''' Map centre latitude, used in the options and, after SetPoint or CenterAndZoom, in the final
    ''' setView; both places format it with the invariant culture.
    ''' </summary>
    Public Property Lat() As Double
    Public Property Lng() As Double
    Public Property ShowScaleBar() As Boolean = True
    ''' <summary>
    ''' Name of the JavaScript map variable and the prefix of the div id and of generated names such
    ''' as map_mapOptions; left empty, OnPreRender fills it.
    ''' </summary>
    Public Property BingMapVariableName() As String = ""
    Public Property ApiVersion() As String = "7.0"
    ''' <summary>
    ''' Written into the options as the credentials string.
    ''' </summary>
    Public Property BingMapKey() As String

    ''' <summary>
    ''' CSS lengths written straight into the container div's width and height style.
    ''' </summary>
    Public Property Width() As String = "800px"
    Public Property Height() As String = "500px"
    Public Property Zoom() As Integer = 5
    Public Property MapType() As MapTypeIDEnum = MapTypeIDEnum.Aerial
    ''' <summary>
    ''' GetOptions lowercases the member name to form the MapTypeId, so Aerial yields
    ''' Microsoft.Maps.MapTypeId.aerial; renaming a member changes the generated script.
    ''' </summary>
    Public Enum MapTypeIDEnum
        Auto = 0
        Road = 1
        Aerial = 2
        Birdseye = 3
    End Enum
    ''' <summary>
    ''' Layer add methods accept only shapes matching this value. Polyline is 0, so a Layer built
    ''' with New and never given a type accepts only polylines.
    ''' </summary>
    Public Enum LayerType
        Polyline = 0
        Polygon = 1
        Pushpin = 2
    End Enum
    ''' <summary>
    ''' Recorded by the Layer file methods together with the path they receive.
    ''' </summary>
    Public Enum FileType
        IsKML = 0
        IsAsriShape = 1
        IsNone = 2
        IsDbf = 3
        IsDataTable = 4
        IsCSV = 5
        IsGeoRSS = 6
    End Enum
    Public Property UseClientID() As Boolean = False
    Public Property ShowCurrentPosition() As Boolean = False

    ''' <summary>
    ''' Helper functions emitted by Render after the event handlers; the constructor creates this
    ''' list before its AddScript calls, which would otherwise find Nothing.
    ''' </summary>
    Public Property Scripts() As List(Of Script)
    Public Property Print() As Boolean = False

    ''' <summary>
    ''' A JavaScript function held as name, argument list and body text. The body may contain the
    ''' placeholder &lt;map&gt;, which Render replaces with the map variable name, so one definition
    ''' serves any map name.
    ''' </summary>
    Public Class Script
        Public Property FunctionName() As String = ""
        Public Property Arguements() As String = ""
        Public Property Code() As String = ""

        Sub New()
        End Sub

        Sub New(ByVal sFuncName As String)
            FunctionName = sFuncName
        End Sub

        Sub New(ByVal sFuncName As String, ByVal sArguements As String)
            FunctionName = sFuncName
            Arguements = sArguements
        End Sub

        Sub New(ByVal sFuncName As String, ByVal sArguements As String, ByVal sCode As String)
            FunctionName = sFuncName
            Arguements = sArguements
            Code = sCode
        End Sub

        ''' <summary>
        ''' Writes function Name(args) followed by the body in braces; no line break follows the
        ''' closing brace, so the next output starts right after it.
        ''' </summary>
        Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String)
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}({1})", FunctionName, Arguements)
            If UseNewLine Then js.AppendLine()
            js.Append("{") : If UseNewLine Then js.AppendLine()

            ' Me.Code keeps the substituted text, so after the first Render the placeholder is
            ' gone and a later Render with another name writes the first name again.
            Me.Code = Me.Code.Replace("<map>", RenderTo)
            js.Append(Me.Code)
            js.Append("}")
        End Sub

    End Class


    ''' <summary>
    ''' Joins CodePieces in order into one body and adds the Script to Scripts. Pieces are appended
    ''' with nothing between them, so each must end where JavaScript lets the next follow, such as
    ''' after a semicolon or brace. The loop converts each Object piece to String, and a piece that
    ''' cannot convert throws.
    ''' </summary>
    Public Sub AddScript(ByVal sFunctionName As String, ByVal sArguements As String, ByVal ParamArray CodePieces() As Object)
        Dim nScript As New Script(sFunctionName, sArguements)

        Dim CodeText As New StringBuilder

        For Each pCodePiece As String In CodePieces
            CodeText.Append(pCodePiece)
            If UseNewLine Then js.AppendLine()
        Next

        nScript.Code = CodeText.ToString
        Scripts.Add(nScript)
    End Sub

    Public Property DataLatField() As String
    Public Property DataLngField() As String
    Public Property DataPushpinIdField() As String
    Public Property DataIconField() As String

    Private _boundsLatLngField As String
    Private _centerLatLngField As String
    Private _spanLatLngField As String

    Private curLngField As String = "curLngField"
    Private curLatField As String = "curLatField"

    ''' <summary>
    ''' Copy of the generated script, set near the end of Render; it stays empty until Render runs.
    ''' </summary>
    Public Result As String = ""

    ''' <summary>
    ''' Emits a GeoLocationProvider bound to the map variable and named after it,
    ''' map_GeolocationProvider for a map named map, then asks it for the current position.
    ''' </summary>
    Private Sub GetCurrentPosition(ByVal js As StringBuilder, ByVal RenderTo As String)


        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_GeolocationProvider = new Microsoft.Maps.GeoLocationProvider({0});", RenderTo)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_GeolocationProvider.getCurrentPosition();", RenderTo)
        If UseNewLine Then js.AppendLine()

    End Sub

    ''' <summary>
    ''' Builds the argument list for Microsoft.Maps.Color as alpha, red, green, blue in decimal.
    ''' With IsTransparent the colour's own alpha is replaced by 127, about half opacity. For A=255,
    ''' R=10, G=20, B=30 the result is 255,10,20,30, or 127,10,20,30 when transparent.
    ''' </summary>
    Private Shared Function GetARGB(ByVal cc As Drawing.Color, Optional ByVal IsTransparent As Boolean = False) As String

        If IsTransparent Then
            Return "127," & cc.R.ToString & "," & cc.G.ToString & "," & cc.B.ToString
        Else
            Return cc.A.ToString & "," & cc.R.ToString & "," & cc.G.ToString & "," & cc.B.ToString
        End If

    End Function

    ''' <summary>
    ''' CSS hex form from red, green and blue as two upper-case hex digits each, with alpha dropped;
    ''' R=255, G=0, B=16 gives #FF0010.
    ''' </summary>
    Private Shared Function GetHEX(ByVal cc As Drawing.Color) As String

        Return "#" & cc.R.ToString("X2") & cc.G.ToString("X2") & cc.B.ToString("X2")

    End Function


    ''' <summary>
    ''' Adds to this instance's list directly, unlike PushPin.AddInfoBox, which goes through the
    ''' shared thread list. The box ID is sID plus _Infobox and its pushpin is sID. So sID must be
    ''' the ID of a pushpin rendered in one of this map's layers, because Render attaches hover
    ''' handlers to that pin variable.
    ''' </summary>
    Public Function AddInfoBox(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double, ByVal sTitle As String, ByVal sDescription As String, ByVal bVisible As Boolean) As InfoBox
        Dim nInfo As New InfoBox

        nInfo.ID = sID & "_Infobox"
        nInfo.Title = sTitle
        nInfo.Description = sDescription
        nInfo.Visible = bVisible
        nInfo.Lat = Lat
        nInfo.Lng = Lng
        nInfo.Pushpin = sID

        _infoBoxes.Add(nInfo)

        Return nInfo

    End Function
    ''' <summary>
    ''' Creates a layer, sets its type so only matching shapes can be added, appends it to Layers
    ''' and returns it for filling. sID becomes a JavaScript variable name and a prefix of function
    ''' names, so it must be a valid identifier and unique on the page.
    ''' </summary>
    Public Function AddLayer(ByVal sID As String, ByVal OfType As LayerType, ByVal bBubble As Boolean, ByVal zIndex As Integer, Optional ByVal bVisible As Boolean = True) As Layer

        Dim nLayer As New Layer

        nLayer.ID = sID
        nLayer.Bubble = bBubble
        nLayer.zIndex = zIndex
        nLayer.Visible = bVisible
        nLayer.OfType = OfType

        Layers.Add(nLayer)

        Return nLayer

    End Function
    ''' <summary>
    ''' Removes one trailing Delimiter if present; the options builders use it to drop the final
    ''' comma of entries written as key: value,. For a: 1,b: 2, with a comma it returns a: 1,b: 2.
    ''' Text that does not end in the delimiter, including empty text, comes back unchanged.
    ''' </summary>
    Private Shared Function RemDelim(ByVal DataObj As String, ByVal Delimiter As String) As String

        Dim slen As Integer = Len(DataObj)
        Dim tlen As Integer = Len(Delimiter)
        Dim lastchar As String = Right(DataObj, tlen)

        Select Case lastchar
            Case Delimiter
                Return Left(DataObj, slen - tlen)
            Case Else
                Return DataObj

        End Select

    End Function

    ''' <summary>
    ''' Builds the body of the map options object literal. Each entry ends with a comma and RemDelim
    ''' strips the last one. Booleans go through ToString and ToLower to become JavaScript true and
    ''' false.
    ''' </summary>
    Private Function GetOptions() As String

        Dim sb As New StringBuilder

        sb.AppendFormat(CultureInfo.InvariantCulture, "credentials: ""{0}"",", BingMapKey)
        ' Example: MapType Road gives mapTypeId: Microsoft.Maps.MapTypeId.road.
        sb.AppendFormat(CultureInfo.InvariantCulture, "mapTypeId: Microsoft.Maps.MapTypeId.{0},", MapType.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "zoom: {0},", Zoom.ToString)
        ' The invariant culture keeps the decimal separator a point; under a culture such as
        ' de-DE, 47.6 would print as 47,6 and split into two arguments. Lat 47.6 and Lng -122.3
        ' give center: new Microsoft.Maps.Location(47.6, -122.3).
        sb.AppendFormat(CultureInfo.InvariantCulture, "center: new Microsoft.Maps.Location({0}, {1}),", Lat.ToString(CultureInfo.InvariantCulture), Lng.ToString(CultureInfo.InvariantCulture))
        sb.AppendFormat(CultureInfo.InvariantCulture, "showScaleBar: {0},", ShowScaleBar.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "padding: {0},", Padding.ToString)
        sb.AppendFormat(CultureInfo.InvariantCulture, "enableClickableLogo: {0},", EnableClickableLogo.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "enableSearchLogo: {0},", EnableSearchLogo.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "showDashboard: {0},", ShowDashboard.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "showMapTypeSelector: {0},", ShowMapTypeSelector.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disablePanning: {0},", DisablePanning.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disableZooming: {0},", DisableZooming.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "showBreadcrumb: {0},", ShowBreadcrumb.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disableBirdseye: {0},", DisableBirdseye.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "animate: {0},", Animate.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disableKeyboardInput: {0},", DisableKeyboardInput.ToString.ToLower)

        sb.AppendFormat(CultureInfo.InvariantCulture, "disableMouseInput: {0},", DisableMouseInput.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disableTouchInput: {0},", DisableTouchInput.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "disableUserInput: {0},", DisableUserInput.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "fixedMapPosition: {0},", FixedMapPosition.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "showCopyright: {0},", ShowCopyright.ToString.ToLower)
        sb.AppendFormat(CultureInfo.InvariantCulture, "useInertia: {0},", UseInertia.ToString.ToLower)

        If LabelOverlayOff Then sb.Append("labelOverlay: Microsoft.Maps.LabelOverlay.hidden,")

        ' Needs the theme module, which Render loads by wrapping the script in its callback when
        ' this flag is set.
        If UseBingTheme Then sb.AppendFormat(CultureInfo.InvariantCulture, "theme: new Microsoft.Maps.Themes.BingTheme(),")

        Return RemDelim(sb.ToString, ",")

    End Function
    ''' <summary>
    ''' Sets the centre and flags bSetPosition, so Render appends a final setView. That call runs
    ''' after every layer and shape, so it overrides any view change made earlier in the script by a
    ''' pin's MoveTo or a shape's ZoomToPoints.
    ''' </summary>
    Public Sub SetPoint(ByVal Lat As Double, ByVal Lng As Double)
        Me.Lat = Lat
        Me.Lng = Lng
        bSetPosition = True
    End Sub
    Public Sub SetPoint(ByVal pT As Point)
        Lat = pT.Lat
        Lng = pT.Lng
        bSetPosition = True
    End Sub
    ''' <summary>
    ''' Like SetPoint but also stores Zoom, which both the options literal and the final setView
    ''' use.
    ''' </summary>
    Public Sub CenterAndZoom(ByVal Lat As Double, ByVal Lng As Double, ByVal ZoomLevel As Integer)
        Me.Lat = Lat
        Me.Lng = Lng

        Zoom = ZoomLevel
        bSetPosition = True
    End Sub

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks; a missing value reads as an empty string.
    ''' </summary>
    <Category("Appearance"), Bindable(True), Localizable(True), DefaultValue("")> _
    Public Property Text() As String
        Get
            Dim s As String = CType(ViewState("Text"), String)

            Return If(s Is Nothing, String.Empty, s)
        End Get
        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
    End Sub
    ''' <summary>
    ''' Set only by SetPoint and CenterAndZoom; otherwise the map keeps the centre and zoom given in
    ''' its options.
    ''' </summary>
    Dim bSetPosition As Boolean = False
    ''' <summary>
    ''' Runs before Render, so the variable name is settled here, and Render, the div id and every
    ''' generated name rely on it. Registrations go through Page.ClientScript with this type and
    ''' fixed keys, so several maps on one page register each include once.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

        ' An explicit BingMapVariableName is kept as given. With UseClientID and a ClientID of
        ' MainContent_Map1 the name becomes map_MainContent_Map1. Without it every map is named
        ' map, so two such maps on one page would share their names.
        If String.IsNullOrEmpty(BingMapVariableName) Then
            If UseClientID Then
                BingMapVariableName = String.Format(CultureInfo.InvariantCulture, "{0}_{1}", BingMapRootName, ClientID)
            Else
                BingMapVariableName = BingMapRootName
            End If
        End If

        Dim style As New System.Web.UI.HtmlControls.HtmlLink
        style.Attributes.Add("type", "text/css")
        style.Attributes.Add("rel", "stylesheet")
        style.Attributes.Add("media", "all")
        style.Attributes.Add("href", "BingMaps.css")

        Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingMaps.js")
        Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingFromKML.js")
        Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "PrintElement.js")

        ' Page.Header is Nothing unless the page's head element has runat=server, so this line
        ' needs such a head.
        Page.Header.Controls.Add(style)

        ' The key BingMapsApi keeps the control script to one include per page even with several
        ' maps.
        Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "BingMapsApi", String.Format(CultureInfo.InvariantCulture, BingMapControlHref, ApiVersion))
        Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "JQuery", JQuery)

    End Sub
    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)

        writer.Write(Text)

    End Sub
    ''' <summary>
    ''' Creates the builder and lists first, since AddScript writes to Scripts. Assigning InfoBoxes
    ''' makes this map's list the thread's current one. PushPin.AddInfoBox calls made after this
    ''' constructor, and before another BingMap is built on the thread, therefore land in this map.
    ''' </summary>
    Sub New()

        js = New StringBuilder
        Layers = New List(Of Layer)
        _infoBoxes = New List(Of InfoBox)
        InfoBoxes = _infoBoxes
        Scripts = New List(Of Script)

        ' Writes name=value with path=/; with days it sets an expiry that many days ahead, where
        ' 30 days adds 30*24*60*60*1000 = 2,592,000,000 ms to now.
        AddScript("createCookie", "name, value, days",
                  "if (days)",
        "{",
            "var date = new Date();",
            "date.setTime(date.getTime() + (days * 24 * 60 * 60 * 1000));",
            "var expires = ""; expires="" + date.toGMTString();",
        "}",
        "else var expires = """";",
        "document.cookie = name + ""="" + value + expires + ""; path=/""")

        ' Splits document.cookie on semicolons, strips leading spaces and returns the text after
        ' name=, or null when no cookie starts with that name.
        AddScript("readCookie", "name",
                  "var nameEQ = name + ""="";",
                  "var ca = document.cookie.split(';');",
        "for (var i = 0; i < ca.length; i++)",
        "{",
            "var c = ca[i];",
            "while (c.charAt(0) == ' ') c = c.substring(1, c.length);",
            "if (c.indexOf(nameEQ) == 0) return c.substring(nameEQ.length, c.length);",
        "}",
        "return null;")

        ' Render binds this to viewchangeend. It stores centre and zoom as lat:lng:zoom in the
        ' LastLocation cookie for 30 days, for example 47.6:-122.3:5, which getLastPosition
        ' returns as the raw string.
        AddScript("mapViewChanged", "", "var curLocation = <map>.getCenter();", "var curLat = curLocation.latitude;", "var curLon = curLocation.longitude;", "createCookie('LastLocation', curLat + ':' + curLon + ':' + <map>.getZoom(), 30);")
        AddScript("getLastPosition", "", "var lastloc = readCookie('LastLocation');", "return lastloc;")


        ' Copies a node's inner HTML into a small new window that prints when loaded and closes
        ' one second later.
        AddScript("printSelection", "node",
                  "var content = node.innerHTML;",
                  "var pwin = window.open('','print_content','width=100,height=100');",
                  "pwin.document.open();",
                  "pwin.document.write('<html><body onload=""window.print()"">'+content+'</body></html>');",
                  "pwin.document.close();",
                  "setTimeout(function(){pwin.close();},1000);")

        ' Finds the container by the map name plus Div, the same id Render writes.
        AddScript("printMap", "", "printSelection(document.getElementById('<map>Div'));return false;")

        ' Used as an event handler: finds e.target in the map's top-level entity collection and
        ' removes it at that index.
        AddScript("removePin", "e", "var indexOfPinToRemove = <map>.entities.indexOf(e.target);", "<map>.entities.removeAt(indexOfPinToRemove);")
        ' Layers and the info box collection all sit in map.entities, so this toggles everything
        ' drawn on the map at once.
        AddScript("hideAllEntities", "", "<map>.entities.setOptions({visible:false});")
        AddScript("showAllEntities", "", "<map>.entities.setOptions({visible:true});")


        AddScript("SetZoom", "e", "<map>.setView({zoom:e});")
        ' The map name prefixes the local location variable as well, so each map's function uses
        ' its own name.
        AddScript("SetCenter", "lat,lng", "var <map>_Center = new Microsoft.Maps.Location(lat,lng);", "<map>.setView({center: <map>_Center});")
        AddScript("GetCenter", "", "return <map>.getCenter();")
        AddScript("GetMapEntity", "id", "return <map>.entities.get(id);")


        ' The <map> inside the quoted targetType is replaced too, so the test compares against the
        ' map variable name. On a match the clicked pixel is turned into a location and a default
        ' pushpin is pushed onto the map.
        AddScript("addPin", "e",
                  "if (e.targetType == ""<map>"")",
                  "{",
                      "var map_point = new Microsoft.Maps.Point(e.getX(), e.getY());",
                      "var map_loc = e.target.tryPixelToLocation(map_point);",
                      "var map_pin = new Microsoft.Maps.Pushpin(map_loc);",
                      "<map>.entities.push(map_pin);",
                  "}")

        ' Render binds this to click; it computes the clicked location into local variables only.
        AddScript("mapClicked", "e",
                  "if (e.targetType == ""<map>"")",
                  "{",
                      "var map_point = new Microsoft.Maps.Point(e.getX(), e.getY());",
                      "var map_loc = e.target.tryPixelToLocation(map_point);",
                  "}")

        ' Calls printElement on the container picked by the same map name plus Div id.
        AddScript("printMap1", "", "$('#<map>Div').printElement();")

    End Sub
    ''' <summary>
    ''' Emits an offset point, a location and a pushpin whose names share ppParent and ppLocation:
    ''' parent L1 and location 3 give L1_ppOffset3, L1_ppLoc3 and L1_pushpin3. The offset,
    ''' coordinate and option arguments are inserted as raw JavaScript text.
    ''' </summary>
    Private Sub PushpinBuilder(ByVal ppParent As String, ByVal ppLocation As String, ByVal ppOffSet As String, ByVal ppLat As String, ByVal ppLng As String, ByVal ppOptions As String)

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppOffset{1} = new Microsoft.Maps.Point({2});", ppParent, ppLocation, ppOffSet)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc{1} = new Microsoft.Maps.Location({2},{3});", ppParent, ppLocation, ppLat, ppLng)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pushpin{1} = new Microsoft.Maps.Pushpin({0}_ppLoc{1}, {{{2}}});", ppParent, ppLocation, ppOptions)
        If UseNewLine Then js.AppendLine()


    End Sub


    ''' <summary>
    ''' Emits a function named MapID plus displayLatLong that acts only when the event's targetType
    ''' equals MapID.
    ''' </summary>
    Private Sub DisplayLatLongBuilder(ByVal MapID As String)

        js.AppendFormat(CultureInfo.InvariantCulture, "function {0}displayLatLong(e)", MapID)
        If UseNewLine Then js.AppendLine()
        js.Append("{")
        If UseNewLine Then js.AppendLine()


        js.AppendFormat(CultureInfo.InvariantCulture, "if (e.targetType == ""{0}"")", MapID)
        If UseNewLine Then js.AppendLine()
        js.Append("{")
        If UseNewLine Then js.AppendLine()


        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}point = new Microsoft.Maps.Point(e.getX(), e.getY());", MapID)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}loc = e.target.tryPixelToLocation(point);", MapID)
        If UseNewLine Then js.AppendLine()

        js.Append("}")
        If UseNewLine Then js.AppendLine()

        js.Append("}")
        If UseNewLine Then js.AppendLine()


    End Sub
    ''' <summary>
    ''' Writes the container div, then builds the script in a fixed order: theme wrapper, traffic,
    ''' options and map, layers with their shapes, info boxes, colour change, event handlers,
    ''' current position, helper scripts, final view and wrapper close. Each later part names
    ''' variables declared by an earlier one, so reordering these blocks can leave names undefined
    ''' when the script runs.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)

        ' Render the map container
        writer.AddAttribute(HtmlTextWriterAttribute.Id, BingMapVariableName & ContainerIdSuffix)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height)
        ' Absolute positioning places the div against its nearest positioned ancestor, so the
        ' surrounding layout decides where the map appears.
        writer.AddStyleAttribute(HtmlTextWriterStyle.Position, "absolute")
        writer.RenderBeginTag(DefaultContainerTag)
        writer.RenderEndTag()

        ' Opens a loadModule callback that the }}); near the end closes. Everything in between
        ' runs inside that function once the theme module loads, so its var declarations are local
        ' to the callback.
        If UseBingTheme Then
            js.Append("Microsoft.Maps.loadModule('Microsoft.Maps.Themes.BingTheme', { callback: function(){")
            If UseNewLine Then js.AppendLine()
        End If

        If ShowTraffic Then
            ' trafficLayer is assigned without var, so in non-strict script it becomes a global
            ' shared by every map on the page.
            js.AppendFormat(CultureInfo.InvariantCulture, "Microsoft.Maps.loadModule('Microsoft.Maps.Traffic', {{ callback: function() {{ trafficLayer = new Microsoft.Maps.Traffic.TrafficLayer({0});", BingMapVariableName)
            If UseNewLine Then js.AppendLine()
            js.Append(" trafficLayer.show();}});")
            If UseNewLine Then js.AppendLine()
        End If

        ' With defaults and name map this declares map_mapOptions = {credentials: ..., mapTypeId:
        ' Microsoft.Maps.MapTypeId.aerial, zoom: 5, ...}.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_mapOptions = {{{1}}};", BingMapVariableName, GetOptions)
        If UseNewLine Then js.AppendLine()

        ' The map is attached to its own div, the same id that printMap looks up.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Map(document.getElementById(""{0}{1}""), {0}_mapOptions);", BingMapVariableName, ContainerIdSuffix)
        If UseNewLine Then js.AppendLine()

        ' Each layer becomes an EntityCollection variable named by its ID. Its shapes render with
        ' that ID as RenderTo, so they push into the collection, and the collection is pushed onto
        ' the map only after it is filled.
        For Each cLayer As Layer In Layers

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.EntityCollection();", cLayer.ID)
            If UseNewLine Then js.AppendLine()

            For Each cPushpin As PushPin In cLayer.Pushpins
                cPushpin.Render(js, cLayer.ID, BingMapVariableName)
            Next
            For Each cPolygon As Polygon In cLayer.Polygons
                cPolygon.Render(js, cLayer.ID, BingMapVariableName)
            Next
            For Each cPolyline As Polyline In cLayer.Polylines
                cPolyline.Render(js, cLayer.ID, BingMapVariableName)
            Next

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1});", BingMapVariableName, cLayer.ID)
            If UseNewLine Then js.AppendLine()

            ' A layer with ID roads gets roadsshowLayer() and roadshideLayer(), which toggle the
            ' whole collection.
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showLayer()", cLayer.ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", cLayer.ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()


            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hideLayer()", cLayer.ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", cLayer.ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()


        Next

        ' One collection holds every info box of this map, map_InforBoxes for a map named map;
        ' InfoBox.Render pushes into it by this same name, so both spellings must stay in step.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_InforBoxes = new Microsoft.Maps.EntityCollection();", BingMapVariableName)
        If UseNewLine Then js.AppendLine()

        ' Info boxes come after the layers because each one names its pushpin variable in its
        ' options and handlers, and those pins are declared in the layer loop above.
        For Each cInfoBox As InfoBox In _infoBoxes
            cInfoBox.Render(js, BingMapVariableName)
        Next
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({0}_InforBoxes);", BingMapVariableName)
        If UseNewLine Then js.AppendLine()

        ' Only present after PolygonChangeColor has been called.
        If Len(ChangeColor) > 0 Then
            js.Append(ChangeColor)
            If UseNewLine Then js.AppendLine()
        End If

        ' mapClicked and mapViewChanged are declared further down by the Scripts loop. JavaScript
        ' hoists function declarations within their scope, so naming them here, before their text
        ' appears, still finds them.
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_Click = Microsoft.Maps.Events.addHandler({0}, 'click', mapClicked);", BingMapVariableName)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_ViewChanged = Microsoft.Maps.Events.addHandler({0}, 'viewchangeend', mapViewChanged);", BingMapVariableName)
        If UseNewLine Then js.AppendLine()


        If ShowCurrentPosition Then
            GetCurrentPosition(js, BingMapVariableName)
        End If

        ' Each Script swaps <map> for this map's name as it is written.
        For Each cScript As Script In Scripts
            cScript.Render(js, BingMapVariableName)
        Next

        ' AppendFormat with the invariant culture prints Lat and Lng with a decimal point,
        ' matching the options.
        If bSetPosition Then
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_setPosition = new Microsoft.Maps.Location({1},{2});", BingMapVariableName, Lat, Lng)
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{center: {0}_setPosition, zoom: {1}}});", BingMapVariableName, Zoom)
            If UseNewLine Then js.AppendLine()
        End If

        ' Closes the theme callback opened at the start of the script.
        If UseBingTheme Then js.Append("}});")

        Result = js.ToString

        ' RegisterStartupScript places this script near the end of the form, after the container
        ' div written above, so getElementById can find the div. The key is the div's id, so a
        ' second registration for the same map is ignored.
        Page.ClientScript.RegisterStartupScript(Me.GetType, BingMapVariableName & ContainerIdSuffix, js.ToString, True)

    End Sub
    ''' <summary>
    ''' Collects points and emits a LocationRect spanning them plus a setView that fits it; Polygon
    ''' and Polyline use it when ZoomToPoints is set.
    ''' </summary>
    Public Class Bounds

        Public Property Points() As List(Of Point) = New List(Of Point)

        Public Sub AddPoint(ByVal Lat As Double, ByVal Lng As Double)
            Dim cPoint As New Point
            cPoint.Lat = Lat
            cPoint.Lng = Lng
            Points.Add(cPoint)
        End Sub
        Public Sub AddPoint(ByVal pT As Point)

            Points.Add(pT)
        End Sub


        ''' <summary>
        ''' RenderTo names the bounds variable, the layer ID plus _bounds, and MapName the map to
        ''' move. With no points nothing is written. Two shapes zooming in one layer declare the
        ''' same variable twice, which var permits, and the later setView wins.
        ''' </summary>
        Public Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            Dim Vertices As New StringBuilder

            For Each cPoint As Point In Points
                ' A comma precedes every point but the first, so two points give new
                ' Microsoft.Maps.Location(1, 2),new Microsoft.Maps.Location(3, 4).
                If Vertices.Length > 0 Then Vertices.Append(",")
                Vertices.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", cPoint.Lat.ToString(CultureInfo.InvariantCulture), cPoint.Lng.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then js.AppendLine()
            Next

            If Points.Count > 0 Then
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_bounds = Microsoft.Maps.LocationRect.fromLocations({1});", RenderTo, Vertices.ToString)
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{bounds: {1}_bounds}});", MapName, RenderTo)
                If UseNewLine Then js.AppendLine()
            End If


        End Sub

    End Class

    ''' <summary>
    ''' Builds a script that takes the polygon variable named PolygonID and sets new fill and stroke
    ''' colours, both keeping their own alpha, unlike the half-transparent fill Polygon writes. Only
    ''' the last call's text is kept, and Render emits it after all layers.
    ''' </summary>
    Public Sub PolygonChangeColor(ByVal PolygonID As String, ByVal FillColor As Drawing.Color, ByVal StrokeColor As Drawing.Color)

        Dim js As New StringBuilder

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_polygonToChange = {0};", PolygonID)
        If UseNewLine Then js.AppendLine()

        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonToChange.setOptions({{fillColor: new Microsoft.Maps.Color({1}), strokeColor: new Microsoft.Maps.Color({2})}});", PolygonID, GetARGB(FillColor), GetARGB(StrokeColor))
        If UseNewLine Then js.AppendLine()

        ChangeColor = js.ToString

    End Sub
    ''' <summary>
    ''' A named group of shapes of one LayerType, rendered as one EntityCollection with show and
    ''' hide functions. The Add methods fill only the list matching OfType; the lists themselves are
    ''' public properties with no such check.
    ''' </summary>
    Public Class Layer

        Public Property ID() As String
        Public Property OfType() As LayerType
        Public Property Visible() As Boolean = True
        Public Property Bubble() As Boolean = True
        Public Property zIndex() As Boolean = False ' set to false if z-index is not used for labels and icons

        ''' <summary>
        ''' Set together by AddKML, AddAsriShape and AddDbf, with the path stored as given.
        ''' </summary>
        Public Property SourceFile() As String = ""
        Public Property SourceFileType() As FileType = FileType.IsNone

        Private _fromFile As Boolean = False

        Public Property Polylines() As List(Of Polyline)
        Public Property Polygons() As List(Of Polygon)
        Public Property Pushpins() As List(Of PushPin)
        Public Property Description() As String = ""

        Public Sub AddKML(ByVal sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsKML
            _fromFile = True
        End Sub
        Public Sub AddAsriShape(ByVal sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsAsriShape
            _fromFile = True
        End Sub
        Public Sub AddDbf(ByVal sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsDbf
            _fromFile = True
        End Sub

        ''' <summary>
        ''' Both constructors create all three lists so Render can loop over each even when empty.
        ''' </summary>
        Sub New()
            Pushpins = New List(Of PushPin)
            Polylines = New List(Of Polyline)
            Polygons = New List(Of Polygon)
        End Sub
        Sub New(ByVal sDescription As String)
            Pushpins = New List(Of PushPin)
            Polylines = New List(Of Polyline)
            Polygons = New List(Of Polygon)
            Description = sDescription
        End Sub
        ''' <summary>
        ''' Throws when the layer is not a pushpin layer; AddPolygon and AddPolyline apply the same
        ''' check for their own type.
        ''' </summary>
        Public Sub AddPushpin(ByVal nPushPin As PushPin)
            If OfType = LayerType.Pushpin Then
                Pushpins.Add(nPushPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Sub
        Public Sub AddPolygon(ByVal nPolygon As Polygon)
            If OfType = LayerType.Polygon Then
                Polygons.Add(nPolygon)
            Else
                Throw New Exception("The layer type is not of type polygon.")
            End If

        End Sub
        Public Sub AddPolyline(ByVal nPolyline As Polyline)
            If OfType = LayerType.Polyline Then
                Polylines.Add(nPolyline)
            Else
                Throw New Exception("The layer type is not of type polyline.")
            End If
        End Sub

        ''' <summary>
        ''' The pin constructor sets ShowText, so Text appears as the pin's label.
        ''' </summary>
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double, ByVal Text As String) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPushPin As New PushPin(sID, Lat, Lng, Text)
                AddPushpin(nPushPin)
                Return nPushPin
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If
        End Function
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPushPin As New PushPin(sID, Lat, Lng, "")
                AddPushpin(nPushPin)
                Return nPushPin
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double, ByVal Text As String, ByVal IconURL As String) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPushPin As New PushPin(sID, Lat, Lng, Text, IconURL)
                AddPushpin(nPushPin)
                Return nPushPin
            Else
                Throw New Exception("The layer type is not of type polyline.")
            End If
        End Function


        ''' <summary>
        ''' Creates a pin with an empty label and attaches an info box carrying Description. The box
        ''' goes through PushPin.AddInfoBox into BingMap.InfoBoxes, the list of the map most
        ''' recently constructed on this thread, so this layer has to belong to that map for the box
        ''' to render.
        ''' </summary>
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double, ByVal Description As String, ByVal IconURL As String, Optional ByVal InfoBoxVisible As Boolean = False, Optional ByVal ShowOnClickOnly As Boolean = False) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPushPin As New PushPin(sID, Lat, Lng, "", IconURL)
                AddPushpin(nPushPin)
                nPushPin.AddInfoBox("", Description, InfoBoxVisible, ShowOnClickOnly)
                Return nPushPin
            Else
                Throw New Exception("The layer type is not of type polyline.")
            End If

        End Function


    End Class
    ''' <summary>
    ''' Closed shape drawn through Points in order; ID becomes its JavaScript variable name and the
    ''' stem of its vertices variable and show/hide functions.
    ''' </summary>
    Public Class Polygon

        Public Property Points() As List(Of Point)
        Public Property FillColor() As Drawing.Color
        Public Property StrokeColor() As Drawing.Color
        Public Property ID() As String
        Public Property StrokeDashArray() As String = "2 2 2 2"
        Public Property StrokeThickness() As Integer = 0

        Public Property Visible() As Boolean = True
        Public Property InfoBox() As InfoBox
        Public Property ZoomToPoints() As Boolean = False
        Public Property Description() As String = ""

        ''' <summary>
        ''' Copies the polygon's points into a Bounds and lets it emit the fitting view.
        ''' </summary>
        Private Sub SetBounds(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)
            Dim cBounds As New Bounds
            For Each cPoint As Point In Points
                cBounds.AddPoint(cPoint)
            Next
            cBounds.Render(js, RenderTo, MapName)
        End Sub
        Sub New()
            Points = New List(Of Point)
        End Sub
        Sub New(ByVal sDescription As String)
            Points = New List(Of Point)
            Description = sDescription
        End Sub
        ''' <summary>
        ''' Emits ID_vertices as an array of locations, the Polygon with its options, a push into
        ''' RenderTo (the layer collection), and show and hide functions. For ID p1 that is
        ''' p1_vertices, p1, p1showPolygon() and p1hidePolygon().
        ''' </summary>
        Public Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            Dim Vertices As New StringBuilder

            For Each cPoint As Point In Points
                If Vertices.Length > 0 Then Vertices.Append(",")
                Vertices.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", cPoint.Lat.ToString(CultureInfo.InvariantCulture), cPoint.Lng.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then js.AppendLine()
            Next
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_vertices = new Array({1});", ID, Vertices.ToString)

            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Polygon({0}_vertices, {{{1}}});", ID, GetOptions)

            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPolygon()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePolygon()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            ' Zooming is written last, after the shape exists in the script.
            If ZoomToPoints Then SetBounds(js, RenderTo, MapName)

        End Sub

        ''' <summary>
        ''' Fill is half transparent through GetARGB's 127 alpha whatever FillColor's own alpha is,
        ''' while the stroke keeps its alpha. An empty StrokeDashArray leaves the dash entry out.
        ''' </summary>
        Private Function GetOptions() As String

            Dim sb As New StringBuilder

            sb.AppendFormat(CultureInfo.InvariantCulture, "fillColor: new Microsoft.Maps.Color({0}),", GetARGB(FillColor, True))
            sb.AppendFormat(CultureInfo.InvariantCulture, "strokeColor: new Microsoft.Maps.Color({0}),", GetARGB(StrokeColor))

            If Len(StrokeDashArray) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "strokeDashArray: '{0}',", StrokeDashArray)
            sb.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)

            If Len(StrokeThickness) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "strokeThickness: {0},", StrokeThickness)

            Return RemDelim(sb.ToString, ",")

        End Function

        Public Sub AddPoint(ByVal Lat As Double, ByVal Lng As Double)
            Dim cPoint As New Point
            cPoint.Lat = Lat
            cPoint.Lng = Lng
            Points.Add(cPoint)
        End Sub

    End Class
    ''' <summary>
    ''' Open line through Points in order; rendering follows Polygon except there is no fill and the
    ''' functions are IDshowPolyline and IDhidePolyline.
    ''' </summary>
    Public Class Polyline

        Public Property Points() As List(Of Point)
        Public Property StrokeColor() As Drawing.Color
        Public Property ID() As String
        Public Property StrokeDashArray() As String = "2 2 2 2"
        Public Property StrokeThickness() As Integer = 5

        Public Property Visible() As Boolean = True
        Public Property InfoBox() As InfoBox
        Public Property ZoomToPoints() As Boolean = False
        Public Property Description() As String = ""

        Sub New(ByVal sDescription As String)
            Points = New List(Of Point)
            Description = sDescription
        End Sub

        Public Sub SetBounds(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)
            Dim cBounds As New Bounds
            For Each cPoint As Point In Points
                cBounds.AddPoint(cPoint)
            Next
            cBounds.Render(js, RenderTo, MapName)
        End Sub
        ''' <summary>
        ''' Vertices are joined the same way as in Bounds, then the line is declared, pushed into
        ''' the layer collection and given show and hide functions.
        ''' </summary>
        Public Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            Dim vertices As New StringBuilder

            For Each cPoint As Point In Points
                If vertices.Length > 0 Then vertices.Append(",")
                vertices.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", cPoint.Lat.ToString(CultureInfo.InvariantCulture), cPoint.Lng.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then js.AppendLine()
            Next
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_vertices = new Array({1});", ID, vertices.ToString)

            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Polyline({0}_vertices, {{{1}}});", ID, GetOptions)

            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPolyline()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePolyline()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            If ZoomToPoints Then SetBounds(js, RenderTo, MapName)

        End Sub

        ''' <summary>
        ''' Stroke colour keeps its own alpha; an empty StrokeDashArray drops the dash entry.
        ''' </summary>
        Private Function GetOptions() As String

            Dim sb As New StringBuilder

            sb.AppendFormat(CultureInfo.InvariantCulture, "strokeColor: new Microsoft.Maps.Color({0}),", GetARGB(StrokeColor))

            If Len(StrokeDashArray) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "strokeDashArray: '{0}',", StrokeDashArray)
            sb.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)

            If Len(StrokeThickness) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "strokeThickness: {0},", StrokeThickness)

            Return RemDelim(sb.ToString, ",")

        End Function
        Sub New()
            Points = New List(Of Point)
        End Sub


        Public Sub AddPoint(ByVal Lat As Double, ByVal Lng As Double)
            Dim cPoint As New Point
            cPoint.Lat = Lat
            cPoint.Lng = Lng
            Points.Add(cPoint)
        End Sub
    End Class
    ''' <summary>
    ''' Popup tied to a pushpin. Pushpin holds the pin's JavaScript variable name, not an object,
    ''' and rendering uses that name both in the options and as the target of show/hide handlers.
    ''' </summary>
    Public Class InfoBox
        Public Property ID() As String
        Public Property Lat() As Double
        Public Property Lng() As Double
        Public Property Title() As String = ""
        Public Property Description() As String = ""
        Public Property Visible() As Boolean = False
        ''' <summary>
        ''' Inserted raw as the arguments of a Point, so it must be two numbers separated by a
        ''' comma.
        ''' </summary>
        Public Property Offset() As String = "0, 10"
        Public Property Height() As String = "70"
        Public Property Width() As String = "250"
        Public Property ShowPointer() As Boolean = True
        Public Property ShowCloseButton() As Boolean = True
        Public Property zIndex() As Integer = 0
        Public Property Pushpin() As String = ""
        Public Property HTMLContent() As String = ""
        Public Property ShowTitle() As Boolean = False
        ''' <summary>
        ''' Picks between a click handler that only shows the box and a mouseover/mouseout pair that
        ''' shows and hides it.
        ''' </summary>
        Public Property ShowOnClickOnly() As Boolean = False

        Sub New()
        End Sub
        ''' <summary>
        ''' For pin p1, whose box ID is p1_Infobox, on map map: declares p1_Infobox_pnIboxLoc and
        ''' p1_Infobox, binds p1_MouseOver and p1_MouseOut (or p1_MouseClick) to
        ''' p1_InfoboxshowInfobox and p1_InfoboxhideInfobox, and pushes p1_Infobox into
        ''' map_InforBoxes.
        ''' </summary>
        Public Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String)

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pnIboxLoc = new Microsoft.Maps.Location({1},{2});", ID, Lat.ToString(CultureInfo.InvariantCulture), Lng.ToString(CultureInfo.InvariantCulture))
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Infobox({0}_pnIboxLoc, {{{1}}});", ID, GetOptions)
            If UseNewLine Then js.AppendLine()

            ' In click mode no handler here hides the box; the close button or a call to the hide
            ' function does.
            If ShowOnClickOnly Then
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseClick = Microsoft.Maps.Events.addHandler({0}, 'click', {1}showInfobox);", Pushpin, ID)
                If UseNewLine Then js.AppendLine()
            Else
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOver = Microsoft.Maps.Events.addHandler({0}, 'mouseover', {1}showInfobox);", Pushpin, ID)
                If UseNewLine Then js.AppendLine()
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOut = Microsoft.Maps.Events.addHandler({0}, 'mouseout', {1}hideInfobox);", Pushpin, ID)
                If UseNewLine Then js.AppendLine()
            End If


            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_InforBoxes.push({1});", RenderTo, ID)
            If UseNewLine Then js.AppendLine()


            ' The handlers above name these functions before their declarations, which hoisting
            ' resolves.
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showInfobox()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hideInfobox()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

        End Sub
        Sub New(ByVal sTitle As String, ByVal sDescription As String, ByVal sPushpin As String, Optional ByVal zIndex As Integer = 0)
            Title = sTitle
            Description = sDescription
            Pushpin = sPushpin
            Me.zIndex = zIndex
        End Sub
        Sub New(ByVal sDescription As String, ByVal sPushpin As String, Optional ByVal zIndex As Integer = 0)
            Description = sDescription
            Pushpin = sPushpin
            Me.zIndex = zIndex
        End Sub
        ''' <summary>
        ''' Text values go through JavaScriptStringEncode because they sit inside quotes. Offset,
        ''' Height and Width are inserted as written, so they must already be JavaScript.
        ''' showPointer and showCloseButton appear only when false, leaving the control's defaults
        ''' otherwise, and zIndex is always written.
        ''' </summary>
        Private Function GetOptions() As String

            Dim sb As New StringBuilder

            If ShowTitle AndAlso Len(Title) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "title: '{0}',", HttpUtility.JavaScriptStringEncode(Title))
            If Len(Description) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "description: '{0}',", HttpUtility.JavaScriptStringEncode(Description))
            sb.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)

            If Len(Offset) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "offset: new Microsoft.Maps.Point({0}),", Offset)
            If Len(Height) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)
            If Len(Width) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)

            If ShowPointer = False Then sb.AppendFormat(CultureInfo.InvariantCulture, "showPointer: {0},", ShowPointer.ToString.ToLower)
            If ShowCloseButton = False Then sb.AppendFormat(CultureInfo.InvariantCulture, "showCloseButton: {0},", ShowCloseButton.ToString.ToLower)

            sb.AppendFormat(CultureInfo.InvariantCulture, "zIndex: {0},", zIndex.ToString)

            ' Unquoted, because the value names the pin variable declared by PushPin.Render.
            If Len(Pushpin) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "pushpin: {0},", Pushpin)
            If Len(HTMLContent) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "htmlContent: ""{0}"",", HttpUtility.JavaScriptStringEncode(HTMLContent))

            Return RemDelim(sb.ToString, ",")

        End Function
    End Class
    ''' <summary>
    ''' A single marker; ID becomes its JavaScript variable and the prefix of its location variable
    ''' and show/hide functions.
    ''' </summary>
    Public Class PushPin

        Public Property ID() As String
        Public Property Lat() As Double
        Public Property Lng() As Double
        Public Property Text() As String = ""
        Public Property Width() As Integer = 25
        Public Property Height() As Integer = 39
        Public Property IconURL() As String = ""
        Public Property Draggable() As Boolean = False
        Public Property Visible() As Boolean = True

        Public Property TextOffset() As String = "0,10"
        Public Property ShowToolTip() As Boolean = False
        Public Property ShowText() As Boolean = False

        Public Property ToolTip() As String = ""
        ''' <summary>
        ''' When set, Render centres the map on this pin at ZoomLevel.
        ''' </summary>
        Public Property MoveTo() As Boolean = False
        Public Property ZoomLevel() As Integer = 11
        Public Property Anchor() As String = "10,10"

        Public Property TypeName() As String = ""

        Public Property HoverIconURL() As String = ""

        Sub New()
        End Sub
        ''' <summary>
        ''' Text and textOffset appear only when ShowText is set. String values are encoded for
        ''' single quotes, while Anchor and TextOffset go in raw as Point arguments. A pin from
        ''' New() with no icon gives visible: true,draggable: false,anchor: new
        ''' Microsoft.Maps.Point(10,10),width: 25,height: 39.
        ''' </summary>
        Private Function GetOptions() As String

            Dim sb As New StringBuilder

            If ShowText Then
                If Len(Text) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "text: '{0}',", HttpUtility.JavaScriptStringEncode(Text))
                If Len(TextOffset) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "textOffset: new Microsoft.Maps.Point({0}),", TextOffset)
            End If
            sb.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)
            If Len(TypeName) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "typeName: '{0}',", HttpUtility.JavaScriptStringEncode(TypeName))

            sb.AppendFormat(CultureInfo.InvariantCulture, "draggable: {0},", Draggable.ToString.ToLower)
            If Len(Anchor) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "anchor: new Microsoft.Maps.Point({0}),", Anchor)

            If Len(IconURL) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "icon: '{0}',", HttpUtility.JavaScriptStringEncode(IconURL))
            If Len(HoverIconURL) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "hoverIcon: '{0}',", HttpUtility.JavaScriptStringEncode(HoverIconURL))

            If Len(Width) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)
            If Len(Height) > 0 Then sb.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)

            Return RemDelim(sb.ToString, ",")

        End Function
        ''' <summary>
        ''' Declares ID_ppLoc and the pushpin variable ID, then pushes it into RenderTo, the layer
        ''' collection. It then optionally sets the tooltip and moves the map, and emits
        ''' IDshowPushpin and IDhidePushpin.
        ''' </summary>
        Public Sub Render(ByVal js As StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc = new Microsoft.Maps.Location({1},{2});", ID, Lat, Lng)
            If UseNewLine Then js.AppendLine()


            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Pushpin({0}_ppLoc, {{{1}}});", ID, GetOptions)
            If UseNewLine Then js.AppendLine()

            ' put pushpin onto map
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
            If UseNewLine Then js.AppendLine()

            ' Selects elements with the class named ID and sets the title of their img children,
            ' with a period appended to the text; it changes nothing if no such element exists
            ' when the script runs.
            If ShowToolTip Then js.AppendFormat(CultureInfo.InvariantCulture, "$('.{0}').children('img').attr('title','{1}.');", ID, HttpUtility.JavaScriptStringEncode(ToolTip))
            If UseNewLine Then js.AppendLine()

            ' A later pin with MoveTo, a shape's zoom or the map's final setView overrides this
            ' view.
            If MoveTo Then
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{center: {1}_ppLoc, zoom: {2}}});", MapName, ID, ZoomLevel)
                If UseNewLine Then js.AppendLine()
            End If

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPushpin()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePushpin()", ID)
            If UseNewLine Then js.AppendLine()
            js.Append("{")
            If UseNewLine Then js.AppendLine()

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then js.AppendLine()

            js.Append("}")
            If UseNewLine Then js.AppendLine()

        End Sub
        ''' <summary>
        ''' Turns the tooltip on as well as storing it, since Render checks ShowToolTip.
        ''' </summary>
        Public Sub SetToolTip(ByVal nTooltip As String)
            Me.ShowToolTip = True
            Me.ToolTip = nTooltip
        End Sub
        ''' <summary>
        ''' Turns the label on as well as storing it, since GetOptions writes text only when
        ''' ShowText is set.
        ''' </summary>
        Public Sub SetText(ByVal nText As String)
            Me.ShowText = True
            Me.Text = nText
        End Sub

        ''' <summary>
        ''' Leaves ShowText false, so the pin has no label; the other constructors turn it on.
        ''' </summary>
        Sub New(ByVal sID As String, ByVal dLat As Double, ByVal dLng As Double)
            ID = sID
            Lat = dLat
            Lng = dLng
        End Sub
        Sub New(ByVal sID As String, ByVal dLat As Double, ByVal dLng As Double, ByVal sText As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            ShowText = True
        End Sub
        Sub New(ByVal sID As String, ByVal dLat As Double, ByVal dLng As Double, ByVal sText As String, ByVal sIconURL As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            ShowText = True
        End Sub
        ''' <summary>
        ''' CInt throws on non-numeric text and rounds halves to even, so 24.5 becomes 24 and 25.5
        ''' becomes 26.
        ''' </summary>
        Sub New(ByVal sID As String, ByVal dLat As Double, ByVal dLng As Double, ByVal sText As String, ByVal sIconURL As String, ByVal sWidth As String, ByVal sHeight As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            Width = CInt(sWidth)
            Height = CInt(sHeight)
            ShowText = True
        End Sub
        Sub New(ByVal sID As String, ByVal dLat As Double, ByVal dLng As Double, ByVal sText As String, ByVal sIconURL As String, ByVal sWidth As String, ByVal sHeight As String, ByVal bDraggable As Boolean)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            Width = CInt(sWidth)
            Height = CInt(sHeight)
            Draggable = bDraggable
            ShowText = True
        End Sub
        ''' <summary>
        ''' Adds to BingMap.InfoBoxes, the list of the map last constructed on this thread, rather
        ''' than to a chosen map. The box copies this pin's current ID, Lat and Lng, so moving the
        ''' pin afterwards does not move the box.
        ''' </summary>
        Public Function AddInfoBox(ByVal sTitle As String, ByVal sDescription As String, ByVal bVisible As Boolean, ByVal ShowOnClickOnly As Boolean) As InfoBox

            Dim nInfo As New InfoBox

            nInfo.ID = ID & "_Infobox"

            nInfo.Title = sTitle
            nInfo.Description = sDescription
            nInfo.Visible = bVisible

            nInfo.Lat = Lat
            nInfo.Lng = Lng
            nInfo.Pushpin = ID
            nInfo.ShowOnClickOnly = ShowOnClickOnly

            BingMap.InfoBoxes.Add(nInfo)

            Return nInfo

        End Function

        ''' <summary>
        ''' Hover mode with the title shown, no close button and a width of 300.
        ''' </summary>
        Public Function AddOnHoverInforBox(ByVal sTitle As String, ByVal sDescription As String) As InfoBox

            Dim nInfo As InfoBox = AddInfoBox(sTitle, sDescription, False, False)
            nInfo.ShowTitle = True
            nInfo.ShowCloseButton = False
            nInfo.Width = "300"

            Return nInfo

        End Function

        ''' <summary>
        ''' Click mode; the box starts hidden and opens when the pin is clicked.
        ''' </summary>
        Public Function AddOnClickInforBox(ByVal sTitle As String, ByVal sDescription As String) As InfoBox
            Return AddInfoBox(sTitle, sDescription, False, True)
        End Function
    End Class
    ''' <summary>
    ''' Latitude and longitude pair used by shapes, Bounds and SetPoint.
    ''' </summary>
    Public Class Point
        Public Property Lat() As Double
        Public Property Lng() As Double

        Sub New()
        End Sub
        Sub New(ByVal Lat As Double, ByVal Lng As Double)
            Me.Lat = Lat
            Me.Lng = Lng
        End Sub

    End Class
End Class
