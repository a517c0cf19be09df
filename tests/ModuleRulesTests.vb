Imports CraterHelperClassLibrary
Imports ESRI.ArcGIS.Geometry

''' <summary>The module's own measuring rules, which need no application.</summary>
Public Class ModuleRulesTests

    <Fact>
    Public Sub GeodeticDistancesMatchGeographicLib()
        ' GetGeodeticDistKm takes latitude before longitude, while the GeodesicKm reference takes
        ' longitude first, so the same two points appear in swapped order; the results must agree
        ' to 6 decimal places.
        Assert.Equal(GeodesicKm(137.2, -5.1, 138.9, -3.2), GetGeodeticDistKm(-5.1, 137.2, -3.2, 138.9, MarsA, MarsB), 6)
        Dim pl As IPointCollection = New Polyline
        For Each c As Double() In {New Double() {137.2, -5.1}, New Double() {137.6, -4.8}, New Double() {138.1, -4.9}}
            Dim p As New Point
            p.PutCoords(c(0), c(1))
            pl.AddPoint(p)
        Next
        ' The polyline length must equal the sum of the geodesic lengths of its two segments, so
        ' SpheroidalPolylineLength2 is checked as measuring each vertex pair on the spheroid
        ' rather than in flat degrees.
        Assert.Equal(GeodesicKm(137.2, -5.1, 137.6, -4.8) + GeodesicKm(137.6, -4.8, 138.1, -4.9),
                     SpheroidalPolylineLength2(CType(pl, IPolyline), MarsA, MarsB), 6)
    End Sub

    <Fact>
    Public Sub CoincidentPointsGiveZeroAndTheirMessage()
        Using d As New Dialogs()
            ' Identical endpoints must return exactly 0.
            Assert.Equal(0.0, GetGeodeticDistKm(-5.1, 137.2, -5.1, 137.2, MarsA, MarsB))
            ' The Dialogs scope holds the captions shown while it is open, and exactly one caption
            ' is expected here.
            Assert.Equal({"Vincenty's Formula Error"}, d.Captions)
        End Using
    End Sub

    ''' <summary>Clicked clockwise or counter-clockwise, the area is the same and positive.</summary>
    <Fact>
    Public Sub PolygonAreaEitherWayRound()
        Dim lonlat As Double()() = {New Double() {137.0, -5.0}, New Double() {137.4, -5.1}, New Double() {137.5, -4.6}, New Double() {137.1, -4.5}}
        Dim geo As New GeographicLib.PolygonArea(Mars, False)
        For Each c As Double() In lonlat
            ' GeographicLib's AddPoint takes latitude first, hence c(1) before c(0).
            geo.AddPoint(c(1), c(0))
        Next
        ' Compute returns a tuple whose third item is the area; its sign follows the winding, so
        ' Abs gives the order-free reference.
        Dim expected As Double = Math.Abs(geo.Compute(False, True).Item3)
        ' The reversed sequence flips the winding, so both clockwise and counter-clockwise input
        ' are measured.
        For Each order As IEnumerable(Of Double()) In {lonlat, lonlat.Reverse()}
            Dim pc As IPointCollection = New Polygon
            For Each c As Double() In order
                Dim p As New Point
                p.PutCoords(c(0), c(1))
                pc.AddPoint(p)
            Next
            ' The ring goes through a polyline and back to a polygon, and the result must fall
            ' within 1% of GeographicLib's area.
            Dim area As Double = SphericalPolygonArea2(GeneratePolygonFromPolyline(GeneratePolyline(pc)), MarsA, MarsB)
            Assert.InRange(area / expected, 0.99, 1.01)
        Next
    End Sub

    <Fact>
    Public Sub AzimuthalSystemKeepsDistanceAndAzimuthFromItsOrigin()
        Dim gcs As IGeographicCoordinateSystem = New SpatialReferenceEnvironment().FromWkt(MarsPrj)
        Dim origin As New Point
        origin.PutCoords(137.2, -5.1)
        Dim aed As ISpatialReference = CreateAzEquiDistPCS(origin, gcs)
        Dim p As New Point
        p.PutCoords(138.0, -4.2)
        p.SpatialReference = gcs
        p.Project(aed)
        Dim s, azi1, azi2 As Double
        Mars.Inverse(-5.1, 137.2, -4.2, 138.0, s, azi1, azi2)
        ' On an azimuthal equidistant system centred on the origin, a point's radius is its
        ' geodesic distance from the origin, and Atan2(X, Y) is its azimuth clockwise from north.
        Assert.Equal(s, Math.Sqrt(p.X ^ 2 + p.Y ^ 2), 3)
        Assert.Equal(azi1, Math.Atan2(p.X, p.Y) * 180 / Math.PI, 6)
    End Sub

    <Fact>
    Public Sub TransverseMercatorCentresOnTheEnvelope()
        Dim gcs As IGeographicCoordinateSystem = New SpatialReferenceEnvironment().FromWkt(MarsPrj)
        Dim line As IPolyline = New Polyline
        Dim a As New Point, b As New Point
        a.PutCoords(10, -6)
        b.PutCoords(14, -2)
        line.FromPoint = a
        line.ToPoint = b
        Dim tm As ProjectedCoordinateSystem = CreateTMercatorPCS(line, gcs)
        ' The envelope runs from 10 to 14 in longitude and from -6 to -2 in latitude, so the
        ' centre is (12, -4).
        Assert.Equal(12.0, tm.Param("Central_Meridian"))
        Assert.Equal(-4.0, tm.Param("Latitude_Of_Origin"))
        Dim centre As New Point
        centre.PutCoords(12, -4)
        centre.SpatialReference = gcs
        centre.Project(tm)
        ' The envelope centre must project to the false origin (0, 0).
        Assert.Equal(0.0, centre.X, 6)
        Assert.Equal(0.0, centre.Y, 6)
    End Sub

    <Fact>
    Public Sub ExtendDLineMirrorsTheTangentPoint()
        Dim c As New Point, t As New Point
        c.PutCoords(1, 1)
        t.PutCoords(4, 5)
        ' t - c = (3, 4), so the mirrored start is c - (3, 4) = (-2, -3), and the line to t has
        ' length sqrt(6² + 8²) = 10.
        Dim l As IPolyline = ExtendDLine(c, t)
        Assert.Equal(-2.0, l.FromPoint.X, 9)
        Assert.Equal(-3.0, l.FromPoint.Y, 9)
        Assert.Equal(4.0, l.ToPoint.X, 9)
        Assert.Equal(10.0, l.Length, 9)
    End Sub
End Class
