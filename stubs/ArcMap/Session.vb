' Stand-in for the ArcMap program (the host that loads the add-in): opens a folder of shapefiles as
' a map document, registers the add-in's classes as regasm would, creates its command bars and
' items by ProgId, and hands the tools the map's mouse events.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI

Public Module Program
    ''' <summary>mono ArcMap.exe [folder of shapefiles]</summary>
    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim folder As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample"))
        Application.Run(Session.Start(folder).Form)
    End Sub
End Module

''' <summary>A command or tool of the host or the add-in, as ArcMap's command item.</summary>
Public Class CommandItem
    Implements ICommandItem

    Public ReadOnly Command As ICommand
    Public ReadOnly ProgId As String
    Public ReadOnly ClassId As Guid
    Public Button As ToolStripItem
    Private ReadOnly m_session As Session

    Public Sub New(ByVal session As Session, ByVal command As ICommand, ByVal progId As String, ByVal classId As Guid)
        m_session = session
        Me.Command = command
        Me.ProgId = progId
        Me.ClassId = classId
    End Sub

    Public ReadOnly Property Name As String Implements ICommandItem.Name
        Get
            Return Command.Name
        End Get
    End Property

    Public ReadOnly Property Caption As String Implements ICommandItem.Caption
        Get
            Return Command.Caption
        End Get
    End Property

    ''' <summary>A tool becomes the current tool; then its OnClick runs.</summary>
    Public Sub Execute() Implements ICommandItem.Execute
        If TypeOf Command Is ITool AndAlso m_session.App.CurrentTool IsNot Me Then m_session.App.CurrentTool = Me
        Command.OnClick()
    End Sub
End Class

Public Class ArcMapApplication
    Implements IApplication, IMxApplication, IDockableWindowManager

    Private ReadOnly m_session As Session
    Private m_current As ICommandItem

    Public Sub New(ByVal session As Session)
        m_session = session
    End Sub

    Public ReadOnly Property Document As IDocument Implements IApplication.Document
        Get
            Return m_session.Document
        End Get
    End Property

    Public Function FindExtensionByName(ByVal extensionName As String) As IExtension Implements IApplication.FindExtensionByName
        ' Only the editor can be found and any other name gives Nothing, whereas ArcMap also
        ' returns its other loaded extensions.
        If extensionName = m_session.Editor.Name Then Return m_session.Editor
        Return Nothing
    End Function

    ''' <summary>Setting it runs the old tool's Deactivate.</summary>
    Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
        Get
            Return m_current
        End Get
        Set(ByVal value As ICommandItem)
            If m_current Is value Then Exit Property
            Dim old As CommandItem = TryCast(m_current, CommandItem)
            ' Deactivate's result is ignored and the switch always happens, whereas ArcMap keeps a
            ' tool current when its Deactivate returns False.
            If old IsNot Nothing AndAlso TypeOf old.Command Is ITool Then CType(old.Command, ITool).Deactivate()
            m_current = value
            m_session.RefreshItems()
        End Set
    End Property

    Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
        Get
            Return m_session.StatusBar
        End Get
    End Property

    ''' <summary>The window whose definition has this class id or ProgId, created on first use.</summary>
    Public Function GetDockableWindow(ByVal dockWindowID As UID) As IDockableWindow Implements IDockableWindowManager.GetDockableWindow
        Dim key As String = CStr(dockWindowID.Value)
        For Each t As Type In m_session.AddInTypes.Where(Function(x) MxDockableWindows.ClassIds.Contains(x.GUID))
            If Session.ProgIdOf(t) = key OrElse ("{" & t.GUID.ToString() & "}").Equals(key, StringComparison.OrdinalIgnoreCase) Then
                If Not m_session.DockableWindows.ContainsKey(t) Then
                    Dim def As IDockableWindowDef = CType(CreateObject(Session.ProgIdOf(t)), IDockableWindowDef)
                    def.OnCreate(Me)
                    m_session.DockableWindows(t) = New DockableWindow(m_session, def)
                End If
                Return m_session.DockableWindows(t)
            End If
        Next
        Return Nothing
    End Function
End Class

Public Class ArcMapDocument
    Inherits MxDocument
    Implements ICommandBars

    Private ReadOnly m_session As Session

    Public Sub New(ByVal session As Session)
        m_session = session
    End Sub

    Public Overrides ReadOnly Property ActiveView As IActiveView
        Get
            Return m_session.View
        End Get
    End Property

    Public Overrides ReadOnly Property FocusMap As IMap
        Get
            Return m_session.Map
        End Get
    End Property

    Public Overrides ReadOnly Property CommandBars As ICommandBars
        Get
            Return Me
        End Get
    End Property

    ''' <summary>An item by its UID: a class id in braces or a ProgId.</summary>
    Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
        Dim key As String = CStr(CType(identifier, UID).Value)
        Return m_session.Items.FirstOrDefault(Function(i) key.Equals(i.ProgId, StringComparison.OrdinalIgnoreCase) OrElse
                                                  key.Equals("{" & i.ClassId.ToString() & "}", StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class StatusBarPane
    Implements IStatusBar

    Public ReadOnly Label As New ToolStripStatusLabel

    ''' <summary>
    ''' Every pane index reads and writes the same label, whereas ArcMap's status bar keeps separate
    ''' panes.
    ''' </summary>
    Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
        Get
            Return Label.Text
        End Get
        Set(ByVal value As String)
            Label.Text = value
        End Set
    End Property
End Class

''' <summary>One map document on a folder of shapefiles, with the add-in loaded.</summary>
Public Class Session
    Public Const SelectToolId As String = "{9EBF3A1E-D0C0-11D0-802D-0000F8037368}"

    Public ReadOnly Form As New Form
    Public ReadOnly App As ArcMapApplication
    Public ReadOnly Document As ArcMapDocument
    Public ReadOnly Map As MapModel
    Public ReadOnly View As MapView
    Public ReadOnly Editor As Editor
    Public ReadOnly StatusBar As New StatusBarPane
    Public ReadOnly Workspace As Workspace
    Public ReadOnly Items As New List(Of CommandItem)
    Public ReadOnly Toolbars As New List(Of ToolStrip)
    Public ReadOnly DockableWindows As New Dictionary(Of Type, DockableWindow)
    Public ReadOnly DockPanel As New Panel With {.Dock = DockStyle.Right, .Width = 240, .Visible = False}
    Public ReadOnly TargetCombo As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
    Public ReadOnly LayerList As New ListBox With {.Dock = DockStyle.Left, .Width = 140}
    Public AddInTypes As Type() = {}
    Private ReadOnly m_timer As New Timer With {.Interval = 250}

    Public Shared Function ProgIdOf(ByVal t As Type) As String
        Dim a As ProgIdAttribute = t.GetCustomAttribute(Of ProgIdAttribute)()
        Return If(a Is Nothing, t.FullName, a.Value)
    End Function

    ''' <summary>The program's start: open the folder, then load the add-in beside the program.</summary>
    Public Shared Function Start(ByVal folder As String) As Session
        Return New Session(folder, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CraterHelperClassLibrary.dll"))
    End Function

    Public Sub New(ByVal folder As String, ByVal addInPath As String)
        App = New ArcMapApplication(Me)
        Document = New ArcMapDocument(Me)
        Workspace = CType(New ShapefileWorkspaceFactory().OpenFromFile(folder, 0), Workspace)
        Dim layers As New List(Of IFeatureLayer)
        For Each shp As String In IO.Directory.GetFiles(Workspace.PathName, "*.shp").OrderBy(Function(f) f)
            Dim name As String = IO.Path.GetFileNameWithoutExtension(shp)
            layers.Add(New FeatureLayer With {.Name = name, .FeatureClass = Workspace.OpenFeatureClass(name)})
        Next
        Map = New MapModel(Me, IO.Path.GetFileName(Workspace.PathName.TrimEnd(IO.Path.DirectorySeparatorChar)), layers)
        View = New MapView(Me)
        Editor = New Editor(Me)
        BuildWindow()
        Items.Add(New CommandItem(Me, New SelectTool(Me), "esriArcMapUI.SelectTool", New Guid(SelectToolId)))
        App.CurrentTool = Items(0)
        LoadAddIn(addInPath)
        AddHandler m_timer.Tick, Sub() RefreshItems()
        m_timer.Start()
    End Sub

    Private Sub BuildWindow()
        Form.Text = "ArcMap - " & Map.Name
        Form.Size = New Size(1100, 760)
        Dim menu As New MenuStrip
        Dim editMenu As New ToolStripMenuItem("Editor")
        editMenu.DropDownItems.Add("Start Editing", Nothing, Sub() Editor.StartEditing(Workspace))
        editMenu.DropDownItems.Add("Save Edits", Nothing, Sub() Editor.SaveEdits())
        editMenu.DropDownItems.Add("Stop Editing", Nothing, Sub() Editor.AskStopEditing())
        menu.Items.Add(editMenu)
        menu.Items.Add(New ToolStripLabel("Target:"))
        menu.Items.Add(TargetCombo)
        AddHandler TargetCombo.SelectedIndexChanged, Sub()
                                                         Dim l As IFeatureLayer = Map.LayerList.FirstOrDefault(Function(x) x.Name = CStr(TargetCombo.SelectedItem))
                                                         If l IsNot Nothing AndAlso l IsNot Editor.CurrentLayer Then Editor.SetCurrentLayer(l, 0)
                                                     End Sub
        Dim status As New StatusStrip With {.AutoSize = False, .Height = 24}
        status.Items.Add(StatusBar.Label)
        LayerList.Items.AddRange(Map.LayerList.Select(Function(l) l.Name).ToArray())
        Dim ctx As New ContextMenuStrip
        ctx.Items.Add("Open Attribute Table", Nothing, Sub() OpenAttributeTable(Map.LayerList(Math.Max(0, LayerList.SelectedIndex))))
        LayerList.ContextMenuStrip = ctx
        View.Dock = DockStyle.Fill
        Form.Controls.Add(View)
        Form.Controls.Add(DockPanel)
        Form.Controls.Add(LayerList)
        Form.Controls.Add(status)
        Form.Controls.Add(menu)
        Form.MainMenuStrip = menu
    End Sub

    Public Function OpenAttributeTable(ByVal layer As IFeatureLayer) As TableWindow
        Dim w As New TableWindow(layer)
        w.Show(Form)
        Return w
    End Function

    ''' <summary>
    ''' Calls each type's ComRegisterFunction, as regasm does, then creates the registered command
    ''' bars with their items.
    ''' </summary>
    Private Sub LoadAddIn(ByVal path As String)
        Dim asm As Assembly = Assembly.LoadFrom(path)
        AddInTypes = asm.GetExportedTypes()
        For Each t As Type In AddInTypes
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                ' Only the ComRegisterFunction methods run. Unlike regasm, no COM class keys are
                ' written to the registry.
                If m.GetCustomAttribute(Of ComRegisterFunctionAttribute)() IsNot Nothing Then m.Invoke(Nothing, {t})
            Next
        Next
        For Each t As Type In AddInTypes.Where(Function(x) MxCommandBars.ClassIds.Contains(x.GUID))
            CreateToolbar(CType(Activator.CreateInstance(t), IToolBarDef))
        Next
    End Sub

    Private Sub CreateToolbar(ByVal def As IToolBarDef)
        Dim bar As New ToolStrip With {.Text = def.Caption, .Name = def.Name, .LayoutStyle = ToolStripLayoutStyle.Flow}
        For i As Integer = 0 To def.ItemCount - 1
            Dim info As New ItemDef
            def.GetItemInfo(i, info)
            If info.Group AndAlso bar.Items.Count > 0 Then bar.Items.Add(New ToolStripSeparator)
            Dim obj As Object
            Try
                obj = CreateObject(info.ID)
            Catch ex As Exception
                Console.Error.WriteLine("Cannot create " & info.ID & ": " & ex.Message)
                Continue For
            End Try
            Dim cmd As ICommand = CType(obj, ICommand)
            Dim item As New CommandItem(Me, cmd, info.ID, obj.GetType().GUID)
            cmd.OnCreate(App)
            If TypeOf obj Is IToolControl Then
                Dim c As Control = Control.FromHandle(New IntPtr(CType(obj, IToolControl).hWnd))
                item.Button = New ToolStripControlHost(c)
            Else
                item.Button = New ToolStripButton(cmd.Caption) With {.ToolTipText = cmd.Tooltip}
                AddHandler item.Button.Click, Sub() item.Execute()
            End If
            bar.Items.Add(item.Button)
            Items.Add(item)
        Next
        Toolbars.Add(bar)
        Form.Controls.Add(bar)
        View.BringToFront()
        Form.MainMenuStrip.SendToBack()
    End Sub

    ''' <summary>Polls Enabled and Checked, as ArcMap does.</summary>
    Public Sub RefreshItems()
        For Each item As CommandItem In Items
            Dim b As ToolStripButton = TryCast(item.Button, ToolStripButton)
            If b IsNot Nothing Then
                b.Enabled = item.Command.Enabled
                b.Checked = item.Command.Checked OrElse App.CurrentTool Is item
            ElseIf item.Button IsNot Nothing Then
                item.Button.Enabled = item.Command.Enabled
            End If
        Next
    End Sub

    ''' <summary>The item whose caption this is.</summary>
    Public Function Item(ByVal caption As String) As CommandItem
        Return Items.First(Function(i) i.Caption = caption)
    End Function

    ''' <summary>Closes the document: the current tool is deactivated and the windows close.</summary>
    Public Sub Close()
        m_timer.Stop()
        App.CurrentTool = Nothing
        For Each w As ITableWindow In TableWindowClass.OpenWindows.ToList()
            CType(w, Form).Close()
        Next
        ESRI.ArcGIS.Display.FeedbackBase.Active.Clear()
        Form.Dispose()
    End Sub
End Class
