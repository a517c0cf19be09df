' Provides an ArcMap tool that lets the user drag a single straight line on the map and hands it
' to the shared RunMode routine. A press converts the screen pixel to a map point and starts both
' a rubber-band feedback and a two-point polyline. Dragging with the left button moves the end and
' shows the length in the status bar. Release stops the feedback and, if the line has any length,
' passes it on with the spatial reference of its PO.DeProjectLine result. Every handler reaches
' the application through PO.g_App, which OnCreate sets.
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
<ComClass(ByLineTool.ClassId, ByLineTool.InterfaceId, ByLineTool.EventsId), _
   ProgId("CraterHelperClassLibrary.ByLineTool")> _
Public NotInheritable Class ByLineTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    Public Const ClassId As String = "5c8b9697-e80c-4604-ae33-1d19257fa12f"
    Public Const InterfaceId As String = "0c8559d8-c16d-4e5c-863d-a3d080839760"
    Public Const EventsId As String = "324b6d5a-c69f-43a5-977f-43f34480ae65"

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
        ' The doubled braces are literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid};
        ' registering it under the MxCommands category is what lets ArcMap list the tool.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration, so exactly the category entry that was added is
        ' removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End If
#End Region


    Public Sub New()
        MyBase.New()

        MyBase.m_category = "VELVATEC Crater Helper Tools" 'localizable text
        MyBase.m_caption = "By Line"  'localizable text
        MyBase.m_message = "Perform the selected task by drawing a line on the map."  'localizable text 
        MyBase.m_toolTip = "By Line"  'localizable text 
        MyBase.m_name = "VELVATECCraterHelperTools_ByLine"  'unique id, non-localizable (e.g. "MyCategory_MyTool")

        Try
            ' Bitmap and cursor are embedded resources named after the type, ByLineTool.bmp and
            ' ByLineTool.cur; both loads share one Try, so a missing bitmap also skips the cursor
            ' and only a trace line is written.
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
            ' OnCreate has to run before them; a Nothing hook leaves m_enabled unchanged.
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
            ' No edit session, or a shared mode of 5 to 10 or 15 to 18, yields the inverse of
            ' m_enabled, which greys the tool out in ArcMap; modes 0 to 4 and 11 to 14 during
            ' editing return m_enabled itself.
            Dim pEDIT As IEditor = PO.g_App.FindExtensionByName("ESRI Object Editor")
            If pEDIT.EditState = esriEditState.esriStateNotEditing Or _
               PO.g_CraterHMode = 5 Or _
               PO.g_CraterHMode = 6 Or _
               PO.g_CraterHMode = 7 Or _
               PO.g_CraterHMode = 8 Or _
               PO.g_CraterHMode = 9 Or _
               PO.g_CraterHMode = 10 Or _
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
        ToolSelect()
    End Sub

#End Region

#Region "Events from MyEditor"

    Private p_pLFeedback As INewLineFeedback
    Private p_pLine As IPolyline

    ''' <summary>
    ''' Occurs when mouse button is pressed within the map object
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = PO.g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
        ' Each press replaces the feedback and the polyline, so a new drag never continues the
        ' previous one; starting and moving to the same point gives a zero-length line until the
        ' mouse moves.
        p_pLFeedback = New NewLineFeedbackClass
        p_pLine = New PolylineClass

        p_pLFeedback.Display = pMxDoc.ActiveView.ScreenDisplay
        p_pLFeedback.Start(pPoint)
        p_pLFeedback.MoveTo(pPoint)
        p_pLine.FromPoint = pPoint
        pPoint = Nothing
    End Sub

    ''' <summary>
    ''' Occurs when mouse pointer is moved over the map
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pDoc As IDocument = PO.g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        ' Exit if not in the middle of a rubber-band operation (inactive line feedback)
        If Button <> 1 Then Exit Sub
        If p_pLFeedback Is Nothing Then Exit Sub
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
        p_pLFeedback.MoveTo(pPoint)
        ' Only the end point is replaced, so the polyline stays a segment from the press point;
        ' the length is shown in map units with four decimals, e.g. 12.34567 shows as 12.3457.
        p_pLine.ToPoint = pPoint
        PO.g_App.StatusBar.Message(0) = "Map distance:  " & Format(p_pLine.Length, "0.0000")
    End Sub

    ''' <summary>
    ''' Occurs when mouse button is released over the map
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument = PO.g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        ' Stop move operation
        If p_pLFeedback Is Nothing Then Exit Sub
        Dim pPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
        ' The rubber band is stopped before the length check, so a click without a drag still ends
        ' the feedback.
        p_pLFeedback.Stop()

        ' Check length of the feedback line
        If p_pLine.Length = 0.0# Then Exit Sub
        Dim pGeom As IGeometry
        Dim pNewGeom As Object
        Dim pSR As ISpatialReference

        ' Only the spatial reference of the PO.DeProjectLine result is kept; RunMode gets the line
        ' as drawn in map coordinates, Nothing for the three geometry arguments and zero for the
        ' numeric one.
        pNewGeom = PO.DeProjectLine(p_pLine)
        pGeom = pNewGeom
        pSR = pGeom.SpatialReference
        RunMode(p_pLine, Nothing, Nothing, Nothing, 0, pSR)
    End Sub

    Public Overrides Function Deactivate() As Boolean
        Return m_deactivate
    End Function

#End Region

End Class
