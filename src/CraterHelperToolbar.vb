' Defines the ArcMap toolbar that groups the crater helper commands and tools. The constructor
' lists the items by ProgID, and the order of the AddItem calls is the order of the buttons. Each
' BeginGroup starts a new group at the next item added. Registration places the class in ArcMap's
' command-bar category rather than the command category used by the tools.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

<ComClass("e064430f-9da7-463e-9d25-531a2894d2b2", "ae289b55-ee34-4808-b73c-1f72ff5ed01e", "068f8430-77a3-4051-a184-dd40557be855"), _
  ProgId("CraterHelperClassLibrary.CraterHelperToolbar")> _
Public NotInheritable Class CraterHelperToolbar
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "e064430f-9da7-463e-9d25-531a2894d2b2"
    Public Const InterfaceId As String = "ae289b55-ee34-4808-b73c-1f72ff5ed01e"
    Public Const EventsId As String = "068f8430-77a3-4051-a184-dd40557be855"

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
        ' The doubled braces yield a key such as HKEY_CLASSES_ROOT\CLSID\{g} for GUID g.
        ' MxCommandBars is used here because this class is a toolbar, not a command.
        Dim sName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(sName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(sName)
    End Sub

#End Region
#End Region

    Public Sub New()
        ' Items are referenced by ProgID strings, so each must match the ProgId attribute of a
        ' registered class, as ByPointTool and ByPolygonTool do. The layout is mode controls, then
        ' the drawing tools, then graphic deletion, then the attributes window, with each group
        ' split off by BeginGroup.
        MyBase.AddItem("CraterHelperClassLibrary.Mode")
        MyBase.AddItem("CraterHelperClassLibrary.EnableExtentCommand")
        MyBase.BeginGroup()
        MyBase.AddItem("CraterHelperClassLibrary.ByPointTool")
        MyBase.AddItem("CraterHelperClassLibrary.ByLineTool")
        MyBase.AddItem("CraterHelperClassLibrary.ByCircleTool")
        MyBase.AddItem("CraterHelperClassLibrary.ByPolygonTool")
        MyBase.AddItem("CraterHelperClassLibrary.By3PtCircleTool")
        MyBase.AddItem("CraterHelperClassLibrary.By6PtEllipseTool")
        MyBase.AddItem("CraterHelperClassLibrary.ByMultiPLineTool")
        MyBase.BeginGroup()
        MyBase.AddItem("CraterHelperClassLibrary.DelGraphicsCommand")
        MyBase.BeginGroup()
        MyBase.AddItem("CraterHelperClassLibrary.AttributesDWindowCommand")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Crater Helper"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Name is the fixed identifier of the toolbar, while Caption is the text shown to the
            ' user.
            Return "CraterHelperToolbar"
        End Get
    End Property


End Class
