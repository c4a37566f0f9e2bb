Imports Bing = BingMaps.BingMaps
Imports Bing1 = BingMaps1.BingMaps

''' <summary>
''' Pages that the chromium tests open through run.sh's server, against the stand-ins. Each builds
''' its map on the page's form in code, then a script acts on the page as a user would once it has
''' loaded and writes what it saw into the body's data-report attribute.
''' </summary>
Public MustInherit Class TestPage
    Inherits Page

    ''' <summary>
    ''' Registers a single startup script, keyed "steps" on TestPage, that runs the given JavaScript
    ''' on window load with a report array in scope. It then writes that array, joined by spaces,
    ''' into the body's data-report attribute, so each entry replaces its spaces with underscores to
    ''' stay one word.
    ''' </summary>
    Protected Sub AfterLoad(steps As String)
        ClientScript.RegisterStartupScript(GetType(TestPage), "steps",
            "window.addEventListener('load', function () { var report = []; " & steps &
            " document.body.setAttribute('data-report', report.join(' ')); });", True)
    End Sub
End Class

''' <summary>The BingMap control in Google mode: markers in a fitted layer, a window open at load and one on click.</summary>
Public Class GoogleMapPage
    Inherits TestPage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' UseGoogle is Shared by every BingMap, so each page sets it itself rather than inherit
        ' whatever the previously served page chose.
        Bing.BingMap.UseGoogle = True
        Dim map As New Bing.BingMap With {.Lat = 47.6, .Lng = -122.3, .MapType = Bing.BingMap.MapTypeEnum.Road}
        map.AddMapType(Bing.BingMap.MapTypeEnum.Road)
        map.AddMapType(Bing.BingMap.MapTypeEnum.Satellite)
        Dim layer As Bing.BingMap.Layer = map.AddLayer("markers", "", Bing.BingMap.LayerType.Pushpin, True, 0)
        ' The script's first report entry reads map.getZoom(), which shows the result of this
        ' fitting together with the Zoom option set below.
        layer.SetToBounds = True
        layer.AddPushpin("first", 47.6, -122.3).AddInfoBox("<b>First</b>", True, False)
        layer.AddPushpin("second", 47.7, -122.1).AddInfoBox("<b>Second</b>", False, True)
        ' Changes the second marker's window text after its info box was added, so the window
        ' opened by clicking that marker should show the changed text.
        map.SetInfoBoxContent("second", "<b>Second, changed</b>")
        map.SetOption(Bing.BingMap.OptionTypesEnum.Zoom, "9")
        Form.Controls.Add(map)
        ' windows() lists the text of every open info window. The script records it at load,
        ' clicks the second marker and records it again, then calls SaveZoom and SaveCenter and
        ' reports the zoomLevel and centerLocation field values.
        AfterLoad("var windows = function () { return Array.prototype.map.call(document.querySelectorAll('.gm-infowindow'), function (w) { return w.textContent.replace(/ /g, '_'); }).join('|'); };" &
                  "report.push('zoom:' + map.getZoom()); report.push('open:' + windows());" &
                  "document.querySelectorAll('.gm-marker')[1].click();" &
                  "report.push('window:' + windows());" &
                  "SaveZoom(); SaveCenter();" &
                  "report.push('saved:' + document.getElementById('zoomLevel').value + document.getElementById('centerLocation').value.replace(/ /g, ''));")
    End Sub
End Class

