' Generates a map on an ASP.NET page as one JavaScript startup script, for either the Bing Maps
' AJAX control or the Google Maps API, chosen by the shared UseGoogle switch. Callers build a
' model of layers holding pushpins, polygons and polylines, plus info boxes, deferred map options
' and named script functions. Each model class appends its own script text to a StringBuilder
' through a Render method. The control's Render writes the container div, declares the map
' variable, renders the model in a fixed order and registers the result. UseGoogle and UseNewLine
' are shared by all instances, and boxes created from pins go into a thread-static list owned by
' the map most recently constructed on that thread.
Imports System.Data.Odbc
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Drawing
Imports System.Globalization
Imports System.Web
''' <summary>
''' Toolbox markup places the control as &lt;prefix:BingMap runat=server&gt;, and Text is the
''' designer's default property; Text is kept in ViewState.
''' </summary>
<DefaultProperty("Text"),
ToolboxData("<{0}:BingMap runat=server></{0}:BingMap>")>
Public Class BingMap
    Inherits WebControl

#Region "Implementation attributions"
    Private BingMapObject As Object
    ''' <summary>
    ''' Shared, so setting it switches every BingMap in the process, not just one instance; every
    ''' Render and GetOptions method below branches on it.
    ''' </summary>
    Public Shared Property UseGoogle As Boolean = False
    ''' <summary>
    ''' Id of the div that Render writes and that the generated script looks up; it is also the key
    ''' of the registered startup script. The printMap and printMap1 scripts built in the
    ''' constructor spell 'mapDiv' literally, so changing this constant alone leaves them pointing
    ''' at the old id.
    ''' </summary>
    Private Const ContainerId As String = "mapDiv"
    Private Const DefaultContainerTag As String = "div"
    ''' <summary>
    ''' The literal name "map" also appears inside script bodies: mapViewChanged calls map.getZoom().
    ''' Changing this constant alone leaves that pointing at the old name.
    ''' </summary>
    Private Const BingMapVariableName As String = "map"
    ''' <summary>
    ''' OnPreRender replaces {0} with ApiVersion, so the default ApiVersion of "7.0" gives
    ''' ...mapcontrol.ashx?v=7.0.
    ''' </summary>
    Private Const BingMapControlHref As String = "https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v={0}"
    ''' <summary>
    ''' Has no placeholder, so the String.Format call in OnPreRender returns this text unchanged and
    ''' ApiVersion has no effect on the Google script URL.
    ''' </summary>
    Private Const GoogleMapControlHref As String = "https://maps.google.com/maps/api/js?sensor=false"
    ''' <summary>
    ''' The control's script buffer, created once in the constructor; Render, PushpinBuilder and
    ''' DisplayLatLongBuilder append to it, and Render copies it into Result.
    ''' </summary>
    Private js As StringBuilder
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Strips one trailing copy of Delimiter; every GetOptions uses it to drop the comma left after
    ''' the last option. Example: ("zoom: 5,visible: true,", ",") gives "zoom: 5,visible: true". A
    ''' string that does not end with the delimiter, including an empty one, comes back unchanged,
    ''' and only one copy is cut, so "a,," becomes "a,".
    ''' </summary>
    Private Shared Function RemDelim(ByVal DataObj As String, ByVal Delimiter As String) As String
        Dim lenDataObj As Integer
        Dim lenDel As Integer
        Dim chrObj As String
        lenDataObj = Len(DataObj)
        lenDel = Len(Delimiter)
        ' Right returns the last lenDel characters, or the whole string when it is shorter, so
        ' comparing it with Delimiter decides whether Left should cut lenDel characters off the
        ' end.
        chrObj = Right(DataObj, lenDel)
        Select Case chrObj
            Case Delimiter
                RemDelim = Left(DataObj, lenDataObj - lenDel)
            Case Else
                RemDelim = DataObj
        End Select
    End Function
#End Region

