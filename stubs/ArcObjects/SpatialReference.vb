' Stand-in for the spatial references of ESRI.ArcGIS.Geometry (ArcObjects): geographic systems
' on a spheroid, transverse Mercator and azimuthal equidistant projected systems, the factory that
' builds them and reads ESRI .prj text. The projection maths is handed on to GeographicLib.NET.
Imports GeographicLib
Imports GeographicLib.Projections

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriSRProjectionType
        esriSRProjection_TransverseMercator = 43006
        esriSRProjection_AzimuthalEquidistant = 43032
    End Enum

    Public Enum esriSRUnitType
        esriSRUnit_Meter = 9001
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
    End Interface

    Public Interface ISpheroid
        ReadOnly Property SemiMajorAxis As Double
        ReadOnly Property SemiMinorAxis As Double
    End Interface

    Public Interface IDatum
        ReadOnly Property Spheroid As ISpheroid
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property Datum As IDatum
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem4GEN
        Inherits IProjectedCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystemEdit
        Sub Define(Optional ByRef Name As Object = Nothing, Optional ByRef [Alias] As Object = Nothing, Optional ByRef abbreviation As Object = Nothing,
                   Optional ByRef remarks As Object = Nothing, Optional ByRef usage As Object = Nothing, Optional ByRef GeographicCoordinateSystem As Object = Nothing,
                   Optional ByRef projectedUnit As Object = Nothing, Optional ByRef Projection As Object = Nothing, Optional ByRef parameters As Object = Nothing)
    End Interface

    Public Interface IParameter
        ReadOnly Property Name As String
        Property Value As Double
    End Interface

    Public Interface IProjectionGEN
        Function GetDefaultParameters() As IParameter()
    End Interface

    Public Interface ILinearUnit
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Public Interface ISpatialReferenceFactory2
        Function CreateProjection(ByVal projectionType As Integer) As IProjectionGEN
        Function CreateUnit(ByVal unitType As Integer) As ILinearUnit
    End Interface

    Public Class Spheroid
        Implements ISpheroid
        Public Property Name As String
        Public Property SemiMajorAxis As Double Implements ISpheroid.SemiMajorAxis
        Public Property SemiMinorAxis As Double Implements ISpheroid.SemiMinorAxis
    End Class

    Public Class Datum
        Implements IDatum
        Public Property Name As String
        Public Property Spheroid As ISpheroid Implements IDatum.Spheroid
    End Class

    Public Class GeographicCoordinateSystem
        Implements IGeographicCoordinateSystem
        Public Property Name As String Implements ISpatialReference.Name
        Public Property Datum As IDatum Implements IGeographicCoordinateSystem.Datum
    End Class

    Public Class Parameter
        Implements IParameter
        Public Sub New(ByVal name As String, ByVal value As Double)
            Me.Name = name
            Me.Value = value
        End Sub
        Public ReadOnly Property Name As String Implements IParameter.Name
        Public Property Value As Double Implements IParameter.Value
    End Class

    Public Class Projection
        Implements IProjectionGEN
        Public ReadOnly Property ProjectionType As esriSRProjectionType
        Public Sub New(ByVal projectionType As esriSRProjectionType)
            Me.ProjectionType = projectionType
        End Sub

        ''' <summary>The parameters in the order the add-in indexes them.</summary>
        Public Function GetDefaultParameters() As IParameter() Implements IProjectionGEN.GetDefaultParameters
            If ProjectionType = esriSRProjectionType.esriSRProjection_TransverseMercator Then
                Return {New Parameter("False_Easting", 0), New Parameter("False_Northing", 0), New Parameter("Central_Meridian", 0),
                        New Parameter("Scale_Factor", 1), New Parameter("Latitude_Of_Origin", 0)}
            End If
            Return {New Parameter("False_Easting", 0), New Parameter("False_Northing", 0), New Parameter("Central_Meridian", 0),
                    New Parameter("Latitude_Of_Origin", 0)}
        End Function
    End Class

    Public Class LinearUnit
        Implements ILinearUnit
        ''' <summary>
        ''' MetersPerUnit is fixed at 1 here and CreateUnit ignores its code, whereas an ArcObjects
        ''' linear unit reports the size of the unit it was created for, such as 0.3048 for the
        ''' international foot.
        ''' </summary>
        Public ReadOnly Property MetersPerUnit As Double = 1 Implements ILinearUnit.MetersPerUnit
    End Class

    Public Class ProjectedCoordinateSystem
        Implements IProjectedCoordinateSystem4GEN, IProjectedCoordinateSystemEdit

        Public Property Name As String Implements ISpatialReference.Name
        Public Property GeographicCoordinateSystem As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
        Public Property ProjectionType As esriSRProjectionType
        Public ReadOnly Property Parameters As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Only Name, GeographicCoordinateSystem, Projection and parameters are kept here; alias,
        ''' abbreviation, remarks, usage and projectedUnit are ignored, while ArcObjects stores them
        ''' on the coordinate system.
        ''' </summary>
        Public Sub Define(Optional ByRef Name As Object = Nothing, Optional ByRef [Alias] As Object = Nothing, Optional ByRef abbreviation As Object = Nothing,
                          Optional ByRef remarks As Object = Nothing, Optional ByRef usage As Object = Nothing, Optional ByRef GeographicCoordinateSystem As Object = Nothing,
                          Optional ByRef projectedUnit As Object = Nothing, Optional ByRef Projection As Object = Nothing, Optional ByRef parameters As Object = Nothing) Implements IProjectedCoordinateSystemEdit.Define
            Me.Name = CStr(Name)
            Me.GeographicCoordinateSystem = CType(GeographicCoordinateSystem, IGeographicCoordinateSystem)
            ProjectionType = CType(Projection, ESRI.ArcGIS.Geometry.Projection).ProjectionType
            Me.Parameters.Clear()
            For Each p As IParameter In CType(parameters, IEnumerable)
                Me.Parameters(p.Name) = p.Value
            Next
        End Sub

        Public Function Param(ByVal name As String) As Double
            Dim v As Double = 0
            Parameters.TryGetValue(name, v)
            Return v
        End Function
    End Class

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2

        Public Function CreateProjection(ByVal projectionType As Integer) As IProjectionGEN Implements ISpatialReferenceFactory2.CreateProjection
            Return New Projection(CType(projectionType, esriSRProjectionType))
        End Function

        ''' <summary>
        ''' The unitType code is ignored and a one-metre unit is always returned, whereas the
        ''' ArcObjects factory creates the unit that the code names.
        ''' </summary>
        Public Function CreateUnit(ByVal unitType As Integer) As ILinearUnit Implements ISpatialReferenceFactory2.CreateUnit
            Return New LinearUnit
        End Function

        ''' <summary>Reads ESRI WKT (GEOGCS, or PROJCS with its PROJECTION and PARAMETERs).</summary>
        Public Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference
            Return FromWkt(IO.File.ReadAllText(prjFile))
        End Function

        Public Function FromWkt(ByVal wkt As String) As ISpatialReference
            Dim pos As Integer = 0
            Return Build(WktNode.Parse(wkt, pos))
        End Function

        Private Function Build(ByVal n As WktNode) As ISpatialReference
            If n.Key.Equals("GEOGCS", StringComparison.OrdinalIgnoreCase) Then
                Dim sph As WktNode = n.Child("DATUM").Child("SPHEROID")
                Dim a As Double = sph.Num(1)
                Dim invf As Double = sph.Num(2)
                Dim b As Double = If(invf = 0, a, a - a / invf)
                ' The PRIMEM and UNIT nodes of GEOGCS are not read, so a prime meridian other than
                ' zero or an angular unit other than degrees has no effect in this stub, whereas
                ' ArcObjects takes both from the text.
                Return New GeographicCoordinateSystem With {.Name = n.Str(0),
                    .Datum = New Datum With {.Name = n.Child("DATUM").Str(0), .Spheroid = New Spheroid With {.Name = sph.Str(0), .SemiMajorAxis = a, .SemiMinorAxis = b}}}
            End If
            Dim pcs As New ProjectedCoordinateSystem With {.Name = n.Str(0), .GeographicCoordinateSystem = CType(Build(n.Child("GEOGCS")), IGeographicCoordinateSystem)}
            Dim proj As String = n.Child("PROJECTION").Str(0)
            ' Any PROJECTION name other than Transverse_Mercator is taken as azimuthal
            ' equidistant, and the PROJCS UNIT is not read, whereas ArcObjects builds the
            ' projection and linear unit that the text names.
            pcs.ProjectionType = If(proj.Equals("Transverse_Mercator", StringComparison.OrdinalIgnoreCase),
                                    esriSRProjectionType.esriSRProjection_TransverseMercator, esriSRProjectionType.esriSRProjection_AzimuthalEquidistant)
            If pcs.ProjectionType = esriSRProjectionType.esriSRProjection_TransverseMercator Then pcs.Parameters("Scale_Factor") = 1
            For Each c As WktNode In n.Children.Where(Function(x) x.Key.Equals("PARAMETER", StringComparison.OrdinalIgnoreCase))
                pcs.Parameters(c.Str(0)) = c.Num(1)
            Next
            Return pcs
        End Function

        Private Class WktNode
            Public Key As String
            Public Args As New List(Of Object)

            Public ReadOnly Property Children As IEnumerable(Of WktNode)
                Get
                    Return Args.OfType(Of WktNode)()
                End Get
            End Property

            Public Function Child(ByVal key As String) As WktNode
                Return Children.First(Function(c) c.Key.Equals(key, StringComparison.OrdinalIgnoreCase))
            End Function

            Public Function Str(ByVal i As Integer) As String
                Return CStr(Args(i))
            End Function

            Public Function Num(ByVal i As Integer) As Double
                Return Double.Parse(CStr(Args(i)), Globalization.CultureInfo.InvariantCulture)
            End Function

            Public Shared Function Parse(ByVal s As String, ByRef pos As Integer) As WktNode
                Dim n As New WktNode
                Dim start As Integer = pos
                While pos < s.Length AndAlso s(pos) <> "["c
                    pos += 1
                End While
                n.Key = s.Substring(start, pos - start).Trim()
                pos += 1
                Do
                    While s(pos) = " "c OrElse s(pos) = ","c
                        pos += 1
                    End While
                    If s(pos) = "]"c Then
                        pos += 1
                        Return n
                    ElseIf s(pos) = """"c Then
                        Dim e As Integer = s.IndexOf(""""c, pos + 1)
                        n.Args.Add(s.Substring(pos + 1, e - pos - 1))
                        pos = e + 1
                    Else
                        Dim e As Integer = pos
                        While s(e) <> ","c AndAlso s(e) <> "]"c AndAlso s(e) <> "["c
                            e += 1
                        End While
                        If s(e) = "["c Then
                            n.Args.Add(Parse(s, pos))
                        Else
                            n.Args.Add(s.Substring(pos, e - pos).Trim())
                            pos = e
                        End If
                    End If
                Loop
            End Function
        End Class
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    ''' <summary>
    ''' Converts coordinates between systems through geographic longitude and latitude, with
    ''' GeographicLib.NET on the spheroid of the projected system's geographic system.
    ''' </summary>
    Friend Module SpatialReferenceMath

        Private Function Flattening(ByVal s As ISpheroid) As Double
            Return (s.SemiMajorAxis - s.SemiMinorAxis) / s.SemiMajorAxis
        End Function

        Private Function ToGeographic(ByVal sr As ISpatialReference, ByVal p As XY) As XY
            Dim pcs As ProjectedCoordinateSystem = TryCast(sr, ProjectedCoordinateSystem)
            If pcs Is Nothing Then Return p
            Dim sph As ISpheroid = pcs.GeographicCoordinateSystem.Datum.Spheroid
            Dim x As Double = p.X - pcs.Param("False_Easting")
            Dim y As Double = p.Y - pcs.Param("False_Northing")
            Dim lon0 As Double = pcs.Param("Central_Meridian")
            Dim lat0 As Double = pcs.Param("Latitude_Of_Origin")
            Dim r As (lat As Double, lon As Double)
            If pcs.ProjectionType = esriSRProjectionType.esriSRProjection_TransverseMercator Then
                Dim tm As New TransverseMercator(sph.SemiMajorAxis, Flattening(sph), pcs.Param("Scale_Factor"))
                r = tm.Reverse(lon0, x, y + tm.Forward(lon0, lat0, lon0).Item2)
            Else
                r = New AzimuthalEquidistant(New Geodesic(sph.SemiMajorAxis, Flattening(sph))).Reverse(lat0, lon0, x, y)
            End If
            Return New XY(r.lon, r.lat)
        End Function

        Private Function FromGeographic(ByVal sr As ISpatialReference, ByVal p As XY) As XY
            Dim pcs As ProjectedCoordinateSystem = TryCast(sr, ProjectedCoordinateSystem)
            If pcs Is Nothing Then Return p
            Dim sph As ISpheroid = pcs.GeographicCoordinateSystem.Datum.Spheroid
            Dim lon0 As Double = pcs.Param("Central_Meridian")
            Dim lat0 As Double = pcs.Param("Latitude_Of_Origin")
            Dim r As (x As Double, y As Double)
            If pcs.ProjectionType = esriSRProjectionType.esriSRProjection_TransverseMercator Then
                Dim tm As New TransverseMercator(sph.SemiMajorAxis, Flattening(sph), pcs.Param("Scale_Factor"))
                r = tm.Forward(lon0, p.Y, p.X)
                r.y -= tm.Forward(lon0, lat0, lon0).Item2
            Else
                r = New AzimuthalEquidistant(New Geodesic(sph.SemiMajorAxis, Flattening(sph))).Forward(lat0, lon0, p.Y, p.X)
            End If
            Return New XY(r.x + pcs.Param("False_Easting"), r.y + pcs.Param("False_Northing"))
        End Function

        Public Function Convert(ByVal source As ISpatialReference, ByVal target As ISpatialReference, ByVal p As XY) As XY
            If source Is target Then Return p
            Return FromGeographic(target, ToGeographic(source, p))
        End Function
    End Module

End Namespace
