// Client functions shared by the BingMap controls.

// A click handler for a Bing map (BingMaps1's AddPinAtClickPosition attaches it): puts a pin at the
// clicked place on the map that was clicked.
function addPin(e) {
    if (e.targetType == "map") {
        var point = new Microsoft.Maps.Point(e.getX(), e.getY());
        var location = e.target.tryPixelToLocation(point);
        e.target.entities.push(new Microsoft.Maps.Pushpin(location));
    }
}
