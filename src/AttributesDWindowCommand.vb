Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Shows the Set Attributes/Link Features window, or hides it when it is showing.
''' </summary>
<ComClass("b58679cf-3c3d-48d7-b866-e3a2779c7577", "e31c7ccd-78ad-4c3c-9f14-190122284d02", _
"0ddfb607-c2f6-4b2d-aba8-468b4e0dad5e"), ProgId("CraterHelperClassLibrary.AttributesDWindowCommand")> _
Public NotInheritable Class AttributesDWindowCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' These three GUIDs repeat the literals in the ComClass attribute above, which does not
    ''' reference them, so the two must be kept equal by hand.
    ''' </summary>
    Public Const ClassId As String = "b58679cf-3c3d-48d7-b866-e3a2779c7577"
    Public Const InterfaceId As String = "e31c7ccd-78ad-4c3c-9f14-190122284d02"
    Public Const EventsId As String = "0ddfb607-c2f6-4b2d-aba8-468b4e0dad5e"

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
        ' The doubled braces in the format string produce literal braces, so the key ends in this
        ' class's braced GUID.
        Dim sName As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands.Register files the key under ArcMap's command category, so ArcMap can offer
        ' the command.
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
        MyBase.m_caption = "Set Attributes/Link Features"
        MyBase.m_message = "Open the Set Attributes/Link Features window."
        MyBase.m_toolTip = "Set Attributes/Link Features"
        MyBase.m_name = "VELVATECCraterHelperTools_AttributesDWindow"

        Try
            ' The image is an embedded resource named after the class,
            ' AttributesDWindowCommand.bmp. If it is missing, the constructor throws, the catch
            ' traces the message, and the command has no image.
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is stored in the shared g_App, which OnClick later casts. A Nothing hook
            ' leaves both g_App and m_enabled unchanged.
            g_App = hook
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return MyBase.m_enabled
        End Get
    End Property

    Public Overrides Sub OnClick()
        ' This relies on OnCreate having already stored the application in g_App.
        Dim pDWM As IDockableWindowManager = g_App
        Dim pUID As New UID
        ' The window is looked up by its ProgId. The same window object is returned on every
        ' click.
        pUID.Value = "CraterHelperClassLibrary.AttributesDWindow"
        Dim pDW As IDockableWindow = pDWM.GetDockableWindow(pUID)
        ' The window is toggled: a visible window is hidden, and a hidden one is shown.
        pDW.Show(Not pDW.IsVisible())
    End Sub

End Class
