' Defines an ArcMap tool that hands a single clicked map location to RunMode. OnCreate stores the
' hosting application in the shared g_App and enables the tool only inside ArcMap. Enabled then
' reads g_App, so OnCreate must have run before Enabled is asked. OnClick sets the shared g_MovePt
' flag and calls ToolSelect, and Deactivate clears that flag again. Each mouse release converts
' the pixel position to map units and passes it to RunMode with a spatial reference taken from
' DeProjectPoint.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI.MxDocument
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase.esriDatasetType
Imports ESRI.ArcGIS.Geodatabase.esriWorkspaceType
Imports ESRI.ArcGIS.esriSystem

<ComClass("fa076b70-8852-4622-bf8e-5781119f1e48", "f1da07f8-2592-41e6-ac9d-86820e9cbcb1", "fa54e366-8483-456d-8dd3-330fce1778f4"), _
  ProgId("CraterHelperClassLibrary.ByPointTool")> _
Public NotInheritable Class ByPointTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' These three strings repeat the GUIDs in the ComClass attribute and must stay identical to
    ''' them.
    ''' </summary>
    Public Const ClassId As String = "fa076b70-8852-4622-bf8e-5781119f1e48"
    Public Const InterfaceId As String = "f1da07f8-2592-41e6-ac9d-86820e9cbcb1"
    Public Const EventsId As String = "fa54e366-8483-456d-8dd3-330fce1778f4"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registration"

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are literal braces, so a GUID g yields
        ' HKEY_CLASSES_ROOT\CLSID\{g}, which MxCommands.Register uses to list the class in
        ' ArcMap's command category.
        Dim sControlName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sControlName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sControlName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sControlName)
    End Sub

#End Region
#End Region

    Public Sub New()

        MyBase.m_category = "VELVATEC Crater Helper Tools"  'localizable text 
        MyBase.m_caption = "By Point"  'localizable text 
        MyBase.m_message = "Perform the selected task by clicking once on the map."
        MyBase.m_toolTip = "By Point"  'localizable text 
        MyBase.m_name = "VELVATECCraterHelperTools_ByPoint"   'unique id, non-localizable (e.g. "MyCategory_MyTool")

        ' Bitmap and cursor are loaded from embedded resources named after the class, such as
        ' ByPointTool.bmp and ByPointTool.cur. If either is missing, the exception is only traced,
        ' so the tool still loads, without the cursor and possibly without the icon.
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
            ' With m_enabled True, the tool is usable only during an edit session and when
            ' g_CraterHMode is between 0 and 1. For example, mode 2 makes g_CraterHMode > 1 true,
            ' so the getter returns False.
            If pEditor.EditState = esriEditState.esriStateNotEditing Or g_CraterHMode < 0 Or g_CraterHMode > 1 Then
                Return Not MyBase.m_enabled
            Else
                Return MyBase.m_enabled
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()

        g_MovePt = True
        ToolSelect()

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc
        ' X and Y are pixel coordinates of the release, and the display transformation turns them
        ' into a point in the map's coordinates.
        Dim pScreenPt As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

        ' The de-projected point is used only for its spatial reference. RunMode receives the
        ' original map point pScreenPt, with Nothing for its other geometry arguments.
        Dim pPt As IPoint = DeProjectPoint(pScreenPt)
        Dim pGeom As IGeometry = pPt
        Dim pSRef As ISpatialReference = pGeom.SpatialReference
        RunMode(Nothing, pScreenPt, Nothing, Nothing, Nothing, pSRef)

    End Sub

    Public Overrides Function Deactivate() As Boolean

        ' Clears the flag that OnClick set, so it does not stay True after another tool takes
        ' over.
        g_MovePt = False
        Return MyBase.m_deactivate

    End Function

End Class
