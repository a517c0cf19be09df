Imports ArcMap
Imports CraterHelperClassLibrary
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>Each job of JOBS.md, run through the host as the user runs it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Checks the toolbar's caption and the exact order of its items, then that the tool, toolbar
    ''' and dockable window classes are each found among the host's registered class ids.
    ''' </summary>
    <Fact>
    Public Sub LoadsTheToolbarWithItsItemsInOrder()
        Dim s As Session = Open(CraterFolder(), False)
        Try
            Dim bar As ToolStrip = s.Toolbars.Single()
            Assert.Equal("Crater Helper", bar.Text)
            ' Each item is turned into a comparable label: separators become "|", the hosted combo
            ' box becomes "Mode", and every other item gives its text. This lets the whole layout
            ' be checked against one array.
            Dim names As String() = bar.Items.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "|", If(TypeOf i Is ToolStripControlHost, "Mode", i.Text))).ToArray()
            Assert.Equal({"Mode", "Enable Extent Computations", "|", "By Point", "By Line", "By Circle", "By Polygon", "By 3Pt Circle",
                          "By 6Pt Ellipse", "By MultiPoint Line", "|", "Delete All Graphics", "|", "Set Attributes/Link Features"}, names)
            Dim t As Type = GetType(CraterHelperClassLibrary.ByLineTool)
            Assert.Contains(t.GUID, MxCommands.ClassIds)
            Assert.Contains(GetType(CraterHelperClassLibrary.CraterHelperToolbar).GUID, MxCommandBars.ClassIds)
            Assert.Contains(GetType(CraterHelperClassLibrary.AttributesDWindow).GUID, MxDockableWindows.ClassIds)
            ' Unregistering removes the By Line GUID from the command category. Registering it
            ' again afterwards puts it back, so tests later in the same run still find the tool.
            CraterHelperClassLibrary.ByLineTool.UnregisterFunction(t)
            Assert.DoesNotContain(t.GUID, MxCommands.ClassIds)
            CraterHelperClassLibrary.ByLineTool.RegisterFunction(t)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 2: RIM_DIA is the geodesic distance between the press and the release.</summary>
    <Fact>
    Public Sub ByLineWritesTheRimDiameter()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ' The folder has FLAG but not RIM_DIA, so the first click asks to add the field and
            ' then to stop the session. One Yes is given for each dialog, and the captions are
            ' checked in the order they appeared.
            Using d As New Dialogs(DialogResult.Yes, DialogResult.Yes)
                ClickButton(s, "By Line")
                Assert.Equal({"Missing Field", "Stop Editing Session"}, d.Captions)
            End Using
            ' The second click meets no missing field, so the tool activates and the drag below is
            ' measured.
            ClickButton(s, "By Line")
            Dim a As Drawing.Point = Pixel(s, 137.1, -5.2), b As Drawing.Point = Pixel(s, 137.3, -5.0)
            Drag(s, a, b)
            Dim pa = MapPoint(s, a), pb = MapPoint(s, b)
            ' The expected value comes from the mapped press and release points, not from the
            ' requested coordinates, so pixel rounding cancels out. It is compared to five
            ' decimals in kilometres.
            Assert.Equal(GeodesicKm(pa.X, pa.Y, pb.X, pb.Y), CDbl(Value(s, "Craters", 0, "RIM_DIA")), 5)
            ' The edited crater is also marked by setting FLAG to 1.
            Assert.Equal(1, CInt(Value(s, "Craters", 0, "FLAG")))
        Finally
            s.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Checks that closing the mode drop-down stores the chosen index as the mode and switches to
    ''' the first item. It also checks which tools the mode enables, and that a reset, a layer
    ''' change or leaving the session disables them.
    ''' </summary>
    <Fact>
    Public Sub ModeChoiceSetsTheModeAndTheSelectTool()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            Dim combo As ComboBox = ModeCombo(s)
            ' The list is filled when the drop-down opens. It holds 19 entries, so valid modes run
            ' from 0 to 18.
            Raise(combo, "OnDropDown")
            Assert.Equal(19, combo.Items.Count)
            Assert.Equal("Calculate EjExtent/EjArea 2", combo.Items(18))
            ' By Line is made current first, so the switch to the first item after the choice can
            ' be seen.
            s.App.CurrentTool = s.Item("By Line")
            combo.SelectedIndex = 11
            Raise(combo, "OnDropDownClosed")
            ' The selected index is taken as the mode number unchanged, so index 11 gives mode 11.
            Assert.Equal(11, g_CraterHMode)
            Assert.Same(s.Items(0), s.App.CurrentTool)
            s.RefreshItems()
            ' The first two items are skipped. In mode 11, By Point and By MultiPoint Line are
            ' left out of the enabled set.
            Dim enabled As String() = s.Items.Skip(2).Where(Function(i) i.Button.Enabled).Select(Function(i) i.Caption).ToArray()
            Assert.Equal({"By Line", "By Circle", "By Polygon", "By 3Pt Circle", "By 6Pt Ellipse", "Delete All Graphics", "Set Attributes/Link Features"}, enabled)
            ' An index of -1 (nothing selected) falls back to mode 0.
            combo.SelectedIndex = -1
            Raise(combo, "OnDropDownClosed")
            Assert.Equal(0, g_CraterHMode)
            s.App.CurrentTool = s.Item("By Point")
            ' Changing the editor's target layer also returns the current tool to the first item,
            ' even from By Point.
            s.Editor.SetCurrentLayer(Layer(s, "Ejecta"), 0)
            Assert.Same(s.Items(0), s.App.CurrentTool)
            s.Editor.StopEditing(False)
            s.RefreshItems()
            ' After editing stops without saving, no "By " tool past the first item stays enabled.
            Assert.Empty(s.Items.Skip(1).Where(Function(i) i.Button.Enabled AndAlso i.Caption.StartsWith("By ")))
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>While on, By Circle writes the circle's extent; leaving the session turns it off.</summary>
    <Fact>
    Public Sub ExtentComputationsWriteTheCircleExtent()
        ' The doubles argument names the numeric fields the crater file gets: LAT, LON and the
        ' four extent fields.
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON X_MIN X_MAX Y_MIN Y_MAX"))
        Try
            Dim button As ToolStripButton = CType(s.Item("Enable Extent Computations").Button, ToolStripButton)
            ClickButton(s, "Enable Extent Computations")
            ' The button's Checked state is read only after RefreshItems, which updates it from
            ' the global flag.
            s.RefreshItems()
            Assert.True(button.Checked)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Circle")
            Dim c As Drawing.Point = Pixel(s, 137.25, -5.0), r As Drawing.Point = Pixel(s, 137.3, -5.02)
            Drag(s, c, r)
            Dim pc As IPoint = MapPoint(s, c), pr As IPoint = MapPoint(s, r)
            ' The radius is planar, in map units. With the centre near (137.25, -5.0) and the rim
            ' near (137.3, -5.02), it is about sqrt(0.05² + 0.02²) ≈ 0.0539. X_MIN is then about
            ' 137.196 and X_MAX about 137.304.
            Dim radius As Double = Math.Sqrt((pr.X - pc.X) ^ 2 + (pr.Y - pc.Y) ^ 2)
            Assert.Equal(pc.X - radius, CDbl(Value(s, "Craters", 0, "X_MIN")), 4)
            Assert.Equal(pc.X + radius, CDbl(Value(s, "Craters", 0, "X_MAX")), 4)
            Assert.Equal(pc.Y - radius, CDbl(Value(s, "Craters", 0, "Y_MIN")), 4)
            Assert.Equal(pc.Y + radius, CDbl(Value(s, "Craters", 0, "Y_MAX")), 4)
            ' With extents on, the circle leaves three graphic elements. Without extents, the same
            ' tool leaves two.
            Assert.Equal(3, s.View.Elements.Count)
            ' A second click turns the computation off.
            ClickButton(s, "Enable Extent Computations")
            Assert.False(g_ExtentEnabled)
            ClickButton(s, "Enable Extent Computations")
            ' After it is turned on again, stopping the session with a save clears the flag. The
            ' button is unchecked once the items refresh.
            s.Editor.StopEditing(True)
            s.RefreshItems()
            Assert.False(g_ExtentEnabled)
            Assert.False(button.Checked)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>The mode's missing fields are added after a stop and restart of the session.</summary>
    <Fact>
    Public Sub MissingFieldsAreOfferedAndAdded()
        ' With no flag and no doubles, the crater file lacks every field that mode 0 writes.
        Dim folder As String = CraterFolder()
        Dim s As Session = Open(folder)
        Try
            Using d As New Dialogs(DialogResult.Yes, DialogResult.Yes, DialogResult.Yes, DialogResult.Yes, DialogResult.Yes)
                ClickButton(s, "By Line")
                ' Five Yes answers cover the dialogs in order. First the session is stopped, then
                ' two rounds each offer a missing field and ask to stop the session.
                Assert.Equal({"Stopping Edit Session", "Missing Field", "Stop Editing Session", "Missing Field", "Stop Editing Session"}, d.Captions)
            End Using
            ' The shapefile is read straight from disk, so the check sees the fields really
            ' written, not the session's view. FLAG, LAT and LON end up after CRATER_ID.
            Using r As NetTopologySuite.IO.Esri.Shapefiles.Readers.ShapefileReader = NetTopologySuite.IO.Esri.Shapefile.OpenRead(IO.Path.Combine(folder, "Craters.shp"))
                Assert.Equal({"CRATER_ID", "FLAG", "LAT", "LON"}, r.Fields.Select(Function(f) f.Name).ToArray())
            End Using
            ' Once the fields are added, editing is running again with Craters as target and the
            ' first item as current tool.
            Assert.Equal(esriEditState.esriStateEditing, s.Editor.EditState)
            Assert.Same(Layer(s, "Craters"), s.Editor.CurrentLayer)
            Assert.Same(s.Items(0), s.App.CurrentTool)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks that By Point moves the selected crater to the click in mode 0, and adds a new crater
    ''' there in mode 1. Both write LAT from Y and LON from X.
    ''' </summary>
    <Fact>
    Public Sub ByPointMovesOrCreatesThePoint()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON"))
        Try
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Point")
            Dim p As Drawing.Point = Pixel(s, 137.3, -5.3)
            ' A press and release on one pixel acts as a single click.
            s.View.MouseDownAt(1, 0, p.X, p.Y)
            s.View.MouseUpAt(1, 0, p.X, p.Y)
            Dim mp As IPoint = MapPoint(s, p)
            Dim moved As IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(0).Shape, IPoint)
            Assert.Equal({mp.X, mp.Y}, {moved.X, moved.Y})
            ' LAT takes the map Y and LON the map X; FLAG is set to 1.
            Assert.Equal({mp.Y, mp.X, 1.0}, {CDbl(Value(s, "Craters", 0, "LAT")), CDbl(Value(s, "Craters", 0, "LON")), CDbl(Value(s, "Craters", 0, "FLAG"))})
            ChooseMode(s, 1)
            ClickButton(s, "By Point")
            Dim q As Drawing.Point = Pixel(s, 137.5, -5.2)
            ' Only a release is sent here, and that is enough to add the point in mode 1.
            s.View.MouseUpAt(1, 0, q.X, q.Y)
            Dim mq As IPoint = MapPoint(s, q)
            ' The new crater has id 3, after the folder's three existing craters with ids 0 to 2.
            Dim created As IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(3).Shape, IPoint)
            Assert.Equal({mq.X, mq.Y, mq.Y, mq.X}, {created.X, created.Y, CDbl(Value(s, "Craters", 3, "LAT")), CDbl(Value(s, "Craters", 3, "LON"))})
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 0: the drag shows its length; the point moves to the line's geodesic midpoint.</summary>
    <Fact>
    Public Sub ByLineMovesThePointToTheMidpoint()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON"))
        Try
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Line")
            Dim a As Drawing.Point = Pixel(s, 137.0, -5.3), b As Drawing.Point = Pixel(s, 137.4, -4.9)
            s.View.MouseDownAt(1, 0, a.X, a.Y)
            ' Before the release, the status bar shows the planar length of the drag. It has four
            ' decimals and two spaces after the colon.
            s.View.MouseMoveAt(1, 0, b.X, b.Y)
            Dim pa As IPoint = MapPoint(s, a), pb As IPoint = MapPoint(s, b)
            Assert.Equal("Map distance:  " & Format(Math.Sqrt((pb.X - pa.X) ^ 2 + (pb.Y - pa.Y) ^ 2), "0.0000"), s.StatusBar.Message(0))
            s.View.MouseUpAt(1, 0, b.X, b.Y)
            ' Midpoint returns longitude first, so element 0 is checked against LON and element 1
            ' against LAT.
            Dim mid As Double() = Midpoint(pa.X, pa.Y, pb.X, pb.Y)
            Assert.Equal(mid(0), CDbl(Value(s, "Craters", 0, "LON")), 7)
            Assert.Equal(mid(1), CDbl(Value(s, "Craters", 0, "LAT")), 7)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 2: the diameter is twice the geodesic distance from the centre to the rim.</summary>
    <Fact>
    Public Sub ByCircleWritesTheDiameter()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Circle")
            Dim c As Drawing.Point = Pixel(s, 137.2, -5.1), r As Drawing.Point = Pixel(s, 137.3, -5.05)
            Drag(s, c, r)
            Dim pc As IPoint = MapPoint(s, c), pr As IPoint = MapPoint(s, r)
            ' The diameter is twice the geodesic distance from centre to rim, compared to three
            ' decimals.
            Assert.Equal(2 * GeodesicKm(pc.X, pc.Y, pr.X, pr.Y), CDbl(Value(s, "Craters", 0, "RIM_DIA")), 3)
            ' Two graphic elements are left here, as extent computations are off.
            Assert.Equal(2, s.View.Elements.Count)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 15: area, perimeter and lobateness of the clicked outline.</summary>
    <Fact>
    Public Sub ByPolygonWritesTheEjectaArea()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="EJAREA_1 EJPERIM_1 EJLOBATE_1"))
        Try
            ChooseMode(s, 15)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Polygon")
            Dim px As Drawing.Point() = {Pixel(s, 137.0, -5.3), Pixel(s, 137.4, -5.25), Pixel(s, 137.45, -4.95), Pixel(s, 137.1, -4.9)}
            Sketch(s, px)
            Dim pts As IPoint() = px.Select(Function(p) MapPoint(s, p)).ToArray()
            ' The reference area is computed on the Mars ellipsoid, with the points treated as a
            ' closed polygon rather than a polyline.
            Dim area As New GeographicLib.PolygonArea(Mars, False)
            Dim perim As Double = 0
            For i As Integer = 0 To pts.Length - 1
                ' AddPoint takes latitude before longitude, so Y is passed first.
                area.AddPoint(pts(i).Y, pts(i).X)
                ' The modulo wraps the last vertex back to the first, so the perimeter includes
                ' the closing edge.
                Dim n As IPoint = pts((i + 1) Mod pts.Length)
                perim += GeodesicKm(pts(i).X, pts(i).Y, n.X, n.Y)
            Next
            ' Item3 is the area in square metres. Its absolute value ignores the winding
            ' direction, and dividing by 10^6 gives km².
            Dim km2 As Double = Math.Abs(area.Compute(False, True).Item3) / 1000000.0
            ' The stored area only has to fall within 1% of the reference.
            Assert.InRange(CDbl(Value(s, "Craters", 0, "EJAREA_1")) / km2, 0.99, 1.01)
            Assert.Equal(perim, CDbl(Value(s, "Craters", 0, "EJPERIM_1")), 4)
            ' Lobateness is the perimeter divided by the circumference of a circle of equal area,
            ' sqrt(4π·A). For a circle of radius r this is 2πr / sqrt(4π·πr²) = 1.
            Assert.InRange(CDbl(Value(s, "Craters", 0, "EJLOBATE_1")) / (perim / Math.Sqrt(4 * Math.PI * km2)), 0.99, 1.01)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 2: twice the radius of the circle through the three clicks.</summary>
    <Fact>
    Public Sub By3PtCircleWritesTheDiameter()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By 3Pt Circle")
            ' Three points are placed at azimuths 10°, 130° and 250° and distance 8 from (137.25,
            ' -5.0). Destination returns longitude first, which Pixel takes as x.
            Dim px As Drawing.Point() = {10, 130, 250}.Select(Function(az) Destination(137.25, -5.0, az, 8)).Select(Function(ll) Pixel(s, ll(0), ll(1))).ToArray()
            Sketch(s, px)
            ' The centre: the plane circumcentre in an azimuthal projection around the clicks.
            Dim pts As IPoint() = px.Select(Function(p) MapPoint(s, p)).ToArray()
            ' An azimuthal equidistant projection centred on the clicks keeps distances from the
            ' centre nearly true. A plane circumcentre found in it is then close to the geodesic
            ' one.
            Dim aed As New GeographicLib.Projections.AzimuthalEquidistant(Mars)
            Dim xy = pts.Select(Function(p) aed.Forward(-5.0, 137.25, p.Y, p.X)).ToArray()
            Dim ax As Double = xy(0).Item1, ay As Double = xy(0).Item2, bx As Double = xy(1).Item1, by As Double = xy(1).Item2, cx As Double = xy(2).Item1, cy As Double = xy(2).Item2
            ' dd is twice the signed area of the triangle of the clicks. It is zero for collinear
            ' points, where no circle exists.
            Dim dd As Double = 2 * (ax * (by - cy) + bx * (cy - ay) + cx * (ay - by))
            Dim ux As Double = ((ax ^ 2 + ay ^ 2) * (by - cy) + (bx ^ 2 + by ^ 2) * (cy - ay) + (cx ^ 2 + cy ^ 2) * (ay - by)) / dd
            Dim uy As Double = ((ax ^ 2 + ay ^ 2) * (cx - bx) + (bx ^ 2 + by ^ 2) * (ax - cx) + (cx ^ 2 + cy ^ 2) * (bx - ax)) / dd
            ' Reverse returns latitude first, so Item2 (longitude) is passed as X and Item1 as Y.
            Dim centre = aed.Reverse(-5.0, 137.25, ux, uy)
            Dim expected As Double = 2 * GeodesicKm(centre.Item2, centre.Item1, pts(0).X, pts(0).Y)
            ' Only a 0.1% match is required, which allows for the projection and the method used.
            Assert.InRange(CDbl(Value(s, "Craters", 0, "RIM_DIA")) / expected, 0.999, 1.001)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 9: the azimuth of the major axis of six points on an ellipse.</summary>
    <Fact>
    Public Sub By6PtEllipseWritesTheMajorAxisAzimuth()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="MAJOR_AZIM"))
        Try
            ChooseMode(s, 9)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By 6Pt Ellipse")
            Dim px As New List(Of Drawing.Point)
            For t As Integer = 0 To 300 Step 60
                ' Six parameters 60° apart are placed on an ellipse with semi-axes 10 along u and
                ' 5 along v.
                Dim u As Double = 10 * Math.Cos(t * Math.PI / 180), v As Double = 5 * Math.Sin(t * Math.PI / 180)
                ' The ellipse is turned by 30° into east and north parts. At t = 0, u = 10 and v =
                ' 0 give e = 5 and n ≈ 8.66, so the major axis points at azimuth atan2(5, 8.66) =
                ' 30°.
                Dim e As Double = u * Math.Sin(Math.PI / 6) + v * Math.Cos(Math.PI / 6), n As Double = u * Math.Cos(Math.PI / 6) - v * Math.Sin(Math.PI / 6)
                ' Each point is placed by its azimuth from north and its distance from the centre.
                Dim ll As Double() = Destination(137.25, -5.0, Math.Atan2(e, n) * 180 / Math.PI, Math.Sqrt(e * e + n * n))
                px.Add(Pixel(s, ll(0), ll(1)))
            Next
            Sketch(s, px.ToArray())
            ' The azimuth is compared to zero decimals, so it must round to 30.
            Assert.Equal(30.0, CDbl(Value(s, "Craters", 0, "MAJOR_AZIM")), 0)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 2: the rim diameter along the clicked line.</summary>
    <Fact>
    Public Sub ByMultiPointLineWritesTheLengthAlongTheLine()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By MultiPoint Line")
            Dim px As Drawing.Point() = {Pixel(s, 137.0, -5.2), Pixel(s, 137.2, -5.0), Pixel(s, 137.4, -5.1)}
            Sketch(s, px)
            Dim p As IPoint() = px.Select(Function(q) MapPoint(s, q)).ToArray()
            ' The value is the geodesic length along the path, the sum of its two legs, not the
            ' distance between its ends.
            Assert.Equal(GeodesicKm(p(0).X, p(0).Y, p(1).X, p(1).Y) + GeodesicKm(p(1).X, p(1).Y, p(2).X, p(2).Y), CDbl(Value(s, "Craters", 0, "RIM_DIA")), 5)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks that Delete All Graphics removes the graphic elements a circle sketch leaves in the
    ''' view.
    ''' </summary>
    <Fact>
    Public Sub DeleteAllGraphicsEmptiesTheView()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Circle")
            Drag(s, Pixel(s, 137.2, -5.1), Pixel(s, 137.3, -5.0))
            Assert.NotEmpty(s.View.Elements)
            ClickButton(s, "Delete All Graphics")
            Assert.Empty(s.View.Elements)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the window is the attributes window, visible, and that its flag description
    ''' label starts with the expected text. It then checks that the last toolbar button hides it
    ''' again.
    ''' </summary>
    <Fact>
    Public Sub TheLastButtonShowsAndHidesTheWindow()
        Dim s As Session = Open(CraterFolder(), False)
        Try
            Dim w As Control = OpenWindow(s)
            Assert.IsType(Of AttributesDWindow)(w)
            Assert.True(s.DockableWindows.Values.Single().IsVisible())
            Assert.StartsWith("The [FLAG] field", Find(Of Label)(w, "lblFlagDesc").Text)
            ClickButton(s, "Set Attributes/Link Features")
            Assert.False(s.DockableWindows.Values.Single().IsVisible())
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Set All offers the three fields, then writes them on the one selected crater.</summary>
    <Fact>
    Public Sub AttributesTabSetsTheMorphology()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            Dim w As Control = OpenWindow(s)
            ' This pixel selects crater row 1, which the values below are read from.
            SelectAt(s, Pixel(s, 137.45, -4.85))
            Pick(w, "cmbIntMorph", "PR")
            Pick(w, "cmbEjType", "DLE")
            Pick(w, "cmbEjB", "R")
            Pick(w, "cmbEjC", "C")
            ' The four ejecta picks DLE, R, C and Rd are joined without separators into EJECTA_M
            ' as "DLERCRd".
            Pick(w, "cmbEjD", "Rd")
            Pick(w, "cmbPreservation", "3")
            ' Six Yes answers are given, and exactly six dialogs must appear.
            Using d As New Dialogs(Enumerable.Repeat(DialogResult.Yes, 6).ToArray())
                Press(w, "btnSetAll")
                Assert.Equal(6, d.Captions.Count)
            End Using
            Assert.Equal({"PR", "DLERCRd", "3"}, {"INTERIOR_M", "EJECTA_M", "PRESERV"}.Select(Function(f) CStr(Value(s, "Craters", 1, f))).ToArray())
            Dim defs As Panel = Find(Of Panel)(w, "pnlDefs")
            Dim before As Boolean = defs.Visible
            ' Flipping the checkbox must flip the visibility of the definitions panel, whichever
            ' state it started in.
            Find(Of CheckBox)(w, "btnShowDefs").Checked = Not Find(Of CheckBox)(w, "btnShowDefs").Checked
            Assert.NotEqual(before, defs.Visible)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Link copies the selected crater's CRATER_ID to every selected ejecta polyline.</summary>
    <Fact>
    Public Sub LinkTabLinksEjectaToTheCrater()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            Dim w As Control = OpenWindow(s)
            Find(Of CheckBox)(w, "chkLinkFeatures").Checked = True
            ' Opening the target drop-down fills it with both layers.
            Raise(Find(Of ComboBox)(w, "cmbTLayer"), "OnDropDown")
            Assert.Equal({"Craters", "Ejecta"}, Items(w, "cmbTLayer"))
            Pick(w, "cmbTLayer", "Ejecta")
            Assert.Equal({"CRATER_ID", "FLAG"}, Items(w, "cmbTField"))
            Pick(w, "cmbTField", "CRATER_ID")
            Pick(w, "cmbSLayer", "Craters")
            ' Once Ejecta is the target, only Craters is offered as source layer.
            Assert.Equal({"Craters"}, Items(w, "cmbSLayer"))
            ' The source field list includes FID, which the target field list does not.
            Assert.Equal({"FID", "CRATER_ID", "FLAG"}, Items(w, "cmbSField"))
            Pick(w, "cmbSField", "CRATER_ID")
            SelectAt(s, Pixel(s, 137.45, -4.85))
            ' The later selections pass 1, so that both ejecta rows 0 and 1 are selected together
            ' with the crater chosen first.
            SelectAt(s, Pixel(s, 137.1, -5.0), 1)
            SelectAt(s, Pixel(s, 137.52, -4.8), 1)
            Press(w, "btnLink")
            ' 102 is the CRATER_ID of crater row 1, copied to both polylines.
            Assert.Equal({102, 102}, {CInt(Value(s, "Ejecta", 0, "CRATER_ID")), CInt(Value(s, "Ejecta", 1, "CRATER_ID"))})
            ' Stopping editing clears the link checkbox, the link flag and the stored link
            ' polyline setting.
            s.Editor.StopEditing(False)
            Assert.False(Find(Of CheckBox)(w, "chkLinkFeatures").Checked)
            Assert.False(g_LinkFeatures)
            Assert.True(String.IsNullOrEmpty(g_sLinkPolyline))
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FlagTabAddsTheFieldOnceAndFlags()
        Dim s As Session = Open(CraterFolder())
        Try
            Dim w As Control = OpenWindow(s)
            Using d As New Dialogs(DialogResult.Yes)
                ' The first press adds FLAG after one dialog. The second is refused with "Field
                ' Already Exists", so the field is added only once.
                Press(w, "btnAddFlagField")
                Press(w, "btnAddFlagField")
                Assert.Equal({"Stopping Edit Session", "Field Already Exists"}, d.Captions)
            End Using
            SelectAt(s, Pixel(s, 137.2, -5.1))
            SelectAt(s, Pixel(s, 137.05, -4.7), 1)
            Press(w, "btnFlagTrue")
            ' Rows 0 and 2 were selected and become 1. Row 1 keeps the new field's 0.
            Assert.Equal({1, 0, 1}, Enumerable.Range(0, 3).Select(Function(i) Value(s, "Craters", i, "FLAG")).ToArray())
            ' Without the extra argument, row 2 alone is selected, so only it is cleared.
            SelectAt(s, Pixel(s, 137.05, -4.7))
            Press(w, "btnFlagFalse")
            Assert.Equal(0, CInt(Value(s, "Craters", 2, "FLAG")))
        Finally
            s.Close()
        End Try
    End Sub
    ''' <summary>Mode 6: the crater moves onto the outline, which is stored in Ejecta and linked to it; mode 5 stores it alone.</summary>
    <Fact>
    Public Sub ByPolygonStoresTheOutlineLinkedToTheCrater()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON RIM_DIA"))
        Try
            Dim w As Control = OpenWindow(s)
            ' Ejecta's CRATER_ID is set as target and Craters' CRATER_ID as source before the
            ' polygon is drawn.
            ChooseLink(w, "Ejecta", "CRATER_ID", "Craters", "CRATER_ID")
            ChooseMode(s, 6)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ClickButton(s, "By Polygon")
            Dim px As Drawing.Point() = {Pixel(s, 137.0, -5.3), Pixel(s, 137.4, -5.25), Pixel(s, 137.45, -4.95), Pixel(s, 137.1, -4.9)}
            Sketch(s, px)
            Dim outline As IPointCollection = CType(Layer(s, "Ejecta").FeatureClass.GetFeature(2).Shape, IPointCollection)
            ' The stored ring is closed, so four clicks give five points. The last point repeats
            ' the first, which is why the loop reads px(i Mod 4).
            Assert.Equal(5, outline.PointCount)
            For i As Integer = 0 To 4
                Dim m As IPoint = MapPoint(s, px(i Mod 4))
                Assert.Equal(m.X, outline.Point(i).X, 6)
                Assert.Equal(m.Y, outline.Point(i).Y, 6)
            Next
            ' The new outline (row 2, after two existing polylines) carries 101, crater row 0's
            ' id, and FLAG 1.
            Assert.Equal({101, 1}, {CInt(Value(s, "Ejecta", 2, "CRATER_ID")), CInt(Value(s, "Ejecta", 2, "FLAG"))})
            Dim crater As IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(0).Shape, IPoint)
            ' The moved crater's LAT and LON match its new shape, and its X is no longer the 137.2
            ' it was selected at.
            Assert.Equal({crater.Y, crater.X}, {CDbl(Value(s, "Craters", 0, "LAT")), CDbl(Value(s, "Craters", 0, "LON"))})
            Assert.NotEqual(137.2, crater.X)
            Assert.True(CDbl(Value(s, "Craters", 0, "RIM_DIA")) > 0)
            ' Mode 5 with no link layers stores the outline in the target layer alone.
            Find(Of CheckBox)(w, "chkLinkFeatures").Checked = False
            s.Editor.SetCurrentLayer(Layer(s, "Ejecta"), 0)
            ChooseMode(s, 5)
            ClickButton(s, "By Polygon")
            Sketch(s, px)
            ' In mode 5 the new outline takes row 3 with CRATER_ID left at 0, as no link is made.
            Assert.Equal(5, CType(Layer(s, "Ejecta").FeatureClass.GetFeature(3).Shape, IPointCollection).PointCount)
            Assert.Equal({0, 1}, {CInt(Value(s, "Ejecta", 3, "CRATER_ID")), CInt(Value(s, "Ejecta", 3, "FLAG"))})
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 7: a new crater at the line's midpoint, the line stored in Ejecta and linked to it.</summary>
    <Fact>
    Public Sub ByMultiPointLineCreatesTheCraterAndTheLinkedLine()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON RIM_DIA"))
        Try
            Dim w As Control = OpenWindow(s)
            ChooseLink(w, "Ejecta", "CRATER_ID", "Craters", "CRATER_ID")
            ChooseMode(s, 7)
            ClickButton(s, "By MultiPoint Line")
            Dim a As Drawing.Point = Pixel(s, 137.0, -5.3), b As Drawing.Point = Pixel(s, 137.4, -4.9)
            ' Mode 7 needs no selected crater; the two-point line alone creates it.
            Sketch(s, {a, b})
            Dim pa As IPoint = MapPoint(s, a), pb As IPoint = MapPoint(s, b)
            Dim mid As Double() = Midpoint(pa.X, pa.Y, pb.X, pb.Y)
            ' The new crater takes row 3, at the line's geodesic midpoint.
            Dim crater As IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(3).Shape, IPoint)
            Assert.Equal(mid(0), crater.X, 6)
            Assert.Equal(mid(1), crater.Y, 6)
            ' Its RIM_DIA is the geodesic length of the line.
            Assert.Equal(GeodesicKm(pa.X, pa.Y, pb.X, pb.Y), CDbl(Value(s, "Craters", 3, "RIM_DIA")), 5)
            ' The new crater and the new Ejecta row (row 2) both carry CRATER_ID 0 and FLAG 1.
            Assert.Equal({0, 1}, {CInt(Value(s, "Craters", 3, "CRATER_ID")), CInt(Value(s, "Craters", 3, "FLAG"))})
            Assert.Equal({0, 1}, {CInt(Value(s, "Ejecta", 2, "CRATER_ID")), CInt(Value(s, "Ejecta", 2, "FLAG"))})
        Finally
            s.Close()
        End Try
    End Sub
End Class
