Imports System.Reflection
Imports ArcMap
Imports ESRI.ArcGIS.Geodatabase
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports NTS = NetTopologySuite.Geometries

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Answers the message boxes that appear while it lives, in order, and keeps their captions.</summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly m_timer As New Timer With {.Interval = 30}
    Private ReadOnly m_answers As Queue(Of DialogResult)
    Public ReadOnly Captions As New List(Of String)

    Public Sub New(ParamArray answers() As DialogResult)
        m_answers = New Queue(Of DialogResult)(answers)
        AddHandler m_timer.Tick, AddressOf Tick
        m_timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Modal AndAlso f.DialogResult = DialogResult.None Then
                Captions.Add(f.Text)
                f.DialogResult = If(m_answers.Count > 0, m_answers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Stop()
        m_timer.Dispose()
    End Sub
End Class

Public Module Helpers
    Public Const MarsA As Double = 3396190
    Public Const MarsInvF As Double = 169.894447223612
    Public ReadOnly MarsB As Double = MarsA - MarsA / MarsInvF
    Public Const MarsPrj As String = "GEOGCS[""GCS_Mars_2000"",DATUM[""D_Mars_2000"",SPHEROID[""Mars_2000_IAU_IAG"",3396190.0,169.894447223612]],PRIMEM[""Reference_Meridian"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    Public Const MarsTMPrj As String = "PROJCS[""Mars_TM"",GEOGCS[""GCS_Mars_2000"",DATUM[""D_Mars_2000"",SPHEROID[""Mars_2000_IAU_IAG"",3396190.0,169.894447223612]],PRIMEM[""Reference_Meridian"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",0.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",137.3],PARAMETER[""Scale_Factor"",1.0],PARAMETER[""Latitude_Of_Origin"",-5.0],UNIT[""Meter"",1.0]]"

    Public ReadOnly Property Mars As New GeographicLib.Geodesic(MarsA, 1 / MarsInvF)

    ''' <summary>Geodesic distance in km between two lon/lat points.</summary>
    Public Function GeodesicKm(ByVal lon1 As Double, ByVal lat1 As Double, ByVal lon2 As Double, ByVal lat2 As Double) As Double
        Dim s As Double
        Mars.Inverse(lat1, lon1, lat2, lon2, s)
        Return s / 1000
    End Function

    Public Function NewFolder() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "crater-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a shapefile with an integer CRATER_ID (and any other fields) per feature.</summary>
    Public Sub WriteLayer(ByVal folder As String, ByVal name As String, ByVal type As ShapeType, ByVal geoms As NTS.Geometry(),
                          Optional ByVal prj As String = MarsPrj, Optional ByVal fields As DbfField() = Nothing, Optional ByVal values As Object()() = Nothing)
        Dim f As New List(Of DbfField) From {New DbfNumericInt32Field("CRATER_ID", 9)}
        If fields IsNot Nothing Then f.AddRange(fields)
        Using w As ShapefileWriter = Shapefile.OpenWrite(IO.Path.Combine(folder, name & ".shp"), New ShapefileWriterOptions(type, f.ToArray()) With {.Projection = prj})
            For i As Integer = 0 To geoms.Length - 1
                w.Geometry = geoms(i)
                w.Fields(0).Value = 101 + i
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
        For i As Integer = 0 To lonlat.Length - 1 Step 2
            c.Add(New NTS.Coordinate(lonlat(i), lonlat(i + 1)))
        Next
        Return New NTS.MultiLineString({New NTS.LineString(c.ToArray())})
    End Function

    ''' <summary>A folder with Craters (points) and Ejecta (polylines) in Mars 2000.</summary>
    Public Function CraterFolder(Optional ByVal prj As String = MarsPrj, Optional ByVal flag As Boolean = False) As String
        Dim d As String = NewFolder()
        Dim extra As DbfField() = If(flag, {New DbfNumericInt32Field("FLAG", 1)}, Nothing)
        Dim vals As Object()() = If(flag, {New Object() {Nothing}, New Object() {Nothing}, New Object() {Nothing}}, Nothing)
        Dim craters As NTS.Geometry() = {Pt(137.2, -5.1), Pt(137.45, -4.85), Pt(137.05, -4.7)}
        Dim ejecta As NTS.Geometry() = {Line(137.1, -5.0, 137.3, -5.05, 137.25, -5.2), Line(137.38, -4.78, 137.52, -4.8, 137.5, -4.92)}
        If prj <> MarsPrj Then
            craters = craters.Select(Function(g) ToTM(g)).ToArray()
            ejecta = ejecta.Select(Function(g) ToTM(g)).ToArray()
        End If
        WriteLayer(d, "Craters", ShapeType.Point, craters, prj, extra, vals)
        WriteLayer(d, "Ejecta", ShapeType.PolyLine, ejecta, prj, extra, If(vals Is Nothing, Nothing, vals.Take(2).ToArray()))
        Return d
    End Function

    ''' <summary>Lon/lat into the MarsTMPrj system.</summary>
    Public Function ToTM(ByVal g As NTS.Geometry) As NTS.Geometry
        Dim tm As New GeographicLib.Projections.TransverseMercator(MarsA, 1 / MarsInvF, 1)
        Dim c As NTS.Geometry = g.Copy()
        Dim y0 As Double = tm.Forward(137.3, -5.0, 137.3).Item2
        For Each co As NTS.Coordinate In c.Coordinates
            Dim r = tm.Forward(137.3, co.Y, co.X)
            co.X = r.Item1
            co.Y = r.Item2 - y0
        Next
        c.GeometryChanged()
        Return c
    End Function

    ''' <summary>Starts the host as Main does, on the folder, and starts editing it.</summary>
    Public Function Open(ByVal folder As String, Optional ByVal edit As Boolean = True) As Session
        Dim s As Session = Session.Start(folder)
        s.RefreshItems()
        If edit Then s.Editor.StartEditing(s.Workspace)
        s.RefreshItems()
        Return s
    End Function

    Public Function ModeCombo(ByVal s As Session) As ComboBox
        Return CType(s.Item("Mode").Button, ToolStripControlHost).Control.Controls.OfType(Of ComboBox)().First()
    End Function

    Public Sub Raise(ByVal c As Control, ByVal method As String)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Opens the Mode list, picks a mode and closes the list.</summary>
    Public Sub ChooseMode(ByVal s As Session, ByVal mode As Integer)
        Dim combo As ComboBox = ModeCombo(s)
        Raise(combo, "OnDropDown")
        combo.SelectedIndex = mode
        Raise(combo, "OnDropDownClosed")
        s.RefreshItems()
    End Sub

    ''' <summary>Clicks a toolbar button, as the user does.</summary>
    Public Sub ClickButton(ByVal s As Session, ByVal caption As String)
        s.RefreshItems()
        Dim b As ToolStripButton = CType(s.Item(caption).Button, ToolStripButton)
        Assert.True(b.Enabled, caption & " is disabled")
        b.PerformClick()
    End Sub

    Public Function Pixel(ByVal s As Session, ByVal lon As Double, ByVal lat As Double) As Drawing.Point
        Dim p As New ESRI.ArcGIS.Geometry.Point
        p.PutCoords(lon, lat)
        Dim f As Drawing.PointF = s.View.FromMapPoint(p)
        Return New Drawing.Point(CInt(f.X), CInt(f.Y))
    End Function

    ''' <summary>Selects what lies under the pixel with the Select Elements tool.</summary>
    Public Sub SelectAt(ByVal s As Session, ByVal p As Drawing.Point, Optional ByVal shift As Integer = 0)
        s.App.CurrentTool = s.Items(0)
        s.View.MouseDownAt(1, shift, p.X, p.Y)
        s.View.MouseUpAt(1, shift, p.X, p.Y)
    End Sub

    Public Sub Drag(ByVal s As Session, ByVal a As Drawing.Point, ByVal b As Drawing.Point)
        s.View.MouseDownAt(1, 0, a.X, a.Y)
        s.View.MouseMoveAt(1, 0, (a.X + b.X) \ 2, (a.Y + b.Y) \ 2)
        s.View.MouseMoveAt(1, 0, b.X, b.Y)
        s.View.MouseUpAt(1, 0, b.X, b.Y)
    End Sub

    ''' <summary>Clicks each pixel, then double-clicks on the last, as ArcMap sends them.</summary>
    Public Sub Sketch(ByVal s As Session, ByVal pts As Drawing.Point())
        For Each p As Drawing.Point In pts
            s.View.MouseDownAt(1, 0, p.X, p.Y)
            s.View.MouseUpAt(1, 0, p.X, p.Y)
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
        If i < 0 Then Return Nothing
        Return fc.GetFeature(oid).Value(i)
    End Function

    Public Function MapPoint(ByVal s As Session, ByVal p As Drawing.Point) As ESRI.ArcGIS.Geometry.IPoint
        Return s.View.ToMapPoint(p.X, p.Y)
    End Function
End Module
