''' <summary>The example site as run.sh serves it, and the scripts the controls embed.</summary>
Public Class ExampleSiteTests

    <Fact>
    Public Sub MapPageServesTheMapItsScriptsAndItsStartupScript()
        ' Fetches the page as the running site serves it, over plain HTTP, so these checks see
        ' only the markup and the text of the generated startup script.
        Dim html As String = HttpGet("/WebForm1.aspx")

        Assert.Contains("<div id=""mapDiv"" style=""width:800px;height:500px;position:absolute;"">", html)
        ' [\s\S]* lets the pattern span lines, so the stylesheet link only has to fall somewhere
        ' between the opening and closing head tags.
        Assert.Matches("<head>[\s\S]*href=""BingMaps.css""[\s\S]*</head>", html)
        ' Exactly four scripts come through WebResource.axd, and
        ' SiteServesTheScriptsThatTheControlRegisters relies on both this count and their order.
        Assert.Equal(4, Regex.Matches(html, "<script src=""/WebResource.axd\?d=").Count)
        Assert.Contains("<script src=""https://ecn.dev.virtualearth.net/mapcontrol/mapcontrol.ashx?v=7.0""", html)
        Assert.Contains("Microsoft.Maps.loadModule('Microsoft.Maps.Themes.BingTheme', { callback: function(){", html)
        Assert.Contains("mapTypeId: Microsoft.Maps.MapTypeId.road", html)
        ' Each of the ten pins is declared from a location variable named after it with an _ppLoc
        ' suffix, and the chromium test expects ten drawn pushpins to match.
        For Each pin As String In {"UW02", "UW03", "UW04", "FW01", "FW02", "FW03", "aPP", "ppC", "aBB", "aPP2"}
            Assert.Contains("var " & pin & " = new Microsoft.Maps.Pushpin(" & pin & "_ppLoc, {", html)
        Next
        Assert.Contains("typeName: 'pushpinStyle ppC'", html)
        Assert.Contains("icon: 'images/amber.gif',hoverIcon: 'images/green.gif'", html)
        ' Color takes alpha first: this 255,255,0,0 stroke is drawn as rgba(255,0,0,1) in the
        ' chromium test, where alpha 255 becomes 1.
        Assert.Contains("{strokeColor: new Microsoft.Maps.Color(255,255,0,0),strokeDashArray: '3 2 1 0',visible: true,strokeThickness: 3}", html)
        Assert.Contains("map.setView({bounds: lLayer_bounds});", html)
        ' The fill has the stroke's colour at alpha 127, so the polygon is half transparent while
        ' its outline stays opaque.
        Assert.Contains("{fillColor: new Microsoft.Maps.Color(127,138,43,226),strokeColor: new Microsoft.Maps.Color(255,138,43,226)", html)
        ' The click handler is attached to the pin aPP itself and opens its info box, while aBB
        ' below uses mouseover instead.
        Assert.Contains("aPP_MouseClick = Microsoft.Maps.Events.addHandler(aPP, 'click', aPP_InfoboxshowInfobox);", html)
        Assert.Contains("aBB_MouseOver = Microsoft.Maps.Events.addHandler(aBB, 'mouseover', aBB_InfoboxshowInfobox);", html)
        Assert.Contains("map.entities.push(map_InforBoxes);", html)
    End Sub

    <Fact>
    Public Sub MapPageDrawsItsLayersInChromium()
        Dim dom As String = Chromium(SiteUrl & "/WebForm1.aspx")

        Assert.Contains("data-maptype=""road""", dom)
        Assert.Contains("data-theme=""BingTheme""", dom)
        Assert.Equal(10, Regex.Matches(dom, "data-entity=""pushpin""").Count)
        Assert.Contains(">Upgrading of Thornhill station</span>", dom)
        Assert.Contains("class=""MapPolyline""", dom)
        Assert.Contains("stroke=""rgba(255,0,0,1)"" stroke-width=""3"" stroke-dasharray=""3 2 1 0""", dom)
        Assert.Contains("class=""MapPolygon""", dom)
        ' The route line fits the view, after the centring on ppC.
        Assert.Contains("data-zoom=""9""", dom)
        ' The click and hover handlers of the info boxes are on their own pins, and the tooltips on
        ' their images.
        Assert.Matches("class=""aPP"" data-events=""click""[^>]*><img [^>]*title=""Click the pushpin to see the details..""", dom)
        Assert.Matches("class=""aPP2"" data-events=""click""[^>]*><img src=""images/amber.gif""[^>]* title=""Click the pushpin", dom)
        Assert.Matches("class=""pushpinStyle ppC""[^>]*><img [^>]*title=""Upgrading of Thornhill station.""", dom)
        Assert.Contains("class=""MapPushpinBase"" data-events=""mouseover mouseout""", dom)
    End Sub

    <Fact>
    Public Sub PrintPostsBackTheSameMapAndPrintsIt()
        ' The first render supplies the view state and event validation fields, and posting them
        ' back with btnPrint makes the request a click on that button of this page.
        Dim first As String = HttpGet("/WebForm1.aspx")
        Dim fields As New NameValueCollection From {
            {"__VIEWSTATE", HiddenField(first, "__VIEWSTATE")},
            {"__EVENTVALIDATION", HiddenField(first, "__EVENTVALIDATION")},
            {"btnPrint", "Print"}}

        Dim printed As String = HttpPost("/WebForm1.aspx", fields)

        ' The greedy [\s\S]* runs to the last }}); in the page, so this takes the whole module
        ' callback script from the first render.
        Dim script As String = Regex.Match(first, "Microsoft.Maps.loadModule[\s\S]*\}\}\);").Value
        ' The printed response must repeat that script exactly, with printMap1(); inserted just
        ' before the closing }});, so printing runs inside the same callback once the map is
        ' built.
        Assert.Contains(script.Substring(0, script.Length - "}});".Length) & "printMap1();}});", printed)

        ' The same postback from a browser: the form posts itself, as the Print button does.
        Dim form As String = Path.Combine(Path.GetTempPath(), "print-" & Guid.NewGuid().ToString("N") & ".html")
        File.WriteAllText(form, "<form method=""post"" action=""" & SiteUrl & "/WebForm1.aspx"">" &
            String.Concat(fields.AllKeys.Select(Function(k) "<input type=""hidden"" name=""" & k & """ value=""" & HttpUtility.HtmlAttributeEncode(fields(k)) & """>")) &
            "</form><script>document.forms[0].submit();</script>")
        Dim dom As String
        Try
            ' The Finally deletes the temporary form even when chromium fails or returns nothing.
            dom = Chromium("file://" & form)
        Finally
            File.Delete(form)
        End Try
        ' The printed copy sits HTML-encoded in the srcdoc attribute of a printElement iframe, so
        ' it is decoded before the checks.
        Dim copy As String = HttpUtility.HtmlDecode(Regex.Match(dom, "<iframe class=""printElement""[^>]* srcdoc=""([^""]*)""").Groups(1).Value)
        Assert.StartsWith("<html><head><link type=""text/css"" rel=""stylesheet"" media=""all"" href=""BingMaps.css"">", copy)
        Assert.Contains("<div id=""mapDiv""", copy)
        Assert.Equal(10, Regex.Matches(copy, "data-entity=""pushpin""").Count)
        Assert.Contains("class=""MapPolyline""", copy)
    End Sub

    <Fact>
    Public Sub SiteServesTheScriptsThatTheControlRegisters()
        Dim html As String = HttpGet("/WebForm1.aspx")
        ' Each src is HTML-decoded first, because any ampersand in its query string is
        ' entity-encoded inside the attribute.
        Dim scripts As String() = Regex.Matches(html, "<script src=""(/WebResource.axd\?[^""]*)""").Cast(Of Match)().
            Select(Function(m) HttpGet(HttpUtility.HtmlDecode(m.Groups(1).Value))).ToArray()

        ' The indexes follow the order of the script tags: jQuery, the print plugin, the map
        ' script, then the KML converter.
        Assert.Contains("jQuery JavaScript Library v1.8.3", scripts(0))
        Assert.Contains("$.fn.printElement = function", scripts(1))
        Assert.Contains("function addPin(e)", scripts(2))
        Assert.Contains("function BingFromKML(kmlText)", scripts(3))
    End Sub

    <Fact>
    Public Sub EachAssemblyHoldsTheScriptsItRegistersAsWebResources()
        ' The first assembly embeds five scripts and the second two, and each name must be both an
        ' embedded resource and declared by a WebResource attribute.
        For Each part In {New With {.Type = GetType(BingMaps.BingMaps.BingMap), .Names = {"jquery-1.8.3.min.js", "gmap3.min.js", "PrintElement.js", "BingMaps.js", "BingFromKML.js"}},
                          New With {.Type = GetType(BingMaps1.BingMaps.BingMap), .Names = {"BingMaps.js", "BingFromKML.js"}}}
            Dim assembly As Reflection.Assembly = part.Type.Assembly
            Dim declared As String() = assembly.GetCustomAttributes(GetType(WebResourceAttribute), False).Cast(Of WebResourceAttribute)().Select(Function(a) a.WebResource).ToArray()
            For Each name As String In part.Names
                Assert.Contains(name, assembly.GetManifestResourceNames())
                Assert.Contains(name, declared)
            Next
        Next
        ' gmap3.min.js is not one of the four scripts the page loads, so its content is read
        ' straight from the manifest stream.
        Using gmap3 As Stream = GetType(BingMaps.BingMaps.BingMap).Assembly.GetManifestResourceStream("gmap3.min.js")
            Assert.Contains("GMAP3 Plugin for jQuery", New StreamReader(gmap3).ReadToEnd())
        End Using
    End Sub
End Class
