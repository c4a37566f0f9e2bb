' Collects map settings, bounds, pins, polygons, infoboxes and raw event statements on the server,
' then emits one client startup script that builds a Bing Maps map in the page. OnPreRender picks
' the JavaScript variable name for the map and registers the embedded scripts and the external
' includes. Render then writes an optional default div and appends statements to the shared js
' builder in a fixed order: options and map, bounds view, standalone pins, polygons with their
' optional pin collections, the queued color change, infoboxes and their handlers, the
' click-to-add handler, and finally the custom events. The Add and PushPinShowOnClick methods only
' queue data, so they must run before Render, and every ID they take becomes a JavaScript variable
' name as written. Each GetOptions builds a comma-joined object literal body, and RemDelim drops
' its trailing comma.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Text
Imports System.Globalization
Imports System.Web

''' <summary>
''' BingMaps Class. Sets up maps per Bing Maps API at http://www.microsoft.com/maps/isdk/ajax/v7/#rev-3
''' <example>
''' ' Resources are found in http://www.microsoft.com/maps/isdk/ajax/#Setting_Up_Pushpin
''' Dim BMap As BingMaps.BingMap = New BingMaps.BingMap
''' BMap.HasContainer = False
''' BMap.ShowScaleBar = True
''' BMap.BingMapKey = "Your Bing Map Key from Microsoft.com is Placed Here"
''' BMap.ApiVersion = "7.0"
''' BMap.UseClientID = True
''' BMap.Latitude = 45.5
''' BMap.Longitude = -122.3
''' ' 1 = road, 2 = Aerial, 3 =BirdsEye, 0 = Auto
''' BMap.MapType = BingMap.MapTypeIDEnum.Road
''' BMap.Zoom = 7
''' BMap.Height = "500px"
''' BMap.Width = "500px"
''' BMap.Padding = 50
''' BMap.DisablePanning = True
''' BMap.DisableZooming = True
''' BMap.DefaultPushPinOffset = "-6, 28"
''' BMap.AddPushPin("Pin1", 45.5, -122.3, "Sample Location", "https://images.example/my_pin_graphic.png", "200", "200")
''' BMap.AddBounds(45.5, -122.3)
''' BMap.AddInforBox("Pin1", 45.5, -122.3, BMap.ClientID() & ":Title for Sample Location", "This body copy is shown in the Infobox Text Window", False, BMap.DefaultPushPinOffset())
''' BMap.PushPinShowOnClick("Pin1", "Pin1_Infobox")
'''
''' BMap.AddBounds(45.7, -122.7)
''' BMap.AddPushPin("Pin2", 45.7, -122.7, "Sample Location 2", "https://images.example/my_pin_graphic.png", "200", "200")
''' BMap.AddInforBox("Pin2", 45.7, -122.7, BMap.ClientID() & ":Title for Sample Location 2", "This body copy is shown in the Infobox Text Window 2", False, BMap.DefaultPushPinOffset())
''' BMap.PushPinShowOnClick("Pin2", "Pin2_Infobox")
''' </example>
''' </summary>
''' <remarks></remarks>
<ToolboxData("<{0}:BingMap runat=server></{0}:BingMap>"), DefaultProperty("Text")> _
Public Class BingMap
    Inherits System.Web.UI.WebControls.WebControl

    ''' <summary>
    ''' Id of the div Render writes when HasContainer is false. GetContainerId also returns it as
    ''' the startup script key, so two controls without containers on one page would register under
    ''' the same key.
    ''' </summary>
    Private Const DefaultContainerId As String = "mapDiv"
    Const DefaultContainerTag As String = "div"
    ''' <summary>
    ''' Base of the map's JavaScript variable name. With UseClientID set, OnPreRender appends the
    ''' control's ClientID, for example map_ctl00_Map1.
    ''' </summary>
    Const BingMapRootName As String = "map"

    ''' <summary>
    ''' Set together with _HasContainer by the ContainerID setter; GetContainerId reads this only
    ''' when _HasContainer is true.
    ''' </summary>
    Dim _ContainerId As String = ""
    Dim _HasContainer As Boolean = False
    ''' <summary>
    ''' Left empty until OnPreRender fills it; every statement Render writes uses it as the map
    ''' variable, so Render depends on PreRender having run first.
    ''' </summary>
    Dim _BingMapVariableName As String = ""

    Dim _BingMapKey As String = "YOUR_BING_MAPS_KEY"

    Dim _ApiVersion As String = "7.0"

    Dim _width As String = "500px"
    Dim _height As String = "500px"

    ''' <summary>
    ''' Format string whose {0} OnPreRender fills with ApiVersion before registering the include.
    ''' </summary>
    Private Const BingMapControlHref = "https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v={0}"
    Private Const JQuery As String = "https://ajax.aspnetcdn.com/ajax/jQuery/jquery-1.6.2.min.js"

    Dim _mapType As MapTypeIDEnum = MapTypeIDEnum.Road
    Dim _zoom As Integer = 7

    Dim _ShowScaleBar As Boolean = True

    Dim _Latitude As Double = 45.5
    Dim _Longitude As Double = -122.5

    Dim _UseClientID As Boolean = False

    ''' <summary>
    ''' Queued by AddBounds and turned by Render into one LocationRect that replaces the map's
    ''' initial center and zoom.
    ''' </summary>
    Dim _Boundaries As List(Of Point)
    Dim _PushPins As List(Of PushPin)
    Dim _Polygons As List(Of Polygon)
    Dim _Polylines As List(Of Polyline)

    ''' <summary>
    ''' When true, a line break follows each generated statement; when false, the statements run
    ''' together on one line.
    ''' </summary>
    Dim _UseNewLine As Boolean = True

    ''' <summary>
    ''' Startup script shared by Render and both PushpinBuilder overloads. It is never cleared, and
    ''' Render hands its whole text to RegisterStartupScript at the end.
    ''' </summary>
    Dim js As StringBuilder

    ''' <summary>
    ''' Text placed inside new Microsoft.Maps.Point(...), so it must read as an argument list such
    ''' as "-6, 28". Render uses it for pins generated on polygon vertices when UseSamePoints is
    ''' set.
    ''' </summary>
    Dim _DefaultPushPinOffset As String = "0, 5"

    ''' <summary>
    ''' Rendered after all pins and polygons, so each box's ParentPP variable is already declared
    ''' when its handlers are attached.
    ''' </summary>
    Dim _InforBoxes As List(Of InforBox)
    ''' <summary>
    ''' Complete statements queued by AddEvent and PushPinShowOnClick, written last by Render.
    ''' </summary>
    Dim _Events As List(Of MapEvent)

    'Added 1/7/2015
    Dim _AddPinAtClickPosition As Boolean = False

    ''' <summary>
    ''' Written unchanged as the map's padding option.
    ''' </summary>
    Dim _Padding As Integer = 1
    Dim _enableClickableLogo As Boolean = False
    Dim _enableSearchLogo As Boolean = False
    Dim _showDashboard As Boolean = True
    Dim _showMapTypeSelector As Boolean = True
    Dim _disablePanning As Boolean = False
    Dim _disableZooming As Boolean = False
    Dim _showBreadcrumb As Boolean = False
    Dim _disableBirdseye As Boolean = False

    Dim _LabelOverlayOff As Boolean = False

    Dim _Animate As Boolean = True

    ''' <summary>
    ''' Script from the latest PolygonChangeColor call. Each call replaces it, so only the last
    ''' change reaches the page. Render writes it after every polygon is declared.
    ''' </summary>
    Dim _ChangeColor As String = ""

    ''' <summary>
    ''' Removes one trailing copy of Delimiter, if present. For example, "zoom: 7," with "," gives
    ''' "zoom: 7", and "a,," gives "a,". Text without the delimiter, including an empty string,
    ''' comes back unchanged.
    ''' </summary>
    Public Shared Function RemDelim(ByVal DataObj As String, ByVal Delimiter As String) As String
        Dim iLenStr As Integer
        Dim iLenDelim As Integer

        iLenStr = Len(DataObj)
        iLenDelim = Len(Delimiter)

        ' Right takes as many characters as the delimiter has, so delimiters of more than one
        ' character work the same way.
        Select Case Right(DataObj, iLenDelim)
            Case Delimiter
                RemDelim = Left(DataObj, iLenStr - iLenDelim)
            Case Else
                RemDelim = DataObj
        End Select

    End Function

    ''' <summary>
    ''' This and the boolean flags that follow are each written by GetOptions as a lowercase
    ''' JavaScript literal, true or false, under the map option of the matching name.
    ''' </summary>
    Public Property Animate As Boolean
        Get
            Return _Animate
        End Get

        Set(value As Boolean)
            _Animate = value
        End Set
    End Property

    ''' <summary>
    ''' When true, GetOptions adds labelOverlay hidden; when false, the entry is left out and the
    ''' map keeps its default labels.
    ''' </summary>
    Public Property LabelOverlayOff As Boolean
        Get
            Return _LabelOverlayOff
        End Get

        Set(value As Boolean)
            _LabelOverlayOff = value
        End Set
    End Property

    Public Property DisableBirdseye As Boolean
        Get
            Return _disableBirdseye
        End Get

        Set(value As Boolean)
            _disableBirdseye = value
        End Set
    End Property

    Public Property ShowBreadcrumb As Boolean
        Get
            Return _showBreadcrumb
        End Get

        Set(value As Boolean)
            _showBreadcrumb = value
        End Set
    End Property

    Public Property DisableZooming As Boolean
        Get
            Return _disableZooming
        End Get

        Set(value As Boolean)
            _disableZooming = value
        End Set
    End Property

    Public Property DisablePanning As Boolean
        Get
            Return _disablePanning
        End Get

        Set(value As Boolean)
            _disablePanning = value
        End Set
    End Property

    Public Property ShowMapTypeSelector As Boolean
        Get
            Return _showMapTypeSelector
        End Get

        Set(value As Boolean)
            _showMapTypeSelector = value
        End Set
    End Property

    Public Property EnableSearchLogo As Boolean
        Get
            Return _enableSearchLogo
        End Get

        Set(value As Boolean)
            _enableSearchLogo = value
        End Set
    End Property

    Public Property EnableClickableLogo As Boolean
        Get
            Return _enableClickableLogo
        End Get

        Set(value As Boolean)
            _enableClickableLogo = value
        End Set
    End Property

    Public Property Padding As Integer
        Get
            Return _Padding
        End Get

        Set(value As Integer)
            _Padding = value
        End Set
    End Property

    ''' <summary>
    ''' When true, Render attaches the client function addPin to the map's click event, so that
    ''' function must be defined by the time the startup script runs.
    ''' </summary>
    Public Property AddPinAtClickPosition As Boolean
        Get
            Return _AddPinAtClickPosition
        End Get

        Set(value As Boolean)
            _AddPinAtClickPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a Generated Map Event
    ''' </summary>
    ''' <param name="sCompleteEvent"></param>
    ''' <remarks></remarks>
    Public Sub AddEvent(sCompleteEvent As String)
        ' The statement is stored as is; Render later replaces each <map> in it with the map's
        ' variable name.
        Dim mapEve As New MapEvent(sCompleteEvent)

        _Events.Add(mapEve)
    End Sub

    ''' <summary>
    ''' Used for setting push pin offsets.
    ''' <example>DefaultPushPinOffset = "-6, 28"</example>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultPushPinOffset As String
        Get
            Return _DefaultPushPinOffset
        End Get
        Set(value As String)
            _DefaultPushPinOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Read by every generator in the class, including PushPinShowOnClick and PolygonChangeColor,
    ''' at the moment each one runs.
    ''' </summary>
    Public Property UseNewLine As Boolean
        Get
            Return _UseNewLine
        End Get
        Set(value As Boolean)
            _UseNewLine = value
        End Set
    End Property

    ''' <summary>
    ''' The polygon is kept by reference, so points or pins added to it afterwards still appear in
    ''' Render. Its ID becomes the variable name and the prefix of its helper variables.
    ''' </summary>
    Public Sub AddPolygon(nPolygon As Polygon)
        _Polygons.Add(nPolygon)
    End Sub

    Public Property ShowDashboard As Boolean
        Get
            Return _showDashboard
        End Get

        Set(value As Boolean)
            _showDashboard = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the body of the map options literal, which Render wraps in braces. With the defaults,
    ''' the result starts with the credentials entry, then mapTypeId:
    ''' Microsoft.Maps.MapTypeId.road,zoom: 7,center: new Microsoft.Maps.Location(45.5, -122.5), and
    ''' it ends with animate: true.
    ''' </summary>
    Public Function GetOptions() As String
        'MapTypeId: Microsoft.Maps.MapTypeId.road, showScaleBar: false, animate: false, zoom: 15, 
        'center: new Microsoft.Maps.Location(45.50, -122.50), labelOverlay: Microsoft.Maps.LabelOverlay.hidden,

        Dim sReturn As New StringBuilder()
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "credentials: ""{0}"",", BingMapKey)
        ' The enum name in lowercase gives the MapTypeId member: Road becomes road and Birdseye
        ' becomes birdseye. The numeric values never reach the script.
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "mapTypeId: Microsoft.Maps.MapTypeId.{0},", MapType.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "zoom: {0},", Zoom.ToString)
        ' The invariant culture keeps a dot as the decimal mark. In a culture that uses a comma,
        ' 45.5 would become 45,5 and split into two constructor arguments.
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "center: new Microsoft.Maps.Location({0}, {1}),", Latitude.ToString(CultureInfo.InvariantCulture), Longitude.ToString(CultureInfo.InvariantCulture))
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "showScaleBar: {0},", ShowScaleBar.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "padding: {0},", Padding.ToString)

        sReturn.AppendFormat(CultureInfo.InvariantCulture, "enableClickableLogo: {0},", EnableClickableLogo.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "enableSearchLogo: {0},", EnableSearchLogo.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "showDashboard: {0},", ShowDashboard.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "showMapTypeSelector: {0},", ShowMapTypeSelector.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "disablePanning: {0},", DisablePanning.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "disableZooming: {0},", DisableZooming.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "showBreadcrumb: {0},", ShowBreadcrumb.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "disableBirdseye: {0},", DisableBirdseye.ToString.ToLower)
        sReturn.AppendFormat(CultureInfo.InvariantCulture, "animate: {0},", Animate.ToString.ToLower)


        ' Added only when the flag is set, so it can be the last entry, and RemDelim then strips
        ' its comma.
        If LabelOverlayOff = True Then
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "labelOverlay: Microsoft.Maps.LabelOverlay.hidden,")
        End If

        ' Every entry ends with a comma, so this removes the one left after the last entry.
        Return RemDelim(sReturn.ToString, ",")
    End Function

    ''' <summary>
    ''' Latitude of where the Bing Map will center on
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Latitude As Double
        Get
            Return _Latitude
        End Get

        Set(value As Double)
            _Latitude = value
        End Set
    End Property

    ''' <summary>
    ''' Longitude of where Bing Maps will center on
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Longitude As Double
        Get
            Return _Longitude
        End Get

        Set(value As Double)
            _Longitude = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the center of the map for Bing Maps
    ''' </summary>
    ''' <param name="Lat"></param>
    ''' <param name="Lng"></param>
    ''' <remarks></remarks>
    Public Sub SetPoint(Lat As Double, Lng As Double)
        ' Only sets the center. If any bounds were added, Render's setView with those bounds
        ' replaces this view once the map exists.
        Latitude = Lat
        Longitude = Lng
    End Sub

    ''' <summary>
    ''' pT must not be Nothing, because its members are read directly.
    ''' </summary>
    Public Sub SetPoint(pT As Point)
        Latitude = pT.Latitude
        Longitude = pT.Longitude
    End Sub

    ''' <summary>
    ''' Same as SetPoint followed by setting Zoom. Bounds still take precedence in Render.
    ''' </summary>
    Public Sub CenterAndZoom(Lat As Double, Lng As Double, ZoomLevel As Integer)
        Latitude = Lat
        Longitude = Lng
        Zoom = ZoomLevel
    End Sub

    ''' <summary>
    ''' Consulted only in OnPreRender, and only while BingMapVariableName is empty. Set it when one
    ''' page holds several maps so that each gets its own variable.
    ''' </summary>
    Property UseClientID As Boolean
        Get
            Return _UseClientID
        End Get

        Set(value As Boolean)
            _UseClientID = value
        End Set
    End Property

    <Bindable(True)> _
    <Category("Appearance")> _
    <DefaultValue("")> _
    <Localizable(True)> _
    Property Text() As String
        Get
            ' ViewState keeps the value across postbacks. A missing entry converts to Nothing,
            ' which the getter turns into an empty string.
            Dim s As String = CStr(ViewState("Text"))
            If s Is Nothing Then
                Return String.Empty
            End If
            Return s
        End Get

        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

        ' The name is chosen only when none was set explicitly. For ClientID ctl00_Map1 with
        ' UseClientID set, it becomes map_ctl00_Map1; otherwise it is plain map.
        If String.IsNullOrEmpty(BingMapVariableName) Then
            If UseClientID Then
                BingMapVariableName = String.Format(CultureInfo.InvariantCulture, "{0}_{1}", BingMapRootName, Me.ClientID)
            Else
                BingMapVariableName = BingMapRootName
            End If
        End If

        ' Resource registrations are keyed by type and name, so several maps on one page add each
        ' script only once.
        Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingMaps.js")
        Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingFromKML.js")


        ' Includes are keyed by type and key, so with several maps the first registration wins,
        ' along with its ApiVersion.
        Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "BingMapsApi", String.Format(CultureInfo.InvariantCulture, BingMapControlHref, ApiVersion))
        Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "JQuery", JQuery)
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        writer.Write(Text)
    End Sub

    Public Sub test()

    End Sub

    ''' <summary>
    ''' Creates the builder and the lists that the Add methods and Render use directly.
    ''' </summary>
    Public Sub New()
        js = New StringBuilder

        _Boundaries = New List(Of Point)()
        _PushPins = New List(Of PushPin)
        _Polygons = New List(Of Polygon)
        _InforBoxes = New List(Of InforBox)
        _Events = New List(Of MapEvent)
    End Sub

    ''' <summary>
    ''' Server-side description of one pin. Render declares it as a JavaScript Pushpin named by ID,
    ''' places it at Lat and Lng, and builds its options from the properties below.
    ''' </summary>
    Public Class PushPin
        Property ID As String
        Property Location As Point

        Property Lat As Double
        Property Lng As Double
        Property Text As String = ""
        Property Width As Integer = 32
        Property Height As Integer = 32
        Property IconURL As String = ""
        Property Draggable As Boolean = False
        ''' <summary>
        ''' Pins are shown by default, while InforBox.Visible defaults to hidden.
        ''' </summary>
        Property Visible As Boolean = True  ' as opposed to Infobox, InforBoxes

        ''' <summary>
        ''' Inserted as the arguments of a Microsoft.Maps.Point, such as "0, 5".
        ''' </summary>
        Property TextOffset As String = "0, 5"
        Property HTMLContent As String = ""

        Public Sub New()

        End Sub

        ''' <summary>
        ''' With ID Pin1 and the defaults, this gives visible: true,width: 32,height: 32,typeName:
        ''' 'Pin1',draggable: false,htmlContent: "". The icon entry has no comma, so when it is
        ''' present RemDelim finds nothing to remove.
        ''' </summary>
        Public Function GetOptions() As String

            Dim sReturn As New StringBuilder()
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "typeName: '{0}',", ID)  ' used to change style classes
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "draggable: {0},", Draggable.ToString.ToLower)
            ' The encoding escapes quotes, backslashes and control characters, so the content
            ' cannot end the double-quoted literal early.
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "htmlContent: ""{0}"",", HttpUtility.JavaScriptStringEncode(HTMLContent))
            ' Len returns 0 both for Nothing and for an empty string, so either one leaves the
            ' icon entry out.
            If Len(IconURL) > 0 Then
                sReturn.AppendFormat(CultureInfo.InvariantCulture, "icon: '{0}'", HttpUtility.JavaScriptStringEncode(IconURL))
            End If

            Return RemDelim(sReturn.ToString, ",")

        End Function

        Public Sub New(sID As String, dLat As Double, dLng As Double)
            ID = sID
            Lat = dLat
            Lng = dLng
        End Sub

        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
        End Sub

        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String, sIconURL As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
        End Sub


        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String, sIconURL As String, sWidth As String, sHeight As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            ' CInt parses the text and throws an InvalidCastException if it is not numeric.
            ' Fractions are rounded to the nearest even number, so "12.5" gives 12.
            Width = CInt(sWidth)
            Height = CInt(sHeight)
        End Sub


        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String, sIconURL As String, sWidth As String, sHeight As String, bDraggable As Boolean)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            Width = CInt(sWidth)
            Height = CInt(sHeight)
            Draggable = bDraggable
        End Sub

    End Class


    ''' <summary>
    ''' Polylines are similar to polygons except without the fill color
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Polyline
        ''' <summary>
        ''' Vertices in the order they were added; AddPoint appends one at a time.
        ''' </summary>
        Property Points As List(Of Point)
        Property Pushpins As List(Of PushPin)

        Public Sub New()
            Points = New List(Of Point)()
            Pushpins = New List(Of PushPin)()
        End Sub

        Public Sub AddPoint(Lat As Double, Lng As Double)
            Dim pT As New Point()

            pT.Latitude = Lat
            pT.Longitude = Lng

            Points.Add(pT)
        End Sub

        Public Sub AddPushpin(pPin As PushPin)
            Pushpins.Add(pPin)
        End Sub

        ''' <summary>
        ''' The new pin has no ID, only a position and the default options.
        ''' </summary>
        Public Sub AddPushpin(Lat As Double, Lng As Double)
            Dim pP As New PushPin()
            pP.Lat = Lat
            pP.Lng = Lng

            Pushpins.Add(pP)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one complete JavaScript statement; the &lt;map&gt; placeholder is resolved only at
    ''' render time.
    ''' </summary>
    Public Class MapEvent
        Property CompleteEvent As String = ""
        Public Sub New()

        End Sub

        Public Sub New(sEvent As String)
            CompleteEvent = sEvent
        End Sub
    End Class

    ''' <summary>
    ''' Polygons show a shaded area between different focus points in the Bing Map
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Polygon
        Property Points As List(Of Point)
        Property FillColor As String
        Property StrokeColor As String
        Property ID As String
        Property Pushpins As List(Of PushPin)
        ''' <summary>
        ''' Set by either AddPushpin overload. When true, Render draws the polygon and its pins
        ''' inside an EntityCollection; when false, it pushes the polygon onto the map by itself.
        ''' </summary>
        Property IsEntityCollection As Boolean = False
        ''' <summary>
        ''' Checked only on the EntityCollection path. It has no effect unless a pin was added or
        ''' IsEntityCollection was set.
        ''' </summary>
        Property UseSamePoints As Boolean = False

        Public Sub New()
            Points = New List(Of Point)()
            Pushpins = New List(Of PushPin)()
        End Sub

        Public Sub AddPoint(Lat As Double, Lng As Double)
            Dim pT As New Point()

            pT.Latitude = Lat
            pT.Longitude = Lng

            Points.Add(pT)

        End Sub

        Public Sub AddPushpin(pPin As PushPin)
            Pushpins.Add(pPin)

            ' Writes the backing field of the auto-property, so adding any pin switches the
            ' polygon to the collection path.
            _IsEntityCollection = True

        End Sub

        Public Sub AddPushpin(Lat As Double, Lng As Double)
            Dim pP As New PushPin()
            pP.Lat = Lat
            pP.Lng = Lng

            Pushpins.Add(pP)

            _IsEntityCollection = True
        End Sub
    End Class

    ''' <summary>
    ''' The box's ID is sID plus _Infobox, so Pin1 gives Pin1_Infobox, the name that
    ''' PushPinShowOnClick takes. ParentPP keeps sID, which must name a pin variable declared by
    ''' Render, such as a standalone pin's ID or a polygon pin like Zone_pushpin1.
    ''' </summary>
    Public Sub AddInforBox(sID As String, Lat As Double, Lng As Double, sTitle As String, sDescription As String, bVisible As Boolean, Optional sOffSet As String = "0, 5")
        Dim pIBox As New InforBox()

        pIBox.ID = sID & "_Infobox"
        pIBox.ParentPP = sID
        pIBox.Title = sTitle
        pIBox.Description = sDescription
        pIBox.Visible = bVisible

        pIBox.Offset = sOffSet
        pIBox.Lat = Lat
        pIBox.Lng = Lng


        _InforBoxes.Add(pIBox)
    End Sub

    Public Sub SetContainer(sContainerID As String)
        ' Goes through the ContainerID setter, which also marks the map as having a container when
        ' the id changes.
        ContainerID = sContainerID
    End Sub


    ''' <summary>
    ''' Infoboxes are popout labels or text boxes that are attached to a Bing Maps pushpin and are used to display text in a named text box
    ''' see more at http://www.bing.com/api/maps/sdk/mapcontrol/isdk/infobox
    ''' </summary>
    ''' <remarks></remarks>
    Public Class InforBox
        Property ID As String

        Property ParentPP As String

        Property Lat As Double
        Property Lng As Double

        Property Title As String = ""
        Property Description As String = ""
        Property Visible As Boolean = False

        ''' <summary>
        ''' Written before the parent pin's height inside a Microsoft.Maps.Point, so "0.5" gives new
        ''' Microsoft.Maps.Point(0.5, Pin1.getHeight()).
        ''' </summary>
        Property Offset As String = "0"
        ''' <summary>
        ''' Height and Width are inserted without quotes, so they must be numeric text.
        ''' </summary>
        Property Height As String = "100"
        Property Width As String = "150"

        Property ShowPointer As Boolean = True
        Property ShowCloseButton As Boolean = True

        ''' <summary>
        ''' Emitted as the last entry, so its comma is the one RemDelim removes.
        ''' </summary>
        Property zIndex As Integer = 999

        Public Function GetOptions() As String

            Dim sReturn As New StringBuilder()

            ' Title and Description go into single-quoted literals; the encoding escapes both
            ' kinds of quote.
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "title: '{0}',", HttpUtility.JavaScriptStringEncode(Title))
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "description: '{0}',", HttpUtility.JavaScriptStringEncode(Description))
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString.ToLower)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "offset: new Microsoft.Maps.Point({0}, {1}.getHeight()),", Offset, ParentPP)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "showPointer: {0},", ShowPointer.ToString.ToLower)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "showCloseButton: {0},", ShowCloseButton.ToString.ToLower)
            sReturn.AppendFormat(CultureInfo.InvariantCulture, "zIndex: {0},", zIndex.ToString)

            GetOptions = RemDelim(sReturn.ToString, ",")
        End Function
    End Class

    ''' <summary>
    ''' Plain latitude and longitude pair, used for bounds and polygon vertices.
    ''' </summary>
    Public Class Point
        Property Latitude As Double

        Property Longitude As Double

        ''' <summary>
        ''' Creates new instance of Point
        ''' </summary>
        ''' <remarks>Use to create a Point of Latitude and Longitude</remarks>
        Public Sub New()

        End Sub

        Public Sub New(Lat As Double, Lng As Double)
            Latitude = Lat
            Longitude = Lng
        End Sub
    End Class

    ''' <summary>
    ''' Only the lowercase names reach the script, through GetOptions.
    ''' </summary>
    Public Enum MapTypeIDEnum As Integer
        Auto = 0
        Road = 1
        Aerial = 2
        Birdseye = 3
    End Enum


    ''' <summary>
    ''' Each call adds one corner candidate. Render passes all of them to
    ''' LocationRect.fromLocations, which spans them regardless of their order.
    ''' </summary>
    Public Sub AddBounds(Lat As Double, Lng As Double)
        Dim pT As New Point(Lat, Lng)

        _Boundaries.Add(pT)
    End Sub


    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double, Text As String)
        Dim pP As New PushPin(sID, Lat, Lng, Text)
        AddPushPin(pP)
    End Sub

    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double)
        ' Uses an empty text rather than Nothing, so the jQuery title step in Render sets the
        ' title to just ".".
        Dim pP As New PushPin(sID, Lat, Lng, "")
        AddPushPin(pP)
    End Sub

    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double, Text As String, IconURL As String)
        Dim pP As New PushPin(sID, Lat, Lng, Text, IconURL)
        AddPushPin(pP)
    End Sub

    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double, Text As String, IconURL As String, sWidth As String, sHeight As String)
        Dim pP As New PushPin(sID, Lat, Lng, Text, IconURL, sWidth, sHeight)
        AddPushPin(pP)
    End Sub

    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double, Text As String, IconURL As String, sWidth As String, sHeight As String, bDraggable As Boolean)

        Dim pP As New PushPin(sID, Lat, Lng, Text, IconURL, sWidth, sHeight, bDraggable)
        AddPushPin(pP)
    End Sub

    Public Sub AddPushPin(sID As String, Lat As Double, Lng As Double, Text As String, IconURL As String, sWidth As String, sHeight As String, bDraggable As Boolean, sTitle As String, sDescription As String, Optional BoxVisible As Boolean = False)

        Dim pP As New PushPin(sID, Lat, Lng, Text, IconURL, sWidth, sHeight, bDraggable)
        AddPushPin(pP)
        ' Also queues an infobox named sID_Infobox with offset "0.5". It is hidden unless
        ' BoxVisible is set and appears through the hover and click handlers that Render attaches.
        AddInforBox(sID, Lat, Lng, sTitle, sDescription, BoxVisible, "0.5")
    End Sub

    Public Sub AddPushPin(dPushPin As PushPin)
        ' There is no duplicate check. A repeated ID redeclares the same JavaScript variable, so
        ' handlers that name it attach to the last pin with that ID.
        _PushPins.Add(dPushPin)
    End Sub

    ''' <summary>
    ''' Determines whether or not ContainerID is set. Used in Render.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property HasContainer As Boolean
        Get
            Return _HasContainer
        End Get
        Set(value As Boolean)
            _HasContainer = value
        End Set
    End Property

    ''' <summary>
    ''' name to use for div tag hover.BingMapID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property BingMapVariableName As String
        Get
            Return _BingMapVariableName
        End Get
        Set(value As String)
            _BingMapVariableName = value
        End Set
    End Property

    Private Function GetContainerId() As String
        ' HasContainer can be set on its own, so when it is true and no ContainerID was given, the
        ' empty id is returned.
        If Not HasContainer Then Return DefaultContainerId
        Return ContainerID
    End Function

    Property ShowScaleBar As Boolean
        Get
            Return _ShowScaleBar
        End Get
        Set(value As Boolean)
            _ShowScaleBar = value
        End Set
    End Property

    ''' <summary>
    ''' Declares three variables named from parent and position. For parent Zone and location 2,
    ''' these are Zone_ppOffset2, Zone_ppLoc2 and Zone_pushpin2. An empty ppOptions yields {}, which
    ''' is a pin with the library defaults.
    ''' </summary>
    Public Sub PushpinBuilder(ppParent As String, ppLocation As String, ppOffSet As String, ppLat As String, ppLng As String, ppOptions As String)

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppOffset{1} = new Microsoft.Maps.Point({2});", ppParent, ppLocation, ppOffSet)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc{1} = new Microsoft.Maps.Location({2},{3});", ppParent, ppLocation, ppLat, ppLng)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        ' The tripled braces produce one literal brace on each side of the options.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pushpin{1} = new Microsoft.Maps.Pushpin({0}_ppLoc{1}, {{{2}}});", ppParent, ppLocation, ppOptions)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.

    End Sub


    ''' <summary>
    ''' useful for creating text boxes related to the PushPinsAdd Shows item when graphic is clicked.
    ''' </summary>
    ''' <param name="ppParent"></param>
    ''' <param name="sID"></param>
    ''' <remarks></remarks>
    Public Sub PushPinShowOnClick(ppParent As String, sID As String)
        Dim sEventString As New StringBuilder

        ' The doubled braces are literal braces in the emitted function body. Both ppParent and
        ' sID must name variables that Render declares, but because the handlers are queued as an
        ' event, they run after all declarations wherever this call is made.
        sEventString.AppendFormat(CultureInfo.InvariantCulture, "Microsoft.Maps.Events.addHandler({0}, 'click', function () {{ {1}.setOptions({{ visible:true }}); }});", ppParent, sID)
        If UseNewLine Then
            sEventString.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        ' <map> stands for the map's variable name, which is known only once the map is on the page.
        sEventString.AppendFormat(CultureInfo.InvariantCulture, "Microsoft.Maps.Events.addHandler(<map>, 'viewchange', function () {{ {0}.setOptions({{ visible:false }}); }});", sID)
        If UseNewLine Then
            sEventString.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.

        AddEvent(sEventString.ToString)
    End Sub


    Public Sub PushpinBuilder(pPin As PushPin)

        ' Unlike the other overload, the pin variable is the bare ID, which Render then pushes by
        ' that name.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppOffset = new Microsoft.Maps.Point({1});", pPin.ID, pPin.TextOffset)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        ' AppendFormat with the invariant culture formats Lat and Lng with a dot decimal mark.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc = new Microsoft.Maps.Location({1},{2});", pPin.ID, pPin.Lat, pPin.Lng)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Pushpin({0}_ppLoc, {{{1}}});", pPin.ID, pPin.GetOptions)
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.

    End Sub


    ''' <summary>
    ''' Calls the Javascript that creates the Bing Map on the server
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)

        ' Numbers the pins inside one polygon and restarts at 1 for each polygon, so names stay
        ' unique only per polygon ID.
        Dim iStep As Integer = 0

        If Not HasContainer Then
            ' Render default container on the page.
            writer.AddAttribute(HtmlTextWriterAttribute.Id, DefaultContainerId)
            ' Width and Height are copied verbatim as CSS values, for example 500px.
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Position, "absolute")

            writer.RenderBeginTag(DefaultContainerTag)
            writer.RenderEndTag()
        End If

        js.AppendFormat(CultureInfo.InvariantCulture, "Microsoft.Maps.moduleLoaded('{0}');", "addPin") ' When moduleLoaded() is defined in the BingMaps.Js, the modules are loaded
        If UseNewLine Then
            js.AppendLine()
        End If

        ' The result reads var map_mapOptions = {...}, using the literal built by GetOptions.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_mapOptions = {{{1}}};", BingMapVariableName, GetOptions())
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.
        ' The container must already be in the document when the startup script runs. The default
        ' div is written here, ahead of the script.
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Map(document.getElementById(""{1}""), {0}_mapOptions);", BingMapVariableName, GetContainerId())
        If UseNewLine Then
            js.AppendLine()
        End If ' Running on the same line tests spacing. If there is no spacing, errors are thrown spuriously.

        Dim sPointString As New StringBuilder

        For Each pT As Point In _Boundaries
            ' A comma goes before each location except the first, so no trailing comma needs
            ' removing.
            If sPointString.Length > 0 Then sPointString.Append(",")
            sPointString.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", pT.Latitude.ToString(CultureInfo.InvariantCulture), pT.Longitude.ToString(CultureInfo.InvariantCulture))
            If UseNewLine Then
                js.AppendLine()
            End If
        Next

        ' With no points added, the map keeps the center and zoom from its options. When bounds
        ' are set, they replace that view: points 45.5,-122.3 and 45.7,-122.7 give a rectangle
        ' spanning both.
        If _Boundaries.Count > 0 Then
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_Boundaries = Microsoft.Maps.LocationRect.fromLocations({1});", BingMapVariableName, sPointString.ToString)
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{bounds: {0}_Boundaries}});", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If
        End If

        ' For each pin, Render declares it, pushes it onto the map, and only then sets its
        ' tooltip, because the jQuery selector finds the pin's element by the class that its
        ' typeName (its ID) gives it.
        For Each pPin As PushPin In _PushPins
            PushpinBuilder(pPin)

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1});", BingMapVariableName, pPin.ID)
            If UseNewLine Then
                js.AppendLine()
            End If

            ' A period is appended, so text Sample Location shows as Sample Location.
            js.AppendFormat(CultureInfo.InvariantCulture, "$('.{0}').children().attr('title','{1}.');", pPin.ID, HttpUtility.JavaScriptStringEncode(pPin.Text))

            If UseNewLine Then
                js.AppendLine()
            End If

        Next

        Dim sPolygons As New StringBuilder

        For Each pG As Polygon In _Polygons
            ' Cleared for each polygon so that vertices do not carry over. A polygon without
            ' points gets an empty array.
            sPolygons.Clear()
            For Each pT As Point In pG.Points
                If sPolygons.Length > 0 Then sPolygons.Append(",")
                sPolygons.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", pT.Latitude.ToString(CultureInfo.InvariantCulture), pT.Longitude.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then
                    js.AppendLine()
                End If
            Next

            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_vertices = new Array({1});", pG.ID, sPolygons.ToString)
            If UseNewLine Then
                js.AppendLine()
            End If
            ' FillColor and StrokeColor are inserted raw as the Color constructor's arguments.
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_fillcolor = new Microsoft.Maps.Color({1});", pG.ID, pG.FillColor)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_strokecolor = new Microsoft.Maps.Color({1});", pG.ID, pG.StrokeColor)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Polygon({0}_vertices, {{fillColor: {0}_fillcolor, strokeColor: {0}_strokecolor}});", pG.ID)
            If UseNewLine Then
                js.AppendLine()
            End If

            If pG.IsEntityCollection Then
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_polygonWithPins = new Microsoft.Maps.EntityCollection();", pG.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                ' On the map before its pins, so that each pin is drawn, and its tooltip can be
                ' set, as it is pushed.
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1}_polygonWithPins);", BingMapVariableName, pG.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                ' The polygon goes into the collection first, followed by its pins.
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonWithPins.push({0});", pG.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If

                ' Generates a plain pin on every vertex. A polygon Zone with three points gets
                ' Zone_pushpin1 to Zone_pushpin3, each with DefaultPushPinOffset and empty
                ' options.
                If pG.UseSamePoints Then
                    iStep = 1
                    For Each pT As Point In pG.Points
                        PushpinBuilder(pG.ID, iStep, DefaultPushPinOffset, pT.Latitude.ToString(CultureInfo.InvariantCulture), pT.Longitude.ToString(CultureInfo.InvariantCulture), "")

                        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonWithPins.push({0}_pushpin{1});", pG.ID, iStep.ToString)
                        If UseNewLine Then
                            js.AppendLine()
                        End If

                        iStep += 1
                    Next
                Else
                    iStep = 1

                    For Each pP As PushPin In pG.Pushpins
                        ' Pins from the Pushpins list use their own TextOffset and options, but
                        ' their variables are still named from the polygon ID and position rather
                        ' than from their own IDs.
                        PushpinBuilder(pG.ID, iStep, pP.TextOffset, pP.Lat.ToString(CultureInfo.InvariantCulture), pP.Lng.ToString(CultureInfo.InvariantCulture), pP.GetOptions)

                        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonWithPins.push({0}_pushpin{1});", pG.ID, iStep.ToString)
                        If UseNewLine Then
                            js.AppendLine()
                        End If

                        If UseNewLine Then
                            js.AppendLine()
                        End If

                        ' The pin's class is its ID (its typeName); a pin without an ID has none.
                        If Len(pP.ID) > 0 Then
                            js.AppendFormat(CultureInfo.InvariantCulture, "$('.{0}').children().attr('title','{1}.');", pP.ID, HttpUtility.JavaScriptStringEncode(pP.Text))
                        End If
                        iStep += 1
                    Next
                End If
            Else
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1});", BingMapVariableName, pG.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If
        Next

        ' Written after every polygon is declared, so the variable it aliases already exists.
        If Len(_ChangeColor) > 0 Then
            js.Append(_ChangeColor)
            If UseNewLine Then
                js.AppendLine()
            End If
        End If

        ' Each box is declared at its own location and then shown on its parent's click or
        ' mouseover, hidden on mouseout or any change of map view, and pushed onto the map.
        For Each pB As InforBox In _InforBoxes
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pnIboxLoc = new Microsoft.Maps.Location({1},{2});", pB.ID, pB.Lat.ToString(CultureInfo.InvariantCulture), pB.Lng.ToString(CultureInfo.InvariantCulture))
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Infobox({0}_pnIboxLoc, {{{1}}});", pB.ID, pB.GetOptions)
            If UseNewLine Then
                js.AppendLine()
            End If
            ' The handler ids go into undeclared variables named after the parent pin, for example
            ' Pin1_Click.
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_Click = Microsoft.Maps.Events.addHandler({0}, 'click', function () {{ {1}.setOptions({{ visible:true }}); }});", pB.ParentPP, pB.ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOver = Microsoft.Maps.Events.addHandler({0}, 'mouseover', function () {{ {1}.setOptions({{ visible:true }}); }});", pB.ParentPP, pB.ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOut = Microsoft.Maps.Events.addHandler({0}, 'mouseout', function () {{ {1}.setOptions({{ visible:false }}); }});", pB.ParentPP, pB.ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_ViewChange = Microsoft.Maps.Events.addHandler({0}, 'viewchange', function () {{ {1}.setOptions({{ visible:false }}); }});", BingMapVariableName, pB.ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1});", BingMapVariableName, pB.ID)
            If UseNewLine Then
                js.AppendLine()
            End If

        Next

        If AddPinAtClickPosition Then
            ' Stored under the map's name plus _AddOnClick; the handler receives the map's click
            ' event arguments.
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_AddOnClick = Microsoft.Maps.Events.addHandler({0}, 'click', addPin);", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If
        End If

        ' Events are written last and verbatim, but for <map>, which becomes the map's variable
        ' name, so each must be a complete statement. They may refer to any map, pin, polygon or
        ' infobox variable declared above.
        For Each sEvent As MapEvent In _Events
            js.Append(sEvent.CompleteEvent.Replace("<map>", BingMapVariableName))
            If UseNewLine Then
                js.AppendLine()
            End If
        Next

        ' The final true wraps the text in script tags. The key comes from GetContainerId, so only
        ' controls with different container ids register separate scripts.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), GetContainerId(), js.ToString(), True)

    End Sub

    Private Sub SetViewProperty(js As StringBuilder, propertyName As String, propertyValue As String)
        ' Appends a setView call that sets one property to a quoted string value on the map
        ' variable.
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{{1}: ""{2}""}});", BingMapVariableName, propertyName, propertyValue)
    End Sub

    Private Sub SetProperty(js As StringBuilder, propertyName As String, propertyValue As String)
        ' Appends a call to the named map method with one quoted string argument.
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}.{1}(""{2}"");", BingMapVariableName, propertyName, propertyValue)
    End Sub


    Property Zoom As Integer
        Get
            Return _zoom
        End Get
        Set(value As Integer)
            _zoom = value
        End Set
    End Property

    Property MapType As MapTypeIDEnum
        Get
            Return _mapType
        End Get
        Set(value As MapTypeIDEnum)
            _mapType = value
        End Set
    End Property

    Property Width As String
        Get
            Return _width
        End Get
        Set(value As String)
            _width = value
        End Set
    End Property

    Property Height As String
        Get
            Return _height
        End Get
        Set(value As String)
            _height = value
        End Set
    End Property


    Property ApiVersion As String
        Get
            Return _ApiVersion
        End Get
        Set(value As String)
            ' Only the value reaches the include URL. It must be set before OnPreRender, which
            ' builds that URL.
            If value <> _ApiVersion Then
                _ApiVersion = value
            End If
        End Set
    End Property

    Property BingMapKey As String
        Get
            ' Inserted into the credentials string in GetOptions.
            Return _BingMapKey
        End Get
        Set(value As String)
            _BingMapKey = value
        End Set
    End Property


    ''' <summary>
    ''' Id of the page element that holds the map. Setting it marks the map as having a container.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ContainerID As String
        Get
            Return _ContainerId
        End Get

        Set(ByVal sContainerID As String)
            ' HasContainer turns true only when the id changes. Setting an empty string on a new
            ' control, whose id is already empty, leaves it false, and no value ever turns it back
            ' to false.
            If _ContainerId <> sContainerID Then
                _ContainerId = sContainerID
                _HasContainer = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Aliases the polygon as PolygonID_polygonToChange and resets both of its colors. For Zone,
    ''' this is var Zone_polygonToChange = Zone; followed by setOptions. The colors are raw Color
    ''' constructor arguments.
    ''' </summary>
    Public Sub PolygonChangeColor(PolygonID As String, FillColor As String, StrokeColor As String)

        ' This local builder shadows the shared js field, so nothing is added to the main script
        ' until Render appends _ChangeColor.
        Dim js As New StringBuilder

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_polygonToChange = {0};", PolygonID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonToChange.setOptions({{fillColor: new Microsoft.Maps.Color({1}), strokeColor: new Microsoft.Maps.Color({2})}});", PolygonID, FillColor, StrokeColor)
        If UseNewLine Then
            js.AppendLine()
        End If

        _ChangeColor = js.ToString
    End Sub

End Class
