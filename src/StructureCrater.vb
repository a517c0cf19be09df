' Declares plain records that group ArcGIS geometry interfaces and doubles; as structures they
' copy on assignment, but copied interface fields still point at the same geometry objects.
Imports System.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Public Structure B6PTEL
    Dim Polygon As IPolygon
    Dim Polyline As IPolyline
    Dim SMajAxisAzim As Double
End Structure

Public Structure BPOLYG
    Dim Polyline As IPolyline
    Dim pEAPtColl As IPointCollection
End Structure

Public Structure B3PTCR
    Dim Polygon As IPolygon
    Dim Polyline As IPolyline
End Structure

''' <summary>
''' Holds X and Y minimum and maximum bounds; nothing here ensures each minimum stays below its
''' maximum.
''' </summary>
Public Structure GEXT
    Dim EXmin As Double
    Dim EXmax As Double
    Dim EYmin As Double
    Dim EYmax As Double
End Structure

Public Structure EJATTS
    Dim Area As Double
    Dim Perim As Double
    Dim Lobate As Double
End Structure

Public Structure PTLATLON
    Dim LAT As Double
    Dim LON As Double
End Structure
