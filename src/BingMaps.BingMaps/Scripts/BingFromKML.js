// Builds Bing map entities from KML text: a pin for each Point, a line for each LineString and an
// area for each Polygon's outer ring. Returns an EntityCollection, for the page to push onto a map.
function BingFromKML(kmlText) {
    var doc = new DOMParser().parseFromString(kmlText, "text/xml");
    var collection = new Microsoft.Maps.EntityCollection();
    var locations = function (node) {
        var text = node.getElementsByTagName("coordinates")[0].textContent.replace(/^\s+|\s+$/g, "");
        var result = [];
        var tuples = text.split(/\s+/);
        for (var i = 0; i < tuples.length; i++) {
            var parts = tuples[i].split(",");
            result.push(new Microsoft.Maps.Location(parseFloat(parts[1]), parseFloat(parts[0])));
        }
        return result;
    };
    var placemarks = doc.getElementsByTagName("Placemark");
    for (var i = 0; i < placemarks.length; i++) {
        var placemark = placemarks[i];
        var point = placemark.getElementsByTagName("Point")[0];
        var line = placemark.getElementsByTagName("LineString")[0];
        var polygon = placemark.getElementsByTagName("Polygon")[0];
        if (point) collection.push(new Microsoft.Maps.Pushpin(locations(point)[0]));
        if (line) collection.push(new Microsoft.Maps.Polyline(locations(line)));
        if (polygon) collection.push(new Microsoft.Maps.Polygon(locations(polygon.getElementsByTagName("outerBoundaryIs")[0] || polygon)));
    }
    return collection;
}
