' Provides an ArcMap tool for drawing a multi-vertex line with single clicks and finishing it with
' a double-click, after which the line becomes attribute values or features depending on the
' shared PO.g_CraterHMode. OnClick resets the feedback and the point collection. Each click adds a
' vertex to both, mouse moves stretch a rubber band to the cursor, and the double-click stops the
' feedback and dispatches on the mode. The drawn polyline is taken from the feedback, while the
' point collection only counts vertices so lines shorter than two points are rejected. All
' handlers reach the application through PO.g_App, set in OnCreate.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Imports PO = CraterHelperClassLibrary.OtherSubsFuncts
<ComClass(ByMultiPLineTool.ClassId, ByMultiPLineTool.InterfaceId, ByMultiPLineTool.EventsId), _
   ProgId("CraterHelperClassLibrary.ByMultiPLineTool")> _
Public NotInheritable Class ByMultiPLineTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    Public Const ClassId As String = "155bb14e-8566-4190-96d1-325dffee5f87"
    Public Const InterfaceId As String = "ad43cb84-3fbb-461c-91c2-3f02ee86078a"
    Public Const EventsId As String = "72b3521f-ab21-425d-a4ca-0409dc7fee7e"

#Region "ArcGIS Component Category Registrar generated code"
#If MakeCleanBuild = False Then
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces yield literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid}
        ' under the MxCommands category that ArcMap lists tools from.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Same key as registration, so exactly the added category entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End If
#End Region


    Public Sub New()
        MyBase.New()

        MyBase.m_category = "VELVATEC Crater Helper Tools" 'localizable text
        MyBase.m_caption = "By MultiPoint Line"  'localizable text
        MyBase.m_message = "Perform the selected task by drawing a multi-point line on the map."  'localizable text 
        MyBase.m_toolTip = "By MultiPoint Line"  'localizable text 
        MyBase.m_name = "VELVATECCraterHelperTools_ByMultiPLine"  'unique id, non-localizable (e.g. "MyCategory_MyTool")

        Try
            ' Resources are named after the type, ByMultiPLineTool.bmp and ByMultiPLineTool.cur;
            ' one Try covers both, so a missing bitmap also skips the cursor and only writes a
            ' trace line.
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name & ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The mouse handlers and Enabled read the application through this shared field, so
            ' OnCreate must run first; a Nothing hook leaves m_enabled unchanged.
            PO.g_App = hook
            If TypeOf hook Is IMxApplication Then
                'Disable if it is not ArcMap
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

#Region "Overridden Class Methods"

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' No edit session, or any mode from 0 to 18 except 2, 5, 6 and 7, yields the inverse
            ' of m_enabled and greys the tool out in ArcMap, so of 0 to 18 only those four modes
            ' leave it usable while editing.
            Dim pEDIT As IEditor = PO.g_App.FindExtensionByName("ESRI Object Editor")
            If pEDIT.EditState = esriEditState.esriStateNotEditing Or _
                PO.g_CraterHMode = 0 Or _
                PO.g_CraterHMode = 1 Or _
                PO.g_CraterHMode = 3 Or _
                PO.g_CraterHMode = 4 Or _
                PO.g_CraterHMode = 8 Or _
                PO.g_CraterHMode = 9 Or _
                PO.g_CraterHMode = 10 Or _
                PO.g_CraterHMode = 11 Or _
                PO.g_CraterHMode = 12 Or _
                PO.g_CraterHMode = 13 Or _
                PO.g_CraterHMode = 14 Or _
                PO.g_CraterHMode = 15 Or _
                PO.g_CraterHMode = 16 Or _
                PO.g_CraterHMode = 17 Or _
                PO.g_CraterHMode = 18 Then
                Return Not MyBase.m_enabled
            Else
                Return MyBase.m_enabled
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()
        ' Clearing the feedback makes the next press start a new line rather than add a vertex,
        ' and a fresh polyline serves as the empty vertex collection.
        p_pLFeedback = Nothing
        p_PPtColl = New PolylineClass
        ToolSelect()
    End Sub

#End Region