''' <summary>The BingMap control on Bing with a polygon whose colours PolygonChangeColor changes.</summary>
Public Class ColorMapPage
    Inherits TestPage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Bing.BingMap.UseGoogle = False
        Dim map As New Bing.BingMap With {.MapType = Bing.BingMap.MapTypeEnum.Road}
        ' The polygon is found later by its ID area1, not by the name passed to the constructor,
        ' and both colours start red so the change shows.
        Dim area As New Bing.BingMap.Polygon("area") With {.ID = "area1", .FillColor = Color.Red, .StrokeColor = Color.Red}
        area.AddPoint(10, 10)
        area.AddPoint(10, 20)
        area.AddPoint(20, 20)
        map.AddLayer("shapes", "", Bing.BingMap.LayerType.Polygon, True, 0).AddPolygon(area)
        map.PolygonChangeColor("area1", Color.Green, Color.Black)
        map.SetOption(Bing.BingMap.OptionTypesEnum.Zoom, "4")
        Form.Controls.Add(map)
    End Sub
End Class

''' <summary>
''' The BingMap control on Bing: a hidden layer, a pin and a layer removed with their info boxes, a
''' pin whose click box stays, and a pin added where the map is clicked.
''' </summary>
Public Class LayersMapPage
    Inherits TestPage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Bing.BingMap.UseGoogle = False
        Dim map As New Bing.BingMap With {.MapType = Bing.BingMap.MapTypeEnum.Road, .Zoom = 6, .AddPinAtClickPosition = True}
        ' The final False keeps this layer hidden at load, and the script later shows it by
        ' calling hiddenshowLayer.
        map.AddLayer("hidden", "", Bing.BingMap.LayerType.Pushpin, True, 0, False).AddPushpin("inHidden", 0, 0)
        Dim pins As Bing.BingMap.Layer = map.AddLayer("pins", "", Bing.BingMap.LayerType.Pushpin, True, 0)
        pins.AddPushpin("kept", 1, 1).AddOnClickInforBox("Kept", "Still opens")
        pins.AddPushpin("removed", 2, 2).AddOnClickInforBox("Removed", "Gone")
        map.AddLayer("gone", "", Bing.BingMap.LayerType.Pushpin, True, 0).AddPushpin("inGone", 3, 3).AddOnHoverInforBox("Gone", "Gone")
        ' Removing this pin, and then the whole gone layer after their info boxes were attached,
        ' leaves kept as the only pin with a click handler.
        map.RemovePushpin("removed")
        map.RemoveLayer("gone")
        Form.Controls.Add(map)
        ' The pin count is recorded at load, after the hidden layer is shown, and after a click on
        ' the map view at 100,100 with AddPinAtClickPosition on. The first element with a click
        ' handler opens kept's box, whose text is also recorded.
        AfterLoad("var count = function () { return document.querySelectorAll('[data-entity=pushpin]').length; };" &
                  "report.push('pins:' + count());" &
                  "document.querySelector('[data-events=click]').click(); report.push('box:' + document.querySelector('.Infobox').textContent.replace(/ /g, '_'));" &
                  "hiddenshowLayer(); report.push('shown:' + count());" &
                  "document.querySelector('.MapView').dispatchEvent(new MouseEvent('click', {bubbles: true, clientX: 100, clientY: 100})); report.push('clicked:' + count());")
    End Sub
End Class

''' <summary>
''' The BingMaps1 control as the README's example builds it, with a pin on its polygon and a
''' colour change.
''' </summary>
Public Class Map1Page
    Inherits TestPage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim BMap As New Bing1.BingMap
        BMap.ID = "BMap"
        BMap.HasContainer = False
        BMap.ShowScaleBar = True
        BMap.BingMapKey = "Your Bing Map Key from Microsoft.com is Placed Here"
        BMap.ApiVersion = "7.0"
        BMap.UseClientID = True
        BMap.Latitude = 45.5
        BMap.Longitude = -122.3
        BMap.MapType = Bing1.BingMap.MapTypeIDEnum.Road
        BMap.Zoom = 7
        BMap.Height = "500px"
        BMap.Width = "500px"
        BMap.Padding = 50
        BMap.DisablePanning = True
        BMap.DisableZooming = True
        ' DefaultPushPinOffset is read back below as the offset for both info boxes.
        BMap.DefaultPushPinOffset = "-6, 28"
        BMap.AddPushPin("Pin1", 45.5, -122.3, "Sample Location", "https://images.example/my_pin_graphic.png", "200", "200")
        ' Each location is added to the bounds next to its pin, so both 45.5,-122.3 and
        ' 45.7,-122.7 fall inside the bounds.
        BMap.AddBounds(45.5, -122.3)
        ' The title carries ClientID, which is BMap here because ID was set before this call.
        BMap.AddInforBox("Pin1", 45.5, -122.3, BMap.ClientID() & ":Title for Sample Location", "This body copy is shown in the Infobox Text Window", False, BMap.DefaultPushPinOffset())
        ' Both pins pass their own name with _Infobox appended as the box to show on click.
        BMap.PushPinShowOnClick("Pin1", "Pin1_Infobox")

        BMap.AddBounds(45.7, -122.7)
        BMap.AddPushPin("Pin2", 45.7, -122.7, "Sample Location 2", "https://images.example/my_pin_graphic.png", "200", "200")
        BMap.AddInforBox("Pin2", 45.7, -122.7, BMap.ClientID() & ":Title for Sample Location 2", "This body copy is shown in the Infobox Text Window 2", False, BMap.DefaultPushPinOffset())
        BMap.PushPinShowOnClick("Pin2", "Pin2_Infobox")

        Dim area As New Bing1.BingMap.Polygon With {.ID = "Area1", .FillColor = "100, 0, 150, 100", .StrokeColor = "255, 0, 0, 150"}
        area.AddPoint(45.5, -122.3)
        area.AddPoint(45.7, -122.7)
        area.AddPoint(45.7, -122.3)
        ' This pin hangs on the polygon instead of the map, and the script checks that its title
        ' reached the drawn pin.
        area.AddPushpin(New Bing1.BingMap.PushPin("AreaPin", 45.6, -122.4, "Inside the area"))
        BMap.AddPolygon(area)
        BMap.AddPinAtClickPosition = True
        ' The map is added through the form1 field below, where the other pages use Page.Form.
        form1.Controls.Add(BMap)

        ' This runs after the map is already on the form, whereas ColorMapPage changes its colours
        ' before adding its map.
        BMap.PolygonChangeColor("Area1", "255, 200, 0, 0", "255, 0, 0, 0")
        ' Box counts are recorded after a click on Pin1, a view change to zoom 8, and a mouseover
        ' and then a mouseout on Pin2. Finally the pin counts before and after a click on the map
        ' div's first child show how many pins AddPinAtClickPosition added.
        AfterLoad("var pin = function (id) { return document.querySelector('.' + id); };" &
                  "var boxes = function () { return document.querySelectorAll('.Infobox').length; };" &
                  "report.push('title:' + pin('Pin1').firstChild.title.replace(/ /g, '_'));" &
                  "report.push('areaPin:' + pin('AreaPin').firstChild.title.replace(/ /g, '_'));" &
                  "pin('Pin1').dispatchEvent(new MouseEvent('click')); report.push('click:' + boxes());" &
                  "map_BMap.setView({zoom: 8}); report.push('viewchange:' + boxes());" &
                  "pin('Pin2').dispatchEvent(new MouseEvent('mouseover')); report.push('hover:' + boxes());" &
                  "pin('Pin2').dispatchEvent(new MouseEvent('mouseout')); report.push('out:' + boxes());" &
                  "var pins = document.querySelectorAll('[data-entity=pushpin]').length;" &
                  "document.getElementById('mapDiv').firstChild.dispatchEvent(new MouseEvent('click', {bubbles: true, clientX: 100, clientY: 100}));" &
                  "report.push('added:' + (document.querySelectorAll('[data-entity=pushpin]').length - pins));")
    End Sub

    Protected WithEvents form1 As HtmlControls.HtmlForm
End Class
