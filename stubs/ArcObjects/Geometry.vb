' Stand-in for ESRI.ArcGIS.Geometry (ArcObjects): points, segments, polylines, polygons and
' envelopes with the members the add-in calls. Coordinates are copied into and out of every
' collection; Project hands on to the spatial references in SpatialReference.vb.
Imports ESRI.ArcGIS.esriSystem
Imports GPoint = ESRI.ArcGIS.Geometry.Point

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryRing = 11
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendTangentAtTo = 4
        esriExtendTangents = 5
    End Enum

    Public Interface IGeometry
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
    End Interface

    Public Interface IGeometry2
        Inherits IGeometry
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IConstructPoint
        Sub ConstructAngleDistance(ByVal p As IPoint, ByVal inAngle As Double, ByVal distance As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property UpperLeft As IPoint
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
    End Interface

    Public Interface ICircularArc
        Inherits ISegment
        Property CenterPoint As IPoint
        ReadOnly Property Radius As Double
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub Densify(ByVal maxSegmentLength As Double, ByVal maxDeviation As Double)
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
        Sub SimplifyPreserveFromTo()
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
        ReadOnly Property ConnectedComponentBag As IGeometryBag
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub SetPointCollection(ByVal newPoints As IPointCollection)
    End Interface

    Public Interface IPointCollection4
        Inherits IPointCollection
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddSegmentCollection(ByVal segments As ISegmentCollection)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal i As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface ITopologicalOperator
        Sub Simplify()
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
    End Interface

    ''' <summary>An x, y pair held inside geometries.</summary>
    Friend Structure XY
        Public X As Double
        Public Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public Function Dist(ByVal o As XY) As Double
            Return Math.Sqrt((o.X - X) ^ 2 + (o.Y - Y) ^ 2)
        End Function
    End Structure

    Public MustInherit Class GeometryBase
        Implements IGeometry2, IClone

        Protected m_sr As ISpatialReference

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property

        ''' <summary>Converts the coordinates from the labelled system to the new one.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If m_sr IsNot Nothing AndAlso newReferenceSystem IsNot Nothing Then
                Dim src As ISpatialReference = m_sr
                Transform(Function(p As XY) SpatialReferenceMath.Convert(src, newReferenceSystem, p))
            End If
            m_sr = newReferenceSystem
        End Sub

        Friend MustOverride Sub Transform(ByVal f As Func(Of XY, XY))
        Friend MustOverride Function AllXY() As List(Of XY)
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride Function Clone() As Object Implements IClone.Clone

        Public Overridable ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return AllXY().Count = 0
            End Get
        End Property

        Public Overridable ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim env As New Envelope
                Dim pts As List(Of XY) = AllXY()
                If pts.Count > 0 Then
                    env.XMin = pts.Min(Function(p) p.X)
                    env.XMax = pts.Max(Function(p) p.X)
                    env.YMin = pts.Min(Function(p) p.Y)
                    env.YMax = pts.Max(Function(p) p.Y)
                End If
                env.SpatialReference = m_sr
                Return env
            End Get
        End Property
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint, IConstructPoint

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            Me.X = X
            Me.Y = Y
        End Sub

        ''' <summary>Angle in radians counter-clockwise from +X.</summary>
        Public Sub ConstructAngleDistance(ByVal p As IPoint, ByVal inAngle As Double, ByVal distance As Double) Implements IConstructPoint.ConstructAngleDistance
            X = p.X + distance * Math.Cos(inAngle)
            Y = p.Y + distance * Math.Sin(inAngle)
            m_sr = p.SpatialReference
        End Sub

        Friend Shared Function FromXY(ByVal p As XY, ByVal sr As ISpatialReference) As Point
            Dim pt As New Point
            pt.X = p.X
            pt.Y = p.Y
            pt.SpatialReference = sr
            Return pt
        End Function

        Friend Function ToXY() As XY
            Return New XY(X, Y)
        End Function

        Friend Shared Function Read(ByVal p As IPoint) As XY
            Return New XY(p.X, p.Y)
        End Function

        Friend Overrides Sub Transform(ByVal f As Func(Of XY, XY))
            Dim r As XY = f(New XY(X, Y))
            X = r.X
            Y = r.Y
        End Sub

        Friend Overrides Function AllXY() As List(Of XY)
            ' A point always reports one vertex here, so IsEmpty is never true, not even for a new
            ' Point with no coordinates set. In ArcObjects a new point is empty until its
            ' coordinates are given.
            Return New List(Of XY) From {New XY(X, Y)}
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return FromXY(ToXY(), m_sr)
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property YMax As Double Implements IEnvelope.YMax

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return GPoint.FromXY(New XY(XMin, YMax), m_sr)
            End Get
        End Property

        Friend Overrides Sub Transform(ByVal f As Func(Of XY, XY))
            Dim pts As List(Of XY) = AllXY().Select(f).ToList()
            XMin = pts.Min(Function(p) p.X)
            XMax = pts.Max(Function(p) p.X)
            YMin = pts.Min(Function(p) p.Y)
            YMax = pts.Max(Function(p) p.Y)
        End Sub

        ''' <summary>
        ''' The four corners are always returned, so an Envelope is never empty in this stub, and
        ''' Envelope of an empty geometry gives a zero box. In ArcObjects a new envelope reports
        ''' IsEmpty as true.
        ''' </summary>
        Friend Overrides Function AllXY() As List(Of XY)
            Return New List(Of XY) From {New XY(XMin, YMin), New XY(XMax, YMin), New XY(XMax, YMax), New XY(XMin, YMax)}
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim e As New Envelope With {.XMin = XMin, .XMax = XMax, .YMin = YMin, .YMax = YMax}
            e.SpatialReference = m_sr
            Return e
        End Function
    End Class

    ''' <summary>
    ''' One part of a multipart geometry: its vertices and, per segment, a circular arc or Nothing
    ''' for a straight line.
    ''' </summary>
    Friend Class PartData
        Public Pts As New List(Of XY)
        Public Arcs As New List(Of CircularArc)

        Public Function Copy() As PartData
            Dim c As New PartData
            c.Pts.AddRange(Pts)
            For Each a As CircularArc In Arcs
                c.Arcs.Add(If(a Is Nothing, Nothing, CType(a.Clone(), CircularArc)))
            Next
            Return c
        End Function

        Public Function ArcAt(ByVal i As Integer) As CircularArc
            If i < Arcs.Count Then Return Arcs(i)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Polylines, polygons, paths and rings: a list of parts. Polygons and rings close each part
    ''' implicitly when their segments are read.
    ''' </summary>
    Public MustInherit Class PolyBase
        Inherits GeometryBase
        Implements IPolycurve, IPointCollection4, ISegmentCollection, IGeometryCollection, ITopologicalOperator

        Friend Parts As New List(Of PartData)

        Protected MustOverride ReadOnly Property Closed As Boolean
        Protected MustOverride Function NewPartGeometry() As PolyBase

        Friend Overrides Function AllXY() As List(Of XY)
            Dim l As New List(Of XY)
            For Each p As PartData In Parts
                If p.Arcs.Any(Function(a) a IsNot Nothing) Then
                    l.AddRange(DensifiedPart(p, 0).Pts)
                Else
                    l.AddRange(p.Pts)
                End If
            Next
            Return l
        End Function

        Friend Overrides Sub Transform(ByVal f As Func(Of XY, XY))
            For i As Integer = 0 To Parts.Count - 1
                Dim p As PartData = Parts(i)
                If p.Arcs.Any(Function(a) a IsNot Nothing) Then p = DensifiedPart(p, 0)
                p.Pts = p.Pts.Select(f).ToList()
                Parts(i) = p
            Next
        End Sub

        Protected Function CopyInto(ByVal g As PolyBase) As PolyBase
            For Each p As PartData In Parts
                g.Parts.Add(p.Copy())
            Next
            g.SpatialReference = m_sr
            Return g
        End Function

        ''' <summary>The segments of one part as from/to pairs with their arcs.</summary>
        Friend Function PartSegments(ByVal p As PartData) As List(Of Tuple(Of XY, XY, CircularArc))
            Dim l As New List(Of Tuple(Of XY, XY, CircularArc))
            For i As Integer = 0 To p.Pts.Count - 2
                l.Add(Tuple.Create(p.Pts(i), p.Pts(i + 1), p.ArcAt(i)))
            Next
            If Closed AndAlso p.Pts.Count > 2 AndAlso (p.Pts(0).X <> p.Pts(p.Pts.Count - 1).X OrElse p.Pts(0).Y <> p.Pts(p.Pts.Count - 1).Y) Then
                l.Add(Tuple.Create(p.Pts(p.Pts.Count - 1), p.Pts(0), CType(Nothing, CircularArc)))
            End If
            Return l
        End Function

        Friend Function AllSegments() As List(Of Tuple(Of XY, XY, CircularArc))
            Dim l As New List(Of Tuple(Of XY, XY, CircularArc))
            For Each p As PartData In Parts
                l.AddRange(PartSegments(p))
            Next
            Return l
        End Function

        Private Shared Function SegLength(ByVal s As Tuple(Of XY, XY, CircularArc)) As Double
            If s.Item3 IsNot Nothing Then Return s.Item3.Length
            Return s.Item1.Dist(s.Item2)
        End Function

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return AllSegments().Sum(Function(s) SegLength(s))
            End Get
        End Property

        Public Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                If Parts.Count = 0 OrElse Parts(0).Pts.Count = 0 Then Return New Point
                Return GPoint.FromXY(Parts(0).Pts(0), m_sr)
            End Get
            Set(ByVal value As IPoint)
                If Parts.Count = 0 Then Parts.Add(New PartData)
                Dim p As PartData = Parts(0)
                If p.Pts.Count = 0 Then
                    p.Pts.Add(GPoint.Read(value))
                    p.Pts.Add(GPoint.Read(value))
                Else
                    p.Pts(0) = GPoint.Read(value)
                End If
            End Set
        End Property

        Public Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                If Parts.Count = 0 OrElse Parts(Parts.Count - 1).Pts.Count = 0 Then Return New Point
                Dim p As PartData = Parts(Parts.Count - 1)
                Return GPoint.FromXY(p.Pts(p.Pts.Count - 1), m_sr)
            End Get
            Set(ByVal value As IPoint)
                If Parts.Count = 0 Then Parts.Add(New PartData)
                Dim p As PartData = Parts(Parts.Count - 1)
                If p.Pts.Count = 0 Then
                    p.Pts.Add(GPoint.Read(value))
                    p.Pts.Add(GPoint.Read(value))
                ElseIf p.Pts.Count = 1 Then
                    p.Pts.Add(GPoint.Read(value))
                Else
                    p.Pts(p.Pts.Count - 1) = GPoint.Read(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The point at a distance along the curve; before the start or past the end it extends
        ''' along the first or last segment.
        ''' </summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            ' The extension argument is ignored. A distance below zero or past the length always
            ' extrapolates along the first or last segment, whereas ArcObjects with
            ' esriNoExtension returns the nearest end point. Arcs are measured as 360 chords here,
            ' so lengths and points on arcs are approximate.
            Dim segs As List(Of Tuple(Of XY, XY, CircularArc)) = New PolylineClass().CopyFromDensified(Me).AllSegments()
            Dim d As Double = distanceAlongCurve
            If asRatio Then d *= Length
            outPoint.SpatialReference = m_sr
            If segs.Count = 0 Then Exit Sub
            Dim acc As Double = 0
            For i As Integer = 0 To segs.Count - 1
                Dim s As Tuple(Of XY, XY, CircularArc) = segs(i)
                Dim len As Double = s.Item1.Dist(s.Item2)
                If (d <= acc + len AndAlso d >= acc) OrElse (i = 0 AndAlso d < 0) OrElse i = segs.Count - 1 Then
                    Dim t As Double = If(len = 0, 0, (d - acc) / len)
                    outPoint.PutCoords(s.Item1.X + t * (s.Item2.X - s.Item1.X), s.Item1.Y + t * (s.Item2.Y - s.Item1.Y))
                    Exit Sub
                End If
                acc += len
            Next
        End Sub

        Friend Function CopyFromDensified(ByVal g As PolyBase) As PolyBase
            For Each p As PartData In g.Parts
                Dim c As PartData = DensifiedPart(p, 0)
                If g.Closed AndAlso c.Pts.Count > 2 AndAlso (c.Pts(0).X <> c.Pts(c.Pts.Count - 1).X OrElse c.Pts(0).Y <> c.Pts(c.Pts.Count - 1).Y) Then c.Pts.Add(c.Pts(0))
                Parts.Add(c)
            Next
            m_sr = g.SpatialReference
            Return Me
        End Function

        ''' <summary>Splits segments longer than maxLen and turns arcs into line segments.</summary>
        Friend Shared Function DensifiedPart(ByVal p As PartData, ByVal maxLen As Double) As PartData
            Dim r As New PartData
            If p.Pts.Count = 0 Then Return r
            r.Pts.Add(p.Pts(0))
            For i As Integer = 0 To p.Pts.Count - 2
                Dim a As XY = p.Pts(i)
                Dim b As XY = p.Pts(i + 1)
                Dim arc As CircularArc = p.ArcAt(i)
                If arc IsNot Nothing Then
                    Dim n As Integer = If(maxLen > 0, CInt(Math.Max(1, Math.Ceiling(arc.Length / maxLen))), 360)
                    For k As Integer = 1 To n
                        r.Pts.Add(arc.PointAt(k / n))
                    Next
                Else
                    Dim len As Double = a.Dist(b)
                    Dim n As Integer = If(maxLen > 0 AndAlso len > maxLen, CInt(Math.Ceiling(len / maxLen)), 1)
                    For k As Integer = 1 To n
                        r.Pts.Add(New XY(a.X + (b.X - a.X) * k / n, a.Y + (b.Y - a.Y) * k / n))
                    Next
                End If
            Next
            Return r
        End Function

        ''' <summary>
        ''' The maxDeviation argument is ignored. Only maxSegmentLength is used, to split both lines
        ''' and arcs.
        ''' </summary>
        Public Sub Densify(ByVal maxSegmentLength As Double, ByVal maxDeviation As Double) Implements IPolycurve.Densify
            For i As Integer = 0 To Parts.Count - 1
                Parts(i) = DensifiedPart(Parts(i), maxSegmentLength)
            Next
        End Sub

        ' Point collection
        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.Pts.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each p As PartData In Parts
                    If i < p.Pts.Count Then Return GPoint.FromXY(p.Pts(i), m_sr)
                    i -= p.Pts.Count
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored and the point is always appended to the last
        ''' part. ArcObjects inserts at the given position.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(New PartData)
            Parts(Parts.Count - 1).Pts.Add(GPoint.Read(inPoint))
        End Sub

        Public Sub SetPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.SetPointCollection
            Parts.Clear()
            Dim src As PolyBase = TryCast(newPoints, PolyBase)
            If src IsNot Nothing Then
                For Each p As PartData In src.Parts
                    Dim c As New PartData
                    c.Pts.AddRange(p.Pts)
                    Parts.Add(c)
                Next
            Else
                For i As Integer = 0 To newPoints.PointCount - 1
                    AddPoint(newPoints.Point(i))
                Next
            End If
        End Sub

        ' Segment collection
        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return AllSegments().Count
            End Get
        End Property

        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Dim s As Tuple(Of XY, XY, CircularArc) = AllSegments()(i)
                If s.Item3 IsNot Nothing Then Return CType(s.Item3.Clone(), ISegment)
                Dim l As New Line
                l.FromPoint = GPoint.FromXY(s.Item1, m_sr)
                l.ToPoint = GPoint.FromXY(s.Item2, m_sr)
                l.SpatialReference = m_sr
                Return l
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored and the segment always goes at the end. A new
        ''' part starts when its from point differs from the current end. ArcObjects inserts at the
        ''' given position.
        ''' </summary>
        Public Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Dim a As XY = GPoint.Read(inSegment.FromPoint)
            Dim b As XY = GPoint.Read(inSegment.ToPoint)
            If Parts.Count = 0 Then Parts.Add(New PartData)
            Dim p As PartData = Parts(Parts.Count - 1)
            If p.Pts.Count = 0 OrElse p.Pts(p.Pts.Count - 1).X <> a.X OrElse p.Pts(p.Pts.Count - 1).Y <> a.Y Then
                If p.Pts.Count > 0 Then
                    p = New PartData
                    Parts.Add(p)
                End If
                p.Pts.Add(a)
            End If
            While p.Arcs.Count < p.Pts.Count - 1
                p.Arcs.Add(Nothing)
            End While
            p.Pts.Add(b)
            Dim arc As CircularArc = TryCast(inSegment, CircularArc)
            p.Arcs.Add(If(arc Is Nothing, Nothing, CType(arc.Clone(), CircularArc)))
        End Sub

        Public Sub AddSegmentCollection(ByVal segments As ISegmentCollection) Implements ISegmentCollection.AddSegmentCollection
            For i As Integer = 0 To segments.SegmentCount - 1
                AddSegment(segments.Segment(i))
            Next
        End Sub

        ' Geometry collection
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Dim g As PolyBase = NewPartGeometry()
                g.Parts.Add(Parts(i).Copy())
                g.SpatialReference = m_sr
                Return g
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored and the parts are always appended. The cast
        ''' also fails for any geometry that is not a PolyBase from this stub.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim g As PolyBase = CType(inGeometry, PolyBase)
            For Each p As PartData In g.Parts
                Parts.Add(p.Copy())
            Next
        End Sub

        ''' <summary>
        ''' Only empty parts are removed. ArcObjects Simplify also cleans degenerate and overlapping
        ''' segments.
        ''' </summary>
        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            Parts.RemoveAll(Function(p) p.Pts.Count = 0)
        End Sub
    End Class

    Public Class Polyline
        Inherits PolyBase
        Implements IPolyline

        Protected Overrides ReadOnly Property Closed As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function NewPartGeometry() As PolyBase
            Return New Path
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return CopyInto(New Polyline)
        End Function
    End Class

    Public Class PolylineClass
        Inherits Polyline
    End Class

    Public Class Path
        Inherits Polyline
        Implements IPath

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return CopyInto(New Path)
        End Function
    End Class

    Public Class Polygon
        Inherits PolyBase
        Implements IPolygon4, IArea

        Protected Overrides ReadOnly Property Closed As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function NewPartGeometry() As PolyBase
            Return New Ring
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return CopyInto(New Polygon)
        End Function

        ''' <summary>Adds the closing vertex to each part that lacks it.</summary>
        Public Sub Close() Implements IPolygon.Close
            For Each p As PartData In Parts
                If p.Pts.Count > 1 AndAlso (p.Pts(0).X <> p.Pts(p.Pts.Count - 1).X OrElse p.Pts(0).Y <> p.Pts(p.Pts.Count - 1).Y) Then
                    p.Pts.Add(p.Pts(0))
                End If
            Next
        End Sub

        ''' <summary>Twice the signed area of a closed part; negative when clockwise.</summary>
        Friend Shared Function SignedArea2(ByVal pts As List(Of XY)) As Double
            Dim s As Double = 0
            For i As Integer = 0 To pts.Count - 1
                Dim a As XY = pts(i)
                Dim b As XY = pts((i + 1) Mod pts.Count)
                s += a.X * b.Y - b.X * a.Y
            Next
            Return s
        End Function

        Private Shared Function Contains(ByVal ring As List(Of XY), ByVal q As XY) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = ring.Count - 1
            For i As Integer = 0 To ring.Count - 1
                If (ring(i).Y > q.Y) <> (ring(j).Y > q.Y) AndAlso
                   q.X < (ring(j).X - ring(i).X) * (q.Y - ring(i).Y) / (ring(j).Y - ring(i).Y) + ring(i).X Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        ''' <summary>Rings nested inside an odd number of other rings are holes.</summary>
        Private Function IsHole(ByVal k As Integer) As Boolean
            Dim depth As Integer = 0
            For i As Integer = 0 To Parts.Count - 1
                If i <> k AndAlso Contains(Parts(i).Pts, Parts(k).Pts(0)) Then depth += 1
            Next
            Return depth Mod 2 = 1
        End Function

        ''' <summary>
        ''' Closes the rings, turns exterior rings clockwise and holes counter-clockwise; each ring
        ''' keeps its first point.
        ''' </summary>
        Public Overrides Sub Simplify()
            ' Arcs are replaced by 360 chords each, unlike ArcObjects, which keeps true curves
            ' through Simplify. Rings with fewer than three vertices are dropped, and
            ' self-intersections and overlaps are left as they are.
            Parts = Parts.Select(Function(p) DensifiedPart(p, 0)).Where(Function(p) p.Pts.Count > 2).ToList()
            Close()
            For k As Integer = 0 To Parts.Count - 1
                Dim clockwise As Boolean = SignedArea2(Parts(k).Pts) < 0
                If clockwise = IsHole(k) Then Parts(k).Pts.Reverse()
            Next
        End Sub

        Public Sub SimplifyPreserveFromTo() Implements IPolygon.SimplifyPreserveFromTo
            Simplify()
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return -Parts.Sum(Function(p) SignedArea2(p.Pts)) / 2
            End Get
        End Property

        ''' <summary>The area-weighted centre of the polygon.</summary>
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Dim a As Double = 0, cx As Double = 0, cy As Double = 0
                For Each p As PartData In Parts
                    For i As Integer = 0 To p.Pts.Count - 1
                        Dim u As XY = p.Pts(i)
                        Dim v As XY = p.Pts((i + 1) Mod p.Pts.Count)
                        Dim c As Double = u.X * v.Y - v.X * u.Y
                        a += c
                        cx += (u.X + v.X) * c
                        cy += (u.Y + v.Y) * c
                    Next
                Next
                If a = 0 Then
                    Dim pts As List(Of XY) = AllXY()
                    Return GPoint.FromXY(New XY(pts.Average(Function(q) q.X), pts.Average(Function(q) q.Y)), m_sr)
                End If
                Return GPoint.FromXY(New XY(cx / (3 * a), cy / (3 * a)), m_sr)
            End Get
        End Property

        ''' <summary>One polygon per exterior ring, with the holes that lie inside it.</summary>
        Public ReadOnly Property ConnectedComponentBag As IGeometryBag Implements IPolygon4.ConnectedComponentBag
            Get
                Dim bag As New GeometryBag
                Dim outer As New List(Of Polygon)
                Dim holes As New List(Of PartData)
                For k As Integer = 0 To Parts.Count - 1
                    If IsHole(k) Then
                        holes.Add(Parts(k))
                    Else
                        Dim pg As New Polygon
                        pg.Parts.Add(Parts(k).Copy())
                        pg.SpatialReference = m_sr
                        outer.Add(pg)
                    End If
                Next
                For Each h As PartData In holes
                    Dim owner As Polygon = outer.FirstOrDefault(Function(o) Contains(o.Parts(0).Pts, h.Pts(0)))
                    If owner IsNot Nothing Then owner.Parts.Add(h.Copy())
                Next
                For Each o As Polygon In outer
                    bag.Items.Add(o)
                Next
                Return bag
            End Get
        End Property
    End Class

    Public Class Ring
        Inherits Polygon
        Implements IRing

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return CopyInto(New Ring)
        End Function
    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryBag, IGeometryCollection

        Friend Items As New List(Of IGeometry)

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Items(i)
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Items.Add(inGeometry)
        End Sub

        Friend Overrides Sub Transform(ByVal f As Func(Of XY, XY))
            For Each g As GeometryBase In Items
                g.Transform(f)
            Next
        End Sub

        Friend Overrides Function AllXY() As List(Of XY)
            Return Items.SelectMany(Function(g) CType(g, GeometryBase).AllXY()).ToList()
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                ' GeometryBag reports esriGeometryNull here, while ArcObjects reports
                ' esriGeometryBag, which this enum does not define.
                Return esriGeometryType.esriGeometryNull
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim b As New GeometryBag
            b.Items.AddRange(Items.Select(Function(g) CType(CType(g, IClone).Clone(), IGeometry)))
            Return b
        End Function
    End Class

    ''' <summary>A straight segment.</summary>
    Public Class Line
        Inherits Polyline
        Implements ILine

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Return CopyInto(New Line)
        End Function
    End Class

    ''' <summary>
    ''' A circular arc counter-clockwise from FromPoint to ToPoint around CenterPoint; equal end
    ''' points make a full circle.
    ''' </summary>
    Public Class CircularArc
        Inherits GeometryBase
        Implements ICircularArc

        Private m_center, m_from, m_to As XY

        ''' <summary>
        ''' This takes no orientation argument. Arcs here always run counter-clockwise, whereas the
        ''' ArcObjects PutCoords also takes a direction, so arcs there may run clockwise.
        ''' </summary>
        Public Sub PutCoords(ByVal center As IPoint, ByVal fromPoint As IPoint, ByVal toPoint As IPoint)
            m_center = GPoint.Read(center)
            m_from = GPoint.Read(fromPoint)
            m_to = GPoint.Read(toPoint)
        End Sub

        Public Property CenterPoint As IPoint Implements ICircularArc.CenterPoint
            Get
                Return GPoint.FromXY(m_center, m_sr)
            End Get
            Set(ByVal value As IPoint)
                m_center = GPoint.Read(value)
            End Set
        End Property

        Public Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return GPoint.FromXY(m_from, m_sr)
            End Get
            Set(ByVal value As IPoint)
                m_from = GPoint.Read(value)
            End Set
        End Property

        Public Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return GPoint.FromXY(m_to, m_sr)
            End Get
            Set(ByVal value As IPoint)
                m_to = GPoint.Read(value)
            End Set
        End Property

        Public ReadOnly Property Radius As Double Implements ICircularArc.Radius
            Get
                Return m_center.Dist(m_from)
            End Get
        End Property

        Private ReadOnly Property Sweep As Double
            Get
                Dim a0 As Double = Math.Atan2(m_from.Y - m_center.Y, m_from.X - m_center.X)
                Dim a1 As Double = Math.Atan2(m_to.Y - m_center.Y, m_to.X - m_center.X)
                Dim s As Double = a1 - a0
                While s <= 0
                    s += 2 * Math.PI
                End While
                Return s
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Radius * Sweep
            End Get
        End Property

        Friend Function PointAt(ByVal t As Double) As XY
            Dim a As Double = Math.Atan2(m_from.Y - m_center.Y, m_from.X - m_center.X) + Sweep * t
            Return New XY(m_center.X + Radius * Math.Cos(a), m_center.Y + Radius * Math.Sin(a))
        End Function

        ''' <summary>
        ''' The extension argument is ignored, and a ratio outside 0 to 1 keeps going round the
        ''' circle instead of extending along a tangent.
        ''' </summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim p As XY = PointAt(If(asRatio, distanceAlongCurve, distanceAlongCurve / Length))
            outPoint.PutCoords(p.X, p.Y)
        End Sub

        Friend Overrides Sub Transform(ByVal f As Func(Of XY, XY))
            m_center = f(m_center)
            m_from = f(m_from)
            m_to = f(m_to)
        End Sub

        Friend Overrides Function AllXY() As List(Of XY)
            Return Enumerable.Range(0, 361).Select(Function(k) PointAt(k / 360)).ToList()
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryCircularArc
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim c As New CircularArc With {.m_center = m_center, .m_from = m_from, .m_to = m_to}
            c.SpatialReference = m_sr
            Return c
        End Function
    End Class

End Namespace