#Region "Events from MyEditor"

    Private p_pLFeedback As INewLineFeedback
    Private p_PPtColl As IPointCollection

    ''' <summary>
    ''' Occurs when mouse button is pressed within the map object
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = PO.g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' The first press after a reset starts the rubber band; later presses add a vertex to the
        ' feedback and the collection alike, keeping the two in step for the count check in
        ' OnDblClick.
        If p_pLFeedback Is Nothing Then
            p_pLFeedback = New NewLineFeedbackClass
            p_pLFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
            p_pLFeedback.Start(pPoint)
            p_PPtColl.AddPoint(pPoint)
        Else
            p_pLFeedback.AddPoint(pPoint)
            p_PPtColl.AddPoint(pPoint)
        End If
        pPoint = Nothing
    End Sub

    ''' <summary>
    ''' Occurs when mouse pointer is moved over the map
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = PO.g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' Without a started line there is nothing to stretch; unlike the single-line tool, the
        ' rubber band follows the cursor whichever button is held, or none.
        If Not p_pLFeedback Is Nothing Then
            p_pLFeedback.MoveTo(pPoint)
        End If
    End Sub

    ''' <summary>
    ''' Occurs when mouse button is double clicked over the map
    ''' </summary>
    Public Overrides Sub OnDblClick()
        Dim pEDIT As IEditor = PO.g_App.FindExtensionByName("ESRI Object Editor")

        Dim pTargetLayer As IFeatureLayer
        Dim pOutGeom As IGeometry
        Dim pNewGeom As IPolyline

        ' The target layer and the layers named by PO.g_sLinkPolyline and PO.g_sLinkPoint are
        ' looked up once per finished line and reused by every case below.
        pTargetLayer = PO.GetTargetLayer

        Dim pLFC As IFeatureLayer = PO.GetEditLayerByName(PO.g_sLinkPolyline)
        Dim pPFC As IFeatureLayer = PO.GetEditLayerByName(PO.g_sLinkPoint)

        ' In modes 5 to 7 with linking on and a link line layer present, any selection on that
        ' layer is cleared before new features are written.
        If ((PO.g_CraterHMode = 5) Or _
            (PO.g_CraterHMode = 6) Or _
            (PO.g_CraterHMode = 7)) And _
            PO.g_LinkFeatures And Not pLFC Is Nothing Then
            Dim pFSel As IFeatureSelection = pLFC
            If pFSel.SelectionSet.Count <> 0 Then pFSel.Clear()
        End If
        ' A line needs two vertices, so with fewer the feedback is stopped and both fields reset
        ' without writing anything; the selection clear above has already happened by then.
        If p_PPtColl.PointCount < 2 Then
            p_pLFeedback.Stop()
            p_pLFeedback = Nothing
            p_PPtColl = New PolylineClass
            Exit Sub
        Else
            Dim pPolyline As IPolyline
            Dim pSR As ISpatialReference

            ' The geometry comes from the feedback's Stop result, not from the collection; its
            ' PO.DeProjectPolyline result is used here only for its spatial reference, and each
            ' case converts the line again where it needs it.
            pPolyline = p_pLFeedback.Stop()
            p_pLFeedback = Nothing

            pNewGeom = PO.DeProjectPolyline(pPolyline)
            pOutGeom = pNewGeom
            pSR = pOutGeom.SpatialReference
            pNewGeom = Nothing
            Select Case PO.g_CraterHMode
                ' Mode 2 only measures: the spheroidal length, computed with the semi-major and
                ' semi-minor axes of the map's geographic coordinate system, becomes RIM_DIA on
                ' the target layer, and a graphic shows the line.
                Case 2
                    Dim pOutputLength As Double
                    Dim pSphGCS As IGeographicCoordinateSystem

                    pSphGCS = PO.GetGCS(pEDIT.Map.SpatialReference)
                    pOutputLength = PO.SpheroidalPolylineLength2(PO.DeProjectPolyline(pPolyline), _
                                                                 pSphGCS.Datum.Spheroid.SemiMajorAxis, _
                                                                pSphGCS.Datum.Spheroid.SemiMinorAxis)

                    PO.AssignFieldValue(pTargetLayer, "RIM_DIA", pOutputLength)
                    PO.CreatePolylineGraphic(pPolyline)
                    ' The X_MIN to Y_MAX values are read from PO globals right after
                    ' PO.CreateExtentGraphic, so that call has to come before the assignments.
                    If PO.g_ExtentEnabled = True Then
                        PO.CreateExtentGraphic(pPolyline, pSR)
                        PO.AssignFieldValue(pTargetLayer, "X_MIN", PO.g_EXmin)
                        PO.AssignFieldValue(pTargetLayer, "X_MAX", PO.g_EXmax)
                        PO.AssignFieldValue(pTargetLayer, "Y_MIN", PO.g_EYmin)
                        PO.AssignFieldValue(pTargetLayer, "Y_MAX", PO.g_EYmax)
                    End If
                    PO.AssignFlagFieldValue(pTargetLayer, "FLAG", 1)

                Case 6  'Modify point and radial line based on Polygon Line
                    Dim pPoint2 As PTLATLON

                    Dim pOutputLength2 As Double
                    Dim bCanLink As Boolean
                    Dim pSphGCS2 As IGeographicCoordinateSystem

                    ' Mode 6 moves an existing point along the line while mode 7 creates one; in
                    ' both, the returned latitude and longitude, the spheroidal length as RIM_DIA
                    ' and a new line feature go to the link point and line layers.
                    pPoint2 = PO.MovePointAlongPLine(pPFC, PO.DeProjectPolyline(pPolyline), pSR)
                    PO.AssignFieldValue(pPFC, "LAT", pPoint2.LAT)
                    PO.AssignFieldValue(pPFC, "LON", pPoint2.LON)

                    pSphGCS2 = PO.GetGCS(pEDIT.Map.SpatialReference)
                    pOutputLength2 = PO.SpheroidalPolylineLength2(PO.DeProjectPolyline(pPolyline), _
                                                                pSphGCS2.Datum.Spheroid.SemiMajorAxis, _
                                                               pSphGCS2.Datum.Spheroid.SemiMinorAxis)
                    PO.AssignFieldValue(pPFC, "RIM_DIA", pOutputLength2)
                    PO.CreatePolyline(pLFC, PO.DeProjectPolyline(pPolyline))

                    ' Features are linked only when PO.CheckBeforeLink allows it, and extent
                    ' fields are written only for a linked pair; both layers get their flag either
                    ' way.
                    bCanLink = PO.CheckBeforeLink()
                    If bCanLink = True Then Call PO.LinkFeatures()
                    If PO.g_ExtentEnabled = True And bCanLink = True Then
                        PO.CreateExtentGraphic(pPolyline, pSR)
                        PO.AssignFieldValue(pPFC, "X_MIN", PO.g_EXmin)
                        PO.AssignFieldValue(pPFC, "X_MAX", PO.g_EXmax)
                        PO.AssignFieldValue(pPFC, "Y_MIN", PO.g_EYmin)
                        PO.AssignFieldValue(pPFC, "Y_MAX", PO.g_EYmax)
                    End If
                    bCanLink = False
                    PO.AssignFlagFieldValue(pPFC, "FLAG", 1)
                    PO.AssignFlagFieldValue(pLFC, "FLAG", 1)
                Case 7  'Create polyline and points based on radial line
                    Dim pPoint3 As PTLATLON
                    Dim pOutputLength3 As Double
                    Dim bCanLink3 As Boolean
                    Dim pSphGCS3 As IGeographicCoordinateSystem

                    pPoint3 = PO.CreatePointAlongPLine(pPFC, PO.DeProjectPolyline(pPolyline), pSR)
                    PO.AssignFieldValue(pPFC, "LAT", pPoint3.LAT)
                    PO.AssignFieldValue(pPFC, "LON", pPoint3.LON)

                    pSphGCS3 = PO.GetGCS(pEDIT.Map.SpatialReference)
                    pOutputLength3 = PO.SpheroidalPolylineLength2(PO.DeProjectPolyline(pPolyline), _
                                                                pSphGCS3.Datum.Spheroid.SemiMajorAxis, _
                                                               pSphGCS3.Datum.Spheroid.SemiMinorAxis)
                    PO.AssignFieldValue(pPFC, "RIM_DIA", pOutputLength3)
                    PO.CreatePolyline(pLFC, PO.DeProjectPolyline(pPolyline))

                    bCanLink3 = PO.CheckBeforeLink()
                    If bCanLink3 = True Then Call PO.LinkFeatures()
                    If PO.g_ExtentEnabled = True And bCanLink3 = True Then
                        PO.CreateExtentGraphic(pPolyline, pSR)
                        PO.AssignFieldValue(pPFC, "X_MIN", PO.g_EXmin)
                        PO.AssignFieldValue(pPFC, "X_MAX", PO.g_EXmax)
                        PO.AssignFieldValue(pPFC, "Y_MIN", PO.g_EYmin)
                        PO.AssignFieldValue(pPFC, "Y_MAX", PO.g_EYmax)
                    End If
                    bCanLink3 = False
                    PO.AssignFlagFieldValue(pPFC, "FLAG", 1)
                    PO.AssignFlagFieldValue(pLFC, "FLAG", 1)
                ' Reached for mode 5 and any value not handled above: a line feature goes to the
                ' target layer, and extent fields plus a flag land on the link point layer only
                ' when linking goes ahead.
                Case Else   'Create a polyline feature based on polyline
                    PO.CreatePolyline(pTargetLayer, PO.DeProjectPolyline(pPolyline))
                    PO.AssignFlagFieldValue(pTargetLayer, "FLAG", 1)
                    Dim bCanLink4 As Boolean
                    bCanLink4 = PO.CheckBeforeLink()
                    If bCanLink4 = True Then Call PO.LinkFeatures()
                    If PO.g_ExtentEnabled = True And bCanLink4 = True Then
                        PO.CreateExtentGraphic(pPolyline, pSR)
                        PO.AssignFieldValue(pPFC, "X_MIN", PO.g_EXmin)
                        PO.AssignFieldValue(pPFC, "X_MAX", PO.g_EXmax)
                        PO.AssignFieldValue(pPFC, "Y_MIN", PO.g_EYmin)
                        PO.AssignFieldValue(pPFC, "Y_MAX", PO.g_EYmax)
                        PO.AssignFlagFieldValue(pPFC, "FLAG", 1)
                    End If
                    bCanLink4 = False
                    PO.AssignFlagFieldValue(pTargetLayer, "FLAG", 1)
            End Select
        End If
        ' Resetting the collection after every finished line keeps the next line from inheriting
        ' old vertices even when OnClick is not called again.
        PO.ClearRefreshInvalidate(pTargetLayer)
        p_PPtColl = New PolylineClass
        pLFC = Nothing
        pPFC = Nothing
    End Sub

    Public Overrides Function Deactivate() As Boolean
        Return m_deactivate
    End Function

#End Region

End Class
