Imports ArcMap
Imports CraterHelperClassLibrary
Imports ESRI.ArcGIS.Geodatabase
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports NTS = NetTopologySuite.Geometries

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Answers the message boxes that appear while it lives, in order, and keeps their captions.</summary>
Public Class Dialogs
    Implements IDisposable

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, and a modal dialog's message loop keeps
    ''' dispatching those ticks while the test waits on the dialog.
    ''' </summary>
    Private ReadOnly m_timer As New Timer With {.Interval = 30}
    ''' <summary>
    ''' Answers are used in order, one per dialog; once they run out, each further dialog gets OK.
    ''' </summary>
    Private ReadOnly m_answers As Queue(Of DialogResult)
    Public ReadOnly Captions As New List(Of String)

    Public Sub New(ParamArray answers() As DialogResult)
        m_answers = New Queue(Of DialogResult)(answers)
        AddHandler m_timer.Tick, AddressOf Tick
        m_timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' OpenForms is copied with ToList because answering a form closes it, which would change
        ' the collection during enumeration.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' Only modal forms still without a result are taken, so a dialog that has not closed
            ' since the previous tick is neither counted nor answered twice.
            If f.Modal AndAlso f.DialogResult = DialogResult.None Then
                Captions.Add(f.Text)
                ' Setting DialogResult on a modal form ends its ShowDialog with that result.
                f.DialogResult = If(m_answers.Count > 0, m_answers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stopping the timer ends the answering; Captions stays readable after disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Stop()
        m_timer.Dispose()
    End Sub
End Class

Public Module Helpers
    Public Const MarsA As Double = 3396190
    Public Const MarsInvF As Double = 169.894447223612
    ''' <summary>
    ''' Polar radius from the inverse flattening, b = a - a / invf: 3396190 minus about 19990 gives
    ''' about 3376200 m, the same formula the stub factory applies to SPHEROID.
    ''' </summary>
    Public ReadOnly MarsB As Double = MarsA - MarsA / MarsInvF
    Public Const MarsPrj As String = "GEOGCS[""GCS_Mars_2000"",DATUM[""D_Mars_2000"",SPHEROID[""Mars_2000_IAU_IAG"",3396190.0,169.894447223612]],PRIMEM[""Reference_Meridian"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    ''' <summary>
    ''' Transverse Mercator centred on 137.3 with origin latitude -5, near the test craters, with
    ''' scale 1 and no false offsets; ToTM produces coordinates in this system.
    ''' </summary>
    Public Const MarsTMPrj As String = "PROJCS[""Mars_TM"",GEOGCS[""GCS_Mars_2000"",DATUM[""D_Mars_2000"",SPHEROID[""Mars_2000_IAU_IAG"",3396190.0,169.894447223612]],PRIMEM[""Reference_Meridian"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",0.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",137.3],PARAMETER[""Scale_Factor"",1.0],PARAMETER[""Latitude_Of_Origin"",-5.0],UNIT[""Meter"",1.0]]"

    ''' <summary>
    ''' Geodesic on the same spheroid, shared by GeodesicKm, Destination and Midpoint.
    ''' </summary>
    Public ReadOnly Property Mars As New GeographicLib.Geodesic(MarsA, 1 / MarsInvF)

    ''' <summary>Geodesic distance in km between two lon/lat points.</summary>
    Public Function GeodesicKm(ByVal lon1 As Double, ByVal lat1 As Double, ByVal lon2 As Double, ByVal lat2 As Double) As Double
        Dim s As Double
        ' Inverse takes latitude before longitude and returns the distance in metres.
        Mars.Inverse(lat1, lon1, lat2, lon2, s)
        Return s / 1000
    End Function

    Public Function NewFolder() As String
        ' A fresh GUID-named folder on each call keeps tests from sharing shapefiles.
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "crater-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a shapefile with an integer CRATER_ID (and any other fields) per feature.</summary>
    Public Sub WriteLayer(ByVal folder As String, ByVal name As String, ByVal type As ShapeType, ByVal geoms As NTS.Geometry(),
                          Optional ByVal prj As String = MarsPrj, Optional ByVal fields As DbfField() = Nothing, Optional ByVal values As Object()() = Nothing)
        ' CRATER_ID is always field 0, so the extra fields start at index 1 and read values(i)(k -
        ' 1).
        Dim f As New List(Of DbfField) From {New DbfNumericInt32Field("CRATER_ID", 9)}
        If fields IsNot Nothing Then f.AddRange(fields)
        Using w As ShapefileWriter = Shapefile.OpenWrite(IO.Path.Combine(folder, name & ".shp"), New ShapefileWriterOptions(type, f.ToArray()) With {.Projection = prj})
            For i As Integer = 0 To geoms.Length - 1
                w.Geometry = geoms(i)
                ' IDs run 101, 102, ... in geometry order.
                w.Fields(0).Value = 101 + i
                ' With no extra fields this loop is empty and values may be Nothing; otherwise
                ' values needs a row for each geometry and an entry for each extra field.
                For k As Integer = 1 To f.Count - 1
                    w.Fields(k).Value = values(i)(k - 1)
                Next
                w.Write()
            Next
        End Using
    End Sub

    Public Function Pt(ByVal lon As Double, ByVal lat As Double) As NTS.Point
        Return New NTS.Point(lon, lat)
    End Function

    Public Function Line(ParamArray lonlat() As Double) As NTS.MultiLineString
        Dim c As New List(Of NTS.Coordinate)
        ' Coordinates come in lon, lat pairs, so an odd count leaves the last value without a
        ' partner and fails on lonlat(i + 1).
        For i As Integer = 0 To lonlat.Length - 1 Step 2
            c.Add(New NTS.Coordinate(lonlat(i), lonlat(i + 1)))
        Next
        Return New NTS.MultiLineString({New NTS.LineString(c.ToArray())})
    End Function

    ''' <summary>
    ''' A folder with Craters (three points) and Ejecta (two polylines) in Mars 2000, or in MarsTMPrj;
    ''' the Craters get the named double fields (and FLAG) already, so no field is offered.
    ''' </summary>
    Public Function CraterFolder(Optional ByVal prj As String = MarsPrj, Optional ByVal flag As Boolean = False, Optional ByVal doubles As String = "") As String
        Dim d As String = NewFolder()
        Dim extra As New List(Of DbfField)
        If flag Then extra.Add(New DbfNumericInt32Field("FLAG", 1))
        For Each n As String In doubles.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            extra.Add(New DbfNumericDoubleField(n, 18, 5))
        Next
        ' Three rows of nulls, one per crater, so every extra field starts unset; Ejecta reuses
        ' the first two rows and reads only their first entry, for FLAG.
        Dim vals As Object()() = Enumerable.Range(0, 3).Select(Function(i) New Object(extra.Count - 1) {}).ToArray()
        Dim craters As NTS.Geometry() = {Pt(137.2, -5.1), Pt(137.45, -4.85), Pt(137.05, -4.7)}
        Dim ejecta As NTS.Geometry() = {Line(137.1, -5.0, 137.3, -5.05, 137.25, -5.2), Line(137.38, -4.78, 137.52, -4.8, 137.5, -4.92)}
        ' Any prj other than MarsPrj is treated as MarsTMPrj: the geometries are converted with
        ' ToTM, while the given prj text is written.
        If prj <> MarsPrj Then
            craters = craters.Select(Function(g) ToTM(g)).ToArray()
            ejecta = ejecta.Select(Function(g) ToTM(g)).ToArray()
        End If
        WriteLayer(d, "Craters", ShapeType.Point, craters, prj, extra.ToArray(), vals)
        ' Ejecta gets FLAG when it is asked for, but never the double fields.
        WriteLayer(d, "Ejecta", ShapeType.PolyLine, ejecta, prj, If(flag, {New DbfNumericInt32Field("FLAG", 1)}, Nothing), If(flag, vals, Nothing))
        Return d
    End Function

    ''' <summary>Lon/lat into the MarsTMPrj system.</summary>
    Public Function ToTM(ByVal g As NTS.Geometry) As NTS.Geometry
        Dim tm As New GeographicLib.Projections.TransverseMercator(MarsA, 1 / MarsInvF, 1)
        ' The input is copied so that the caller's lon/lat geometry is left unchanged.
        Dim c As NTS.Geometry = g.Copy()
        ' This is the northing of the origin latitude -5 on the central meridian; subtracting it
        ' gives that latitude a northing of 0, as the stub's conversion does for
        ' Latitude_Of_Origin.
        Dim y0 As Double = tm.Forward(137.3, -5.0, 137.3).Item2
        For Each co As NTS.Coordinate In c.Coordinates
            Dim r = tm.Forward(137.3, co.Y, co.X)
            co.X = r.Item1
            co.Y = r.Item2 - y0
        Next
        ' The coordinates were changed in place, so the geometry is told to drop its cached
        ' envelope.
        c.GeometryChanged()
        Return c
    End Function

    ''' <summary>Starts the host as Main does, on the folder, and starts editing it.</summary>
    Public Function Open(ByVal folder As String, Optional ByVal edit As Boolean = True) As Session
        ' These globals outlive a session, so each test starts from mode 0, with extent and
        ' linking off and no link layers or fields; the assembly setting above runs tests one at a
        ' time.
        g_CraterHMode = 0
        g_ExtentEnabled = False
        g_LinkFeatures = False
        g_sLinkPoint = Nothing
        g_sLinkPolyline = Nothing
        g_sLinkPointField = Nothing
        g_sLinkPolylineField = Nothing
        Dim s As Session = Session.Start(folder)
        s.RefreshItems()
        s.Form.Show()
        ' The items are refreshed again after editing starts, so their state is read with the edit
        ' session running.
        If edit Then s.Editor.StartEditing(s.Workspace)
        s.RefreshItems()
        Return s
    End Function

    Public Function ModeCombo(ByVal s As Session) As ComboBox
        ' The Mode item hosts a control that contains the combo box, rather than being the combo
        ' itself.
        Return CType(s.Item("Mode").Button, ToolStripControlHost).Control.Controls.OfType(Of ComboBox)().First()
    End Function

    Public Sub Raise(ByVal c As Control, ByVal method As String)
        ' Calls the control's protected On... handler by reflection, which raises the event as
        ' user input would, with empty event data.
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Opens the Mode list, picks a mode and closes the list.</summary>
    Public Sub ChooseMode(ByVal s As Session, ByVal mode As Integer)
        Dim combo As ComboBox = ModeCombo(s)
        ' The combo sees the open, the new index and the close in the order a user's pick
        ' produces.
        Raise(combo, "OnDropDown")
        combo.SelectedIndex = mode
        Raise(combo, "OnDropDownClosed")
        s.RefreshItems()
    End Sub

    ''' <summary>Clicks a toolbar button, as the user does.</summary>
    Public Sub ClickButton(ByVal s As Session, ByVal caption As String)
        s.RefreshItems()
        Dim b As ToolStripButton = CType(s.Item(caption).Button, ToolStripButton)
        ' PerformClick does nothing on a disabled button, so the assertion turns a silent no-op
        ' into a failure.
        Assert.True(b.Enabled, caption & " is disabled")
        b.PerformClick()
    End Sub

    Public Function Pixel(ByVal s As Session, ByVal lon As Double, ByVal lat As Double) As Drawing.Point
        Dim p As New ESRI.ArcGIS.Geometry.Point
        p.PutCoords(lon, lat)
        ' lon and lat are used as map coordinates, so this gives the right pixel only on the
        ' geographic map; CInt rounds to the nearest pixel.
        Dim f As Drawing.PointF = s.View.FromMapPoint(p)
        Return New Drawing.Point(CInt(f.X), CInt(f.Y))
    End Function

    ''' <summary>Selects what lies under the pixel with the Select Elements tool.</summary>
    Public Sub SelectAt(ByVal s As Session, ByVal p As Drawing.Point, Optional ByVal shift As Integer = 0)
        ' Items(0) is made current before the click, since it is the tool that selects.
        s.App.CurrentTool = s.Items(0)
        ' shift is passed as the mouse shift state; tests pass 1 to add to the selection.
        s.View.MouseDownAt(1, shift, p.X, p.Y)
        s.View.MouseUpAt(1, shift, p.X, p.Y)
    End Sub

    Public Sub Drag(ByVal s As Session, ByVal a As Drawing.Point, ByVal b As Drawing.Point)
        s.View.MouseDownAt(1, 0, a.X, a.Y)
        ' A move to the midpoint and then to the end lies between down and up, so the tool
        ' receives a drag rather than a click; \ is integer division.
        s.View.MouseMoveAt(1, 0, (a.X + b.X) \ 2, (a.Y + b.Y) \ 2)
        s.View.MouseMoveAt(1, 0, b.X, b.Y)
        s.View.MouseUpAt(1, 0, b.X, b.Y)
    End Sub

    ''' <summary>Clicks each pixel, then double-clicks on the last, as ArcMap sends them.</summary>
    Public Sub Sketch(ByVal s As Session, ByVal pts As Drawing.Point())
        For Each p As Drawing.Point In pts
            s.View.MouseDownAt(1, 0, p.X, p.Y)
            s.View.MouseUpAt(1, 0, p.X, p.Y)
            ' A buttonless move one pixel to the right follows each click, as the pointer moves
            ' between clicks.
            s.View.MouseMoveAt(0, 0, p.X + 1, p.Y)
        Next
        s.View.DoubleClickAt()
    End Sub

    Public Function Layer(ByVal s As Session, ByVal name As String) As ESRI.ArcGIS.Carto.IFeatureLayer
        Return s.Map.LayerList.First(Function(l) l.Name = name)
    End Function

    ''' <summary>A field's value on a feature, DBNull where unset.</summary>
    Public Function Value(ByVal s As Session, ByVal layerName As String, ByVal oid As Integer, ByVal field As String) As Object
        Dim fc As IFeatureClass = Layer(s, layerName).FeatureClass
        Dim i As Integer = fc.FindField(field)
        ' A missing field gives Nothing, which differs from the DBNull of a field that exists but
        ' is unset.
        If i < 0 Then Return Nothing
        Return fc.GetFeature(oid).Value(i)
    End Function

    ''' <summary>The Set Attributes/Link Features window, opened by its toolbar button.</summary>
    Public Function OpenWindow(ByVal s As Session) As Control
        ClickButton(s, "Set Attributes/Link Features")
        ' Single fails unless exactly one dockable window is open.
        Return s.DockableWindows.Values.Single().Content
    End Function

    Public Function Find(Of T As Control)(ByVal window As Control, ByVal name As String) As T
        ' The search goes through nested controls, and Single requires the name to be unique in
        ' the window.
        Return CType(window.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Clicks a button of the window.</summary>
    Public Sub Press(ByVal window As Control, ByVal name As String)
        Raise(Find(Of Control)(window, name), "OnClick")
    End Sub

    ''' <summary>Opens a combo of the window, picks the item and closes it.</summary>
    Public Sub Pick(ByVal window As Control, ByVal name As String, ByVal item As String)
        Dim c As ComboBox = Find(Of ComboBox)(window, name)
        Raise(c, "OnDropDown")
        ' An item not in the list gives index -1, which clears the selection instead of failing.
        c.SelectedIndex = c.Items.IndexOf(item)
        Raise(c, "OnDropDownClosed")
    End Sub

    ''' <summary>Turns linking on and picks the link layers and fields on the Link tab.</summary>
    Public Sub ChooseLink(ByVal window As Control, ByVal target As String, ByVal targetField As String, ByVal source As String, ByVal sourceField As String)
        Find(Of CheckBox)(window, "chkLinkFeatures").Checked = True
        Pick(window, "cmbTLayer", target)
        Pick(window, "cmbTField", targetField)
        Pick(window, "cmbSLayer", source)
        Pick(window, "cmbSField", sourceField)
    End Sub

    Public Function Items(ByVal window As Control, ByVal name As String) As String()
        Return Find(Of ComboBox)(window, name).Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray()
    End Function

    Public Function MapPoint(ByVal s As Session, ByVal p As Drawing.Point) As ESRI.ArcGIS.Geometry.IPoint
        ' Converts a screen pixel back to map coordinates, the inverse of View.FromMapPoint.
        Return s.View.ToMapPoint(p.X, p.Y)
    End Function
End Module

Public Module Geo
    ''' <summary>The lon/lat reached from a lon/lat along a geodesic.</summary>
    Public Function Destination(ByVal lon As Double, ByVal lat As Double, ByVal azimuth As Double, ByVal km As Double) As Double()
        Dim lat2, lon2 As Double
        ' Direct takes latitude first and a distance in metres; the result is returned as {lon,
        ' lat}.
        Mars.Direct(lat, lon, azimuth, km * 1000, lat2, lon2)
        Return {lon2, lat2}
    End Function

    ''' <summary>The geodesic midpoint of two lon/lat points.</summary>
    Public Function Midpoint(ByVal lon1 As Double, ByVal lat1 As Double, ByVal lon2 As Double, ByVal lat2 As Double) As Double()
        Dim s, azi1, azi2 As Double
        Mars.Inverse(lat1, lon1, lat2, lon2, s, azi1, azi2)
        ' s is in metres, so s / 2000 is half the distance in km: 10000 m gives 5 km along the
        ' starting azimuth.
        Return Destination(lon1, lat1, azi1, s / 2000)
    End Function
End Module