#Region "Classes"
    ''' <summary>
    ''' Collects points and writes script that fits the map view around them; Polygon, Polyline and
    ''' the layer loops in BingMap.Render each build one, fill it and call Render once.
    ''' </summary>
    Public Class Bounds
        Public Property Points As New System.Collections.Generic.List(Of Point)

        Public Sub AddPoint(Lat As Double, Lng As Double)
            Dim pT As New Point
            pT.Lat = Lat
            pT.Lng = Lng
            Points.Add(pT)
        End Sub

        Public Sub AddPoint(ByVal pT As Point)
            Points.Add(pT)
        End Sub

        ''' <summary>
        ''' RenderTo names the bounds variable, written as RenderTo_bounds, and MapName is the map
        ''' variable whose view changes. Because Polygon and Polyline pass their layer ID as
        ''' RenderTo, several zoomed shapes in one layer all declare the same layer_bounds variable,
        ''' and the last view set wins.
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, MapName As String)
            Dim sb As New StringBuilder
            If UseGoogle Then
                For Each pT As Point In Points
                    ' A comma goes before every point but the first, so the list has no trailing
                    ' comma: two points give "new google.maps.LatLng(1, 2),new
                    ' google.maps.LatLng(3, 4)".
                    If sb.Length > 0 Then
                        sb.Append(",")
                    End If
                    ' Coordinates are formatted with the invariant culture, so a decimal point is
                    ' written even on servers whose culture uses a decimal comma; 47.6 never
                    ' becomes "47,6", which would split into two arguments.
                    sb.AppendFormat(CultureInfo.InvariantCulture, "new google.maps.LatLng({0}, {1})", pT.Lat.ToString(CultureInfo.InvariantCulture), pT.Lng.ToString(CultureInfo.InvariantCulture))
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                Next

                ' With no points, neither the bounds variable nor the view change is written.
                If Points.Count > 0 Then
                    ' The point list goes straight into the LatLngBounds constructor, and
                    ' fitBounds then pans and zooms the Google map to that box.
                    js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_bounds = new google.maps.LatLngBounds({1});", RenderTo, sb.ToString())
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.fitBounds({1}_bounds);", MapName, RenderTo)
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                End If
            Else
                For Each pT As Point In Points
                    If sb.Length > 0 Then
                        sb.Append(",")
                    End If
                    sb.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", pT.Lat.ToString(CultureInfo.InvariantCulture), pT.Lng.ToString(CultureInfo.InvariantCulture))
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                Next

                If Points.Count > 0 Then
                    ' fromLocations computes the smallest rectangle holding every location;
                    ' setView with that bounds moves and zooms the Bing map to it. Doubled braces
                    ' are AppendFormat escapes, so for layer "shops" the second line reads
                    ' map.setView({bounds: shops_bounds});.
                    js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_bounds = Microsoft.Maps.LocationRect.fromLocations({1});", RenderTo, sb.ToString())
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{bounds: {1}_bounds}});", MapName, RenderTo)
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Content to be set on an info box after the boxes exist; ID is the pin ID, because Render
    ''' targets ID_Infobox, the same name PushPin.AddInfoBox and BingMap.AddInfoBox give a pin's
    ''' box.
    ''' </summary>
    Public Class InfoboxContent
        Public Property ID As String
        Public Property Content As String

        Public Sub New()
        End Sub
        Public Sub New(sID As String, sContent As String)
            ID = sID
            Content = sContent
        End Sub
        Public Sub Render(js As StringBuilder)
            ' JavaScriptStringEncode escapes quotes and backslashes so the content stays inside
            ' the single-quoted literal. Only the Google branch of BingMap.Render writes these,
            ' after all info boxes, so the ID_Infobox variable is declared by then.
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_Infobox.setContent('{1}');", ID, HttpUtility.JavaScriptStringEncode(Content))
        End Sub
    End Class

    ''' <summary>
    ''' One deferred map setting, applied after the map and its layers exist; SetOption creates
    ''' these and BingMap.Render writes them near the end of the script.
    ''' </summary>
    Public Class MapOption
        Public Property OptionType As OptionTypesEnum
        Public Property OptionValue As String = ""

        Public Sub New()

        End Sub
        Public Sub New(ByVal oOptionType As OptionTypesEnum, ByVal oOptionValue As Object)
            OptionType = oOptionType
            ' OptionValue is inserted into the script as it stands, with no quoting, so it must
            ' already be valid JavaScript for its option: a number for Zoom, a MapTypeId member
            ' name for MapType, a location expression for Center.
            OptionValue = CStr(oOptionValue)
        End Sub

        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String)
            Select Case OptionType
                Case OptionTypesEnum.Zoom
                    ' Doubled braces become literal braces, so Zoom with "10" and RenderTo "map"
                    ' writes map.setOptions({zoom: 10});.
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{zoom: {1}}});", RenderTo, OptionValue)
                Case OptionTypesEnum.MapType
                    If UseGoogle Then
                        ' The value is appended to the provider's MapTypeId namespace, so
                        ' "SATELLITE" gives google.maps.MapTypeId.SATELLITE on Google and "road"
                        ' gives Microsoft.Maps.MapTypeId.road on Bing.
                        js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{mapTypeId: google.maps.MapTypeId.{1}}});", RenderTo, OptionValue)
                    Else
                        js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{mapTypeId: Microsoft.Maps.MapTypeId.{1}}});", RenderTo, OptionValue)
                    End If

                Case OptionTypesEnum.Center
                    ' setCenter receives OptionValue verbatim, for example "new
                    ' Microsoft.Maps.Location(47.6,-122.3)". An OptionType value outside the three
                    ' cases writes nothing.
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setCenter({1});", RenderTo, OptionValue)
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' A named JavaScript function whose body may contain the token &lt;map&gt;, which Render swaps
    ''' for the map variable name; the constructor registers the helper functions this way and
    ''' AddScript builds each one.
    ''' </summary>
    Public Class Script
        Public Property FunctionName As String = ""
        Public Property Arguements As String = ""
        Public Property Code As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal sFuncName As String)
            FunctionName = sFuncName
        End Sub

        Public Sub New(ByVal sFuncName As String, ByVal sArguements As String)
            FunctionName = sFuncName
            Arguements = sArguements
        End Sub

        Public Sub New(ByVal sFuncName As String, ByVal sArguements As String, ByVal sCode As String)
            FunctionName = sFuncName
            Arguements = sArguements
            Code = sCode
        End Sub

        ''' <summary>
        ''' Writes function Name(Args){Code}. The &lt;map&gt; replacement is stored back into Code,
        ''' so after the first render the token is gone and any later render reuses the replaced
        ''' text; with RenderTo "map", "return &lt;map&gt;.getCenter();" becomes "return
        ''' map.getCenter();".
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String)
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}({1})", FunctionName, Arguements)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("{")
            If UseNewLine Then
                js.AppendLine()
            End If
            Code = Code.Replace("<map>", RenderTo)
            js.Append(Code)
            ' No line break follows the closing brace, so the next script text starts on the same
            ' line; function declarations need no separator between them.
            js.Append("}")
        End Sub
    End Class

    ''' <summary>
    ''' A group of shapes of one kind, chosen by OfType. The Add methods that take a built pin,
    ''' polygon or polyline check OfType and throw on a mismatch; on Bing the layer ID becomes an
    ''' EntityCollection variable that holds the shapes.
    ''' </summary>
    Public Class Layer
        Public Property ID As String
        Public Property OfType As LayerType
        Public Property Bubble As Boolean = True
        ''' <summary>
        ''' Stored as a Boolean: both the constructor and BingMap.AddLayer convert the integer with
        ''' CBool, so 0 gives False and any other value True.
        ''' </summary>
        Public Property zIndex As Boolean = False
        Public Property SourceFile As String = ""
        ''' <summary>
        ''' Starts as IsNone; AddKML, AddAsriShape and AddDbf each set it together with SourceFile
        ''' and the private _fromFile flag.
        ''' </summary>
        Public Property SourceFileType As FileType = FileType.IsNone
        Private _fromFile As Boolean = False

        ''' <summary>
        ''' Both constructors create all three lists, so a new Layer has empty lists rather than
        ''' Nothing; the public setters can still replace a list.
        ''' </summary>
        Public Property Polylines As System.Collections.Generic.List(Of Polyline)
        Public Property Polygons As System.Collections.Generic.List(Of Polygon)
        Public Property Pushpins As System.Collections.Generic.List(Of PushPin)

        Public Property Description As String = ""
        Public Property DataLatField As String = ""
        Public Property DataLngField As String = ""
        Public Property DataPushpinIdField As String = ""
        Public Property DataIconField As String = ""
        Public Property DataDescField As String = ""
        Public Property Visible As Boolean = True
        ''' <summary>
        ''' When True, BingMap.Render fits the view to this layer's pushpins right after rendering
        ''' them; its polygons and polylines are not counted in those bounds.
        ''' </summary>
        Public Property SetToBounds As Boolean = False

        Public Sub New()
            Pushpins = New System.Collections.Generic.List(Of PushPin)
            Polylines = New System.Collections.Generic.List(Of Polyline)
            Polygons = New System.Collections.Generic.List(Of Polygon)
        End Sub

        Public Sub New(ByVal sID As String, ByVal sDescription As String, ByVal lOfType As LayerType, _
                       ByVal bBubble As Boolean, ByVal bVisible As Boolean, ByVal zIndex As Integer)
            Pushpins = New System.Collections.Generic.List(Of PushPin)
            Polylines = New System.Collections.Generic.List(Of Polyline)
            Polygons = New System.Collections.Generic.List(Of Polygon)
            Description = sDescription
            ID = sID
            OfType = lOfType
            Bubble = bBubble
            Visible = bVisible
            Me.zIndex = CBool(zIndex)
        End Sub

        ''' <summary>
        ''' Records a KML path and marks the layer as file-based. The path is stored as given, and
        ''' each of AddKML, AddAsriShape and AddDbf overwrites SourceFile and SourceFileType, so
        ''' only the latest call counts.
        ''' </summary>
        Public Sub AddKML(sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsKML
            _fromFile = True

        End Sub

        ''' <summary>
        ''' Same as AddKML, recording the path with the IsAsriShape file type.
        ''' </summary>
        Public Sub AddAsriShape(sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsAsriShape
            _fromFile = True

        End Sub

        ''' <summary>
        ''' Same as AddKML, recording the path with the IsDbf file type.
        ''' </summary>
        Public Sub AddDbf(sSourceFile As String)
            SourceFile = sSourceFile
            SourceFileType = FileType.IsDbf
            _fromFile = True

        End Sub

        ''' <summary>
        ''' A layer of another type throws a plain Exception naming the expected type; the list
        ''' accepts duplicate pins and duplicate IDs without checking.
        ''' </summary>
        Public Sub AddPushpin(nPushPin As PushPin)
            If OfType = LayerType.Pushpin Then
                Pushpins.Add(nPushPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Sub

        Public Sub AddPolygon(nPolygon As Polygon)
            If OfType = LayerType.Polygon Then
                Polygons.Add(nPolygon)
            Else
                Throw New Exception("The layer type is not of type polygon.")
            End If

        End Sub

        ''' <summary>
        ''' Builds a polygon from the given style, stores it on this layer and returns it so the
        ''' caller can add vertices with AddPoint. Shapes are turned into script only when the map
        ''' renders, so vertices added after this call still appear.
        ''' </summary>
        Public Function AddPolygon(sID As String, sDescription As String, cFillColor As Color, cStrokeColor As Color, _
                                   iStrokeThickness As Integer, sStrokeDashArray As String, _
                                   bZoomToPoints As Boolean) As Polygon
            Dim nPoly As New Polygon
            With nPoly
                .FillColor = cFillColor
                .StrokeColor = cStrokeColor
                .ID = sID
                .Description = sDescription
                .StrokeThickness = iStrokeThickness
                .StrokeDashArray = sStrokeDashArray
                .ZoomToPoints = bZoomToPoints
            End With
            Polygons.Add(nPoly)
            Return nPoly
        End Function

        ''' <summary>
        ''' Builds a polyline from the given style, stores it on this layer and returns it for
        ''' AddPoint calls; as with AddPolygon, the line is written to script only at render time.
        ''' </summary>
        Public Function AddPolyline(sID As String, sDescription As String, cStrokeColor As Color, _
                                    iStrokeThickness As Integer, sStrokeDashArray As String, _
                                    bZoomToPoints As Boolean) As Polyline
            Dim nPoly As New Polyline
            With nPoly
                .StrokeColor = cStrokeColor
                .ID = sID
                .Description = sDescription
                .StrokeThickness = iStrokeThickness
                .StrokeDashArray = sStrokeDashArray
                .ZoomToPoints = bZoomToPoints
            End With
            Polylines.Add(nPoly)
            Return nPoly
        End Function

        Public Sub AddPolyline(nPolyline As Polyline)
            If OfType = LayerType.Polyline Then
                Polylines.Add(nPolyline)
            Else
                Throw New Exception("The layer type is not of type polyline.")
            End If

        End Sub

        ''' <summary>
        ''' Goes through AddPushpin(PushPin), so the type check runs again there. The PushPin
        ''' constructor that takes text sets ShowText, so on Bing the text is drawn on the pin.
        ''' </summary>
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, _
                                   ByVal Lng As Double, ByVal Text As String) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, Text)
                AddPushpin(nPin)
                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function
        ''' <summary>
        ''' Passes an empty text: ShowText is still True, but PushPin.GetOptions writes no text
        ''' option because Text has length 0, and TextOffset is written alone.
        ''' </summary>
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, _
                                   ByVal Lng As Double) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, "")
                AddPushpin(nPin)
                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function

        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, _
                                   ByVal Lng As Double, Text As String, ByVal IconURL As String) As PushPin
            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, Text, IconURL)
                AddPushpin(nPin)
                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function

        ''' <summary>
        ''' Builds a pin whose title and tooltip are sToolTip and attaches an HTML info box at the
        ''' same coordinates. ShowInfoBoxOnClick defaults to True, so the box starts hidden (Visible
        ''' is Not True) and opens only on click. The box goes into the shared InfoBoxes list, so it
        ''' is rendered by the map most recently constructed on this thread.
        ''' </summary>
        Public Function AddPushpingWithInfoBox(ByVal sID As String, ByVal Lat As Double, _
                                               ByVal Lng As Double, ByVal sToolTip As String, ByVal IconURL As String, _
                                               ByVal sHTMLContent As String)
            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, "", IconURL)
                nPin.Title = sToolTip
                nPin.ShowToolTip = True
                nPin.ToolTip = sToolTip

                AddPushpin(nPin)

                ' The box's Description repeats the HTML, so on Bing both the description option
                ' and htmlContent carry the same text.
                Dim newBox As InfoBox = nPin.AddInfoBox(sHTMLContent, Not nPin.ShowInfoBoxOnClick, nPin.ShowInfoBoxOnClick)
                newBox.Description = sHTMLContent
                newBox.Lat = Lat
                newBox.Lng = Lng

                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function

        ''' <summary>
        ''' A pin with no text whose tooltip is used both as the Google marker title and as the img
        ''' title that PushPin.Render sets on Bing.
        ''' </summary>
        Public Function AddPushpingWithToolTip(ByVal sID As String, ByVal Lat As Double, _
                                               ByVal Lng As Double, ByVal sToolTip As String, ByVal IconURL As String)
            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, "", IconURL)
                nPin.Title = sToolTip
                nPin.ShowToolTip = True
                nPin.ToolTip = sToolTip

                AddPushpin(nPin)

                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function

        ''' <summary>
        ''' The Description argument becomes the info box's description, with an empty title. With
        ''' the optional arguments left at False the box starts hidden and, on Bing, shows on
        ''' mouseover and hides on mouseout; on Google a box that is not click-only opens as soon as
        ''' the map loads.
        ''' </summary>
        Public Function AddPushpin(ByVal sID As String, ByVal Lat As Double, _
                                   ByVal Lng As Double, ByVal Description As String, ByVal IconURL As String, Optional InfoBoxVisible As Boolean = False, Optional ShowOnClickOnly As Boolean = False) As PushPin

            If OfType = LayerType.Pushpin Then
                Dim nPin As New PushPin(sID, Lat, Lng, "", IconURL)
                AddPushpin(nPin)
                nPin.AddInfoBox("", Description, InfoBoxVisible, ShowOnClickOnly)
                Return (nPin)
            Else
                Throw New Exception("The layer type is not of type pushpin.")
            End If

        End Function
    End Class

    ''' <summary>
    ''' A closed shape drawn with the Bing Polygon class. Render has no Google branch and writes
    ''' Microsoft.Maps script; only the Bing branch of BingMap.Render renders polygons.
    ''' </summary>
    Public Class Polygon
        Public Property Points As System.Collections.Generic.List(Of Point)
        Public Property FillColor As Drawing.Color
        Public Property StrokeColor As Drawing.Color
        Public Property ID As String
        ''' <summary>
        ''' Non-empty by default, so outlines are dashed unless this is set to an empty string,
        ''' which drops the strokeDashArray option.
        ''' </summary>
        Public Property StrokeDashArray As String = "2 2 2 2"
        Public Property StrokeThickness As Integer = 0
        Public Property Visible As Boolean = True
        Public Property InfoBox As InfoBox
        Public Property ZoomToPoints As Boolean = False
        Public Property Description As String = ""


        ''' <summary>
        ''' Copies the vertices into a Bounds and renders it with RenderTo as the variable prefix,
        ''' so the bounds variable is named after the layer, not the polygon.
        ''' </summary>
        Private Sub SetBounds(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, MapName As String)
            Dim nBounds As New Bounds
            For Each pT As Point In Points
                nBounds.AddPoint(pT)
            Next
            nBounds.Render(js, RenderTo, MapName)
        End Sub

        ''' <summary>
        ''' RenderTo is the layer's collection variable and MapName the map variable. It writes the
        ''' vertex array, creates the polygon, pushes it into the layer, then defines IDshowPolygon
        ''' and IDhidePolygon, so ID must be a valid, page-unique JavaScript identifier. For ID
        ''' "lake" it declares lake_vertices, lake, lakeshowPolygon and lakehidePolygon.
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, ByVal MapName As String)
            Dim sb As New StringBuilder
            For Each pT As Point In Points
                If sb.Length > 0 Then
                    sb.Append(",")
                End If
                sb.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", pT.Lat.ToString(CultureInfo.InvariantCulture), pT.Lng.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then
                    js.AppendLine()
                End If
            Next
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_vertices = new Array({1});", ID, sb.ToString())
            If UseNewLine Then
                js.AppendLine()
            End If
            ' {{ and }} are literal braces around the options, giving new
            ' Microsoft.Maps.Polygon(lake_vertices, {fillColor: ..., strokeColor: ...});.
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Polygon({0}_vertices, {{{1}}});", ID, GetOptions())
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPolygon()", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("{")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("}")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePolygon()", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("{")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("}")
            If UseNewLine Then
                js.AppendLine()
            End If
            ' The view change comes after the polygon is pushed and covers only this polygon's
            ' vertices; a later shape with ZoomToPoints on the same map overrides it.
            If ZoomToPoints = True Then
                SetBounds(js, RenderTo, MapName)
            End If

        End Sub

        ''' <summary>
        ''' Builds the option object body. The fill uses the transparent form of GetARGB, so its
        ''' alpha is always 127 whatever FillColor.A is, while the stroke keeps its own alpha:
        ''' FillColor Blue and StrokeColor Black give fillColor: new
        ''' Microsoft.Maps.Color(127,0,0,255) and strokeColor: new Microsoft.Maps.Color(255,0,0,0).
        ''' </summary>
        Private Function GetOptions() As String

            Dim options As New StringBuilder
            options.AppendFormat(CultureInfo.InvariantCulture, "fillColor: new Microsoft.Maps.Color({0}),", GetARGB(FillColor, True))
            options.AppendFormat(CultureInfo.InvariantCulture, "strokeColor: new Microsoft.Maps.Color({0}),", GetARGB(StrokeColor))
            If Len(StrokeDashArray) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "strokeDashArray: '{0}',", StrokeDashArray)
            End If
            ' Boolean.ToString gives "True" or "False"; lower-casing turns it into a JavaScript
            ' literal.
            options.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString().ToLower())
            If Len(StrokeThickness) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "strokeThickness: {0},", StrokeThickness)
            End If

            Return RemDelim(options.ToString(), ",")

        End Function

        Public Sub New()
            Points = New System.Collections.Generic.List(Of Point)
        End Sub

        Public Sub New(sDescription As String)
            Points = New System.Collections.Generic.List(Of Point)
            Description = sDescription
        End Sub

        Public Sub AddPoint(Lat As Double, Lng As Double)
            Dim pT As New Point
            pT.Lat = Lat
            pT.Lng = Lng
            Points.Add(pT)
        End Sub
    End Class

    ''' <summary>
    ''' An open line drawn with the Bing Polyline class, built and rendered the same way as Polygon;
    ''' its Render also has no Google branch.
    ''' </summary>
    Public Class Polyline
        Public Property Points As System.Collections.Generic.List(Of Point)
        Public Property StrokeColor As Drawing.Color
        Public Property ID As String
        Public Property StrokeDashArray As String = "2 2 2 2"
        Public Property StrokeThickness As Integer = 5
        Public Property Visible As Boolean = True
        Public Property InfoBox As InfoBox
        Public Property ZoomToPoints As Boolean = False
        Public Property Description As String = ""
        Public Property StrokeOpacity As Double = 0.7
        Public Property StrokeWeight As Integer = 5
        Public Property FillColor As Drawing.Color
        Public Property FillOpacity As Double = 0.5

        ''' <summary>
        ''' The only constructors are this one and the parameterless one below; both create the
        ''' Points list, so it is empty rather than Nothing.
        ''' </summary>
        Public Sub New(sDescription As String)
            Points = New System.Collections.Generic.List(Of Point)
            Description = sDescription
        End Sub

        ''' <summary>
        ''' Renders the vertices as bounds under the layer's variable prefix, as Polygon does; it is
        ''' public here, so a caller may also invoke it directly with its own names.
        ''' </summary>
        Public Sub SetBounds(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, MapName As String)
            Dim nBounds As New Bounds
            For Each pT As Point In Points
                nBounds.AddPoint(pT)
            Next
            nBounds.Render(js, RenderTo, MapName)
        End Sub

        ''' <summary>
        ''' Same sequence as Polygon.Render, with showPolyline and hidePolyline functions; for ID
        ''' "route" it declares route_vertices, route, routeshowPolyline and routehidePolyline, so
        ''' ID must be a valid, page-unique identifier.
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            Dim sb As New StringBuilder
            For Each pT As Point In Points
                If sb.Length > 0 Then
                    sb.Append(",")
                End If
                sb.AppendFormat(CultureInfo.InvariantCulture, "new Microsoft.Maps.Location({0}, {1})", pT.Lat.ToString(CultureInfo.InvariantCulture), pT.Lng.ToString(CultureInfo.InvariantCulture))
                If UseNewLine Then
                    js.AppendLine()
                End If
            Next
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_vertices = new Array({1});", ID, sb.ToString())
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Polyline({0}_vertices, {{{1}}});", ID, GetOptions())
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPolyline()", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("{")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("}")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePolyline()", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("{")
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
            If UseNewLine Then
                js.AppendLine()
            End If
            js.Append("}")
            If UseNewLine Then
                js.AppendLine()
            End If
            If ZoomToPoints = True Then
                SetBounds(js, RenderTo, MapName)
            End If

        End Sub

        ''' <summary>
        ''' Sends stroke color, dash array, visibility and thickness only. The stroke keeps its own
        ''' alpha, so Color.Red gives strokeColor: new Microsoft.Maps.Color(255,255,0,0).
        ''' </summary>
        Private Function GetOptions() As String

            Dim options As New StringBuilder
            options.AppendFormat(CultureInfo.InvariantCulture, "strokeColor: new Microsoft.Maps.Color({0}),", GetARGB(StrokeColor))
            If Len(StrokeDashArray) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "strokeDashArray: '{0}',", StrokeDashArray)
            End If
            options.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString().ToLower())
            If Len(StrokeThickness) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "strokeThickness: {0},", StrokeThickness)
            End If

            Return RemDelim(options.ToString(), ",")

        End Function
        Public Sub New()
            Points = New System.Collections.Generic.List(Of Point)
        End Sub

        Public Sub AddPoint(Lat As Double, Lng As Double)
            Dim pT As New Point
            pT.Lat = Lat
            pT.Lng = Lng
            Points.Add(pT)
        End Sub
    End Class

    ''' <summary>
    ''' A popup tied to a pin through Pushpin, which holds the pin's script variable name. It
    ''' renders as a Bing Infobox or a Google InfoWindow; its content comes either from Title and
    ''' Description or from HTMLContent, which BuildContent can fill from the image, title,
    ''' description and link fields.
    ''' </summary>
    Public Class InfoBox
        Public Property ID As String
        Public Property Lat As Double
        Public Property Lng As Double
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Visible As Boolean = False
        ''' <summary>
        ''' Written inside new Microsoft.Maps.Point(...), so it must be two comma-separated numbers;
        ''' Height and Width are written bare and must therefore be numeric text.
        ''' </summary>
        Public Property Offset As String = "0, 10"
        Public Property Height As String = "70"
        Public Property Width As String = "250"
        Public Property ShowPointer As Boolean = True
        Public Property ShowCloseButton As Boolean = True
        Public Property zIndex As Integer = 0
        ''' <summary>
        ''' The pin's script variable name. It is inserted unquoted into options and handler calls,
        ''' so it must name a pin variable declared earlier in the script.
        ''' </summary>
        Public Property Pushpin As String = ""
        Public Property HTMLContent As String = ""
        Public Property ShowTitle As Boolean = False

        Public Property ShowOnClickOnly As Boolean = False
        Public Property ImageURL As String = ""
        Public Property LinkText As String = ""
        Public Property LinkURL As String = ""


        Public Sub New()
        End Sub

        'Populate the content of an infobox
        Public Sub BuildContent()
            Dim sb As New StringBuilder
            sb.AppendFormat(CultureInfo.InvariantCulture, "<div id=""{0}_Content"">", ID)
            If Len(ImageURL) > 0 Then
                sb.AppendFormat(CultureInfo.InvariantCulture, "<img src=""{0}"" alt="""">", ImageURL)
            End If
            If Len(Title) > 0 Then
                sb.AppendFormat(CultureInfo.InvariantCulture, "<h2>{0}</h2>", Title)
            End If
            If Len(Description) > 0 Then
                sb.AppendFormat(CultureInfo.InvariantCulture, "<p>{0}</p>", Description)
            End If
            If Len(LinkURL) > 0 And Len(LinkText) > 0 Then
                sb.AppendFormat(CultureInfo.InvariantCulture, "<p><a href=""{0}"">{1}</a></p>", LinkURL, LinkText)
            End If
            sb.Append("</div>")
            HTMLContent = sb.ToString
        End Sub

        ''' <summary>
        ''' RenderTo is the map variable. The pin named by Pushpin must already be declared, which
        ''' BingMap.Render arranges by writing all boxes after all layers.
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String)
            If UseGoogle Then

                ' On Google the window is created from GetOptions, which carries only HTMLContent
                ' as content.
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new google.maps.InfoWindow({{{1}}});",
                            ID, GetOptions())
                If UseNewLine Then
                    js.AppendLine()
                End If

                ' On Google, a click on the marker named in Pushpin opens this window on the map;
                ' otherwise the window opens on that marker as the map loads.
                If ShowOnClickOnly Then
                    ' {2} is the box and {0} the marker, so for pin "p1" this writes
                    ' google.maps.event.addListener(p1, 'click', function() {p1_Infobox.open(map,
                    ' p1);});.
                    js.AppendFormat(CultureInfo.InvariantCulture, "google.maps.event.addListener({0}, 'click', function() {{{2}.open({1}, {0});}});", Pushpin, RenderTo, ID)
                Else
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.open({1}, {2});", ID, RenderTo, Pushpin)
                End If
                If UseNewLine Then
                    js.AppendLine()
                End If
            Else

                ' Bing boxes get their own location variable from Lat and Lng; formatting with the
                ' invariant culture keeps 47.5 as 47.5 in the script.
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pnIboxLoc = new Microsoft.Maps.Location({1},{2});", ID, Lat, Lng)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Infobox({0}_pnIboxLoc, {{{1}}});", ID, GetOptions())
                If UseNewLine Then
                    js.AppendLine()
                End If

                ' Click-only boxes get one click handler; the others show on mouseover and hide on
                ' mouseout. The handlers name IDshowInfobox and IDhideInfobox, which are declared
                ' just below; function declarations are hoisted, so the references resolve. The
                ' handler variables are assigned without var and become globals named after the
                ' pin.
                If ShowOnClickOnly Then
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseClick = Microsoft.Maps.Events.addHandler({0}, 'click', {1}showInfobox);", Pushpin, ID)
                Else
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOver = Microsoft.Maps.Events.addHandler({0}, 'mouseover', {1}showInfobox);", Pushpin, ID)
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}_MouseOut = Microsoft.Maps.Events.addHandler({0}, 'mouseout', {1}hideInfobox);", Pushpin, ID)

                End If
                If UseNewLine Then
                    js.AppendLine()
                End If

                ' map_InforBoxes is declared by BingMap.Render before the box loop and pushed onto
                ' map.entities after it, so every Bing box joins that one collection.
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_InforBoxes.push({1});", RenderTo, ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showInfobox()", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hideInfobox()", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Copies the pin's tooltip into Description and its location, and derives the ID_Infobox
        ''' name used elsewhere; the box is not added to any list.
        ''' </summary>
        Public Sub New(ByVal oPin As PushPin)
            ID = oPin.ID & "_Infobox"
            Title = oPin.Title
            Description = oPin.ToolTip
            Visible = oPin.Visible
            Lat = oPin.Lat
            Lng = oPin.Lng
            Pushpin = oPin.ID
        End Sub

        ''' <summary>
        ''' ID stays Nothing here; BingMap.AddInfoBox(InfoBox) fills it from Pushpin when it is
        ''' empty.
        ''' </summary>
        Public Sub New(ByVal sTitle As String, ByVal sDescription As String, ByVal sPushPin As String, Optional ByVal zIndex As Integer = 0)
            Title = sTitle
            Description = sDescription
            Pushpin = sPushPin
            Me.zIndex = zIndex
        End Sub

        ''' <summary>
        ''' As the constructor above but with no title; zIndex defaults to 0, which GetOptions
        ''' writes as zIndex: 0 on Bing.
        ''' </summary>
        Public Sub New(ByVal sDescription As String, ByVal sPushPin As String, Optional ByVal zIndex As Integer = 0)
            Description = sDescription
            Pushpin = sPushPin
            Me.zIndex = zIndex
        End Sub

        ''' <summary>
        ''' On Google only HTMLContent is sent, as the content option; Title and Description are not
        ''' used there, so a Google box needs HTMLContent to show anything. On Bing the title is
        ''' written only when ShowTitle is True and the text is non-empty.
        ''' </summary>
        Private Function GetOptions() As String
            Dim options As New StringBuilder
            If UseGoogle Then

                If Len(HTMLContent) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "content: '{0}',", HttpUtility.JavaScriptStringEncode(HTMLContent))
                End If
            Else

                If ShowTitle = True Then
                    If Len(Title) > 0 Then
                        options.AppendFormat(CultureInfo.InvariantCulture, "title: '{0}',", HttpUtility.JavaScriptStringEncode(Title))
                    End If
                End If
                If Len(Description) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "description: '{0}',", HttpUtility.JavaScriptStringEncode(Description))
                End If
                options.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString().ToLower())
                If Len(Offset) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "offset: new Microsoft.Maps.Point({0}),", Offset)
                End If
                If Len(Height) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)
                End If
                If Len(Width) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)
                End If
                ' The pointer and close button options are written only when turned off, so a True
                ' value adds nothing to the object.
                If ShowPointer = False Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "showPointer: {0},", ShowPointer.ToString().ToLower())
                End If
                If ShowCloseButton = False Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "showCloseButton: {0},", ShowCloseButton.ToString().ToLower())
                End If
                options.AppendFormat(CultureInfo.InvariantCulture, "zIndex: {0},", zIndex.ToString())
                If Len(Pushpin) > 0 Then
                    ' Written without quotes, so the option holds the pin object itself rather
                    ' than its name.
                    options.AppendFormat(CultureInfo.InvariantCulture, "pushpin: {0},", Pushpin)
                End If
                If Len(HTMLContent) > 0 Then
                    ' Double quotes wrap this literal; JavaScriptStringEncode escapes double
                    ' quotes as well, so the HTML cannot end the string early.
                    options.AppendFormat(CultureInfo.InvariantCulture, "htmlContent: ""{0}"",", HttpUtility.JavaScriptStringEncode(HTMLContent))
                End If
            End If
            Return RemDelim(options.ToString(), ",")
        End Function

    End Class

    ''' <summary>
    ''' A single marker. On Bing it is rendered with its layer as the target collection; on Google
    ''' the marker attaches itself to the map through its options.
    ''' </summary>
    Public Class PushPin
        Public Property ID As String
        Public Property Lat As Double
        Public Property Lng As Double
        Public Property Text As String = ""
        ''' <summary>
        ''' Default icon size of 25 by 39 pixels; both are written as the width and height options
        ''' on Bing.
        ''' </summary>
        Public Property Width As Integer = 25
        Public Property Height As Integer = 39
        Public Property IconURL As String = ""
        Public Property Draggable As Boolean = False
        Public Property Visible As Boolean = True
        Public Property TextOffset As String = "0,10"
        Public Property ShowToolTip As Boolean = False
        Public Property ShowText As Boolean = False
        Public Property ToolTip As String = ""
        ''' <summary>
        ''' When MoveTo is set, Bing rendering centers the map on this pin at ZoomLevel, 11 unless
        ''' changed; with several such pins, the last one rendered sets the view.
        ''' </summary>
        Public Property MoveTo As Boolean = False
        Public Property ZoomLevel As Integer = 11
        ''' <summary>
        ''' Pixel offset written as new Microsoft.Maps.Point(10,10); it must be two comma-separated
        ''' numbers.
        ''' </summary>
        Public Property Anchor As String = "10,10"
        Public Property TypeName As String = ""
        Public Property HoverIconURL As String = ""
        Public Property Title As String = ""
        Public Property ImageURL As String = ""
        Public Property LinkText As String = ""
        Public Property LinkURL As String = ""
        ''' <summary>
        ''' Defaults to True; AddPushpingWithInfoBox and BingMap.AddInfoBox(PushPin) read it to
        ''' choose a click-only box over a hover box.
        ''' </summary>
        Public Property ShowInfoBoxOnClick As Boolean = True

        ''' <summary>
        ''' RenderTo is used only on Google, where the map option attaches the marker to that map;
        ''' Bing pins are pushed into their layer by Render instead.
        ''' </summary>
        Private Function GetOptions(Optional ByVal RenderTo As String = "") As String
            Dim options As New StringBuilder
            If UseGoogle Then

                ' The invariant culture formats the Doubles with a decimal point, so (51.5, -0.12)
                ' writes position: new google.maps.LatLng(51.5,-0.12).
                options.AppendFormat(CultureInfo.InvariantCulture, "position: new google.maps.LatLng({0},{1}),", Lat, Lng)
                options.AppendFormat(CultureInfo.InvariantCulture, "map: {0},", RenderTo)
                ' On Google the marker title comes from Title, not ToolTip, and only when
                ' ShowToolTip is on.
                If ShowToolTip = True Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "title: '{0}',", HttpUtility.JavaScriptStringEncode(Title))
                End If
                If Len(IconURL) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "icon: '{0}',", IconURL)
                End If
            Else

                ' Text and its offset are written only when ShowText is on, which every
                ' constructor taking text sets.
                If ShowText Then
                    If Len(Text) > 0 Then
                        options.AppendFormat(CultureInfo.InvariantCulture, "text: '{0}',", HttpUtility.JavaScriptStringEncode(Text))
                    End If
                    If Len(TextOffset) > 0 Then
                        options.AppendFormat(CultureInfo.InvariantCulture, "textOffset: new Microsoft.Maps.Point({0}),", TextOffset)
                    End If
                End If
                options.AppendFormat(CultureInfo.InvariantCulture, "visible: {0},", Visible.ToString().ToLower())
                ' A pin with a tooltip also takes its ID as a class, by which Render finds its image.
                Dim sTypeName As String = Trim(TypeName & If(ShowToolTip, " " & ID, ""))
                ' Example: TypeName "shop" with a tooltip on pin "p1" gives typeName: 'shop p1';
                ' with no TypeName it is 'p1', and with neither the option is dropped.
                If Len(sTypeName) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "typeName: '{0}',", sTypeName)
                End If
                options.AppendFormat(CultureInfo.InvariantCulture, "draggable: {0},", Draggable.ToString().ToLower())
                If Len(Anchor) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "anchor: new Microsoft.Maps.Point({0}),", Anchor)
                End If
                If Len(IconURL) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "icon: '{0}',", IconURL)
                End If
                If Len(HoverIconURL) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "hoverIcon: '{0}',", HoverIconURL)
                End If
                If Len(Width) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "width: {0},", Width)
                End If
                If Len(Height) > 0 Then
                    options.AppendFormat(CultureInfo.InvariantCulture, "height: {0},", Height)
                End If
            End If
            Return RemDelim(options.ToString(), ",")
        End Function

        ''' <summary>
        ''' On Google only the marker is declared. On Bing the pin gets a location variable, is
        ''' pushed into RenderTo (its layer collection), may get a tooltip and a view change, and
        ''' gets IDshowPushpin and IDhidePushpin functions. For ID "p1" the Bing script declares
        ''' p1_ppLoc, p1, p1showPushpin and p1hidePushpin, so ID must be a valid, page-unique
        ''' identifier.
        ''' </summary>
        Public Sub Render(ByVal js As System.Text.StringBuilder, ByVal RenderTo As String, ByVal MapName As String)

            If UseGoogle Then

                If UseNewLine Then
                    js.AppendLine()
                End If
                ' MapName is passed to GetOptions because it is the map variable the marker joins;
                ' the Google branch of BingMap.Render passes the map name as both arguments.
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new google.maps.Marker({{{1}}});", ID, GetOptions(MapName))
                If UseNewLine Then
                    js.AppendLine()
                End If

            Else

                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc = new Microsoft.Maps.Location({1},{2});", ID, Lat, Lng)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Pushpin({0}_ppLoc, {{{1}}});", ID, GetOptions())
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.push({1});", RenderTo, ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                If ShowToolTip = True Then
                    ' Sets the title of the img under the pin's element, which has the pin ID among
                    ' its classes. The layer is already on the map, so that element exists. A full
                    ' stop is appended, so "Depot" shows as "Depot.".
                    js.AppendFormat(CultureInfo.InvariantCulture, "$('.{0}').children('img').attr('title','{1}.');", ID, HttpUtility.JavaScriptStringEncode(ToolTip))
                End If
                If UseNewLine Then
                    js.AppendLine()
                End If
                If MoveTo = True Then
                    ' Uses this pin's own location variable, so it must stay after the ID_ppLoc
                    ' declaration above.
                    js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{center: {1}_ppLoc, zoom: {2}}});", MapName, ID, ZoomLevel)
                    If UseNewLine Then
                        js.AppendLine()
                    End If
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showPushpin()", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hidePushpin()", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Turning ShowToolTip on also adds the ID to typeName on Bing, which the jQuery tooltip
        ''' line in Render relies on to find the pin's image.
        ''' </summary>
        Public Sub SetToolTip(nTooltip As String)
            ShowToolTip = True
            ToolTip = nTooltip
        End Sub

        ''' <summary>
        ''' Turning ShowText on makes GetOptions write the text and its offset on Bing.
        ''' </summary>
        Public Sub SetText(nText As String)
            ShowText = True
            Text = nText

        End Sub

        Public Sub New()
        End Sub

        Public Sub New(sID As String, dLat As Double, dLng As Double)
            ID = sID
            Lat = dLat
            Lng = dLng
        End Sub

        ''' <summary>
        ''' Every constructor that takes text sets ShowText, even when the text is empty.
        ''' </summary>
        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            ShowText = True
        End Sub

        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String, sIconURL As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            ShowText = True
        End Sub

        ''' <summary>
        ''' Width and Height arrive as strings and go through CInt, which rounds halves to even, so
        ''' "25.5" becomes 26; text that is not numeric throws InvalidCastException.
        ''' </summary>
        Public Sub New(sID As String, dLat As Double, dLng As Double, sText As String, sIconURL As String, sWidth As String, sHeight As String)
            ID = sID
            Lat = dLat
            Lng = dLng
            Text = sText
            IconURL = sIconURL
            Width = CInt(sWidth)
            Height = CInt(sHeight)
            ShowText = True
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
            ShowText = True
        End Sub

        ''' <summary>
        ''' Creates the pin's box, named ID_Infobox, at the pin's location, and adds it to the
        ''' shared thread-static InfoBoxes list rather than a given map, so whichever BingMap was
        ''' constructed last on this thread renders it. The image and link are copied now, so call
        ''' AddImageToInfoBox and AddLinkToInfoBox before this.
        ''' </summary>
        Public Function AddInfoBox(sTitle As String, sDescription As String, bVisible As Boolean, ShowOnClickOnly As Boolean) As InfoBox
            Dim nBox As New InfoBox
            nBox.ID = ID & "_Infobox"
            nBox.Title = sTitle
            nBox.Description = sDescription
            nBox.Visible = bVisible
            nBox.Lat = Lat
            nBox.Lng = Lng
            nBox.Pushpin = ID
            nBox.ShowOnClickOnly = ShowOnClickOnly
            nBox.ImageURL = Me.ImageURL
            nBox.LinkText = Me.LinkText
            nBox.LinkURL = Me.LinkURL
            InfoBoxes.Add(nBox)
            Return nBox
        End Function

        ''' <summary>
        ''' HTML variant: the box gets HTMLContent instead of title and description, and its Lat and
        ''' Lng stay 0 until the caller sets them, as AddPushpingWithInfoBox does.
        ''' </summary>
        Public Function AddInfoBox(sHTMLContent As String, bVisible As Boolean, bShowOnClickOnly As Boolean) As InfoBox
            Dim nBox As New InfoBox
            'Adding Pushpin ID to Idnfobox to indicate which it is associated to
            nBox.ID = ID & "_Infobox"
            nBox.HTMLContent = sHTMLContent
            nBox.Visible = bVisible
            nBox.ShowOnClickOnly = bShowOnClickOnly
            nBox.Pushpin = ID
            nBox.ImageURL = Me.ImageURL
            nBox.LinkText = Me.LinkText
            nBox.LinkURL = Me.LinkURL
            InfoBoxes.Add(nBox)
            Return nBox
        End Function

        ''' <summary>
        ''' Hover box: hidden at first, shown on mouseover and hidden on mouseout, with the title
        ''' shown, the close button off and a width of 300. The image and link copied here are the
        ''' same values AddInfoBox already copied.
        ''' </summary>
        Public Function AddOnHoverInforBox(sTitle As String, sDescription As String) As InfoBox
            Dim nBox As InfoBox = AddInfoBox(sTitle, sDescription, False, False)
            nBox.ShowTitle = True
            nBox.ShowCloseButton = False
            nBox.ImageURL = Me.ImageURL
            nBox.LinkText = Me.LinkText
            nBox.LinkURL = Me.LinkURL
            nBox.Width = "300"

            Return nBox

        End Function

        ''' <summary>
        ''' Click box: hidden at first and opened by a click on the pin.
        ''' </summary>
        Public Function AddOnClickInforBox(sTitle As String, sDescription As String) As InfoBox
            Return AddInfoBox(sTitle, sDescription, False, True)
        End Function

        ''' <summary>
        ''' Only boxes added after this call pick up the image, since the Add methods copy it at
        ''' creation.
        ''' </summary>
        Public Sub AddImageToInfoBox(imgURL As String)
            Me.ImageURL = imgURL
        End Sub

        ''' <summary>
        ''' As with the image, only boxes added after this call receive the link.
        ''' </summary>
        Public Sub AddLinkToInfoBox(sLinkText As String, sLinkURL As String)
            Me.LinkText = sLinkText
            Me.LinkURL = sLinkURL

        End Sub

    End Class

    ''' <summary>
    ''' A plain coordinate pair; Bounds, Polygon and Polyline store these and format them with the
    ''' invariant culture.
    ''' </summary>
    Public Class Point
        Public Property Lat As Double
        Public Property Lng As Double
        Public Sub New()

        End Sub

        Public Sub New(Lat As Double, Lng As Double)
            Me.Lat = Lat
            Me.Lng = Lng
        End Sub
    End Class

#End Region

#Region "Enums"
    ''' <summary>
    ''' Member names are written verbatim after google.maps.MapTypeControlStyle.
    ''' </summary>
    Public Enum MapTypeControlStyleEnum
        DROPDOWN_MENU
        HORIZONTAL_BAR
    End Enum
    ''' <summary>
    ''' Shared by both providers; GetOptions and AddMapType decide which members each accepts and
    ''' how each name is spelled.
    ''' </summary>
    Public Enum MapTypeEnum
        Auto
        Road
        Aerial
        Birdseye
        Hybrid
        Satellite
        Terrain
        AerialHybrid
        Physical
        MapMakerNormal
        MapMakerHybrid
        MoonElevation
        MoonVisible
        MarsElevation
        MarsVisible
        MarsInfrared
        SkyVisible
        Satellite3D
    End Enum
    ''' <summary>
    ''' Member names are written verbatim after google.maps.NavigationControlStyle.
    ''' </summary>
    Public Enum NavigationControlStypeEnum
        SMALL
        ANDROID
        ZOOM_PAN
    End Enum
    Public Enum OptionTypesEnum
        Zoom
        MapType
        Center
    End Enum

    Public Enum LayerType
        Polyline
        Polygon
        Pushpin
    End Enum
    ''' <summary>
    ''' Layer's file methods set IsKML, IsAsriShape or IsDbf; IsNone is the starting value.
    ''' </summary>
    Public Enum FileType
        IsKML
        IsAsriShape
        IsNone
        IsDbf
        IsDataTable
        IsCSV
        IsGeoRSS
    End Enum

    ''' <summary>
    ''' Member names are written verbatim after google.maps.ControlPosition.
    ''' </summary>
    Public Enum PositionEnum
        BOTTOM
        BOTTOM_LEFT
        BOTTOM_RIGHT
        LEFT
        RIGHT
        TOP
        TOP_LEFT
        TOP_RIGHT
    End Enum
    ''' <summary>
    ''' Each name carries a leading X that GetOptions strips with Substring(1), so Xpointer becomes
    ''' the CSS cursor 'pointer'.
    ''' </summary>
    Public Enum DraggableCursorEnum
        Xcrosshair
        Xdefault
        Xhelp
        Xmove
        Xpointer
        Xtext
        Xwait
    End Enum
#End Region

#Region "Global Properites"
    ''' <summary>
    ''' The list of the map that this thread built last: every BingMap constructor starts a new one,
    ''' which that map keeps and renders after all layers. Pins add their boxes here, so each
    ''' request's pins reach the map that it built, and a map keeps its boxes when others are built.
    ''' </summary>
    Public Shared Property InfoBoxes As System.Collections.Generic.List(Of InfoBox)
        Get
            ' A ThreadStatic field is not initialized on each thread, so the getter creates the
            ' list lazily the first time a thread reads it.
            If _threadInfoBoxes Is Nothing Then _threadInfoBoxes = New System.Collections.Generic.List(Of InfoBox)
            Return _threadInfoBoxes
        End Get
        Set(value As System.Collections.Generic.List(Of InfoBox))
            _threadInfoBoxes = value
        End Set
    End Property
    ''' <summary>
    ''' One list per thread, so requests running on different threads do not share boxes.
    ''' </summary>
    <ThreadStatic> Private Shared _threadInfoBoxes As System.Collections.Generic.List(Of InfoBox)
    ''' <summary>
    ''' This map's own boxes; Render reads only this list. The constructor also makes it the
    ''' thread's InfoBoxes list, so boxes added through pins land here.
    ''' </summary>
    Private _infoBoxes As System.Collections.Generic.List(Of InfoBox)
    Public Property CustomizeOverlays As Boolean = False
    Public Property DisableKeyboardInput As Boolean = False
    Public Property ShowTraffic As Boolean = False
    Public Property UseBingTheme As Boolean = False
    Public Property Animate As Boolean = True
    Public Property LabelOverlayOff As Boolean = False
    Public Property DisableBirdseye As Boolean = False
    Public Property ShowBreadcrumb As Boolean = False
    Public Property DisableZooming As Boolean = False
    Public Property DisablePanning As Boolean = False
    Public Property ShowMapTypeSelector As Boolean = True
    Public Property EnableSearchLogo As Boolean = False
    Public Property EnableClickableLogo As Boolean = False
    ''' <summary>
    ''' Written as the Bing padding option.
    ''' </summary>
    Public Property Padding As Integer = 1
    Public Property AddPinAtClickPosition As Boolean = False
    Public Property DefaultPushPinOffset As String = "0, 0"
    ''' <summary>
    ''' Shared switch for readable script: every Render method checks it, and it only adds line
    ''' breaks without changing the statements.
    ''' </summary>
    Public Shared Property UseNewLine As Boolean = False
    Public Property ShowDashboard As Boolean = True
    Public Property DisableMouseInput As Boolean = False
    Public Property DisableTouchInput As Boolean = True
    Public Property DisableUserInput As Boolean = False
    Public Property FixedMapPosition As Boolean = False
    Public Property ShowCopyright As Boolean = False
    Public Property UseInertia As Boolean = False
    Public Property Lat As Double
    Public Property Lng As Double
    Public Property ShowScaleBar As Boolean = True
    ''' <summary>
    ''' Fills the v= parameter of the Bing script URL in OnPreRender.
    ''' </summary>
    Public Property ApiVersion As String = "7.0"
    ''' <summary>
    ''' Written as the Bing credentials option inside double quotes.
    ''' </summary>
    Public Property BingMapKey As String
    Public Property Width As String = "100%"
    Public Property Height As String = "100%"
    Public Property Zoom As Integer = 5
    Public Property MapType As MapTypeEnum = MapTypeEnum.Aerial

    Public Property ShowCurrentPosition As Boolean = False
    ''' <summary>
    ''' Created by the constructor, which adds the helper functions; Render adds provider-specific
    ''' ones and writes all of them.
    ''' </summary>
    Public Property Scripts As System.Collections.Generic.List(Of Script)
    Public Property Print As Boolean = False
    Private _boundsLatLngField As String
    Private _centerLatLngField As String
    Private _spanLatLngField As String
    Private curLngField As String = "curLngField"
    Private curLatField As String = "curLatField"
    ''' <summary>
    ''' Set by SetPoint and CenterAndZoom; when True, the Bing branch of Render writes a setView
    ''' with Lat, Lng and Zoom after the scripts.
    ''' </summary>
    Private bSetPosition As Boolean = False
    ''' <summary>
    ''' Holds the whole generated script after Render, which also registers it as the page's startup
    ''' script.
    ''' </summary>
    Public Property Result As String = ""
#End Region


#Region "Google Map Properties"
    Public Property DisableDefaultUI As Boolean = False
    Public Property EnableMapTypeControl As Boolean = True
    Public Property MapTypeControlStyle As MapTypeControlStyleEnum = MapTypeControlStyleEnum.HORIZONTAL_BAR
    Public Property MapTypeControlPosition As PositionEnum = PositionEnum.TOP_RIGHT
    ''' <summary>
    ''' Filled by AddMapType and written as the Google mapTypeIds array; left empty it writes
    ''' mapTypeIds: [].
    ''' </summary>
    Public Property VisibleMapTypeIds As System.Collections.Generic.List(Of String)
    Public Property EnableNavigationControl As Boolean = True
    Public Property NavigationControlPosition As PositionEnum = PositionEnum.TOP_LEFT
    Public Property NavigationControlStyle As NavigationControlStypeEnum = NavigationControlStypeEnum.ZOOM_PAN
    Public Property EnableScaleControl As Boolean = True
    Public Property EnableKeyboardShortcuts As Boolean = True
    Public Property DisableDoubleClickZoom As Boolean = False
    Public Property Draggable As Boolean = True
    Public Property EnableScrollwheel As Boolean = True
    Public Property EnableStreetViewControl As Boolean = True
    Public Property NoClear As Boolean = False
    Public Property BackgroundColor As Drawing.Color = Color.Gray
    Public Property DraggableCursor As DraggableCursorEnum = DraggableCursorEnum.Xpointer
    Public Property DraggableCursorURL As String = ""
    Public Property DraggingCursor As DraggableCursorEnum = DraggableCursorEnum.Xmove
    Public Property DraggingCursorURL As String = ""
#End Region

    ''' <summary>
    ''' Converts a MapTypeEnum to Google's MapTypeId spelling: Road becomes ROADMAP and other names
    ''' are upper-cased, so Terrain gives TERRAIN. Birdseye and Auto throw because no Google name is
    ''' mapped for them. Adding the same type twice lists it twice.
    ''' </summary>
    Public Sub AddMapType(ByVal sName As MapTypeEnum)
        Dim newTypeName As String
        Select Case sName
            Case MapTypeEnum.Birdseye, MapTypeEnum.Auto
                Throw New Exception("This MapType is not allowed for this map!")
            Case MapTypeEnum.Road
                newTypeName = "ROADMAP"
            Case Else
                newTypeName = sName.ToString.ToUpper
        End Select
        VisibleMapTypeIds.Add(newTypeName)
    End Sub

#Region "Methods apply to both maps"

    ''' <summary>
    ''' PinID is the pin's ID, not the box's; InfoboxContent.Render adds the _Infobox suffix.
    ''' </summary>
    Public Sub SetInfoBoxContent(PinID As String, sContent As String)
        Dim newContent As New InfoboxContent(PinID, sContent)
        InfoboxContents.Add(newContent)
    End Sub

    ''' <summary>
    ''' The value is stored as text and written unquoted when the map renders, so it must be valid
    ''' script for its option type.
    ''' </summary>
    Public Sub SetOption(oOptionType As OptionTypesEnum, oOptionValue As String)
        Dim nOption As New MapOption(oOptionType, oOptionValue)
        MapOptions.Add(nOption)

    End Sub

    ''' <summary>
    ''' Joins the code pieces into one function body with no separator, so each piece must close its
    ''' own statement: "if (days)" followed by "{" becomes "if (days){".
    ''' </summary>
    Public Sub AddScript(sFunctionName As String, sArguements As String, ParamArray CodePieces() As Object)
        Dim nScript As New Script(sFunctionName, sArguements)
        Dim sb As New StringBuilder
        For Each sPiece As String In CodePieces
            sb.Append(sPiece)
            If UseNewLine Then
                js.AppendLine()
            End If
        Next
        nScript.Code = sb.ToString()
        Scripts.Add(nScript)

    End Sub

    ''' <summary>
    ''' Declares RenderTo_GeolocationProvider for the map and asks it for the current position;
    ''' Render calls this only when ShowCurrentPosition is set.
    ''' </summary>
    Private Sub GetCurrentPosition(js As StringBuilder, RenderTo As String)
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_GeolocationProvider = new Microsoft.Maps.GeoLocationProvider({0});", RenderTo)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_GeolocationProvider.getCurrentPosition();", RenderTo)
        If UseNewLine Then
            js.AppendLine()
        End If

    End Sub

    ''' <summary>
    ''' Gives "A,R,G,B" for a Microsoft.Maps.Color constructor. With IsTransparent the alpha is
    ''' fixed at 127, so Color.Red gives "127,255,0,0" instead of "255,255,0,0".
    ''' </summary>
    Private Shared Function GetARGB(cc As [Color], Optional IsTransparent As Boolean = False) As String
        If IsTransparent Then
            Return String.Concat("127,", cc.R.ToString(), ",", cc.G.ToString(), ",", cc.B.ToString())
        Else
            Return String.Concat(cc.A.ToString(), ",", cc.R.ToString(), ",", cc.G.ToString(), ",", cc.B.ToString())
        End If
    End Function

    ''' <summary>
    ''' X2 writes each channel as two upper-case hex digits, so Color.Gray (128,128,128) gives
    ''' "#808080"; alpha is dropped.
    ''' </summary>
    Private Shared Function GetHEX(cc As Color) As String
        Return "#" & cc.R.ToString("X2") & cc.G.ToString("X2") & cc.B.ToString("X2")
    End Function

    ''' <summary>
    ''' Adds a box to this map's own list, unlike PushPin.AddInfoBox, which goes through the
    ''' thread-shared list; sID is the pin ID and becomes both Pushpin and the ID_Infobox name.
    ''' </summary>
    Public Overloads Function AddInfoBox(ByVal sID As String, ByVal Lat As Double, ByVal Lng As Double, ByVal sTitle As String, ByVal sDescription As String, ByVal bVisible As Boolean) As InfoBox
        Dim nBox As New InfoBox
        nBox.ID = sID & "_Infobox"
        nBox.Title = sTitle
        nBox.Description = sDescription
        nBox.Visible = bVisible
        nBox.Lat = Lat
        nBox.Lng = Lng
        nBox.Pushpin = sID
        _infoBoxes.Add(nBox)
        Return (nBox)
    End Function

    ''' <summary>
    ''' Built from the pin: its tooltip becomes the description and ShowInfoBoxOnClick decides click
    ''' or hover.
    ''' </summary>
    Public Overloads Function AddInfoBox(ByVal oPin As PushPin) As InfoBox
        Dim nBox As New InfoBox
        nBox.ID = oPin.ID & "_Infobox"
        nBox.Title = oPin.Title
        nBox.Description = oPin.ToolTip
        nBox.Visible = oPin.Visible
        nBox.Lat = oPin.Lat
        nBox.Lng = oPin.Lng
        nBox.Pushpin = oPin.ID
        nBox.ShowOnClickOnly = oPin.ShowInfoBoxOnClick
        _infoBoxes.Add(nBox)
        Return (nBox)
    End Function

    ''' <summary>
    ''' Fills a missing ID from Pushpin, so a box for pin "p1" becomes p1_Infobox, the name
    ''' InfoboxContent targets.
    ''' </summary>
    Public Overloads Sub AddInfoBox(ByVal nBox As InfoBox)
        If Len(nBox.ID) = 0 Then
            nBox.ID = nBox.Pushpin & "_Infobox"
        End If
        _infoBoxes.Add(nBox)
    End Sub

    ''' <summary>
    ''' Searches every layer, ignoring case, and removes only the first match. Stopping matters too:
    ''' the loop bounds are fixed when each loop starts, so going on after RemoveAt would index past
    ''' the shortened list.
    ''' </summary>
    Public Sub RemovePolyline(ByVal sID As String)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim nPolylines As Integer
        Dim curID As String
        For i = 0 To Layers.Count - 1
            ' For an empty list Count - 1 is -1, so the inner loop runs zero times.
            nPolylines = Layers(i).Polylines.Count - 1
            For j = 0 To nPolylines
                curID = Layers(i).Polylines(j).ID.ToLower()
                If sID.ToLower() = curID Then
                    'The User wants to delete this polyline
                    Layers(i).Polylines.RemoveAt(j)
                    'Exit sub since we should only be able to delete one polyline per ID
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same search as RemovePolyline but on Description, ignoring case; a Description of Nothing
    ''' would fail in ToLower.
    ''' </summary>
    Public Sub RemovePolylineByDescription(ByVal sDescription As String)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim nPolylines As Integer
        Dim curDescription As String
        For i = 0 To Layers.Count - 1
            nPolylines = Layers(i).Polylines.Count - 1
            For j = 0 To nPolylines
                curDescription = Layers(i).Polylines(j).Description.ToLower()
                If sDescription.ToLower() = curDescription Then
                    'The User wants to delete this polyline
                    Layers(i).Polylines.RemoveAt(j)
                    'Exit sub since we should only be able to delete one polyline per description
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same first-match, case-insensitive search as RemovePolyline; the pin's info boxes are
    ''' removed with it.
    ''' </summary>
    Public Sub RemovePushpin(ByVal sID As String)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim nPushpins As Integer
        Dim curID As String
        For i = 0 To Layers.Count - 1
            nPushpins = Layers(i).Pushpins.Count - 1
            For j = 0 To nPushpins
                curID = Layers(i).Pushpins(j).ID.ToLower()
                If sID.ToLower() = curID Then
                    'The User wants to delete this pushpin
                    RemoveInfoBoxesOf({Layers(i).Pushpins(j)})
                    ' Runs after the box cleanup above, which needed the pin while it was still at
                    ' index j.
                    Layers(i).Pushpins.RemoveAt(j)
                    'Exit sub since we should only be able to delete one pushpin per ID
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same first-match, case-insensitive search, over Polygons.
    ''' </summary>
    Public Sub RemovePolygon(ByVal sID As String)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim nPolygons As Integer
        Dim curID As String
        For i = 0 To Layers.Count - 1
            nPolygons = Layers(i).Polygons.Count - 1
            For j = 0 To nPolygons
                curID = Layers(i).Polygons(j).ID.ToLower()
                If sID.ToLower() = curID Then
                    'The User wants to delete this polygon
                    Layers(i).Polygons.RemoveAt(j)
                    'Exit sub since we should only be able to delete one polygon per ID
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same first-match search on Polygon.Description, ignoring case.
    ''' </summary>
    Public Sub RemovePolygonByDescription(ByVal sDescription As String)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim nPolygons As Integer
        Dim curDescription As String
        For i = 0 To Layers.Count - 1
            nPolygons = Layers(i).Polygons.Count - 1
            For j = 0 To nPolygons
                curDescription = Layers(i).Polygons(j).Description.ToLower()
                If sDescription.ToLower() = curDescription Then
                    'The User wants to delete this polygon
                    Layers(i).Polygons.RemoveAt(j)
                    'Exit sub since we should only be able to delete one polygon per description
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Also removes the boxes of the layer's pins. Exit For is needed because Layers.Count - 1 was
    ''' evaluated once, so continuing after RemoveAt would read past the end.
    ''' </summary>
    Public Sub RemoveLayer(ByVal sID As String)
        Dim i As Integer
        For i = 0 To Layers.Count - 1
            Dim CurID = Layers(i).ID.ToLower()
            If sID.ToLower() = CurID Then
                RemoveInfoBoxesOf(Layers(i).Pushpins)
                Layers.RemoveAt(i)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same as RemoveLayer but matched on Description, ignoring case.
    ''' </summary>
    Public Sub RemoveLayerByDescription(ByVal sDescription As String)
        Dim i As Integer
        For i = 0 To Layers.Count - 1
            Dim curDesc = Layers(i).Description.ToLower()
            If sDescription.ToLower() = curDesc Then
                RemoveInfoBoxesOf(Layers(i).Pushpins)
                Layers.RemoveAt(i)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Info boxes name their pin's script variable, so the boxes of pins that are taken away go too.
    ''' </summary>
    Private Sub RemoveInfoBoxesOf(ByVal pins As System.Collections.Generic.IEnumerable(Of PushPin))
        ' Compares the pin ID with each box's Pushpin using ordinary, case-sensitive equality;
        ' boxes made by PushPin.AddInfoBox carry the pin ID exactly.
        _infoBoxes.RemoveAll(Function(box) pins.Any(Function(pin) pin.ID = box.Pushpin))
    End Sub

    ''' <summary>
    ''' The layer is rendered in the order it is added, which is also the order its view changes
    ''' apply.
    ''' </summary>
    Public Sub AddLayer(ByVal nLayer As Layer)
        Layers.Add(nLayer)
    End Sub

    ''' <summary>
    ''' Creates an empty layer, adds it to this map and returns it for Add calls; zIndex goes
    ''' through CBool, so 0 gives False.
    ''' </summary>
    Public Function AddLayer(ByVal sID As String, ByVal sDescription As String, ByVal OfType As LayerType, _
                              ByVal bBubble As Boolean, ByVal zIndex As Integer, Optional ByVal bVisible As Boolean = True) As Layer
        Dim tmpLayer As New Layer
        With tmpLayer
            .ID = sID
            .Bubble = bBubble
            .zIndex = CBool(zIndex)
            .Visible = bVisible
            .OfType = OfType
            .Description = sDescription
        End With
        Layers.Add(tmpLayer)
        Return tmpLayer
    End Function
#End Region


    ''' <summary>
    ''' Builds the body of the map options object for the active provider, with each entry ending in
    ''' a comma that RemDelim trims from the last. An unsupported MapType throws before any script
    ''' is written.
    ''' </summary>
    Private Function GetOptions() As String

        Dim options As New StringBuilder
        If UseGoogle Then

            options.AppendFormat(CultureInfo.InvariantCulture, "zoom: {0},", Zoom)
            ' The invariant culture writes Lat and Lng with a decimal point, so (48.85, 2.35)
            ' gives new google.maps.LatLng(48.85,2.35).
            options.AppendFormat(CultureInfo.InvariantCulture, "center: new google.maps.LatLng({0},{1}),", Lat, Lng)

            Dim newMapTypeId As String
            Select Case MapType
                Case MapTypeEnum.Birdseye, MapTypeEnum.Auto
                    ' Birdseye and Auto throw on Google; Road maps to ROADMAP and other names are
                    ' upper-cased, so Hybrid gives HYBRID.
                    Throw New Exception("The MapType that you have specified is invalid for this map!")
                Case MapTypeEnum.Road
                    newMapTypeId = "ROADMAP"
                Case Else
                    newMapTypeId = MapType.ToString.ToUpper
            End Select

            options.AppendFormat(CultureInfo.InvariantCulture, "mapTypeId: google.maps.MapTypeId.{0},", newMapTypeId)

            options.AppendFormat(CultureInfo.InvariantCulture, "disableDefaultUI: {0},", DisableDefaultUI.ToString().ToLower())

            options.AppendFormat(CultureInfo.InvariantCulture, "mapTypeControl: {0},", EnableMapTypeControl.ToString().ToLower())

            ' Enum values formatted through AppendFormat give their member names, so the defaults
            ' write style: ...HORIZONTAL_BAR, position: ...TOP_RIGHT.
            options.AppendFormat(CultureInfo.InvariantCulture, "mapTypeControlOptions: {{style: google.maps.MapTypeControlStyle.{0}, position: google.maps.ControlPosition.{1}}},", MapTypeControlStyle.ToString(), MapTypeControlPosition)

            Dim maptypes As New StringBuilder
            For Each mt As String In VisibleMapTypeIds
                If maptypes.Length > 0 Then
                    maptypes.Append(",")
                End If
                maptypes.AppendFormat(CultureInfo.InvariantCulture, "google.maps.MapTypeId.{0}", mt)
            Next

            options.AppendFormat(CultureInfo.InvariantCulture, "mapTypeIds: [{0}],", maptypes.ToString())


            options.AppendFormat(CultureInfo.InvariantCulture, "navigationControl: {0},", EnableNavigationControl.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "navigationControlOptions: {{style: google.maps.NavigationControlStyle.{0}, position: google.maps.ControlPosition.{1}}},", NavigationControlStyle.ToString(), NavigationControlPosition)
            options.AppendFormat(CultureInfo.InvariantCulture, "scaleControl: {0},", EnableScaleControl.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "keyboardShortcuts: {0},", EnableKeyboardShortcuts.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableDoubleClickZoom: {0},", DisableDoubleClickZoom.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "draggable: {0},", Draggable.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "scrollwheel: {0},", EnableScrollwheel.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "streetViewControl: {0},", EnableStreetViewControl.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "noClear: {0},", NoClear.ToString().ToLower())
            ' GetHEX drops alpha, so the default Gray writes backgroundColor: '#808080'.
            options.AppendFormat(CultureInfo.InvariantCulture, "backgroundColor: '{0}',", GetHEX(BackgroundColor))

            ' A custom cursor URL takes precedence over the enum value.
            If Len(DraggableCursorURL) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "draggableCursor: '{0}',", DraggableCursorURL)
            Else
                options.AppendFormat(CultureInfo.InvariantCulture, "draggableCursor: '{0}',", DraggableCursor.ToString().Substring(1))
            End If

            If Len(DraggingCursorURL) > 0 Then
                options.AppendFormat(CultureInfo.InvariantCulture, "draggingCursor: '{0}',", DraggingCursorURL)
            Else
                options.AppendFormat(CultureInfo.InvariantCulture, "draggingCursor: '{0}',", DraggingCursor.ToString().Substring(1))
            End If

        Else

            ' Only these five types pass on Bing; the rest, such as Terrain, throw.
            options.AppendFormat(CultureInfo.InvariantCulture, "credentials: ""{0}"",", BingMapKey)

            Select Case MapType
                Case MapTypeEnum.Auto, MapTypeEnum.Birdseye, MapTypeEnum.Road, MapTypeEnum.Aerial, MapTypeEnum.Hybrid
                Case Else
                    Throw New Exception("The MapType that you have specified is invalid for this map!")
            End Select

            ' Lower-cased, so Aerial becomes Microsoft.Maps.MapTypeId.aerial.
            options.AppendFormat(CultureInfo.InvariantCulture, "mapTypeId: Microsoft.Maps.MapTypeId.{0},", MapType.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "zoom: {0},", Zoom.ToString())
            options.AppendFormat(CultureInfo.InvariantCulture, "center: new Microsoft.Maps.Location({0}, {1}),", Lat, Lng)
            options.AppendFormat(CultureInfo.InvariantCulture, "showScaleBar: {0},", ShowScaleBar.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "padding: {0},", Padding.ToString())
            options.AppendFormat(CultureInfo.InvariantCulture, "enableClickableLogo: {0},", EnableClickableLogo.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "enableSearchLogo: {0},", EnableSearchLogo.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "showDashboard: {0},", ShowDashboard.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "showMapTypeSelector: {0},", ShowMapTypeSelector.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disablePanning: {0},", DisablePanning.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableZooming: {0},", DisableZooming.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "showBreadcrumb: {0},", ShowBreadcrumb.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableBirdseye: {0},", DisableBirdseye.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "animate: {0},", Animate.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableKeyboardInput: {0},", DisableKeyboardInput.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableMouseInput: {0},", DisableMouseInput.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableTouchInput: {0},", DisableTouchInput.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "disableUserInput: {0},", DisableUserInput.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "fixedMapPosition: {0},", FixedMapPosition.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "showCopyright: {0},", ShowCopyright.ToString().ToLower())
            options.AppendFormat(CultureInfo.InvariantCulture, "useInertia: {0},", UseInertia.ToString().ToLower())
            ' Written only when set, so the default keeps the option out.
            If LabelOverlayOff Then
                options.Append("labelOverlay: Microsoft.Maps.LabelOverlay.hidden,")
            End If

            If UseBingTheme Then
                options.AppendFormat(CultureInfo.InvariantCulture, "theme: new Microsoft.Maps.Themes.BingTheme(),")
            End If

        End If
        Return RemDelim(options.ToString(), ",")

    End Function

    Public Property MapOptions As System.Collections.Generic.List(Of MapOption)

    ''' <summary>
    ''' Setting the point also sets bSetPosition, so the Bing script ends with a setView to this
    ''' center at the current Zoom.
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
    ''' Sets Zoom as well, which both the initial options and the later setView use.
    ''' </summary>
    Public Sub CenterAndZoom(ByVal Lat As Double, ByVal Lng As Double, ByVal ZoomLevel As Integer)
        Me.Lat = Lat
        Me.Lng = Lng
        Zoom = ZoomLevel
        bSetPosition = True

    End Sub

    ''' <summary>
    ''' Kept in ViewState, so a value set in one request survives postback; a missing entry reads as
    ''' an empty string.
    ''' </summary>
    <Bindable(True), Category("Appearance"), DefaultValue(""), Localizable(True)>
    Property Text() As String
        Get
            Dim s As String = CStr(ViewState("Text"))
            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property


    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' Registers the embedded scripts and adds a stylesheet link to the page head. Page.Header is
    ''' used directly, so the page needs a server-side head element.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)

        'Place Map.CSS reference in header
        Dim stylesheet As New HtmlControls.HtmlLink
        ' The link always goes into the head, but only the Bing branch gives it an href.
        stylesheet.Attributes.Add("type", "text/css")
        stylesheet.Attributes.Add("rel", "stylesheet")
        stylesheet.Attributes.Add("media", "all")
        ' jQuery and the print plugin are registered for both providers; printMap1 and the Bing
        ' tooltip line call jQuery.
        Me.Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "jquery-1.8.3.min.js")
        Me.Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "PrintElement.js")

        If UseGoogle Then

            Me.Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "gmap3.min.js")
            ' The include key keeps the API script from being registered twice on one page.
            Me.Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "GoogleMapsApi", String.Format(CultureInfo.InvariantCulture, GoogleMapControlHref, ApiVersion))

        Else
            stylesheet.Attributes.Add("href", "BingMaps.css")
            Me.Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingMaps.js")
            Me.Page.ClientScript.RegisterClientScriptResource(GetType(BingMap), "BingFromKML.js")
            Me.Page.ClientScript.RegisterClientScriptInclude(GetType(BingMap), "BingMapsApi", String.Format(CultureInfo.InvariantCulture, BingMapControlHref, ApiVersion))


        End If

        ' Added on every pre-render of the control, so each BingMap on a page adds its own link.
        Me.Page.Header.Controls.Add(stylesheet)

    End Sub

    ''' <summary>
    ''' Writes Text; Render below writes its own output and does not call the base rendering.
    ''' </summary>
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.Write(Text)

    End Sub

    ''' <summary>
    ''' Creates every list so none is Nothing, makes this map's box list the thread's InfoBoxes, and
    ''' registers the helper scripts that both providers share.
    ''' </summary>
    Public Sub New()
        js = New StringBuilder
        Layers = New System.Collections.Generic.List(Of Layer)
        _infoBoxes = New System.Collections.Generic.List(Of InfoBox)
        ' A map constructed later on the same thread takes over InfoBoxes, but this map still
        ' renders its own list through _infoBoxes.
        InfoBoxes = _infoBoxes
        Scripts = New System.Collections.Generic.List(Of Script)
        VisibleMapTypeIds = New System.Collections.Generic.List(Of String)
        MapOptions = New System.Collections.Generic.List(Of MapOption)
        InfoboxContents = New System.Collections.Generic.List(Of InfoboxContent)
        Result = ""

        ' Expiry is days times 24 * 60 * 60 * 1000 milliseconds, so 30 days adds 2,592,000,000 ms;
        ' with no days the cookie lasts for the session.
        AddScript("createCookie", "name, value, days", _
                  "if (days)", _
                  "{", _
                  "var date = new Date();", _
                  "date.setTime(date.getTime() + (days * 24 * 60 * 60 * 1000));", _
                  "var expires = ""; expires="" + date.toGMTString();", _
                  "}", _
                  "else var expires = """";", _
                  "document.cookie = name + ""="" + value + expires + ""; path=/""")
        ' Splits document.cookie on ';', trims leading spaces and returns the value after "name=",
        ' or null when no cookie matches.
        AddScript("readCookie", "name", _
                  "var nameEQ = name + ""="";", _
                  "var ca = document.cookie.split(';');", _
                  "for (var i = 0; i < ca.length; i++)", _
                  "{", _
                  "var c = ca[i];", _
                  "while (c.charAt(0) == ' ') c = c.substring(1, c.length);", _
                  "if (c.indexOf(nameEQ) == 0) return c.substring(nameEQ.length, c.length);", _
                  "}", _
                  "return null;")
        ' Copies the node's HTML into a new window, prints it when it loads and closes the window
        ' after one second.
        AddScript("printSelection", "node", _
                  "var content = node.innerHTML;", _
                  "var pwin = window.open('','print_content','width=100,height=100');", _
                  "pwin.document.open();", _
                  "pwin.document.write('<html><body onload=""window.print()"">'+content+'</body></html>');", _
                  "pwin.document.close();", _
                  "setTimeout(function(){pwin.close();},1000);")
        ' Looks the container up by the literal 'mapDiv', matching ContainerId.
        AddScript("printMap", "", "printSelection(document.getElementById('mapDiv'));return false;")
        ' Reads the "lat:lon:zoom" string that mapViewChanged stores, or null if it was never
        ' saved.
        AddScript("getLastPosition", "", "var lastloc = readCookie('LastLocation');", "return lastloc;")
        ' <map> is replaced by the map variable when the script renders.
        AddScript("SetZoom", "e", "<map>.setView({zoom:e});")
        AddScript("GetCenter", "", "return <map>.getCenter();")
        ' Uses the printElement plugin registered from PrintElement.js.
        AddScript("printMap1", "", "$('#mapDiv').printElement();")
    End Sub

    ' <summary>
    ' provide support to change polygon fillColor and strokeColor
    ' </summary>
    ' <param name="PolygonID">provide which polygon to change color.  only one polygon id can be send for each call.</param>
    ' <param name="FillColor">provide a new fill color in Hex format. default to 100% opacity</param>
    ' <param name="StrokeColor">provide a new stroke color in Hex format. default to 100% opacity</param>
    ' <remarks></remarks>
    Public Sub PolygonChangeColor(PolygonID As String, FillColor As Drawing.Color, StrokeColor As Drawing.Color)
        ' Builds the color change into a local builder and keeps it in ChangeColor; each call
        ' replaces the text, so only the last change is rendered. Only the Bing branch writes it,
        ' after all layers and boxes, so the polygon variable exists by then. Colors keep their
        ' own alpha, so Color.Red gives 255,255,0,0.
        Dim js As New StringBuilder
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_polygonToChange = {0};", PolygonID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "{0}_polygonToChange.setOptions({{fillColor: new Microsoft.Maps.Color({1}), strokeColor: new Microsoft.Maps.Color({2})}});", PolygonID, GetARGB(FillColor), GetARGB(StrokeColor))
        If UseNewLine Then
            js.AppendLine()
        End If
        ChangeColor = js.ToString

    End Sub
    ''' <summary>
    ''' Empty until PolygonChangeColor runs; Render writes it only when non-empty.
    ''' </summary>
    Dim ChangeColor As String = ""

    ''' <summary>
    ''' Created in the constructor and read by Render and the Remove methods.
    ''' </summary>
    Private Layers As System.Collections.Generic.List(Of Layer)
    Private InfoboxContents As System.Collections.Generic.List(Of InfoboxContent)


    ''' <summary>
    ''' Reads every row of a dBase file through the ODBC dBase driver. sPathName is the folder used
    ''' as SourceDB and must end with a path separator, since the table name is sPathName &amp;
    ''' sFileName: "C:\data\" and "roads.dbf" give 'C:\data\roads.dbf'.
    ''' </summary>
    Public Function ImportDBF(sPathName As String, sFileName As String) As DataTable
        Dim conn As OdbcConnection = Nothing
        Dim cmd As OdbcCommand
        Dim dbfTable As DataTable

        Try
            Dim tableName As String = sPathName & sFileName
            ' The name sits inside single quotes in the query, so a quote within it would end the
            ' literal; such names are refused.
            If tableName.IndexOf("'"c) >= 0 Then
                Throw New ArgumentException("The file name contains invalid characters.")
            End If
            conn = New OdbcConnection()
            conn.ConnectionString = "Driver={Microsoft dBase Driver (*.dbf)};SourceType=DBF;SourceDB=" & sPathName & ";Exclusive=No; NULL=NO;DELETED=NO;BACKGROUNDFETCH=NO;"
            conn.Open()
            cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT * FROM '" & tableName & "';"
            dbfTable = New DataTable()
            dbfTable.Load(cmd.ExecuteReader())
            ' Closed here on success; the Finally block closes it again, which the connection
            ' allows.
            conn.Close()
            Return dbfTable
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception with the same message.
            Throw New Exception(ex.Message)
        Finally
            ' A failed query or load releases the connection too.
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds two hidden inputs after the map div; the Google scripts SaveZoom and SaveCenter write
    ''' into them by these IDs.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()

        ' Added for user to set Zoom Value and Center Point Lat,Lng on user actions
        Dim zoomLevelField As New HtmlControls.HtmlInputHidden
        ' Must match the id that SaveZoom looks up with getElementById.
        zoomLevelField.ID = "zoomLevel"
        Me.Controls.Add(zoomLevelField)

        Dim centerPointField As New HtmlControls.HtmlInputHidden
        ' Must match the id that SaveCenter looks up with getElementById.
        centerPointField.ID = "centerLocation"
        Me.Controls.Add(centerPointField)

    End Sub


    Private Sub BingMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub BingMap_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
    End Sub

    ''' <summary>
    ''' Writes three variables named from ppParent and ppLocation: an offset point, a location and a
    ''' pushpin built with ppOptions. For parent "map" and location "1" they are map_ppOffset1,
    ''' map_ppLoc1 and map_pushpin1.
    ''' </summary>
    Private Sub PushpinBuilder(ppParent As String, ppLocation As String, ppOffSet As String, _
                                  ppLat As String, ppLng As String, ppOptions As String)
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppOffset{1} = new Microsoft.Maps.Point({2});", ppParent, ppLocation, ppOffSet)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_ppLoc{1} = new Microsoft.Maps.Location({2},{3});", ppParent, ppLocation, ppLat, ppLng)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_pushpin{1} = new Microsoft.Maps.Pushpin({0}_ppLoc{1}, {{{2}}});", ppParent, ppLocation, ppOptions)
        If UseNewLine Then
            js.AppendLine()
        End If
    End Sub


    ''' <summary>
    ''' Writes a function MapIDdisplayLatLong(e) whose body runs only when the event's target type
    ''' equals MapID, and declares MapIDpoint and MapIDloc from the event's pixel position.
    ''' </summary>
    Private Sub DisplayLatLongBuilder(ByVal MapID As String)
        js.AppendFormat(CultureInfo.InvariantCulture, "function {0}displayLatLong(e)", MapID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.Append("{")
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "if (e.targetType == ""{0}"")", MapID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.Append("{")
        If UseNewLine Then
            js.AppendLine()
        End If

        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}point = new Microsoft.Maps.Point(e.getX(), e.getY());", MapID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.AppendFormat(CultureInfo.InvariantCulture, "var {0}loc = e.target.tryPixelToLocation(point);", MapID)
        If UseNewLine Then
            js.AppendLine()
        End If
        js.Append("}")
        If UseNewLine Then
            js.AppendLine()
        End If
        js.Append("}")
        If UseNewLine Then
            js.AppendLine()
        End If
    End Sub

    ''' <summary>
    ''' Writes the container div and the hidden inputs, then builds the whole script in the order
    ''' each provider needs and registers it as the page's startup script. Each render call adds the
    ''' provider scripts to Scripts again.
    ''' </summary>
    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' The div id, size and absolute position come from ContainerId, Width and Height; the
        ' defaults fill the parent at 100% by 100%.
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ContainerId)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Position, "absolute")
        writer.RenderBeginTag(DefaultContainerTag)
        writer.RenderEndTag()
        ' Writes the hidden inputs from CreateChildControls after the div.
        RenderChildren(writer)

        If UseGoogle Then
            ' These store the zoom and center into the hidden inputs so a postback can read them.
            AddScript("SaveZoom", "", "document.getElementById('zoomLevel').value = <map>.getZoom();")
            AddScript("SaveCenter", "", "document.getElementById('centerLocation').value = <map>.getCenter();")
            js.AppendFormat(CultureInfo.InvariantCulture, "var mDiv = document.getElementById('{0}');", ContainerId)
            ' GetOptions runs before any map script is written, so an unsupported MapType throws
            ' here.
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_options = {{{1}}};", BingMapVariableName, GetOptions())
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new google.maps.Map(mDiv, {0}_options);", BingMapVariableName)

            Dim aScript As Script
            ' On Google the scripts come right after the map is created and before the markers.
            For Each aScript In Scripts
                aScript.Render(js, BingMapVariableName)
            Next

            For Each l As Layer In Layers
                If UseNewLine Then
                    js.AppendLine()
                End If
                For Each aPin As PushPin In l.Pushpins
                    ' The map name is passed as both layer and map, since Google markers attach to
                    ' the map directly.
                    aPin.Render(js, BingMapVariableName, BingMapVariableName)
                Next
                If l.SetToBounds = True Then
                    Dim bounds As New Bounds
                    For Each aPin As PushPin In l.Pushpins
                        bounds.AddPoint(aPin.Lat, aPin.Lng)
                    Next
                    ' The layer ID prefixes the bounds variable, so each layer gets its own.
                    bounds.Render(js, l.ID, BingMapVariableName)
                End If
            Next
            ' Boxes follow every marker, so the marker each box names is already declared.
            For Each nBox As InfoBox In _infoBoxes
                nBox.Render(js, BingMapVariableName)
            Next
            For Each op As MapOption In MapOptions
                op.Render(js, BingMapVariableName)
            Next
            ' Contents come after the boxes they set.
            For Each con As InfoboxContent In InfoboxContents
                con.Render(js)
            Next
            If Print Then js.Append("printMap1();")
            Result = js.ToString()
        Else

            ' Saves center and zoom to the LastLocation cookie for 30 days, as "lat:lon:zoom",
            ' whenever the view stops changing; the handler is attached further down.
            AddScript("mapViewChanged", "", _
                      "var curLocation = <map>.getCenter();",
                      "var curLat = curLocation.latitude;",
                      "var curLon = curLocation.longitude;",
                      "createCookie('LastLocation', curLat + ':' + curLon + ':' + map.getZoom(), 30);")

            ' Removes the entity that raised the event from map.entities.
            AddScript("removePin", "e", "var indexOfPinToRemove = <map>.entities.indexOf(e.target);", "<map>.entities.removeAt(indexOfPinToRemove);")
            AddScript("hideAllEntities", "", "<map>.entities.setOptions({visible:false});")
            AddScript("showAllEntities", "", "<map>.entities.setOptions({visible:true});")
            AddScript("SetCenter", "lat,lng", "var <map>_Center = new Microsoft.Maps.Location(lat,lng);", "<map>.setView({center: <map>_Center});")
            AddScript("GetMapEntity", "id", "return <map>.entities.get(id);")
            ' Used as a click handler only when AddPinAtClickPosition is set; it adds a default
            ' pin where the map was clicked.
            AddScript("addPin", "e", _
                      "if (e.targetType == ""<map>"")", _
                      "{", _
                      "var map_point = new Microsoft.Maps.Point(e.getX(), e.getY());", _
                      "var map_loc = e.target.tryPixelToLocation(map_point);", _
                      "var map_pin = new Microsoft.Maps.Pushpin(map_loc);", _
                      "<map>.entities.push(map_pin);", _
                      "}")
            AddScript("mapClicked", "e", _
                      "if (e.targetType == ""<map>"")", _
                      "{", _
                      "var map_point = new Microsoft.Maps.Point(e.getX(), e.getY());", _
                      "var map_loc = e.target.tryPixelToLocation(map_point);", _
                      "}")

            ' When the theme is on, everything up to the closing "}});" runs inside the module's
            ' load callback, so the map is created only after the theme module loads.
            If UseBingTheme Then
                js.Append("Microsoft.Maps.loadModule('Microsoft.Maps.Themes.BingTheme', { callback: function(){")
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If
            If ShowTraffic = True Then
                ' trafficLayer is assigned without var, so it becomes a global.
                js.AppendFormat(CultureInfo.InvariantCulture, "Microsoft.Maps.loadModule('Microsoft.Maps.Traffic', {{ callback: function() {{ trafficLayer = new Microsoft.Maps.Traffic.TrafficLayer({0});", BingMapVariableName)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append(" trafficLayer.show();}});")
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If

            ' The options object comes first because the map constructor reads it.
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_mapOptions = {{{1}}};", BingMapVariableName, GetOptions())
            If UseNewLine Then
                js.AppendLine()
            End If
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.Map(document.getElementById(""{1}""), {0}_mapOptions);", BingMapVariableName, ContainerId)
            If UseNewLine Then
                js.AppendLine()
            End If
            ' Each layer ID becomes a script variable holding a Microsoft.Maps.EntityCollection,
            ' and it is the prefix of <ID>showLayer and <ID>hideLayer. It must therefore be a
            ' valid, page-unique JavaScript identifier. It is pushed onto map.entities before its
            ' pins, polygons and polylines are pushed into it, so that each pin is drawn, and its
            ' tooltip can be set, as it is pushed.
            For Each l As Layer In Layers
                ' Layer visibility is set on the collection, so a hidden layer hides all its
                ' shapes at once.
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0} = new Microsoft.Maps.EntityCollection({{visible: {1}}});", l.ID, l.Visible.ToString().ToLower())
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({1});", BingMapVariableName, l.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                For Each aPin As PushPin In l.Pushpins
                    aPin.Render(js, l.ID, BingMapVariableName)
                Next
                If l.SetToBounds = True Then
                    Dim bounds As New Bounds
                    For Each aPin As PushPin In l.Pushpins
                        bounds.AddPoint(aPin.Lat, aPin.Lng)
                    Next
                    bounds.Render(js, l.ID, BingMapVariableName)

                End If
                For Each pg As Polygon In l.Polygons
                    pg.Render(js, l.ID, BingMapVariableName)
                Next
                For Each pl As Polyline In l.Polylines
                    pl.Render(js, l.ID, BingMapVariableName)
                Next
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}showLayer()", l.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:true}});", l.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "function {0}hideLayer()", l.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("{")
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setOptions({{visible:false}});", l.ID)
                If UseNewLine Then
                    js.AppendLine()
                End If
                js.Append("}")
                If UseNewLine Then
                    js.AppendLine()
                End If
            Next
            ' Declared before the box loop because each InfoBox.Render pushes into it.
            js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_InforBoxes = new Microsoft.Maps.EntityCollection();", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If
            For Each nBox As InfoBox In _infoBoxes
                nBox.Render(js, BingMapVariableName)
            Next
            ' Pushed after all boxes are in it and after every layer, so the boxes join the map
            ' after the shapes.
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}.entities.push({0}_InforBoxes);", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If
            ' Comes after the layers, so the polygon variable it names is already declared.
            If Len(ChangeColor) > 0 Then
                js.Append(ChangeColor)
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If

            ' mapClicked, addPin and mapViewChanged are declared further down by the Scripts loop.
            ' Function declarations are hoisted, so referring to them here works, but renaming
            ' any of these scripts breaks its handler.
            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_Click = Microsoft.Maps.Events.addHandler({0}, 'click', mapClicked);", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If
            ' A second click handler; both it and mapClicked run on each click.
            If AddPinAtClickPosition Then
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}_AddPin = Microsoft.Maps.Events.addHandler({0}, 'click', addPin);", BingMapVariableName)
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If

            js.AppendFormat(CultureInfo.InvariantCulture, "{0}_ViewChanged = Microsoft.Maps.Events.addHandler({0}, 'viewchangeend', mapViewChanged);", BingMapVariableName)
            If UseNewLine Then
                js.AppendLine()
            End If

            ' Runs after the handlers and before the scripts.
            If ShowCurrentPosition Then GetCurrentPosition(js, BingMapVariableName)

            ' On Bing the scripts come after the layers and handlers; the handlers above rely on
            ' hoisting to reach them.
            For Each script As Script In Scripts
                script.Render(js, BingMapVariableName)
            Next

            ' Written after everything else that moves the view except MapOptions, so it overrides
            ' the zoom from pins and bounds.
            If bSetPosition = True Then
                js.AppendFormat(CultureInfo.InvariantCulture, "var {0}_setPosition = new Microsoft.Maps.Location({1},{2});", BingMapVariableName, Lat, Lng)
                js.AppendFormat(CultureInfo.InvariantCulture, "{0}.setView({{center: {0}_setPosition, zoom: {1}}});", BingMapVariableName, Zoom)
                If UseNewLine Then
                    js.AppendLine()
                End If
            End If

            ' Options go last, so a Zoom or Center option overrides every earlier view change.
            For Each opt As MapOption In MapOptions
                opt.Render(js, BingMapVariableName)
            Next

            ' Print calls the map's own print function from here, inside the theme's callback where
            ' that function lives.
            If Print Then js.Append("printMap1();")

            ' Closes the theme callback opened at the start of the Bing script.
            If UseBingTheme Then
                js.Append("}});")
            End If
            Result = js.ToString()
        End If

        ' Registered under the key ContainerId for this type, so a second BingMap on the same page
        ' registers under the same key and its script is not added.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), ContainerId, Result, True)

    End Sub

End Class
