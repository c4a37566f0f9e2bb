Imports Bing = BingMaps.BingMaps

''' <summary>The BingMap control: its features, run on a page, then their rules.</summary>
Public Class BingMapTests

    ''' <summary>
    ''' Builds a Bing map with a fixed key, so each script can be matched against the literal
    ''' credentials "KEY". Passing google switches the shared provider flag for this map and for
    ''' every map built after it.
    ''' </summary>
    Private Shared Function NewMap(Optional google As Boolean = False) As Bing.BingMap
        ' UseGoogle and UseNewLine are Shared, so they are set on every call. Without this, a
        ' Google test would leave the next Bing test writing Google script.
        Bing.BingMap.UseGoogle = google
        ' With UseNewLine off, the script comes out as one unbroken line. That is why every
        ' expected string below joins its statements with no line breaks.
        Bing.BingMap.UseNewLine = False
        Return New Bing.BingMap With {.BingMapKey = "KEY"}
    End Function

    ''' <summary>The map's startup script after the page ran.</summary>
    Private Shared Function Script(map As Bing.BingMap) As String
        ' Result is read after the page has run, so it holds the script built by that render.
        RenderPage(map)
        Return map.Result
    End Function

    <Fact>
    Public Sub MapOnAPageWritesItsDivOptionsScriptsAndStyleSheet()
        Dim map As Bing.BingMap = NewMap()
        map.MapType = Bing.BingMap.MapTypeEnum.Hybrid
        map.Zoom = 7
        map.Lat = 47.5
        map.Lng = -122.25
        map.DisableZooming = True
        map.LabelOverlayOff = True
        ' UseBingTheme and ShowTraffic each wrap the rest of the script in a loadModule callback.
        ' The assertion on StartsWith shows the theme outermost and traffic inside it. EndsWith
        ' checks the theme callback's closing "}});".
        map.UseBingTheme = True
        map.ShowTraffic = True

        Dim html As String = RenderPage(map)

        Assert.Contains("<div id=""mapDiv"" style=""width:100%;height:100%;position:absolute;"">", html)
        ' [^/]* keeps the stylesheet link inside the head, because no closing tag may come between
        ' "<head>" and the link.
        Assert.Matches("<head>[^/]*<link type=""text/css"" rel=""stylesheet"" media=""all"" href=""BingMaps.css"" />", html)
        ' Bing mode puts four WebResource.axd script tags on the page, against three in the Google
        ' test. A changed registration therefore shows up as a count mismatch.
        Assert.Equal(4, Regex.Matches(html, "<script src=""WebResource.axd\?d=").Count)
        Assert.Contains("<script src=""https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v=7.0""", html)
        Assert.Contains(map.Result, html)
        Assert.StartsWith("Microsoft.Maps.loadModule('Microsoft.Maps.Themes.BingTheme', { callback: function(){Microsoft.Maps.loadModule('Microsoft.Maps.Traffic', { callback: function() { trafficLayer = new Microsoft.Maps.Traffic.TrafficLayer(map); trafficLayer.show();}});", map.Result)
        ' Options appear in a fixed order: credentials, mapTypeId, zoom, center. Hybrid becomes
        ' MapTypeId.hybrid, and Lat then Lng fill Location(47.5, -122.25), with a space after the
        ' comma.
        Assert.Contains("var map_mapOptions = {credentials: ""KEY"",mapTypeId: Microsoft.Maps.MapTypeId.hybrid,zoom: 7,center: new Microsoft.Maps.Location(47.5, -122.25),", map.Result)
        Assert.Contains("disableZooming: true,", map.Result)
        ' LabelOverlayOff writes labelOverlay hidden. The theme object is the last option, so it
        ' closes the list with no trailing comma.
        Assert.Contains("labelOverlay: Microsoft.Maps.LabelOverlay.hidden,theme: new Microsoft.Maps.Themes.BingTheme()};", map.Result)
        Assert.Contains("var map = new Microsoft.Maps.Map(document.getElementById(""mapDiv""), map_mapOptions);", map.Result)
        Assert.EndsWith("}});", map.Result)
    End Sub

    <Fact>
    Public Sub LayersAreCollectionsWithShowHideAndBoundsAndCanBeRemoved()
        Dim map As Bing.BingMap = NewMap()
        ' The five-argument AddLayer returns the new layer so pins can be added to it. Its ID
        ' "pins" becomes the JavaScript name of the EntityCollection pushed onto map.entities.
        Dim pins As Bing.BingMap.Layer = map.AddLayer("pins", "Sites", Bing.BingMap.LayerType.Pushpin, True, 0)
        pins.SetToBounds = True
        pins.AddPushpin("a", 1.5, 2)
        pins.AddPushpin("b", 3, 4.25)
        ' Two removal routes are tested. RemoveLayer("GONE") matches ID "gone" ignoring case, and
        ' RemoveLayerByDescription("old") matches "Old". The last assertion checks that neither
        ' name survives in any casing.
        map.AddLayer(New Bing.BingMap.Layer("gone", "", Bing.BingMap.LayerType.Polygon, True, True, 0))
        map.AddLayer("alsoGone", "Old", Bing.BingMap.LayerType.Polyline, True, 0, False)
        map.RemoveLayer("GONE")
        map.RemoveLayerByDescription("old")

        Dim js As String = Script(map)

        Assert.Contains("var pins = new Microsoft.Maps.EntityCollection({visible: true});map.entities.push(pins);var a_ppLoc", js)
        ' With SetToBounds, the layer's bounds are built from every pin location in the order
        ' added, then the view is set to them. Here (1.5, 2) and (3, 4.25) become the two Location
        ' arguments of fromLocations.
        Assert.Contains("var pins_bounds = Microsoft.Maps.LocationRect.fromLocations(new Microsoft.Maps.Location(1.5, 2),new Microsoft.Maps.Location(3, 4.25));map.setView({bounds: pins_bounds});", js)
        ' After the bounds come the layer's show and hide functions, named from the layer ID
        ' followed by showLayer or hideLayer. Each one toggles the collection's visible option.
        Assert.Contains("map.setView({bounds: pins_bounds});function pinsshowLayer(){pins.setOptions({visible:true});}function pinshideLayer(){pins.setOptions({visible:false});}", js)
        Assert.DoesNotContain("gone", js, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub PushpinsCarryTheirTextTooltipIconsAndPlace()
        Dim map As Bing.BingMap = NewMap()
        Dim layer As Bing.BingMap.Layer = map.AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0)
        ' The fourth argument "Depot" is written as the pin's text option.
        Dim labelled As Bing.BingMap.PushPin = layer.AddPushpin("labelled", 1, 2, "Depot")
        labelled.TypeName = "depotStyle"
        labelled.MoveTo = True
        labelled.SetToolTip("Main depot")
        Dim styled As New Bing.BingMap.PushPin("styled", 3, 4, "", "pin.gif", "30", "40", True) With {.HoverIconURL = "hover.gif"}
        styled.SetText("Styled")
        layer.AddPushpin(styled)
        layer.AddPushpin("plain", 5, 6)
        layer.AddPushpin("iconic", 7, 8, "", "icon.gif")
        layer.AddPushpingWithToolTip("tipped", 9, 10, "Tip", "tip.gif")
        layer.AddPushpin("removed", 11, 12)
        ' RemovePushpin searches the map's layers by pin ID ignoring case, so "REMOVED" finds
        ' "removed".
        map.RemovePushpin("REMOVED")

        Dim js As String = Script(map)

        ' Without icon sizes, the pin gets anchor (10,10), width 25, height 39 and textOffset
        ' (0,10). typeName joins TypeName and the ID with a space, so a class selector on the ID
        ' still finds the pin.
        Assert.Contains("var labelled_ppLoc = new Microsoft.Maps.Location(1,2);var labelled = new Microsoft.Maps.Pushpin(labelled_ppLoc, {text: 'Depot',textOffset: new Microsoft.Maps.Point(0,10),visible: true,typeName: 'depotStyle labelled',draggable: false,anchor: new Microsoft.Maps.Point(10,10),width: 25,height: 39});pins.push(labelled);", js)
        ' SetToolTip writes a jQuery title on the pin's img with a period appended, so "Main
        ' depot" becomes 'Main depot.'. MoveTo adds a setView to the pin's location at zoom 11.
        Assert.Contains("$('.labelled').children('img').attr('title','Main depot.');map.setView({center: labelled_ppLoc, zoom: 11});", js)
        ' The size strings "30" and "40" are written as the numbers 30 and 40. The eighth
        ' constructor argument True gives draggable: true, and HoverIconURL becomes hoverIcon.
        Assert.Contains("{text: 'Styled',textOffset: new Microsoft.Maps.Point(0,10),visible: true,draggable: true,anchor: new Microsoft.Maps.Point(10,10),icon: 'pin.gif',hoverIcon: 'hover.gif',width: 30,height: 40}", js)
        ' A pin without text leaves the text option out entirely, so its option list starts at
        ' textOffset.
        Assert.Contains("var plain = new Microsoft.Maps.Pushpin(plain_ppLoc, {textOffset: new Microsoft.Maps.Point(0,10),visible: true,draggable: false,", js)
        Assert.Contains("var iconic = new Microsoft.Maps.Pushpin(iconic_ppLoc, {textOffset: new Microsoft.Maps.Point(0,10),visible: true,draggable: false,anchor: new Microsoft.Maps.Point(10,10),icon: 'icon.gif',", js)
        ' Without a TypeName, typeName is just the ID, which is what the tooltip selector
        ' '.tipped' relies on.
        Assert.Contains("visible: true,typeName: 'tipped',", js)
        Assert.Contains("$('.tipped').children('img').attr('title','Tip.');", js)
        ' Every pin gets its own show and hide functions, named from the pin ID followed by
        ' showPushpin or hidePushpin.
        Assert.Contains("function plainshowPushpin(){plain.setOptions({visible:true});}function plainhidePushpin(){plain.setOptions({visible:false});}", js)
        Assert.DoesNotContain("removed", js)
    End Sub

    <Fact>
    Public Sub PolylinesJoinTheirPointsAndCanFitTheViewOrGo()
        Dim map As Bing.BingMap = NewMap()
        Dim layer As Bing.BingMap.Layer = map.AddLayer("lines", "", Bing.BingMap.LayerType.Polyline, True, 0)
        ' With ZoomToPoints, the layer's bounds are built from this line's points, here (1,2) and
        ' (3,4).
        Dim route As New Bing.BingMap.Polyline("Route") With {.ID = "route", .StrokeColor = Color.Red, .ZoomToPoints = True}
        route.AddPoint(1, 2)
        route.AddPoint(3, 4)
        layer.AddPolyline(route)
        ' AddPolyline returns the new line, so AddPoint can be chained onto it.
        layer.AddPolyline("dashed", "Dashed", Color.Blue, 2, "", False).AddPoint(5, 6)
        layer.AddPolyline("byId", "", Color.Blue, 2, "", False)
        layer.AddPolyline("byDescription", "Old road", Color.Blue, 2, "", False)
        ' RemovePolyline matches on ID and RemovePolylineByDescription on description, and both
        ' ignore case.
        map.RemovePolyline("BYID")
        map.RemovePolylineByDescription("OLD ROAD")

        Dim js As String = Script(map)

        ' Color.Red is written as Color(255,255,0,0), alpha first. This constructor-built line
        ' gets strokeDashArray '2 2 2 2' and thickness 5. The line built from AddPolyline's
        ' parameters has thickness 2 and no dash array.
        Assert.Contains("var route_vertices = new Array(new Microsoft.Maps.Location(1, 2),new Microsoft.Maps.Location(3, 4));var route = new Microsoft.Maps.Polyline(route_vertices, {strokeColor: new Microsoft.Maps.Color(255,255,0,0),strokeDashArray: '2 2 2 2',visible: true,strokeThickness: 5});lines.push(route);", js)
        Assert.Contains("function routeshowPolyline(){route.setOptions({visible:true});}function routehidePolyline(){route.setOptions({visible:false});}var lines_bounds = Microsoft.Maps.LocationRect.fromLocations(new Microsoft.Maps.Location(1, 2),new Microsoft.Maps.Location(3, 4));map.setView({bounds: lines_bounds});", js)
        Assert.Contains("var dashed = new Microsoft.Maps.Polyline(dashed_vertices, {strokeColor: new Microsoft.Maps.Color(255,0,0,255),visible: true,strokeThickness: 2});", js)
        Assert.DoesNotContain("byId", js)
        Assert.DoesNotContain("byDescription", js)
    End Sub

    <Fact>
    Public Sub PolygonsFillTheirAreaChangeColourAndCanGo()
        Dim map As Bing.BingMap = NewMap()
        Dim layer As Bing.BingMap.Layer = map.AddLayer("areas", "", Bing.BingMap.LayerType.Polygon, True, 0)
        ' Color.Green is (0,128,0). The fill is written with alpha 127, while the black stroke
        ' keeps 255.
        Dim area As New Bing.BingMap.Polygon("Field") With {.ID = "field", .FillColor = Color.Green, .StrokeColor = Color.Black}
        area.AddPoint(1, 2)
        area.AddPoint(3, 4)
        area.AddPoint(5, 2)
        layer.AddPolygon(area)
        layer.AddPolygon("byId", "", Color.Red, Color.Red, 1, "", False)
        layer.AddPolygon("byDescription", "Old field", Color.Red, Color.Red, 1, "", False)
        map.RemovePolygon("BYID")
        map.RemovePolygonByDescription("old FIELD")
        ' PolygonChangeColor takes the polygon ID, then the new fill and stroke. The change is
        ' written after map_InforBoxes is pushed, with alpha 255 for both: Blue becomes
        ' (255,0,0,255) and White (255,255,255,255).
        map.PolygonChangeColor("field", Color.Blue, Color.White)

        Dim js As String = Script(map)

        ' The constructor-built polygon is written with strokeThickness 0 and the same dash array
        ' as constructor-built polylines.
        Assert.Contains("var field = new Microsoft.Maps.Polygon(field_vertices, {fillColor: new Microsoft.Maps.Color(127,0,128,0),strokeColor: new Microsoft.Maps.Color(255,0,0,0),strokeDashArray: '2 2 2 2',visible: true,strokeThickness: 0});areas.push(field);", js)
        Assert.Contains("function fieldshowPolygon(){field.setOptions({visible:true});}function fieldhidePolygon(){field.setOptions({visible:false});}", js)
        Assert.Contains("map.entities.push(map_InforBoxes);var field_polygonToChange = field;field_polygonToChange.setOptions({fillColor: new Microsoft.Maps.Color(255,0,0,255), strokeColor: new Microsoft.Maps.Color(255,255,255,255)});", js)
        Assert.DoesNotContain("byId", js)
        Assert.DoesNotContain("byDescription", js)
    End Sub

    <Fact>
    Public Sub InfoBoxesOfEveryFormAttachToTheirPins()
        Dim map As Bing.BingMap = NewMap()
        Dim layer As Bing.BingMap.Layer = map.AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0)
        Dim clicked As Bing.BingMap.PushPin = layer.AddPushpin("clicked", 1, 2)
        clicked.AddImageToInfoBox("photo.jpg")
        clicked.AddLinkToInfoBox("More", "more.html")
        clicked.AddOnClickInforBox("Clicked", "Opens on click")
        layer.AddPushpin("hovered", 3, 4).AddOnHoverInforBox("Hovered", "Opens on hover")
        layer.AddPushpin("html", 5, 6).AddInfoBox("<b>Html</b>", True, False)
        ' AddPushpingWithInfoBox gives the pin both a tooltip and a box placed at the pin's own
        ' location, (7,8).
        layer.AddPushpingWithInfoBox("withBox", 7, 8, "Tip", "icon.gif", "<i>Box</i>")
        ' With the last two arguments True, the box is visible at once and also gets a click
        ' handler.
        layer.AddPushpin("described", 9, 10, "Description", "icon.gif", True, True)
        ' This box is placed by coordinates on the map itself, not attached to a layer pin.
        map.AddInfoBox("mapBox", 11, 12, "Title", "Text", True)
        ' AddInfoBox(pin) uses the pin's ToolTip as the box description.
        map.AddInfoBox(New Bing.BingMap.PushPin("fromPin", 13, 14) With {.ToolTip = "From a pin"})
        ' The three-argument InfoBox takes title, description and pin ID. The ID becomes
        ' "given_Infobox", which names its show and hide functions.
        map.AddInfoBox(New Bing.BingMap.InfoBox("Given", "A given box", "given"))
        Dim built As New Bing.BingMap.InfoBox With {.ID = "built", .Title = "Built", .Description = "Text", .ImageURL = "a.png", .LinkText = "Go", .LinkURL = "go.html"}
        ' BuildContent fills HTMLContent from the fields. It writes a div named from the ID plus
        ' "_Content", holding an img with empty alt, an h2 title, a description paragraph and a
        ' link paragraph.
        built.BuildContent()

        Dim js As String = Script(map)

        Assert.Equal("<div id=""built_Content""><img src=""a.png"" alt=""""><h2>Built</h2><p>Text</p><p><a href=""go.html"">Go</a></p></div>", built.HTMLContent)
        ' An on-click box sits at its pin, starts hidden, is 250 wide and 70 high with offset
        ' (0,10), and names its pin. The click handler calls the box's show function, and the box
        ' is pushed into map_InforBoxes.
        Assert.Contains("var clicked_Infobox_pnIboxLoc = new Microsoft.Maps.Location(1,2);var clicked_Infobox = new Microsoft.Maps.Infobox(clicked_Infobox_pnIboxLoc, {description: 'Opens on click',visible: false,offset: new Microsoft.Maps.Point(0, 10),height: 70,width: 250,zIndex: 0,pushpin: clicked});clicked_MouseClick = Microsoft.Maps.Events.addHandler(clicked, 'click', clicked_InfoboxshowInfobox);map_InforBoxes.push(clicked_Infobox);", js)
        ' A hover box is 300 wide, carries its title and has no close button. It shows on
        ' mouseover and hides on mouseout.
        Assert.Contains("{title: 'Hovered',description: 'Opens on hover',visible: false,offset: new Microsoft.Maps.Point(0, 10),height: 70,width: 300,showCloseButton: false,zIndex: 0,pushpin: hovered}", js)
        Assert.Contains("hovered_MouseOver = Microsoft.Maps.Events.addHandler(hovered, 'mouseover', hovered_InfoboxshowInfobox);hovered_MouseOut = Microsoft.Maps.Events.addHandler(hovered, 'mouseout', hovered_InfoboxhideInfobox);", js)
        Assert.Contains("visible: true,offset: new Microsoft.Maps.Point(0, 10),height: 70,width: 250,zIndex: 0,pushpin: html,htmlContent: ""\u003cb\u003eHtml\u003c/b\u003e""", js)
        Assert.Contains("var withBox_Infobox_pnIboxLoc = new Microsoft.Maps.Location(7,8);", js)
        Assert.Contains("$('.withBox').children('img').attr('title','Tip.');", js)
        Assert.Contains("{description: 'Description',visible: true,", js)
        Assert.Contains("described_MouseClick = Microsoft.Maps.Events.addHandler(described, 'click', described_InfoboxshowInfobox);", js)
        Assert.Contains("var mapBox_Infobox = new Microsoft.Maps.Infobox(mapBox_Infobox_pnIboxLoc, {description: 'Text',visible: true,", js)
        Assert.Contains("var fromPin_Infobox = new Microsoft.Maps.Infobox(fromPin_Infobox_pnIboxLoc, {description: 'From a pin',", js)
        Assert.Contains("var given_Infobox = new Microsoft.Maps.Infobox(given_Infobox_pnIboxLoc, {description: 'A given box',", js)
        Assert.Contains("function given_InfoboxshowInfobox(){given_Infobox.setOptions({visible:true});}function given_InfoboxhideInfobox(){given_Infobox.setOptions({visible:false});}", js)
    End Sub

    <Fact>
    Public Sub EachMapRendersTheInfoBoxesOfItsOwnPins()
        Dim map As Bing.BingMap = NewMap()
        ' Only the pin "mine" belongs to this map. One other map gets a boxed pin on another
        ' thread before mine gets its box, and another is built on this thread afterwards. The
        ' assertions require that neither of their boxes appears in this script.
        Dim pin As Bing.BingMap.PushPin = map.AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("mine", 1, 2)
        Dim otherRequest As New Threading.Thread(Sub() NewMap().AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("theirs", 3, 4).AddOnClickInforBox("t", "d"))
        otherRequest.Start()
        otherRequest.Join()
        pin.AddOnClickInforBox("t", "d")
        NewMap().AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("next", 5, 6).AddOnClickInforBox("t", "d")

        Dim js As String = Script(map)

        Assert.Contains("var mine_Infobox = ", js)
        Assert.DoesNotContain("theirs", js)
        Assert.DoesNotContain("var next", js)
    End Sub

    <Fact>
    Public Sub ViewIsSetLastAndOptionsAfterIt()
        Dim map As Bing.BingMap = NewMap()
        ' The center option holds the last position given, from CenterAndZoom: 10.25, 20.5. Its
        ' setView with zoom 9 is written next, then the SetOption calls in the order they were
        ' made.
        map.SetPoint(New Bing.BingMap.Point(1, 2))
        map.SetPoint(3.5, 4.5)
        map.CenterAndZoom(10.25, 20.5, 9)
        ' SetOption values are strings. "12" becomes setOptions({zoom: 12}), "aerial" is appended
        ' to MapTypeId., and the Center string goes unchanged into map.setCenter.
        map.SetOption(Bing.BingMap.OptionTypesEnum.Zoom, "12")
        map.SetOption(Bing.BingMap.OptionTypesEnum.MapType, "aerial")
        map.SetOption(Bing.BingMap.OptionTypesEnum.Center, "new Microsoft.Maps.Location(5, 6)")

        Dim js As String = Script(map)

        Assert.Contains("center: new Microsoft.Maps.Location(10.25, 20.5),", js)
        Assert.EndsWith("var map_setPosition = new Microsoft.Maps.Location(10.25,20.5);map.setView({center: map_setPosition, zoom: 9});" &
                        "map.setOptions({zoom: 12});map.setOptions({mapTypeId: Microsoft.Maps.MapTypeId.aerial});map.setCenter(new Microsoft.Maps.Location(5, 6));", js)
    End Sub

    <Fact>
    Public Sub ScriptsAreWrittenAsFunctionsOnTheMap()
        Dim map As Bing.BingMap = NewMap()
        ' AddScript takes a name, a parameter list and body pieces joined in order. Each "<map>"
        ' placeholder becomes the map variable "map", giving function zoomOut(step).
        map.AddScript("zoomOut", "step", "var z = <map>.getZoom() - step;", "<map>.setView({zoom: z});")
        ' AddPinAtClickPosition adds an addPin click handler beside mapClicked. addPin acts only
        ' when e.targetType is "map", turning the click pixel into a location for a new pin.
        map.AddPinAtClickPosition = True

        Dim js As String = Script(map)

        Assert.Contains("function zoomOut(step){var z = map.getZoom() - step;map.setView({zoom: z});}", js)
        Assert.Contains("map_Click = Microsoft.Maps.Events.addHandler(map, 'click', mapClicked);map_AddPin = Microsoft.Maps.Events.addHandler(map, 'click', addPin);", js)
        Assert.Contains("map_ViewChanged = Microsoft.Maps.Events.addHandler(map, 'viewchangeend', mapViewChanged);", js)
        ' createCookie turns days into milliseconds as days*24*60*60*1000. So the 30 days used by
        ' mapViewChanged give 2,592,000,000 ms for the "lat:lon:zoom" value stored under
        ' LastLocation.
        Assert.Contains("function createCookie(name, value, days){if (days){var date = new Date();date.setTime(date.getTime() + (days * 24 * 60 * 60 * 1000));var expires = ""; expires="" + date.toGMTString();}else var expires = """";document.cookie = name + ""="" + value + expires + ""; path=/""}", js)
        Assert.Contains("function readCookie(name){var nameEQ = name + ""="";", js)
        Assert.Contains("function getLastPosition(){var lastloc = readCookie('LastLocation');return lastloc;}", js)
        Assert.Contains("function mapViewChanged(){var curLocation = map.getCenter();var curLat = curLocation.latitude;var curLon = curLocation.longitude;createCookie('LastLocation', curLat + ':' + curLon + ':' + map.getZoom(), 30);}", js)
        Assert.Contains("function SetZoom(e){map.setView({zoom:e});}", js)
        Assert.Contains("function SetCenter(lat,lng){var map_Center = new Microsoft.Maps.Location(lat,lng);map.setView({center: map_Center});}", js)
        Assert.Contains("function GetCenter(){return map.getCenter();}", js)
        Assert.Contains("function GetMapEntity(id){return map.entities.get(id);}", js)
        Assert.Contains("function removePin(e){var indexOfPinToRemove = map.entities.indexOf(e.target);map.entities.removeAt(indexOfPinToRemove);}", js)
        Assert.Contains("function hideAllEntities(){map.entities.setOptions({visible:false});}function showAllEntities(){map.entities.setOptions({visible:true});}", js)
        Assert.Contains("function addPin(e){if (e.targetType == ""map""){var map_point = new Microsoft.Maps.Point(e.getX(), e.getY());var map_loc = e.target.tryPixelToLocation(map_point);var map_pin = new Microsoft.Maps.Pushpin(map_loc);map.entities.push(map_pin);}}", js)
        Assert.Contains("function mapClicked(e){if (e.targetType == ""map""){", js)
    End Sub

    <Fact>
    Public Sub CurrentPositionAsksTheGeolocationProvider()
        Dim map As Bing.BingMap = NewMap()
        map.ShowCurrentPosition = True

        ' ShowCurrentPosition creates a GeoLocationProvider on the map and asks it for the
        ' position straight away.
        Assert.Contains("var map_GeolocationProvider = new Microsoft.Maps.GeoLocationProvider(map);map_GeolocationProvider.getCurrentPosition();", Script(map))
    End Sub

    <Fact>
    Public Sub GoogleModeWritesMarkersWindowsAndTheFieldsThatSaveTheView()
        ' In Google mode with Zoom unset, the options show zoom 5 and Road becomes ROADMAP. LatLng
        ' is written as (47.6,-122.3), without the space the Bing Location has.
        Dim map As Bing.BingMap = NewMap(google:=True)
        map.MapType = Bing.BingMap.MapTypeEnum.Road
        map.Lat = 47.6
        map.Lng = -122.3
        ' Each AddMapType appends to mapTypeIds in the order added.
        map.AddMapType(Bing.BingMap.MapTypeEnum.Road)
        map.AddMapType(Bing.BingMap.MapTypeEnum.Satellite)
        Dim layer As Bing.BingMap.Layer = map.AddLayer("markers", "", Bing.BingMap.LayerType.Pushpin, True, 0)
        layer.SetToBounds = True
        Dim clicked As Bing.BingMap.PushPin = layer.AddPushpin("clicked", 47.6, -122.3)
        ' SetToolTip leaves no trace on the Google marker; only Title reaches the marker options.
        clicked.SetToolTip("Ignored")
        clicked.Title = "Clicked"
        ' AddInfoBox(content, False, True) opens the window through a click listener. The (True,
        ' False) call on "opened" opens it as soon as the script runs.
        clicked.AddInfoBox("<b>Click</b>", False, True)
        layer.AddPushpin("opened", 47.7, -122.1, "", "icon.png").AddInfoBox("<b>Open</b>", True, False)
        map.SetInfoBoxContent("opened", "New 'content'")
        ' The value "SATELLITE" is appended to google.maps.MapTypeId exactly as given.
        map.SetOption(Bing.BingMap.OptionTypesEnum.MapType, "SATELLITE")

        Dim html As String = RenderPage(map)
        Dim js As String = map.Result

        Assert.Contains("<script src=""https://maps.google.com/maps/api/js?sensor=false""", html)
        Assert.Equal(3, Regex.Matches(html, "<script src=""WebResource.axd\?d=").Count)
        ' The hidden fields zoomLevel and centerLocation follow the map div. SaveZoom and
        ' SaveCenter write the current view into them.
        Assert.Contains("</div><input name=""zoomLevel"" id=""zoomLevel"" type=""hidden"" /><input name=""centerLocation"" id=""centerLocation"" type=""hidden"" />", html)
        Assert.StartsWith("var mDiv = document.getElementById('mapDiv');var map_options = {zoom: 5,center: new google.maps.LatLng(47.6,-122.3),mapTypeId: google.maps.MapTypeId.ROADMAP,", js)
        Assert.Contains("mapTypeIds: [google.maps.MapTypeId.ROADMAP,google.maps.MapTypeId.SATELLITE],", js)
        Assert.Contains("backgroundColor: '#808080',draggableCursor: 'pointer',draggingCursor: 'move'};var map = new google.maps.Map(mDiv, map_options);", js)
        Assert.Contains("function SaveZoom(){document.getElementById('zoomLevel').value = map.getZoom();}function SaveCenter(){document.getElementById('centerLocation').value = map.getCenter();}", js)
        Assert.Contains("var clicked = new google.maps.Marker({position: new google.maps.LatLng(47.6,-122.3),map: map,title: 'Clicked'});", js)
        Assert.Contains("var opened = new google.maps.Marker({position: new google.maps.LatLng(47.7,-122.1),map: map,icon: 'icon.png'});", js)
        ' SetToBounds in Google mode builds a LatLngBounds from the marker positions and calls
        ' fitBounds.
        Assert.Contains("var markers_bounds = new google.maps.LatLngBounds(new google.maps.LatLng(47.6, -122.3),new google.maps.LatLng(47.7, -122.1));map.fitBounds(markers_bounds);", js)
        Assert.Contains("var clicked_Infobox = new google.maps.InfoWindow({content: '\u003cb\u003eClick\u003c/b\u003e'});google.maps.event.addListener(clicked, 'click', function() {clicked_Infobox.open(map, clicked);});", js)
        Assert.Contains("var opened_Infobox = new google.maps.InfoWindow({content: '\u003cb\u003eOpen\u003c/b\u003e'});opened_Infobox.open(map, opened);", js)
        Assert.EndsWith("map.setOptions({mapTypeId: google.maps.MapTypeId.SATELLITE});opened_Infobox.setContent('New \u0027content\u0027');", js)
    End Sub

    <Fact>
    Public Sub PrintCallsThePrintFunctionInsideTheMapScript()
        Dim map As Bing.BingMap = NewMap()
        map.UseBingTheme = True
        ' With the theme on, the printMap1() call is the last statement inside the theme callback,
        ' just before the closing "}});".
        map.Print = True

        Dim js As String = Script(map)

        Assert.Contains("function printSelection(node){var content = node.innerHTML;", js)
        Assert.Contains("function printMap(){printSelection(document.getElementById('mapDiv'));return false;}", js)
        Assert.Contains("function printMap1(){$('#mapDiv').printElement();}", js)
        Assert.EndsWith("printMap1();}});", js)
    End Sub

    <Fact>
    Public Sub GoogleModePrintsFromItsScriptToo()
        Dim map As Bing.BingMap = NewMap(google:=True)
        map.MapType = Bing.BingMap.MapTypeEnum.Road
        map.Print = True

        ' The Google script has no module callback, so the printMap1() call ends the whole script.
        Assert.EndsWith("printMap1();", Script(map))
    End Sub

    <Fact>
    Public Sub MapTypesOutsideEachMapsSetThrow()
        ' Satellite is invalid on a Bing map and Birdseye on a Google one; both are reported when
        ' the page renders. AddMapType(Auto) on a Google map throws at the moment it is called.
        Dim onBing As Bing.BingMap = NewMap()
        onBing.MapType = Bing.BingMap.MapTypeEnum.Satellite
        Assert.Equal("The MapType that you have specified is invalid for this map!", RenderError(onBing))

        Dim onGoogle As Bing.BingMap = NewMap(google:=True)
        onGoogle.MapType = Bing.BingMap.MapTypeEnum.Birdseye
        Assert.Equal("The MapType that you have specified is invalid for this map!", RenderError(onGoogle))
        Assert.Equal("This MapType is not allowed for this map!", Assert.ThrowsAny(Of Exception)(Sub() onGoogle.AddMapType(Bing.BingMap.MapTypeEnum.Auto)).Message)
    End Sub

    <Fact>
    Public Sub LayersTakeOnlyTheirOwnKind()
        ' The six-argument Layer constructor builds a polyline layer. Every pushpin and polygon
        ' overload then fails on it with its type's message.
        Dim layer As New Bing.BingMap.Layer("lines", "", Bing.BingMap.LayerType.Polyline, True, True, 0)

        Assert.Equal("The layer type is not of type pushpin.", Assert.ThrowsAny(Of Exception)(Sub() layer.AddPushpin("p", 1, 2)).Message)
        Assert.Equal("The layer type is not of type pushpin.", Assert.ThrowsAny(Of Exception)(Sub() layer.AddPushpin(New Bing.BingMap.PushPin("p", 1, 2))).Message)
        Assert.Equal("The layer type is not of type polygon.", Assert.ThrowsAny(Of Exception)(Sub() layer.AddPolygon(New Bing.BingMap.Polygon())).Message)
        For Each addPin As Action In New Action() {Sub() layer.AddPushpin("p", 1, 2, "", "i.gif"), Sub() layer.AddPushpin("p", 1, 2, "", "i.gif", True),
                                      Sub() layer.AddPushpingWithInfoBox("p", 1, 2, "", "i.gif", ""), Sub() layer.AddPushpingWithToolTip("p", 1, 2, "", "i.gif")}
            Assert.Equal("The layer type is not of type pushpin.", Assert.ThrowsAny(Of Exception)(addPin).Message)
        Next
        ' A pushpin layer refuses polylines in the same way.
        Dim pins As New Bing.BingMap.Layer("pins", "", Bing.BingMap.LayerType.Pushpin, True, True, 0)
        Assert.Equal("The layer type is not of type polyline.", Assert.ThrowsAny(Of Exception)(Sub() pins.AddPolyline(New Bing.BingMap.Polyline())).Message)
    End Sub

    <Fact>
    Public Sub RemovingTakesOnlyTheFirstMatchAcrossLayers()
        Dim map As Bing.BingMap = NewMap()
        ' The pins "twin" and "Twin" differ only in case. RemovePushpin("TWIN") removes just the
        ' first found in layer order, so "Twin" in the second layer keeps its pin and its infobox.
        map.AddLayer("first", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("twin", 1, 2).AddOnClickInforBox("t", "d")
        map.AddLayer("second", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("Twin", 3, 4).AddOnClickInforBox("t", "d")
        map.AddLayer("third", "same", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("inThird", 5, 6).AddOnHoverInforBox("t", "d")
        map.AddLayer("fourth", "SAME", Bing.BingMap.LayerType.Pushpin, True, 0)
        map.RemovePushpin("TWIN")
        ' When no pin matches, nothing is removed and no exception is thrown.
        map.RemovePushpin("nothing")
        ' Only the first layer whose description matches ignoring case is removed. "third" goes
        ' together with its pin, and "fourth", also described "SAME", stays.
        map.RemoveLayerByDescription("Same")

        Dim js As String = Script(map)

        Assert.DoesNotContain("var twin", js)
        Assert.Contains("var Twin_ppLoc = new Microsoft.Maps.Location(3,4);", js)
        Assert.Contains("var Twin_Infobox = ", js)
        Assert.DoesNotContain("var third =", js)
        Assert.DoesNotContain("inThird", js)
        Assert.Contains("var fourth =", js)
    End Sub

    <Fact>
    Public Sub InfoBoxesAreNamedAfterTheirPinAndShownOnlyAsAsked()
        Dim pin As New Bing.BingMap.PushPin("p1", 1, 2)
        ' Every route names the box from the pin ID plus "_Infobox". The two-argument InfoBox
        ' takes a description and then the pin ID.
        Dim click As Bing.BingMap.InfoBox = pin.AddOnClickInforBox("t", "d")
        Dim hover As Bing.BingMap.InfoBox = pin.AddOnHoverInforBox("t", "d")
        Dim fromPin As Bing.BingMap.InfoBox = NewMap().AddInfoBox(pin)
        Dim given As New Bing.BingMap.InfoBox("d", "p2")
        NewMap().AddInfoBox(given)

        Assert.Equal({"p1_Infobox", "p1_Infobox", "p1_Infobox", "p2_Infobox"}, {click.ID, hover.ID, fromPin.ID, given.ID})
        Assert.Equal({False, False}, {click.Visible, hover.Visible})
        ' Click boxes and AddInfoBox(pin) are click-only, while hover boxes are not. Both the
        ' click box and the hover box start hidden.
        Assert.Equal({True, False, True}, {click.ShowOnClickOnly, hover.ShowOnClickOnly, fromPin.ShowOnClickOnly})
    End Sub

    <Fact>
    Public Sub NumbersAreWrittenWithADotWhateverTheCulture()
        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator, yet every coordinate form must still be
        ' written with a dot. Finally restores the culture so later tests on this thread keep
        ' theirs.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim map As Bing.BingMap = NewMap()
            map.Lat = 47.5
            map.Lng = -122.25
            map.AddInfoBox("box", 1.5, 2.5, "t", "d", True)
            map.CenterAndZoom(3.5, 4.5, 6)

            Dim js As String = Script(map)

            Assert.Contains("center: new Microsoft.Maps.Location(3.5, 4.5),", js)
            Assert.Contains("var box_Infobox_pnIboxLoc = new Microsoft.Maps.Location(1.5,2.5);", js)
            Assert.Contains("var map_setPosition = new Microsoft.Maps.Location(3.5,4.5);", js)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub OptionListsEndWithoutATrailingComma()
        Dim map As Bing.BingMap = NewMap()
        map.AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("p", 1, 2).AddOnClickInforBox("t", "d")

        Dim js As String = Script(map)

        ' Each option list ends without a trailing comma: the map options end at useInertia, a pin
        ' at its height, and an infobox at its pushpin reference.
        Assert.Contains("useInertia: false};", js)
        Assert.Contains("width: 25,height: 39});", js)
        Assert.Contains("zIndex: 0,pushpin: p});", js)
        Assert.DoesNotContain(",}", js)
    End Sub

    <Fact>
    Public Sub HiddenLayersRemovedPinsAndClickedPinsWorkInChromium()
        ' The whole report string is compared, so every field in it must match exactly.
        Assert.Equal("pins:1 box:Still_opens shown:2 clicked:3", Report(Chromium(SiteUrl & "/tests/LayersMap.aspx")))
    End Sub

    <Fact>
    Public Sub GoogleModeAndAChangedPolygonRunInChromium()
        Dim googleReport As String = Report(Chromium(SiteUrl & "/tests/GoogleMap.aspx"))
        ' The saved center keeps every floating-point digit as the page reports it, so the
        ' expected string keeps them too.
        Assert.Equal("zoom:9 open:First window:First|Second,_changed saved:9(47.650000000000006,-122.19999999999999)", googleReport)

        Dim color As String = Chromium(SiteUrl & "/tests/ColorMap.aspx")
        ' The ColorMap page's HTML must contain a polygon element with class MapPolygon carrying
        ' exactly this fill and stroke.
        Assert.Contains("<polygon class=""MapPolygon""", color)
        Assert.Contains("fill=""rgba(0,128,0,1)"" stroke=""rgba(0,0,0,1)""", color)
        ' SetOption's zoom is the script's last statement.
        Assert.Contains("data-zoom=""4""", color)
    End Sub
End Class
