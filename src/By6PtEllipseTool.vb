Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


<ComClass(By6PtEllipseTool.ClassId, By6PtEllipseTool.InterfaceId, By6PtEllipseTool.EventsId), _
ProgId("CraterHelperClassLibrary.By6PtEllipseTool")> _
Public NotInheritable Class By6PtEllipseTool
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the registered COM class; changing them registers a different class,
    ''' and existing ArcMap customizations lose the tool.
    ''' </summary>
    Public Const ClassId As String = "56a56d32-6b51-4197-9617-0947872f6344"
    Public Const InterfaceId As String = "c40c0812-8b0c-4b80-b8cd-58d8ce9d3c4b"
    Public Const EventsId As String = "ed70c5c8-3050-4ae6-ac38-84695c00d7cc"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{56a56d32-6b51-4197-9617-0947872f6344} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Nothing means no sketch is in progress; the first mouse down creates it.
    ''' </summary>
    Private p_pPFeedback As INewPolygonFeedback
    ''' <summary>
    ''' Holds every clicked point in map coordinates, so PointCount equals the number of clicks.
    ''' </summary>
    Private p_PPtColl As IPointCollection4

    Public Sub New()
        MyBase.m_category = "VELVATEC Crater Helper Tools"      'localizable text 
        MyBase.m_caption = "By 6Pt Ellipse"                     'localizable text
        MyBase.m_message = "Perform the selected task by drawing 6 points on the map (hexagon)." 'localizable text
        MyBase.m_toolTip = "By 6Pt Ellipse"                 'localizable text
        MyBase.m_name = "VELVATECCraterHelperTools_By6PtEllipse"  'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
        Try
            'Get the icon Is from the same assembly as the tool. Just set the bitmap resource name to be the same as the tool, including namespace, and name the 2 files tool.bmp and tool.cur
            Dim t_bitmapResourceName As String = Me.GetType().Name + ".bmp"
            ' The resource names come from the type name, e.g. "By6PtEllipseTool.bmp" and
            ' "By6PtEllipseTool.cur"; if either is missing the tool is only traced, not stopped.
            MyBase.m_bitmap = New Bitmap(Me.GetType(), t_bitmapResourceName)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The other members read g_App, so they depend on OnCreate having received a non-null
            ' hook.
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
            ' Outside an edit session this returns the inverse of m_enabled, so in ArcMap the tool
            ' is enabled only while editing.
            Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")
            If pEditor.EditState = esriEditState.esriStateNotEditing Then
                Return Not m_enabled
            Else
                Return m_enabled
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()

        ' Each selection of the tool drops any unfinished sketch and its points.
        p_pPFeedback = Nothing
        p_PPtColl = New Polygon

        ' OnDblClick resets g_CraterHMode2 in its final step.
        If g_CraterHMode = 8 Then g_CraterHMode2 = 6

        ToolSelect()
    End Sub

    Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)



        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPt As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        If p_pPFeedback Is Nothing Then
            p_pPFeedback = New NewPolygonFeedback
            p_pPFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
            p_pPFeedback.Start(pPt)
            ' The feedback and p_PPtColl get the same points in the same order, keeping the sketch
            ' and the point count in step.
            p_PPtColl.AddPoint(pPt)

        Else

            p_pPFeedback.AddPoint(pPt)

            p_PPtColl.AddPoint(pPt)
        End If

        pPt = Nothing

    End Sub
    '
    Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        If p_pPFeedback IsNot Nothing Then

            Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            p_pPFeedback.MoveTo(pPoint)
            pPoint = Nothing

        End If

    End Sub


    Overrides Sub OnDblClick()

        Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")
        ' Get the edit layer for the Links
        Dim pFLayer As IFeatureLayer = GetEditLayerByName(g_sLinkPolyline)

        ' In modes 5, 6 and 7 with linking on, any selection on the link layer is cleared before a
        ' new result is made.
        If (g_CraterHMode = 5 Or g_CraterHMode = 6 Or g_CraterHMode = 7) And (g_LinkFeatures = True) And (Not pFLayer Is Nothing) Then
            Dim pFSelect As IFeatureSelection = pFLayer
            If pFSelect.SelectionSet.Count <> 0 Then pFSelect.Clear()
            pFSelect = Nothing
        End If

        ' Get rid of the rubber band polygon feedback
        p_pPFeedback.Stop()
        ' The sketch ends here whatever the count, so any number of points other than six gives no
        ' result.
        p_pPFeedback = Nothing

        If p_PPtColl.PointCount = 6 Then

            ' polyFill, drawPoly and p_PPtColl all reference the same polygon, so the Project
            ' calls below reproject the clicked points in place and SixPtEllipse receives them in
            ' pTMSpatRef.
            Dim polyFill As IPolygon = p_PPtColl
            Dim checkedPoly As IPolygon = DeProjectPolygon(polyFill)

            Dim pSR As ISpatialReference = checkedPoly.SpatialReference
            Dim drawPoly As IGeometry = polyFill
            ' The clicked points are in map coordinates, so they must be tagged with the map
            ' reference before projecting to pSR.
            drawPoly.SpatialReference = pEditor.Map.SpatialReference
            drawPoly.Project(pSR)
            ' Builds the Transverse Mercator system from the polygon while it is still in pSR,
            ' before the projection below.
            Dim pTMSpatRef As ISpatialReference = CreateTMercatorPCS(drawPoly, GetGCS(pEditor.Map.SpatialReference))
            drawPoly.SpatialReference = pSR
            drawPoly.Project(pTMSpatRef)

            Dim MyEllipse As B6PTEL = SixPtEllipse(p_PPtColl, pTMSpatRef, pSR)

            ' Leaving here skips the other resets at the end; the points are dropped so the next
            ' six clicks start a new sketch.
            If MyEllipse.Polygon Is Nothing Then
                p_PPtColl = New Polygon
                Exit Sub
            End If

            ' Closes the ring before the polygon is drawn or passed on.
            MyEllipse.Polygon.Close()
            Dim pGeometry As IGeometry = MyEllipse.Polygon

            'Graphics
            If g_CreateGraphic = True Then
                CreatePolygonGraphic(pGeometry)
            End If
            If g_ExtentEnabled = True Then
                CreateExtentGraphic(MyEllipse.Polygon, pSR)
            End If
            If g_CreateDiameterGraphic = True Then
                CreateDiaGraph(MyEllipse.Polyline)
            End If

            Dim pPointCol As IPointCollection = pGeometry

            ' Graphics are drawn before this check, so a zero-length diameter still leaves them on
            ' the map but skips the calculations.
            If MyEllipse.Polyline.Length = 0 Then
                'Clear the level 2 point collection
                p_PPtColl = New Polygon
                pFLayer = Nothing
                Exit Sub
            End If

            ' The ellipse passes its semi-major axis azimuth; there is no centre point argument.
            RunMode(MyEllipse.Polyline, Nothing, MyEllipse.Polygon, pPointCol, MyEllipse.SMajAxisAzim, pSR)
        End If
        'Clear the level 2 point collection
        p_PPtColl = New Polygon
        pFLayer = Nothing
        g_CraterHMode2 = Nothing
        Exit Sub

    End Sub
    Overrides Function Deactivate() As Boolean
        Return m_deactivate
    End Function
End Class
