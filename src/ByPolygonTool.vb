' Defines an ArcMap tool that lets the user digitize a polygon and hands the result to RunMode.
' OnClick resets the per-polygon state, each mouse press adds a vertex to both the rubber-band
' feedback and the point collection, mouse moves drag the feedback, and a double-click finishes.
' On finishing, the polygon is closed and projected through the map's reference and a Transverse
' Mercator reference. MultiPPolygon then turns it into a polyline plus points, which are
' optionally drawn as graphics and sent to RunMode. The two private fields carry the shape between
' these event handlers, so OnClick must run before drawing starts.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI.MxDocument
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase.esriDatasetType
Imports ESRI.ArcGIS.Geodatabase.esriWorkspaceType
Imports ESRI.ArcGIS.esriSystem

<ComClass("3d3721ee-f826-45e0-8330-be4a6f45e2f7", "b112192b-0a0d-4e1a-b392-97615521139a", "cfe4ca30-7148-4059-bc6a-a5b9e5f1ab76"), _
  ProgId("CraterHelperClassLibrary.ByPolygonTool")> _
Public NotInheritable Class ByPolygonTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "3d3721ee-f826-45e0-8330-be4a6f45e2f7"
    Public Const InterfaceId As String = "b112192b-0a0d-4e1a-b392-97615521139a"
    Public Const EventsId As String = "cfe4ca30-7148-4059-bc6a-a5b9e5f1ab76"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registration"

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sControlName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sControlName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sControlName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sControlName)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Rubber-band feedback for the polygon being drawn. Nothing means no vertex has been placed
    ''' yet, which is how OnMouseDown tells the first press from later ones.
    ''' </summary>
    Private p_pPFeedback As INewPolygonFeedback
    ''' <summary>
    ''' Vertices pressed so far, in map coordinates. It always holds a new Polygon, which is why
    ''' OnDblClick can view it as an IPolygon.
    ''' </summary>
    Private p_PPtColl As IPointCollection4


    Public Sub New()

        MyBase.m_category = "VELVATEC Crater Helper Tools"  'localizable text 
        MyBase.m_caption = "By Polygon"  'localizable text 
        MyBase.m_message = "Perform the selected task by drawing a polygon on the map."
        MyBase.m_toolTip = "By Polygon"  'localizable text 
        MyBase.m_name = "VELVATECCraterHelperTools_ByPolygon"   'unique id, non-localizable (e.g. "MyCategory_MyTool")

        Try
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name & ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            g_App = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If

        End If
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")
            ' With m_enabled True, the tool is available during an edit session in every mode
            ' except 8, 9 and 10. For example, mode 9 returns False even while editing.
            If pEditor.EditState = esriEditState.esriStateNotEditing Or g_CraterHMode = 8 Or g_CraterHMode = 9 _
            Or g_CraterHMode = 10 Then
                Return Not MyBase.m_enabled
            Else
                Return MyBase.m_enabled
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()

        p_pPFeedback = Nothing
        ' A fresh Polygon is created on each activation so vertices from an earlier, unfinished
        ' shape are not carried over.
        p_PPtColl = New Polygon
        ToolSelect()

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pScreenPt As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' On the first press, the feedback is created, attached to the screen display and started
        ' at this point; later presses just append a vertex. In both cases the point also goes
        ' into p_PPtColl, which is what later becomes the polygon.
        If p_pPFeedback Is Nothing Then
            p_pPFeedback = New NewPolygonFeedback
            p_pPFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
            p_pPFeedback.Start(pScreenPt)
            p_PPtColl.AddPoint(pScreenPt)
        Else

            p_pPFeedback.AddPoint(pScreenPt)
            p_PPtColl.AddPoint(pScreenPt)
        End If

        pScreenPt = Nothing

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        ' Before the first press there is no feedback to move, so mouse motion is ignored.
        If Not p_pPFeedback Is Nothing Then
            Dim pScreenPt As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            p_pPFeedback.MoveTo(pScreenPt)

            pScreenPt = Nothing
        End If

    End Sub

    Public Overrides Sub OnDblClick()

        Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")
        Dim pFLay As IFeatureLayer = GetEditLayerByName(g_sLinkPolyline)
        ' In modes 5, 6 and 7 with linking on, any selection left on the layer named by
        ' g_sLinkPolyline is cleared before the new shape is processed.
        If (g_CraterHMode = 5 Or g_CraterHMode = 6 Or g_CraterHMode = 7) AndAlso _
        (g_LinkFeatures And Not pFLay Is Nothing) Then
            Dim pFSel As IFeatureSelection = pFLay
            If pFSel.SelectionSet.Count <> 0 Then
                pFSel.Clear()
            End If
        End If

        ' Fewer than three vertices cannot enclose an area, so the shape is discarded and the tool
        ' is reset for the next polygon without calling RunMode.
        If p_PPtColl.PointCount < 3 Then
            p_pPFeedback.Stop()
            p_pPFeedback = Nothing
            p_PPtColl = New Polygon
        Else
            p_pPFeedback.Stop()
            p_pPFeedback = Nothing
            ' pPoly, pGeom and plPolyGeom all refer to the same object as p_PPtColl, so every
            ' SpatialReference assignment and Project call below changes that one polygon.
            Dim pPoly As IPolygon = p_PPtColl
            pPoly.Close()
            Dim pPrjPoly As IPolygon = DeProjectPolygon(pPoly)
            Dim pInSRef As ISpatialReference = pPrjPoly.SpatialReference
            Dim pGeom As IGeometry
            pGeom = pPoly
            'Project the polygon from the current map's spatial reference.
            pGeom.SpatialReference = pEditor.Map.SpatialReference
            ' The geometry is first tagged with the map's spatial reference and then projected
            ' into pInSRef, the reference of the de-projected copy.
            pGeom.Project(pInSRef)

            ' The Transverse Mercator reference is built from the polygon and the map's geographic
            ' coordinate system. The polygon is then reprojected into it, so the graphics and
            ' RunMode below receive it in pOutSRef.
            Dim pOutSRef As ISpatialReference = CreateTMercatorPCS(pGeom, GetGCS(pEditor.Map.SpatialReference))
            'Project the polygon from the input spatial reference to the Transverse Mercator spatial reference
            pGeom.SpatialReference = pInSRef
            pGeom.Project(pOutSRef)

            'Create a polyline along the boundary of the polygon
            Dim pMLinePP As BPOLYG = MultiPPolygon(p_PPtColl, pGeom, pOutSRef)
            Dim plPolyGeom As IGeometry = pPoly

            'Create a graphic of the polygon?
            If g_CreateGraphic = True Then
                CreatePolygonGraphic(plPolyGeom)
            End If

            'Create a graphic of the polygon's extent?
            If g_ExtentEnabled = True Then CreateExtentGraphic(pPoly, pInSRef)

            If g_CreateDiameterGraphic Then CreateDiaGraph(pMLinePP.Polyline)
            ' A zero-length polyline from MultiPPolygon ends the operation: the point collection
            ' is reset and RunMode is not called, although any graphics requested above have
            ' already been created.
            If pMLinePP.Polyline.Length = 0 Then
                p_PPtColl = New Polygon
                pFLay = Nothing
                Exit Sub
            End If

            'Send the necessary information to create a new crater feature.
            RunMode(pMLinePP.Polyline, Nothing, pPoly, pMLinePP.pEAPtColl, Nothing, pInSRef)
            p_PPtColl = New Polygon
            pFLay = Nothing

        End If

    End Sub

    Public Overrides Function Deactivate() As Boolean

        ' Returns the base class's deactivate permission. The drawing fields are left as they are
        ' and are reset by the next OnClick.
        Return MyBase.m_deactivate

    End Function


End Class
