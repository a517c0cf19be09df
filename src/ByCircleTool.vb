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


<ComClass(ByCircleTool.ClassId, ByCircleTool.InterfaceId, ByCircleTool.EventsId), _
ProgId("CraterHelperClassLibrary.ByCircleTool")> _
Public NotInheritable Class ByCircleTool
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "9b201f7a-18d9-465d-9d5c-ca2c446ce06b"
    Public Const InterfaceId As String = "3bb2ce4b-f4a4-4eb6-b530-926404b18b45"
    Public Const EventsId As String = "2189379b-5905-4379-935a-0f851e1eb25f"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Hidden from COM clients; only regasm calls it at registration.
    ''' </summary>
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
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
    ''' Non-null only between mouse down and mouse up; it marks a drag in progress.
    ''' </summary>
    Private p_pCFeedback As INewCircleFeedback
    ''' <summary>
    ''' Holds the diameter endpoints in the azimuthal equidistant system held in p_AEDSpatRef.
    ''' </summary>
    Private p_pLine As IPolyline
    ''' <summary>
    ''' Built on each mouse down and reused on mouse up so both ends share one system.
    ''' </summary>
    Private p_AEDSpatRef As ISpatialReference

    Public Sub New()
        MyBase.m_category = "VELVATEC Crater Helper Tools"      'localizable text 
        MyBase.m_caption = "By Circle"                     'localizable text
        MyBase.m_message = "Perform the selected task by drawing a circle on the map." 'localizable text
        MyBase.m_toolTip = "By Circle"                 'localizable text
        MyBase.m_name = "VELVATECCraterHelperTools_ByCircle"  'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
        Try
            'Get the icon Is from the same assembly as the tool. Just set the bitmap resource name to be the same as the tool, including namespace, and name the 2 files tool.bmp and tool.cur
            Dim t_bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), t_bitmapResourceName)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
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

            ' Disabled outside an edit session and while g_CraterHMode is any of the listed
            ' values.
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

        ToolSelect()
    End Sub

    Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")

        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' Only the first press starts a circle; a press during a drag adds nothing.
        If p_pCFeedback Is Nothing Then

            p_pCFeedback = New NewCircleFeedback
            p_pCFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
            p_pCFeedback.Start(pPoint)

            'Project the original point to the AzimuthalEquidistant cs centered at the Centroid of the layer with largest extents
            pPoint.SpatialReference = pEditor.Map.SpatialReference
            Dim prjFromPoint As IPoint = DeProjectPoint(pPoint)
            ' eaSR is captured before Project replaces the point's spatial reference.
            Dim eaSR As ISpatialReference = prjFromPoint.SpatialReference
            p_AEDSpatRef = CreateAzEquiDistPCS(prjFromPoint, GetGCS(pEditor.Map.SpatialReference))
            ' pPoint now refers to the deprojected point, so the projection below changes
            ' prjFromPoint too.
            pPoint = prjFromPoint
            pPoint.SpatialReference = eaSR
            pPoint.Project(p_AEDSpatRef)

            p_pLine = New Polyline
            p_pLine.FromPoint = pPoint

        End If
        pPoint = Nothing

    End Sub
    Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        If Not p_pCFeedback Is Nothing Then
            p_pCFeedback.MoveTo(pPoint)

        End If

    End Sub
    Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pEditor As IEditor = g_App.FindExtensionByName("ESRI Object Editor")

        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        If Not p_pCFeedback Is Nothing Then

            ' eaSR from the release point is the one passed to the extent graphic and RunMode.
            Dim prjToPoint As IPoint = DeProjectPoint(pPoint)
            Dim eaSR As ISpatialReference = prjToPoint.SpatialReference
            'Project the point to the AzimuthalEquidistant cs centered at the Centroid of the layer with largest extents
            pPoint.SpatialReference = pEditor.Map.SpatialReference
            ' The line end must be in the same system as FromPoint for the diameter length to be
            ' consistent.
            pPoint.Project(p_AEDSpatRef)
            p_pLine.ToPoint = pPoint
            ' Returned to map coordinates because pPoint is passed to RunMode as the centre
            ' argument.
            pPoint.Project(pEditor.Map.SpatialReference)

            Dim feedCircle As ICircularArc = p_pCFeedback.Stop

            ' Cleared so the next press starts a new circle.
            p_pCFeedback = Nothing

            Dim pLine As IPolyline = ExtendDLine(p_pLine.FromPoint, p_pLine.ToPoint)
            pLine.SpatialReference = p_AEDSpatRef
            ' Splits the line into about 360 pieces so it follows the true path once projected,
            ' e.g. a 3600 m line gets vertices every 10 m.
            pLine.Densify(pLine.Length / 360, 0)
            pLine.Project(pEditor.Map.SpatialReference)
            ' A click without a drag gives a zero-length line; nothing is drawn or calculated.
            If pLine.Length = 0 Then
                Exit Sub
            End If

            Dim feedSegment As ISegment = feedCircle
            Dim feedPoly As ISegmentCollection = New Polygon
            feedPoly.AddSegment(feedSegment)
            Dim feedPoly2 As IPolygon = feedPoly
            ' The circular arc becomes about 360 straight segments so the polygon has vertices to
            ' read, e.g. a 628 m circumference gives segments of about 1.74 m.
            feedPoly2.Densify(feedCircle.Length / 360, 0)

            Dim pGeometry As IGeometry = feedPoly2

            'Graphics
            If g_CreateGraphic = True Then
                CreatePolygonGraphic(pGeometry)
            End If
            If g_ExtentEnabled = True Then
                CreateExtentGraphic(pGeometry, eaSR)
            End If
            If g_CreateDiameterGraphic = True Then
                CreateDiaGraph(pLine)
            End If

            ' pPointCol is the same object as pGeometry, viewed as a point collection.
            Dim pPointCol As IPointCollection = pGeometry

            'Do area calculations based on geodetic workflow and display results
            '.Create an AzimuthalEquidistantPCS centered on the center Of the crater And Project the selected crater (LCC) to this PCS
            '.Create a polyline such that its length Shows up as the correct geodetic distance And its azimuth from north Is the same as the small axis
            RunMode(pLine, pPoint, Nothing, pPointCol, 0, eaSR)
        End If

    End Sub
    Overrides Function Deactivate() As Boolean
        Return m_deactivate
    End Function

End Class
