Imports Bing1 = BingMaps1.BingMaps

''' <summary>The BingMaps1 control: its features on a page, then the rules they rest on.</summary>
Public Class BingMaps1Tests

    ''' <summary>
    ''' The fixed ID "Main" makes variable names such as map_Main predictable. Turning off
    ''' UseNewLine matches the expected fragments below, which run statement into statement with no
    ''' line breaks.
    ''' </summary>
    Private Shared Function NewMap() As Bing1.BingMap
        Return New Bing1.BingMap With {.ID = "Main", .UseNewLine = False}
    End Function

    ''' <summary>
    ''' With UseClientID on, the map variable becomes map_ plus the ID. Here that is map_Main, with
    ''' options in map_Main_mapOptions, while the default div keeps the id mapDiv.
    ''' </summary>
    <Fact>
    Public Sub MapOnAPageWritesItsDivOptionsAndScripts()
        Dim map As Bing1.BingMap = NewMap()
        map.BingMapKey = "KEY"
        map.MapType = Bing1.BingMap.MapTypeIDEnum.Aerial
        map.Zoom = 9
        map.Latitude = 45.25
        map.Longitude = -122.75
        map.ShowScaleBar = False
        map.DisablePanning = True
        map.LabelOverlayOff = True
        map.UseClientID = True

        Dim html As String = RenderPage(map)

        Assert.Contains("<div id=""mapDiv"" style=""width:500px;height:500px;position:absolute;"">", html)
        ' Exactly two scripts must come from the page's web resources; the two external scripts
        ' are checked separately.
        Assert.Equal(2, Regex.Matches(html, "<script src=""WebResource.axd\?d=").Count)
        Assert.Contains("<script src=""https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v=7.0""", html)
        Assert.Contains("<script src=""https://ajax.aspnetcdn.com/ajax/jQuery/jquery-1.6.2.min.js""", html)
        ' The options object lists every setting in one fixed order, so this single string checks
        ' both order and values. Settings left alone keep their defaults, such as padding 1 and
        ' animate true. LabelOverlayOff = True becomes LabelOverlay.hidden, and the addPin module
        ' is registered before the options.
        Assert.Contains("Microsoft.Maps.moduleLoaded('addPin');var map_Main_mapOptions = {credentials: ""KEY"",mapTypeId: Microsoft.Maps.MapTypeId.aerial,zoom: 9,center: new Microsoft.Maps.Location(45.25, -122.75),showScaleBar: false,padding: 1,enableClickableLogo: false,enableSearchLogo: false,showDashboard: true,showMapTypeSelector: true,disablePanning: true,disableZooming: false,showBreadcrumb: false,disableBirdseye: false,animate: true,labelOverlay: Microsoft.Maps.LabelOverlay.hidden};", html)
        Assert.Contains("var map_Main = new Microsoft.Maps.Map(document.getElementById(""mapDiv""), map_Main_mapOptions);", html)
    End Sub

    ''' <summary>
    ''' Each AddPushPin overload is used once. With no size given, pins are 32 by 32 with the offset
    ''' Point(0, 5).
    ''' </summary>
    <Fact>
    Public Sub PushpinsOfEveryFormCarryTheirTooltip()
        Dim map As Bing1.BingMap = NewMap()
        map.AddPushPin("a", 1, 2)
        map.AddPushPin("b", 3, 4, "B text")
        map.AddPushPin("c", 5, 6, "C", "c.png")
        map.AddPushPin("d", 7, 8, "D", "d.png", "20", "30")
        map.AddPushPin("e", 9, 10, "E", "e.png", "20", "30", True)
        map.AddPushPin(New Bing1.BingMap.PushPin("f", 11.5, 12.5) With {.HTMLContent = "<b>F</b>", .Visible = False, .TextOffset = "1, 2"})

        Dim html As String = RenderPage(map)

        ' The tooltip is the pin's text plus a trailing period, set on the children of the element
        ' whose class is the pin name.
        Assert.Contains("var b_ppOffset = new Microsoft.Maps.Point(0, 5);var b_ppLoc = new Microsoft.Maps.Location(3,4);var b = new Microsoft.Maps.Pushpin(b_ppLoc, {visible: true,width: 32,height: 32,typeName: 'b',draggable: false,htmlContent: """"});map.entities.push(b);$('.b').children().attr('title','B text.');", html)
        ' Pin "a" has no text, yet still gets a title, which is just the period.
        Assert.Contains("$('.a').children().attr('title','.');", html)
        Assert.Contains("var c = new Microsoft.Maps.Pushpin(c_ppLoc, {visible: true,width: 32,height: 32,typeName: 'c',draggable: false,htmlContent: """",icon: 'c.png'});", html)
        ' Width and height are passed as strings ("20", "30") but are written as bare numbers in
        ' the options.
        Assert.Contains("var d = new Microsoft.Maps.Pushpin(d_ppLoc, {visible: true,width: 20,height: 30,typeName: 'd',draggable: false,htmlContent: """",icon: 'd.png'});", html)
        Assert.Contains("{visible: true,width: 20,height: 30,typeName: 'e',draggable: true,", html)
        Assert.Contains("var f_ppOffset = new Microsoft.Maps.Point(1, 2);var f_ppLoc = new Microsoft.Maps.Location(11.5,12.5);var f = new Microsoft.Maps.Pushpin(f_ppLoc, {visible: false,width: 32,height: 32,typeName: 'f',draggable: false,htmlContent: ""\u003cb\u003eF\u003c/b\u003e""});", html)
    End Sub

    ''' <summary>
    ''' With UseClientID off, the script names the map plainly as map. Each AddBounds call adds one
    ''' Location, in call order, to LocationRect.fromLocations, and the view is then fitted to that
    ''' rectangle.
    ''' </summary>
    <Fact>
    Public Sub BoundsFitTheViewAroundTheirPoints()
        Dim map As Bing1.BingMap = NewMap()
        map.AddBounds(45.5, -122.3)
        map.AddBounds(45.7, -122.7)

        Assert.Contains("var map_Boundaries = Microsoft.Maps.LocationRect.fromLocations(new Microsoft.Maps.Location(45.5, -122.3),new Microsoft.Maps.Location(45.7, -122.7));map.setView({bounds: map_Boundaries});", RenderPage(map))
    End Sub

    ''' <summary>
    ''' The colour strings go into Microsoft.Maps.Color as given, four components with alpha first.
    ''' Vertices keep the order of the AddPoint calls.
    ''' </summary>
    <Fact>
    Public Sub PolygonsTakeTheirColoursAndLaterChangeThem()
        Dim map As Bing1.BingMap = NewMap()
        Dim area As New Bing1.BingMap.Polygon With {.ID = "Area1", .FillColor = "100, 0, 150, 100", .StrokeColor = "255, 0, 0, 150"}
        area.AddPoint(1, 2)
        area.AddPoint(3, 4)
        area.AddPoint(5, 2)
        map.AddPolygon(area)
        ' The colour change is written after the polygon is pushed, through an _polygonToChange
        ' alias and setOptions. The page therefore draws the polygon first and then recolours it.
        map.PolygonChangeColor("Area1", "255, 200, 0, 0", "255, 0, 0, 0")

        Assert.Contains("var Area1_vertices = new Array(new Microsoft.Maps.Location(1, 2),new Microsoft.Maps.Location(3, 4),new Microsoft.Maps.Location(5, 2));" &
                        "var Area1_fillcolor = new Microsoft.Maps.Color(100, 0, 150, 100);var Area1_strokecolor = new Microsoft.Maps.Color(255, 0, 0, 150);" &
                        "var Area1 = new Microsoft.Maps.Polygon(Area1_vertices, {fillColor: Area1_fillcolor, strokeColor: Area1_strokecolor});map.entities.push(Area1);" &
                        "var Area1_polygonToChange = Area1;Area1_polygonToChange.setOptions({fillColor: new Microsoft.Maps.Color(255, 200, 0, 0), strokeColor: new Microsoft.Maps.Color(255, 0, 0, 0)});", RenderPage(map))
    End Sub

    <Fact>
    Public Sub InfoBoxesShowOnClickAndHoverAndHideOnMouseOutAndViewChange()
        Dim map As Bing1.BingMap = NewMap()
        map.AddPushPin("Pin1", 1, 2, "One")
        ' The last argument False makes the infobox start hidden (visible: false). Its offset
        ' refers to Pin1's height, so the pin's script must come first.
        map.AddInforBox("Pin1", 1, 2, "Title", "Body", False)
        ' Showing on click wires four handlers: click and mouseover show the box, while mouseout
        ' and a change of the map view hide it.
        map.PushPinShowOnClick("Pin1", "Pin1_Infobox")
        ' The long overload builds the infobox alongside the pin. Its trailing True gives visible:
        ' true, and its offset is Point(0.5, Pin2.getHeight()).
        map.AddPushPin("Pin2", 3, 4, "Two", "two.png", "20", "20", False, "Second", "Described", True)

        Dim html As String = RenderPage(map)

        Assert.Contains("var Pin1_Infobox_pnIboxLoc = new Microsoft.Maps.Location(1,2);var Pin1_Infobox = new Microsoft.Maps.Infobox(Pin1_Infobox_pnIboxLoc, {title: 'Title',description: 'Body',visible: false,offset: new Microsoft.Maps.Point(0, 5, Pin1.getHeight()),height: 100,width: 150,showPointer: true,showCloseButton: true,zIndex: 999});", html)
        Assert.Contains("Pin1_Click = Microsoft.Maps.Events.addHandler(Pin1, 'click', function () { Pin1_Infobox.setOptions({ visible:true }); });" &
                        "Pin1_MouseOver = Microsoft.Maps.Events.addHandler(Pin1, 'mouseover', function () { Pin1_Infobox.setOptions({ visible:true }); });" &
                        "Pin1_MouseOut = Microsoft.Maps.Events.addHandler(Pin1, 'mouseout', function () { Pin1_Infobox.setOptions({ visible:false }); });" &
                        "map_ViewChange = Microsoft.Maps.Events.addHandler(map, 'viewchange', function () { Pin1_Infobox.setOptions({ visible:false }); });map.entities.push(Pin1_Infobox);", html)
        Assert.Contains("{title: 'Second',description: 'Described',visible: true,offset: new Microsoft.Maps.Point(0.5, Pin2.getHeight()),", html)
        ' Besides the assigned handlers, the page must also hold a click handler followed directly
        ' by a viewchange handler, with no variable assignments.
        Assert.Contains("Microsoft.Maps.Events.addHandler(Pin1, 'click', function () { Pin1_Infobox.setOptions({ visible:true }); });Microsoft.Maps.Events.addHandler(map, 'viewchange', function () { Pin1_Infobox.setOptions({ visible:false }); });", html)
    End Sub

    ''' <summary>
    ''' With no ID set, each map's variable name is map_ plus its ClientID. The names are compared
    ''' after RenderPage, and the test expects the two maps to get different names. Each map's
    ''' viewchange handler must use its own variable name.
    ''' </summary>
    <Fact>
    Public Sub MapsWithoutAnIdTakeTheirNamesOnThePage()
        Dim maps As Bing1.BingMap() = {New Bing1.BingMap With {.UseClientID = True, .ContainerID = "one"}, New Bing1.BingMap With {.UseClientID = True, .ContainerID = "two"}}
        For Each map As Bing1.BingMap In maps
            map.PushPinShowOnClick("Pin", "Pin_Infobox")
        Next

        Dim html As String = RenderPage(maps)

        Assert.NotEqual(maps(0).BingMapVariableName, maps(1).BingMapVariableName)
        For Each map As Bing1.BingMap In maps
            Assert.Equal("map_" & map.ClientID, map.BingMapVariableName)
            Assert.Contains("Microsoft.Maps.Events.addHandler(" & map.BingMapVariableName & ", 'viewchange', function () { Pin_Infobox.setOptions({ visible:false }); });", html)
        Next
    End Sub

    ''' <summary>
    ''' AddEvent is called before AddPinAtClickPosition is set. Yet the click-to-add handler
    ''' (map_AddOnClick calling addPin) is written first, and the custom event text comes last, just
    ''' before the closing //]]&gt; of the script block.
    ''' </summary>
    <Fact>
    Public Sub EventsComeLastAndAClickCanAddAPin()
        Dim map As Bing1.BingMap = NewMap()
        map.AddEvent("Microsoft.Maps.Events.addHandler(map, 'dblclick', zoomIn);")
        map.AddPinAtClickPosition = True

        Assert.Contains("map_AddOnClick = Microsoft.Maps.Events.addHandler(map, 'click', addPin);Microsoft.Maps.Events.addHandler(map, 'dblclick', zoomIn);//]]>", RenderPage(map))
    End Sub

    ''' <summary>
    ''' SetPoint accepts a Point or two numbers and only moves the center. CenterAndZoom also sets
    ''' the zoom, which sits just before center in the options.
    ''' </summary>
    <Fact>
    Public Sub ViewTakesThePointAndZoomGiven()
        Dim map As Bing1.BingMap = NewMap()
        map.SetPoint(New Bing1.BingMap.Point(1.5, 2.5))
        Assert.Contains("center: new Microsoft.Maps.Location(1.5, 2.5),", RenderPage(map))

        map = NewMap()
        map.SetPoint(3.5, 4.5)
        Assert.Contains("center: new Microsoft.Maps.Location(3.5, 4.5),", RenderPage(map))

        map = NewMap()
        map.CenterAndZoom(5.5, 6.5, 12)
        Assert.Contains("zoom: 12,center: new Microsoft.Maps.Location(5.5, 6.5),", RenderPage(map))
    End Sub

    ''' <summary>
    ''' SetContainer makes HasContainer true and drops the generated mapDiv. The map is then built
    ''' in the named element, here "holder". UseClientID is off, so the variable is plain map even
    ''' though the ID is "Main".
    ''' </summary>
    <Fact>
    Public Sub ContainerAndVariableNameFollowTheirSettings()
        Dim given As Bing1.BingMap = NewMap()
        given.SetContainer("holder")
        Dim html As String = RenderPage(given)
        Assert.True(given.HasContainer)
        Assert.DoesNotContain("<div id=""mapDiv""", html)
        Assert.Contains("var map = new Microsoft.Maps.Map(document.getElementById(""holder""), map_mapOptions);", html)

        Dim unchanged As Bing1.BingMap = NewMap()
        ' An empty ContainerID counts as no container, so the default mapDiv is still written.
        unchanged.ContainerID = ""
        Assert.Contains("<div id=""mapDiv""", RenderPage(unchanged))
        Assert.False(unchanged.HasContainer)

        ' An explicit BingMapVariableName wins over the map_ plus ID name, even with UseClientID
        ' on, and also prefixes the options variable.
        Dim named As Bing1.BingMap = NewMap()
        named.UseClientID = True
        named.BingMapVariableName = "myMap"
        Assert.Contains("var myMap = new Microsoft.Maps.Map(document.getElementById(""mapDiv""), myMap_mapOptions);", RenderPage(named))
    End Sub

    ''' <summary>
    ''' DefaultPushPinOffset applies only to pins generated from a polygon's points. Those pins are
    ''' numbered from 1 and get empty options {}.
    ''' </summary>
    <Fact>
    Public Sub PolygonPinsComeFromThePolygonsPointsOrItsOwnPins()
        Dim map As Bing1.BingMap = NewMap()
        map.DefaultPushPinOffset = "-6, 28"
        ' With UseSamePoints, one pin is made per vertex. The explicit AddPushpin(9, 9) is not
        ' written: the expected text runs straight from Same_pushpin2 to Own_vertices.
        Dim same As New Bing1.BingMap.Polygon With {.ID = "Same", .FillColor = "1, 2, 3, 4", .StrokeColor = "1, 2, 3, 4", .UseSamePoints = True}
        same.AddPoint(1, 2)
        same.AddPoint(3, 4)
        same.AddPushpin(9, 9)
        Dim own As New Bing1.BingMap.Polygon With {.ID = "Own", .FillColor = "1, 2, 3, 4", .StrokeColor = "1, 2, 3, 4"}
        own.AddPoint(5, 6)
        ' A PushPin object added to a polygon keeps its own offset (0, 5), its options and its
        ' tooltip, not the default offset.
        own.AddPushpin(New Bing1.BingMap.PushPin("x", 7, 8, "Inside"))
        own.AddPushpin(9, 10)
        map.AddPolygon(same)
        map.AddPolygon(own)

        Dim html As String = RenderPage(map)

        Assert.Contains("var Same_polygonWithPins = new Microsoft.Maps.EntityCollection();map.entities.push(Same_polygonWithPins);Same_polygonWithPins.push(Same);" &
                        "var Same_ppOffset1 = new Microsoft.Maps.Point(-6, 28);var Same_ppLoc1 = new Microsoft.Maps.Location(1,2);var Same_pushpin1 = new Microsoft.Maps.Pushpin(Same_ppLoc1, {});Same_polygonWithPins.push(Same_pushpin1);" &
                        "var Same_ppOffset2 = new Microsoft.Maps.Point(-6, 28);var Same_ppLoc2 = new Microsoft.Maps.Location(3,4);var Same_pushpin2 = new Microsoft.Maps.Pushpin(Same_ppLoc2, {});Same_polygonWithPins.push(Same_pushpin2);var Own_vertices", html)
        Assert.Contains("var Own_ppOffset1 = new Microsoft.Maps.Point(0, 5);var Own_ppLoc1 = new Microsoft.Maps.Location(7,8);var Own_pushpin1 = new Microsoft.Maps.Pushpin(Own_ppLoc1, {visible: true,width: 32,height: 32,typeName: 'x',draggable: false,htmlContent: """"});" &
                        "Own_polygonWithPins.push(Own_pushpin1);$('.x').children().attr('title','Inside.');", html)
        Assert.Contains("Own_polygonWithPins.push(Own_pushpin2);", html)
        ' The unnamed pin from AddPushpin(9, 10) must not produce a tooltip with an empty class
        ' selector.
        Assert.DoesNotContain("$('.')", html)
    End Sub

    ''' <summary>
    ''' The sample page is loaded in Chromium, and the test checks the tooltip titles, the counts of
    ''' handled events, the map center (five decimals) and the polygon colours. Since
    ''' Microsoft.Maps.Color takes alpha first, Color(255, 200, 0, 0) renders as rgba(200,0,0,1).
    ''' </summary>
    <Fact>
    Public Sub ReadmeExampleRunsInChromium()
        Dim dom As String = Chromium(SiteUrl & "/tests/Map1.aspx")

        Assert.Equal("title:Sample_Location. areaPin:Inside_the_area. click:1 viewchange:0 hover:1 out:0 added:1", Report(dom))
        Assert.Contains("data-center=""45.60000,-122.50000""", dom)
        Assert.Contains("<polygon class=""MapPolygon"" points=", dom)
        Assert.Contains("fill=""rgba(200,0,0,1)"" stroke=""rgba(0,0,0,1)""", dom)
    End Sub
End Class
