' Sets up a Bing map control in the page's Load handler. It applies display options, the key and
' the size, then creates three layers (pushpin, polyline and polygon) and fills each one. Pushpins
' that need extra styling are built as objects and added to the first layer last. A print button
' sets the control's Print flag, and ASP.NET runs Load before postback click handlers, so the map
' is fully rebuilt before that flag is set.
Imports BingMaps.BingMaps.BingMap

Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the map on every request: display options and size, then three layers for pins, the
    ''' route line and the shaded area, then extra pins added to the first layer.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim __EVENTTARGET As String = Request.Params.Get(postEventSourceID)
        Dim __EVENTARGUMENT As String = Request.Params.Get(postEventArgumentID)

        BingMap1.UseBingTheme = True
        BingMap1.ShowTraffic = False
        BingMap1.ShowCopyright = False
        BingMap1.DisableTouchInput = False

        BingMap1.BingMapKey = "YOUR_BING_MAPS_KEY"

        BingMap1.Width = "800px"
        BingMap1.Height = "500px"

        ' UseNewLine is set through the class name, so it is a shared setting that affects every
        ' BingMap instance in the application, not just BingMap1.
        BingMaps.BingMaps.BingMap.UseNewLine = True
        BingMap1.MapType = BingMaps.BingMaps.BingMap.MapTypeEnum.Road

        ' AddLayer returns the Layer it creates, and later calls fill it. l1 is kept in a variable
        ' so the styled pushpins built at the end of the method can join the same layer.
        Dim l1 As BingMaps.BingMaps.BingMap.Layer = BingMap1.AddLayer("nLayer1", "", BingMaps.BingMaps.BingMap.LayerType.Pushpin, True, 0, True)
        ' The arguments are an ID and then two coordinates, in the same order the PushPin
        ' constructor takes them below.
        l1.AddPushpin("UW02", -31.57733, 28.765260)
        l1.AddPushpin("UW03", -31.55852, 28.79329)
        l1.AddPushpin("UW04", -31.56245, 28.80069)
        l1.AddPushpin("FW01", -31.578050, 28.765320)
        l1.AddPushpin("FW02", -31.98678, 28.13765)
        l1.AddPushpin("FW03", -31.81802, 28.763460)

        Dim l2 As BingMaps.BingMaps.BingMap.Layer = BingMap1.AddLayer("lLayer", "", BingMaps.BingMaps.BingMap.LayerType.Polyline, True, 0, True)

        Dim poly As New BingMaps.BingMaps.BingMap.Polyline
        poly.StrokeColor = Drawing.Color.Red
        poly.StrokeThickness = 3
        poly.ZoomToPoints = True
        poly.StrokeDashArray = "3 2 1 0"
        poly.AddPoint(-31.717310, 28.713180)
        poly.AddPoint(-31.95105, 28.54395)
        poly.AddPoint(-31.61516, 28.80787)
        poly.AddPoint(-31.54545, 28.19661)
        poly.AddPoint(-31.574310, 28.670960)
        poly.AddPoint(-31.41952, 28.86795)
        poly.AddPoint(-31.63885, 28.85519)
        poly.AddPoint(-31.61302, 28.93140)
        poly.AddPoint(-31.95128, 28.54386)
        poly.AddPoint(-31.56125, 28.22967)
        poly.AddPoint(-31.126110, 28.887590)
        poly.AddPoint(-31.138410, 28.317180)
        poly.AddPoint(-31.21031, 28.56240)
        poly.AddPoint(-31.85725, 28.55175)
        ' The ID is assigned after the points but before AddPolyline, so the polyline carries it
        ' when the layer receives it.
        poly.ID = "SeldetoPolyline"
        l2.AddPolyline(poly)

        Dim l3 As BingMaps.BingMaps.BingMap.Layer = BingMap1.AddLayer("pLayer", "", BingMaps.BingMaps.BingMap.LayerType.Polygon, True, 0, True)
        Dim cl As BingMaps.BingMaps.BingMap.Polygon
        cl = New BingMaps.BingMaps.BingMap.Polygon
        cl.FillColor = Drawing.Color.BlueViolet
        cl.StrokeColor = Drawing.Color.BlueViolet
        ' These are the corners at plus and minus 20 in each coordinate, so the area spans 40
        ' units each way and is far wider than the pins, which all sit within about one unit of
        ' each other.
        cl.AddPoint(20, -20)
        cl.AddPoint(20, 20)
        cl.AddPoint(-20, 20)
        cl.AddPoint(-20, -20)
        cl.AddPoint(-20, -20)
        cl.ID = "SeldetoPolygon"
        l3.AddPolygon(cl)

        ' Building a PushPin object first, rather than passing coordinates to AddPushpin, lets
        ' info boxes, tooltips, text and icons be attached before the pin is added to l1.
        Dim pp As New BingMaps.BingMaps.BingMap.PushPin("aPP", -31.62771, 28.72805)
        pp.AddOnClickInforBox("Project", "Upgrading of Sidwadwa substation")
        pp.SetToolTip("Click the pushpin to see the details.")
        l1.AddPushpin(pp)

        Dim pp2 As New BingMaps.BingMaps.BingMap.PushPin("ppC", -31.57692, 28.76434)
        pp2.SetText("Upgrading of Thornhill station")
        pp2.TextOffset = "10,10"
        pp2.SetToolTip("Upgrading of Thornhill station")
        pp2.TypeName = "pushpinStyle"
        pp2.MoveTo = True
        l1.AddPushpin(pp2)

        Dim p2 As New BingMaps.BingMaps.BingMap.PushPin("aBB", -31.70000, 28.73000)
        p2.AddOnHoverInforBox("Project", "Upgrading of Sidwadwa substation")
        l1.AddPushpin(p2)


        Dim pp3 As New BingMaps.BingMaps.BingMap.PushPin("aPP2", -31.64771, 28.75805)
        pp3.IconURL = "images/amber.gif"
        pp3.HoverIconURL = "images/green.gif"
        pp3.AddOnClickInforBox("Project", "Testing custom icon creation and hover icon")
        pp3.SetToolTip("Click the pushpin to see the details.")
        l1.AddPushpin(pp3)

    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' Because this handler runs after Page_Load on the postback, Print applies to the map that
        ' Load has just rebuilt.
        BingMap1.Print = True
    End Sub
End Class
