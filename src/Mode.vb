' Provides an ArcMap toolbar combo box for choosing which crater-helper task is active, and
' registers itself in the ArcMap commands category when the assembly is registered for COM. ArcMap
' calls OnCreate first, which stores the hook in g_App and then subscribes to the editor's
' current-layer change. Choosing an entry writes its index to g_CraterHMode and calls
' SetSelectElementTool. Changing the editor's target layer also calls SetSelectElementTool, so the
' tool is reapplied with the mode already chosen. The entries are added the first time the list is
' dropped down.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

<ComClass("638b2f10-5094-4cac-8751-33859e75b952", "240f0f83-42e2-4de0-84ed-9239fadcd53b", "3c9619b5-501f-4d6d-8a61-d252b6d12866")> _
<System.Runtime.InteropServices.ProgId("CraterHelperClassLibrary.Mode")> _
Partial Public Class Mode
    Implements ESRI.ArcGIS.SystemUI.ICommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "Component Category Registration"
    ''' <summary>
    ''' .NET calls this when the assembly is registered for COM. ComVisible(False) keeps it off the
    ''' COM interface.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' .NET calls this when the assembly is unregistered, removing the category entry that
    ''' RegisterFunction added.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so the key ends in the class
    ''' GUID wrapped in braces, as the CLSID registry layout expects.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Builds the same key as ArcGISCategoryRegistration, so exactly the entry that was added is
    ''' removed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These fields hold the fixed ICommand text set in the constructor and returned by the
    ''' matching properties.
    ''' </summary>
    Private p_category As String
    Private p_caption As String
    Private p_message As String
    Private p_toolTip As String
    Private p_name As String
    ''' <summary>
    ''' ArcMap supplies this completion callback in OnFocus. It is signalled when the drop-down
    ''' closes, telling ArcMap that the control has finished its interaction.
    ''' </summary>
    Private p_notifyComplete As ESRI.ArcGIS.SystemUI.ICompletionNotify

    ''' <summary>
    ''' Hooks the editor's target-layer change to OnCurrentLayerChanged.
    ''' </summary>
    Private Sub SetEditEvent()
        ' Depends on g_App already being set by OnCreate and on the editor extension being found
        ' under this name.
        Dim pEditEvents As ESRI.ArcGIS.Editor.IEditEvents_Event = g_App.FindExtensionByName("ESRI Object Editor")
        AddHandler pEditEvents.OnCurrentLayerChanged, AddressOf OnCurrentLayerChanged
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first, because it creates cboMode and the other designer
    ''' controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        p_category = "VELVATEC Crater Helper Tools"
        p_caption = "Mode"
        p_message = "Select a task to perform."
        p_toolTip = "Mode"
        p_name = "VELVATECCraterHelperTools_Mode"
    End Sub

    Public ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
        Get
            ' ArcMap hosts the control on its toolbar through this window handle, passed as a
            ' 32-bit integer.
            Return Me.Handle.ToInt32
        End Get
    End Property

    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
        ' The control accepts toolbars only and refuses menus and every other bar type.
        Return barType = esriCmdBarType.esriCmdBarTypeToolbar
    End Function

    ''' <summary>
    ''' Stores the callback so that cboMode_DropDownClosed can report completion later.
    ''' </summary>
    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus
        p_notifyComplete = complete
    End Sub

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            Bitmap = 0
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Caption = p_caption
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Category = p_category
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Checked = False
        End Get
    End Property

    Public ReadOnly Property Enabled1() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ' ArcMap polls Enabled repeatedly, so the control is redrawn on each poll. The getter
            ' always reports the command as enabled.
            Me.Refresh()
            Enabled1 = True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            HelpContextID = 0
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            HelpFile = String.Empty
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = p_message
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name1 = p_name
        End Get
    End Property

    ''' <summary>
    ''' Clicking does nothing, because all interaction goes through the combo box.
    ''' </summary>
    Public Sub OnClick1() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        ' The hook must be stored before SetEditEvent runs, because that method looks up the
        ' editor through g_App.
        g_App = hook
        SetEditEvent()
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = p_toolTip
        End Get
    End Property


    Private Sub cboMode_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMode.DropDown
        ' Fills the list lazily. FillList clears the items first, so calling it again never
        ' produces duplicates.
        If cboMode.Items.Count < 3 Then
            FillList()
        End If
    End Sub

    Private Sub cboMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMode.SelectedIndexChanged
        ' The mode is the entry's position in FillList's order. For example, "Create Point" is 1,
        ' "Calculate Ejecta Area 2" is 15 and "Calculate EjExtent/EjArea 2" is 18, so inserting or
        ' reordering entries changes what each mode number means.
        g_CraterHMode = cboMode.SelectedIndex
        SetSelectElementTool()

    End Sub

    Private Sub cboMode_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMode.DropDownClosed
        ' If the list closes with nothing chosen, the first entry is forced. This raises
        ' SelectedIndexChanged, which sets mode 0, "Move Point".
        If cboMode.SelectedIndex = -1 Then
            cboMode.SelectedIndex = 0
        End If
        ' The callback exists only after ArcMap has called OnFocus, so it is signalled only when
        ' present.
        If Not p_notifyComplete Is Nothing Then
            p_notifyComplete.SetComplete()
        End If
    End Sub

    Private Sub OnCurrentLayerChanged()
        ' Reapplies the tool for the current g_CraterHMode whenever the editor's target layer
        ' changes.
        SetSelectElementTool()
    End Sub


    Private Sub FillList()
        Dim g As System.Drawing.Graphics

        ' Starts from an empty list, so the added items appear in a fixed order that matches the
        ' mode numbers.
        cboMode.Items.Clear()
        'Populate items in combo box
        g = cboMode.CreateGraphics()
        Dim stringsize As Integer

        ' Each entry widens DropDownWidth to its measured text width, and Max stops the width from
        ' ever shrinking. For example, with a current width of 121 and text measuring 180, the
        ' width becomes 180, and a later entry measuring 150 leaves it at 180.
        stringsize = g.MeasureString("Move Point", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Move Point")

        stringsize = g.MeasureString("Create Point", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Create Point")

        stringsize = g.MeasureString("Calculate Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Diameter")

        stringsize = g.MeasureString("Move Point/Calculate Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Move Point/Calculate Diameter")

        stringsize = g.MeasureString("Create Point/Calculate Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Create Point/Calculate Diameter")

        stringsize = g.MeasureString("Create Polyline", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Create Polyline")

        stringsize = g.MeasureString("Create Polyline/Move Point/Diam", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Create Polyline/Move Point/Diam")

        stringsize = g.MeasureString("Create Polyline/Create Point/Diam", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Create Polyline/Create Point/Diam")

        stringsize = g.MeasureString("Calculate Minor-axis Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Minor-axis Diameter")

        stringsize = g.MeasureString("Calculate Major-axis Azimuth", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Major-axis Azimuth")

        stringsize = g.MeasureString("Calculate MinA Diam/MajA Azim", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate MinA Diam/MajA Azim")

        stringsize = g.MeasureString("Calculate Central Peak Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Central Peak Diameter")

        stringsize = g.MeasureString("Calculate Central Pit Diameter", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Central Pit Diameter")

        stringsize = g.MeasureString("Calculate Ejecta Extent 1", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Ejecta Extent 1")

        'a2: EllipseExtent without user input
        stringsize = g.MeasureString("Calculate Ejecta Extent 2", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Ejecta Extent 2")

        'b1: EllipseArea with user input
        stringsize = g.MeasureString("Calculate Ejecta Area 1", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Ejecta Area 1")

        'b2: EllipseArea without user input
        stringsize = g.MeasureString("Calculate Ejecta Area 2", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate Ejecta Area 2")

        'c1: report both extent and area with user input
        stringsize = g.MeasureString("Calculate EjExtent/EjArea 1", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate EjExtent/EjArea 1")

        'c2: report both extent and area without user input
        stringsize = g.MeasureString("Calculate EjExtent/EjArea 2", cboMode.Font).ToSize.Width
        cboMode.DropDownWidth = System.Math.Max(cboMode.DropDownWidth, stringsize)
        cboMode.Items.Add("Calculate EjExtent/EjArea 2")

        ' Releases the Graphics object created by CreateGraphics once all entries have been
        ' measured.
        g.Dispose()
    End Sub

End Class
