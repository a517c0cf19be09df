' Defines an ArcMap command that switches a shared extent-computation flag on and off and shows
' its state as a checked button. OnCreate stores the application hook in the shared g_App, which
' Enabled later uses to find the editor. Enabled re-runs its checks each time it is read, and
' whenever editing is off or g_CraterHMode is one of the excluded modes it clears the shared flag
' and the check mark. Because of this, the flag cannot stay on while those conditions hold.
' Registration places the class in the ArcMap command category so that it can be added to a
' toolbar.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Diagnostics
Imports stdole
Imports ESRI.ArcGIS.Editor

<ComClass(EnableExtentCommand.ClassId, EnableExtentCommand.InterfaceId, EnableExtentCommand.EventsId), _
 ProgId("CraterHelperClassLibrary.EnableExtentCommand")> _
Public NotInheritable Class EnableExtentCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its com interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1d09bcf3-9057-4010-b6a8-8d6b0cd296c4"
    Public Const InterfaceId As String = "e028049f-824b-49c2-bc07-67370a228a35"
    Public Const EventsId As String = "0d9ac1a6-0ca2-4730-82c9-63c7d0de00b3"
#End Region

#Region "COM Registration Function(s)"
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

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so a GUID g gives the
        ' key HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()

        m_category = "VELVATEC Crater Helper Tools" 'localizable text
        m_caption = "Enable Extent Computations" 'localizable text
        m_message = "Enables feature extent graphics and writing extent coordinate values to the feature's attribute table (Xmin, Xmax, Ymin, Ymax)." 'localizable text 
        m_toolTip = "Enable Extent Computations" 'localizable text
        m_name = "VELVATECCraterHelperTools_EnableExtent" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Try
            ' The icon is loaded from an embedded resource named after the class, here
            ' "EnableExtentCommand.bmp".
            Dim cName As String = Me.GetType().Name & ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), cName)
        Catch ex As Exception
            ' If the bitmap is missing, the error is only traced, and the command still works
            ' without an icon.
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    ''' <summary>
    ''' g_App is assigned only when a hook is passed, and the command is enabled only when that hook
    ''' is an ArcMap application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Make sure g_App is assigned
        If Not hook Is Nothing Then
            g_App = hook
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        ' Each click flips the shared flag. SetSelectElementTool runs only on the off-to-on
        ' transition.
        If g_ExtentEnabled = True Then
            g_ExtentEnabled = False
        Else : g_ExtentEnabled = True
            SetSelectElementTool()
        End If
        ' The check mark always mirrors the shared flag after a click.
        m_checked = g_ExtentEnabled
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Disabled in the rim, centre and fix modes, and requires an edit state of editing
            Dim pMxEditor As IEditor
            ' Option Strict Off lets the extension object returned here be assigned directly to
            ' IEditor.
            pMxEditor = g_App.FindExtensionByName("ESRI Object Editor")
            ' Or evaluates every comparison, with no short-circuiting. Any single true condition
            ' selects the disabled branch, for example when g_CraterHMode = 9 while editing.
            If pMxEditor.EditState = esriEditState.esriStateNotEditing Or _
            g_CraterHMode = 2 Or _
            g_CraterHMode = 8 Or _
            g_CraterHMode = 9 Or _
            g_CraterHMode = 10 Or _
            g_CraterHMode = 11 Or _
            g_CraterHMode = 12 Or _
            g_CraterHMode = 13 Or _
            g_CraterHMode = 14 Or _
            g_CraterHMode = 15 Or _
            g_CraterHMode = 16 Or _
            g_CraterHMode = 17 Or _
            g_CraterHMode = 18 Then
                ' Clearing the shared flag here turns extent computation off as soon as editing
                ' stops or one of these modes is entered, without the user clicking.
                g_ExtentEnabled = False
                m_checked = g_ExtentEnabled
                Return Not m_enabled
            Else
                Return m_enabled
            End If
        End Get
    End Property
End Class
