' Stand-in for ESRI.ArcGIS.Geodatabase (ArcObjects) on a folder of shapefiles: workspace, feature
' classes, fields, features, selection sets and cursors. Edits stay in memory until the workspace
' edit session saves them; reading and writing the files is handed on to
' NetTopologySuite.IO.Esri.Shapefile.
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NTSGeom = NetTopologySuite.Geometries
Imports NtsShapeType = NetTopologySuite.IO.Esri.ShapeType

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Enum esriDatasetType
        esriDTFeatureClass = 5
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
    End Enum

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Function IsBeingEdited() As Boolean
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name As String
        Shadows Property Type As esriFieldType
        Shadows Property Length As Integer
        Shadows Property Precision As Integer
        Shadows Property Scale As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface IFeature
        ReadOnly Property OID As Integer
        Property Value(ByVal Index As Integer) As Object
        Property Shape As IGeometry
        Sub Store()
    End Interface

    Public Interface IFeatureCursor
        Inherits ICursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
        Function CreateFeature() As IFeature
        ReadOnly Property OIDFieldName As String
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property LengthField As IField
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function GetFeature(ByVal OID As Integer) As IFeature
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
        Sub Add(ByVal OID As Integer)
    End Interface

    ''' <summary>The row cursor of a selection search; a feature cursor is one.</summary>
    Public Interface ICursor
    End Interface

    Public Class Field
        Implements IFieldEdit
        Public Property Name As String Implements IFieldEdit.Name, IField.Name
        Public Property Type As esriFieldType Implements IFieldEdit.Type, IField.Type
        Public Property Length As Integer Implements IFieldEdit.Length, IField.Length
        Public Property Precision As Integer Implements IFieldEdit.Precision, IField.Precision
        Public Property Scale As Integer Implements IFieldEdit.Scale, IField.Scale
    End Class

    Public Class Fields
        Implements IFields
        Friend ReadOnly List As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>An index out of range, such as FindField's -1, raises an error.</summary>
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return List(Index)
            End Get
        End Property

        ''' <summary>Case-insensitive; -1 where absent.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            If Name Is Nothing Then Return -1
            Return List.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    Public Class Feature
        Implements IFeature

        Private ReadOnly m_class As FeatureClass
        Friend Values As New List(Of Object)
        Friend Geometry As IGeometry
        Friend Stored As Boolean

        Friend Sub New(ByVal fc As FeatureClass, ByVal oid As Integer)
            m_class = fc
            Me.OID = oid
        End Sub

        Public ReadOnly Property OID As Integer Implements IFeature.OID

        ''' <summary>Field 0 is the FID, field 1 the shape, the rest the dBASE columns.</summary>
        Public Property Value(ByVal Index As Integer) As Object Implements IFeature.Value
            Get
                If Index = 0 Then Return OID
                If Index = 1 Then Return Shape
                Return Values(Index - 2)
            End Get
            Set(ByVal v As Object)
                If Index = 0 Then Exit Property
                If Index = 1 Then
                    Shape = CType(v, IGeometry)
                Else
                    Values(Index - 2) = If(v Is Nothing, DBNull.Value, v)
                End If
            End Set
        End Property

        ''' <summary>A copy of the shape, labelled with the class's spatial reference.</summary>
        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                If Geometry Is Nothing Then Return Nothing
                ' Each read gives a fresh clone, so changing the returned geometry leaves the
                ' feature unchanged until Shape is set again. In ArcObjects, Shape returns the
                ' feature's own geometry and ShapeCopy returns a clone.
                Dim g As IGeometry = CType(CType(Geometry, esriSystem.IClone).Clone(), IGeometry)
                g.SpatialReference = m_class.SpatialReference
                Return g
            End Get
            Set(ByVal value As IGeometry)
                Geometry = If(value Is Nothing, Nothing, CType(CType(value, esriSystem.IClone).Clone(), IGeometry))
            End Set
        End Property

        Public Sub Store() Implements IFeature.Store
            If Not Stored Then m_class.Rows.Add(Me)
            Stored = True
            m_class.Dirty = True
        End Sub
    End Class

    Public Class FeatureCursor
        Implements IFeatureCursor
        Private ReadOnly m_items As IEnumerator(Of IFeature)
        Public Sub New(ByVal items As IEnumerable(Of IFeature))
            m_items = items.ToList().GetEnumerator()
        End Sub
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If m_items.MoveNext() Then Return m_items.Current
            Return Nothing
        End Function
    End Class

    ''' <summary>The selected FIDs of one feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet
        Private ReadOnly m_class As FeatureClass
        Public ReadOnly IDs As New SortedSet(Of Integer)

        Public Sub New(ByVal fc As FeatureClass)
            m_class = fc
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                IDs.RemoveWhere(Function(i) m_class.GetFeature(i) Is Nothing)
                Return IDs.Count
            End Get
        End Property

        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            ' The QueryFilter is ignored here as well, so the cursor yields every selected feature
            ' still in the class, whereas ArcObjects applies the filter's where clause to the
            ' selection.
            Cursor = New FeatureCursor(IDs.Select(Function(i) m_class.GetFeature(i)).Where(Function(f) f IsNot Nothing))
        End Sub

        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            IDs.Add(OID)
        End Sub
    End Class

    Public Class FeatureClass
        Implements IFeatureClass, IDataset, IGeoDataset

        Private ReadOnly m_workspace As Workspace
        Private ReadOnly m_fields As New Fields
        Private m_prj As String
        Friend Rows As New List(Of Feature)
        Friend Dirty As Boolean
        Private m_nextOID As Integer

        Friend Sub New(ByVal ws As Workspace, ByVal name As String)
            m_workspace = ws
            Me.Name = name
            Load()
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
        Public Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Public Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType

        Private ReadOnly Property ShpPath As String
            Get
                Return IO.Path.Combine(m_workspace.PathName, Name & ".shp")
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim bag As New GeometryBag
                For Each f As Feature In Rows
                    If f.Geometry IsNot Nothing Then bag.Items.Add(f.Geometry)
                Next
                Return bag.Envelope
            End Get
        End Property

        ''' <summary>Reads the shapefile's schema, rows and .prj afresh, dropping unsaved edits.</summary>
        Friend Sub Load()
            Dim prjPath As String = IO.Path.ChangeExtension(ShpPath, ".prj")
            m_prj = If(IO.File.Exists(prjPath), IO.File.ReadAllText(prjPath), Nothing)
            SpatialReference = If(m_prj Is Nothing, Nothing, New SpatialReferenceEnvironment().FromWkt(m_prj))
            m_fields.List.Clear()
            m_fields.List.Add(New Field With {.Name = OIDFieldName, .Type = esriFieldType.esriFieldTypeOID})
            m_fields.List.Add(New Field With {.Name = ShapeFieldName, .Type = esriFieldType.esriFieldTypeGeometry})
            Rows.Clear()
            Using r As Shapefiles.Readers.ShapefileReader = Shapefile.OpenRead(ShpPath)
                Select Case r.ShapeType
                    Case NtsShapeType.Point, NtsShapeType.PointM, NtsShapeType.PointZM
                        Me.ShapeType = esriGeometryType.esriGeometryPoint
                    Case NtsShapeType.Polygon, NtsShapeType.PolygonM, NtsShapeType.PolygonZM
                        Me.ShapeType = esriGeometryType.esriGeometryPolygon
                    Case Else
                        Me.ShapeType = esriGeometryType.esriGeometryPolyline
                End Select
                For Each d As DbfField In r.Fields
                    Dim f As New Field With {.Name = d.Name, .Length = d.Length, .Precision = d.Length, .Scale = d.NumericScale}
                    If d.FieldType = DbfType.Numeric AndAlso d.NumericScale = 0 Then
                        f.Type = esriFieldType.esriFieldTypeInteger
                    ElseIf d.FieldType = DbfType.Numeric OrElse d.FieldType = DbfType.Float Then
                        f.Type = esriFieldType.esriFieldTypeDouble
                    Else
                        f.Type = esriFieldType.esriFieldTypeString
                    End If
                    m_fields.List.Add(f)
                Next
                Dim oid As Integer = 0
                While r.Read()
                    Dim feat As New Feature(Me, oid) With {.Stored = True}
                    feat.Geometry = FromNts(r.Geometry)
                    For Each d As DbfField In r.Fields
                        feat.Values.Add(If(d.Value Is Nothing, DBNull.Value, d.Value))
                    Next
                    Rows.Add(feat)
                    oid += 1
                End While
                m_nextOID = oid
            End Using
            Dirty = False
        End Sub

        ''' <summary>Writes the rows and schema to the shapefile, keeping its .prj.</summary>
        Friend Sub Save()
            Dim dbf As New List(Of DbfField)
            For i As Integer = 2 To m_fields.List.Count - 1
                Dim f As IField = m_fields.List(i)
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger
                        dbf.Add(New DbfNumericInt32Field(f.Name, If(f.Length > 0, f.Length, 9)))
                    Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                        dbf.Add(New DbfNumericDoubleField(f.Name, If(f.Precision > 0, f.Precision, 19), f.Scale))
                    Case Else
                        dbf.Add(New DbfCharacterField(f.Name, If(f.Length > 0, f.Length, 50)))
                End Select
            Next
            Dim st As NtsShapeType = If(ShapeType = esriGeometryType.esriGeometryPoint, NtsShapeType.Point,
                                     If(ShapeType = esriGeometryType.esriGeometryPolygon, NtsShapeType.Polygon, NtsShapeType.PolyLine))
            Dim opts As New Shapefiles.Writers.ShapefileWriterOptions(st, dbf.ToArray()) With {.Projection = m_prj}
            Using w As Shapefiles.Writers.ShapefileWriter = Shapefile.OpenWrite(ShpPath, opts)
                For Each feat As Feature In Rows
                    w.Geometry = ToNts(feat.Geometry)
                    For i As Integer = 0 To dbf.Count - 1
                        Dim v As Object = feat.Values(i)
                        If v Is Nothing OrElse TypeOf v Is DBNull Then
                            w.Fields(i).Value = Nothing
                        ElseIf TypeOf dbf(i) Is DbfNumericInt32Field Then
                            w.Fields(i).Value = CInt(v)
                        ElseIf TypeOf dbf(i) Is DbfNumericDoubleField Then
                            w.Fields(i).Value = CDbl(v)
                        Else
                            w.Fields(i).Value = CStr(v)
                        End If
                    Next
                    w.Write()
                Next
            End Using
            Dirty = False
        End Sub

        Private Function FromNts(ByVal g As NTSGeom.Geometry) As IGeometry
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            If TypeOf g Is NTSGeom.Point Then
                Return Geometry.Point.FromXY(New XY(g.Coordinate.X, g.Coordinate.Y), Nothing)
            End If
            Dim result As PolyBase = If(ShapeType = esriGeometryType.esriGeometryPolygon, CType(New Polygon, PolyBase), New Polyline)
            Dim lines As New List(Of NTSGeom.LineString)
            For i As Integer = 0 To g.NumGeometries - 1
                Dim part As NTSGeom.Geometry = g.GetGeometryN(i)
                If TypeOf part Is NTSGeom.Polygon Then
                    Dim pg As NTSGeom.Polygon = CType(part, NTSGeom.Polygon)
                    lines.Add(pg.Shell)
                    lines.AddRange(pg.Holes)
                Else
                    lines.Add(CType(part, NTSGeom.LineString))
                End If
            Next
            For Each l As NTSGeom.LineString In lines
                Dim p As New PartData
                p.Pts.AddRange(l.Coordinates.Select(Function(c) New XY(c.X, c.Y)))
                result.Parts.Add(p)
            Next
            Return result
        End Function

        Private Shared Function ToNts(ByVal g As IGeometry) As NTSGeom.Geometry
            Dim gf As New NTSGeom.GeometryFactory()
            If g Is Nothing Then Return Nothing
            If TypeOf g Is IPoint Then
                Dim p As IPoint = CType(g, IPoint)
                Return gf.CreatePoint(New NTSGeom.Coordinate(p.X, p.Y))
            End If
            Dim pb As PolyBase = New PolylineClass().CopyFromDensified(CType(g, PolyBase))
            Dim coords As List(Of NTSGeom.Coordinate()) = pb.Parts.Select(Function(p) p.Pts.Select(Function(q) New NTSGeom.Coordinate(q.X, q.Y)).ToArray()).ToList()
            If TypeOf g Is IPolygon Then
                Return gf.CreateMultiPolygon(coords.Where(Function(c) c.Length > 3).Select(Function(c) gf.CreatePolygon(c)).ToArray())
            End If
            Return gf.CreateMultiLineString(coords.Where(Function(c) c.Length > 1).Select(Function(c) gf.CreateLineString(c)).ToArray())
        End Function

        Public ReadOnly Property Fields As IFields Implements IFeatureClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IFeatureClass.FindField
            Return m_fields.FindField(Name)
        End Function

        ''' <summary>A schema change: adds the dBASE column and writes the shapefile at once.</summary>
        Public Sub AddField(ByVal Field As IField) Implements IFeatureClass.AddField
            If m_fields.FindField(Field.Name) >= 0 Then Throw New ArgumentException("Field already exists: " & Field.Name)
            m_fields.List.Add(New Field With {.Name = Field.Name, .Type = Field.Type, .Length = Field.Length,
                                              .Precision = Field.Precision, .Scale = Field.Scale})
            For Each f As Feature In Rows
                f.Values.Add(EmptyValue(Field.Type))
            Next
            Save()
        End Sub

        ''' <summary>A new feature, its numeric values 0 and others null; it joins the class when stored.</summary>
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim f As New Feature(Me, m_nextOID)
            m_nextOID += 1
            For i As Integer = 2 To m_fields.List.Count - 1
                f.Values.Add(EmptyValue(m_fields.List(i).Type))
            Next
            Return f
        End Function

        ''' <summary>A shapefile stores no nulls in numeric columns: they read 0.</summary>
        Private Shared Function EmptyValue(ByVal Type As esriFieldType) As Object
            Select Case Type
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger
                    Return 0
                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                    Return 0.0
                Case Else
                    Return DBNull.Value
            End Select
        End Function

        Public ReadOnly Property OIDFieldName As String Implements IFeatureClass.OIDFieldName
            Get
                Return "FID"
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return "Shape"
            End Get
        End Property

        ''' <summary>A shapefile has no length field.</summary>
        Public ReadOnly Property LengthField As IField Implements IFeatureClass.LengthField
            Get
                Return Nothing
            End Get
        End Property

        Public Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            ' The filter is ignored, so every row comes back, unlike ArcObjects, which returns
            ' only the rows that match the where clause. Recycling is ignored too, so each
            ' NextFeature call gives a separate feature object, whereas an ArcObjects recycling
            ' cursor reuses one object for every row.
            Return New FeatureCursor(Rows.Cast(Of IFeature)())
        End Function

        Public Function GetFeature(ByVal OID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return Rows.FirstOrDefault(Function(f) f.OID = OID)
        End Function
    End Class

    ''' <summary>A folder of shapefiles.</summary>
    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceEdit

        Private ReadOnly m_classes As New Dictionary(Of String, FeatureClass)(StringComparer.OrdinalIgnoreCase)
        Private m_editing As Boolean

        Public Sub New(ByVal path As String)
            PathName = IO.Path.GetFullPath(path)
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            If Not m_classes.ContainsKey(Name) Then m_classes(Name) = New FeatureClass(Me, Name)
            Return m_classes(Name)
        End Function

        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            m_editing = True
        End Sub

        ''' <summary>Saving writes every changed shapefile; not saving rereads them.</summary>
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            For Each fc As FeatureClass In m_classes.Values
                If saveEdits Then
                    If fc.Dirty Then fc.Save()
                Else
                    fc.Load()
                End If
            Next
            m_editing = False
        End Sub

        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return m_editing
        End Function
    End Class

    Public Class ShapefileWorkspaceFactory
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Return New Workspace(fileName)
        End Function
    End Class

End Namespace
