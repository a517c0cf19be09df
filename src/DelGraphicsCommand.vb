' Defines an ArcMap command that removes every graphic element from the active view with one
' click. OnCreate stores the hosting application in g_App and sets m_enabled from whether the host
' is ArcMap. Enabled returns that value directly, so unlike the drawing tools it does not depend
' on an edit session or the crater mode. OnClick uses g_App to reach the document and its active
' view.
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

<ComClass("7a268462-5c6d-4818-b69c-7a9914a829ab", "d5f6a6c3-bf82-4f8c-80b8-34d8f2197e25", _
"b5487d79-6ff4-456a-b7eb-6f8c9c505ed8"), ProgId("CraterHelperClassLibrary.DelGraphicsCommand")> _
Public NotInheritable Class DelGraphicsCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "7a268462-5c6d-4818-b69c-7a9914a829ab"
    Public Const InterfaceId As String = "d5f6a6c3-bf82-4f8c-80b8-34d8f2197e25"
    Public Const EventsId As String = "b5487d79-6ff4-456a-b7eb-6f8c9c505ed8"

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
        Dim sName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sName)
    End Sub

#End Region
#End Region
    Public Sub New()
        MyBase.m_category = "VELVATEC Crater Helper Tools"
        MyBase.m_caption = "Delete All Graphics"
        MyBase.m_message = "Delete all graphics on the Map."
        MyBase.m_toolTip = "Delete All Graphics"
        MyBase.m_name = "VELVATECCraterHelperTools_DeleteGraphics"

        ' Only an icon is loaded, since a command has no cursor. A missing bitmap resource is
        ' traced, and the command still loads without an icon.
        Try
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            g_App = hook
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Not tied to edit state, so graphics can be cleared whether or not editing is on.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return MyBase.m_enabled
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim pDoc As IDocument = g_App.Document
        Dim pMxDoc As IMxDocument = pDoc

        ' The graphics container of whichever view is active at the click is emptied. The refresh
        ' redraws the whole view; without it, deleted elements would stay visible until the next
        ' redraw.
        pMxDoc.ActiveView.GraphicsContainer.DeleteAllElements()
        pMxDoc.ActiveView.Refresh()
    End Sub

End Class
