Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

''' <summary>
''' Tool that fits a circle through three points clicked on the rim; a double click finishes it.
''' </summary>
<ComClass(By3PtCircleTool.ClassId, By3PtCircleTool.InterfaceId, By3PtCircleTool.EventsId), _
ProgId("CraterHelperClassLibrary.By3PtCircleTool")> _
Public NotInheritable Class By3PtCircleTool
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute reads these constants, so editing one changes the COM identity under
    ''' which ArcMap knows the tool.
    ''' </summary>
    Public Const ClassId As String = "c53504ba-71dc-4dc8-b61f-0418dbf69225"
    Public Const InterfaceId As String = "f0becffd-cea4-4e80-a012-92f5cdfb4768"
    Public Const EventsId As String = "b5e9a268-25b2-4ed1-8c1c-594cc066a613"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces yield literal braces around the class GUID, and MxCommands.Register files
    ''' that key under ArcMap's command category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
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
    ''' This is the rubber-band sketch shown while clicking. Nothing means no sketch is running,
    ''' which makes the next OnMouseDown start a new one.
    ''' </summary>
    Private p_pPFeedback As INewPolygonFeedback
    ''' <summary>
    ''' Holds every clicked point in map coordinates, so PointCount equals the number of clicks.
    ''' </summary>
    Private p_PPtColl As IPointCollection4

    Public Sub New()
        MyBase.m_category = "VELVATEC Crater Helper Tools"      'localizable text 
        MyBase.m_caption = "By 3Pt Circle"                     'localizable text
        MyBase.m_message = "Perform the selected task by drawing 3 points on the rim of a circle on the map." 'localizable text
        MyBase.m_toolTip = "By 3Pt Circle"                 'localizable text
        MyBase.m_name = "VELVATECCraterHelperTools_By3PtCircle"  'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
        Try
            Dim t_bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), t_bitmapResourceName)
            ' The cursor shares the Try with the bitmap, so a missing bitmap resource also leaves
            ' the default cursor. Only the exception message is traced.
            MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook goes into the shared g_App, which Enabled, the mouse handlers and
            ' OnDblClick read. A Nothing hook leaves g_App and m_enabled untouched.
            g_App = hook
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enabled in the same modes as ByCircleTool, the other circle tool.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Enabled is polled repeatedly, and each poll finds the editor through g_App, so it
            ' relies on OnCreate having run.
            Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")
            ' Or evaluates every operand, and a match inverts m_enabled. With m_enabled True: not
            ' editing gives False, editing in mode 7 gives False, and editing in mode 3 gives
            ' True.
            If pEditor.EditState = esriEditState.esriStateNotEditing Or _
            g_CraterHMode = 5 Or _
            g_CraterHMode = 6 Or _
            g_CraterHMode = 7 Or _
            g_CraterHMode = 8 Or _
            g_CraterHMode = 9 Or _
            g_CraterHMode = 10 Or _
            g_CraterHMode = 15 Or _
            g_CraterHMode = 16 Or _
            g_CraterHMode = 17 Or _
            g_CraterHMode = 18 Then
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
        ToolSelect()
    End Sub

    Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        ' The click's pixel position becomes map units through the active view's display
        ' transformation.
        Dim pPt As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' The first click starts the sketch at the point and each later click adds a vertex. The
        ' point collection below receives every click.
        If p_pPFeedback Is Nothing Then
            p_pPFeedback = New NewPolygonFeedback
            p_pPFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
            p_pPFeedback.Start(pPt)
        Else
            p_pPFeedback.AddPoint(pPt)
        End If
        p_PPtColl.AddPoint(pPt)
        pPt = Nothing
    End Sub

    Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        ' Moves before the first click are ignored; after it, the sketch's open end follows the
        ' cursor.
        If p_pPFeedback IsNot Nothing Then
            p_pPFeedback.MoveTo(pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y))
        End If
    End Sub

    Overrides Sub OnDblClick()
        Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")

        ' Get rid of the rubber band polygon feedback
        If p_pPFeedback IsNot Nothing Then p_pPFeedback.Stop()
        ' The sketch is dropped on every double click, whether or not a circle results, so the
        ' next click starts afresh.
        p_pPFeedback = Nothing

        ' Any number of points other than three gives no result.
        If p_PPtColl.PointCount = 3 Then

            ' As in By6PtEllipseTool, the clicked points are projected in place, so ThreePtCircle
            ' receives them in the Transverse Mercator system pTMSpatRef.
            Dim polyFill As IPolygon = p_PPtColl
            ' Only the spatial reference of this result is used; it becomes pSR, the first system
            ' the points are projected into.
            Dim checkedPoly As IPolygon = DeProjectPolygon(polyFill)

            Dim pSR As ISpatialReference = checkedPoly.SpatialReference
            Dim drawPoly As IGeometry = polyFill
            ' drawPoly, polyFill and p_PPtColl are one object. It is labelled with the map's
            ' system so that Project knows the source of the clicked coordinates before converting
            ' them to pSR.
            drawPoly.SpatialReference = pEditor.Map.SpatialReference
            drawPoly.Project(pSR)
            ' The Transverse Mercator system is built from the points in pSR and the map's
            ' geographic system, and the points are then projected into it.
            Dim pTMSpatRef As ISpatialReference = CreateTMercatorPCS(drawPoly, GetGCS(pEditor.Map.SpatialReference))
            drawPoly.SpatialReference = pSR
            drawPoly.Project(pTMSpatRef)

            ' ThreePtCircle gets the projected points and both systems, and returns a B3PTCR whose
            ' Polygon and Polyline are used below.
            Dim MyCircle As B3PTCR = ThreePtCircle(p_PPtColl, pTMSpatRef, pSR)

            ' A missing polygon means there is no circle. No graphic is drawn, and the points are
            ' cleared so the next click starts a new set.
            If MyCircle.Polygon Is Nothing Then
                p_PPtColl = New Polygon
                Exit Sub
            End If

            ' Close makes the ring end on its first vertex before the polygon is drawn or passed
            ' on.
            MyCircle.Polygon.Close()
            Dim pGeometry As IGeometry = MyCircle.Polygon

            'Graphics
            If g_CreateGraphic = True Then
                CreatePolygonGraphic(pGeometry)
            End If
            If g_ExtentEnabled = True Then
                CreateExtentGraphic(MyCircle.Polygon, pSR)
            End If
            If g_CreateDiameterGraphic = True Then
                CreateDiaGraph(MyCircle.Polyline)
            End If

            Dim pPointCol As IPointCollection = pGeometry

            ' This check comes after the graphics, so a zero-length polyline still leaves any
            ' graphics drawn above but skips RunMode.
            If MyCircle.Polyline.Length = 0 Then
                p_PPtColl = New Polygon
                Exit Sub
            End If

            ' RunMode receives the polyline, the closed circle, its vertices and pSR. Afterwards,
            ' as for any point count other than three, the points are reset so each double click
            ' begins a new circle.
            RunMode(MyCircle.Polyline, Nothing, MyCircle.Polygon, pPointCol, 0, pSR)
        End If
        'Clear the point collection
        p_PPtColl = New Polygon
    End Sub

    Overrides Function Deactivate() As Boolean
        ' This returns the base class's m_deactivate flag, which this class never sets.
        Return m_deactivate
    End Function
End Class
