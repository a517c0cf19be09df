' Stand-in for the ArcObjects application-side namespaces (ESRI.ArcGIS.esriSystem, SystemUI,
' Framework, ArcMapUI, Carto, Display, Editor, ADF.BaseClasses and ADF.CATIDs): the interfaces that
' the host program implements, and the classes the add-in creates, with the members it calls.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IClone
        Function Clone() As Object
    End Interface

    Public Class UID
        ''' <summary>A class id in braces or a ProgId.</summary>
        Public Property Value As Object
    End Class

    Public Class UIDClass
        Inherits UID
    End Class
End Namespace

Namespace ESRI.ArcGIS.SystemUI
    Public Enum esriCmdBarType
        esriCmdBarTypeToolbar = 0
        esriCmdBarTypeMenu = 1
        esriCmdBarTypeShortcutMenu = 2
    End Enum

    Public Interface ICommand
        ReadOnly Property Bitmap As Integer
        ReadOnly Property Caption As String
        ReadOnly Property Category As String
        ReadOnly Property Checked As Boolean
        ReadOnly Property Enabled As Boolean
        ReadOnly Property HelpContextID As Integer
        ReadOnly Property HelpFile As String
        ReadOnly Property Message As String
        ReadOnly Property Name As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
        ReadOnly Property Tooltip As String
    End Interface

    Public Interface ITool
        Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnDblClick()
        Function Deactivate() As Boolean
    End Interface

    Public Interface ICompletionNotify
        Sub SetComplete()
    End Interface

    Public Interface IToolControl
        ReadOnly Property hWnd As Integer
        Function OnDrop(ByVal barType As esriCmdBarType) As Boolean
        Sub OnFocus(ByVal complete As ICompletionNotify)
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Framework
    ''' <summary>An extension of the application, such as the editor.</summary>
    Public Interface IExtension
        ReadOnly Property Name As String
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Name As String
        ReadOnly Property Caption As String
        Sub Execute()
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        Function FindExtensionByName(ByVal extensionName As String) As IExtension
        Property CurrentTool As ICommandItem
        ReadOnly Property StatusBar As IStatusBar
    End Interface

    Public Interface IDockableWindowDef
        ReadOnly Property Caption As String
        ReadOnly Property ChildHWND As Integer
        ReadOnly Property Name As String
        Sub OnCreate(ByVal hook As Object)
        Sub OnDestroy()
        ReadOnly Property UserData As Object
    End Interface

    Public Interface IDockableWindow
        ReadOnly Property Caption As String
        Sub Show(ByVal Show As Boolean)
        Function IsVisible() As Boolean
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(ByVal dockWindowID As esriSystem.UID) As IDockableWindow
    End Interface

    ''' <summary>One item of a toolbar definition: its ProgId and whether a group starts there.</summary>
    Public Interface IItemDef
        Property ID As String
        Property Group As Boolean
        Property SubType As Integer
    End Interface

    Public Interface IToolBarDef
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
    End Interface

    Public Class ItemDef
        Implements IItemDef
        Public Property ID As String Implements IItemDef.ID
        Public Property Group As Boolean Implements IItemDef.Group
        Public Property SubType As Integer Implements IItemDef.SubType
    End Class
End Namespace

Namespace ESRI.ArcGIS.Display
    Public Enum esriScreenCache As Short
        esriAllScreenCaches = -2
        esriNoScreenCache = -1
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSHollow = 1
    End Enum

    Public Interface IDisplayTransformation
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        Sub Invalidate(ByVal rect As IEnvelope, ByVal [erase] As Boolean, ByVal cacheID As Short)
    End Interface

    Public Interface IColor
        Property RGB As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        ''' <summary>Red in the low byte, as VB's RGB function packs it.</summary>
        Public Property RGB As Integer Implements IColor.RGB

        Public Function ToColor() As Color
            Return Color.FromArgb(RGB And &HFF, (RGB >> 8) And &HFF, (RGB >> 16) And &HFF)
        End Function
    End Class

    Public Interface ISymbol
    End Interface

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol
        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    ''' <summary>A sketch on a display that follows the pointer and gains clicked points.</summary>
    Public Interface INewSketchFeedback
        Property Display As IScreenDisplay
        Sub Start(ByVal point As IPoint)
        Sub AddPoint(ByVal point As IPoint)
        Sub MoveTo(ByVal point As IPoint)
    End Interface

    ''' <summary>
    ''' A rubber band on a display. Started feedbacks are listed in Active until they stop, so the
    ''' host can draw them; each change invalidates the display.
    ''' </summary>
    Public MustInherit Class FeedbackBase
        Implements INewSketchFeedback

        Public Shared ReadOnly Active As New List(Of FeedbackBase)
        Protected ReadOnly m_points As New List(Of IPoint)
        Protected m_current As IPoint

        Public Property Display As IScreenDisplay Implements INewSketchFeedback.Display

        ''' <summary>The fixed points followed by the pointer's position.</summary>
        Public ReadOnly Property Sketch As List(Of IPoint)
            Get
                Dim l As New List(Of IPoint)(m_points)
                If m_current IsNot Nothing Then l.Add(m_current)
                Return l
            End Get
        End Property

        Public Overridable ReadOnly Property IsCircle As Boolean
            Get
                Return False
            End Get
        End Property

        Private Sub Changed()
            ' Each change invalidates the whole display with erase, so the host redraws every
            ' feedback listed in Active. ArcObjects feedbacks instead draw themselves straight
            ' onto the display.
            If Display IsNot Nothing Then Display.Invalidate(Nothing, True, esriScreenCache.esriNoScreenCache)
        End Sub

        Public Sub Start(ByVal point As IPoint) Implements INewSketchFeedback.Start
            m_points.Clear()
            m_points.Add(CType(CType(point, esriSystem.IClone).Clone(), IPoint))
            m_current = Nothing
            If Not Active.Contains(Me) Then Active.Add(Me)
            Changed()
        End Sub

        Public Sub AddPoint(ByVal point As IPoint) Implements INewSketchFeedback.AddPoint
            m_points.Add(CType(CType(point, esriSystem.IClone).Clone(), IPoint))
            Changed()
        End Sub

        Public Sub MoveTo(ByVal point As IPoint) Implements INewSketchFeedback.MoveTo
            m_current = CType(CType(point, esriSystem.IClone).Clone(), IPoint)
            Changed()
        End Sub

        Protected Sub Finish()
            Active.Remove(Me)
            Changed()
        End Sub
    End Class

    Public Interface INewLineFeedback
        Inherits INewSketchFeedback
        Function [Stop]() As IPolyline
    End Interface

    Public Interface INewPolygonFeedback
        Inherits INewSketchFeedback
        Function [Stop]() As IPolygon
    End Interface

    Public Interface INewCircleFeedback
        Inherits INewSketchFeedback
        Function [Stop]() As ICircularArc
    End Interface

    Public Class NewLineFeedback
        Inherits FeedbackBase
        Implements INewLineFeedback

        ''' <summary>The sketched line through its fixed points, or to the pointer if only one.</summary>
        Public Function [Stop]() As IPolyline Implements INewLineFeedback.Stop
            Finish()
            Dim pl As New Polyline
            Dim pts As List(Of IPoint) = If(m_points.Count > 1 OrElse m_current Is Nothing, m_points, Sketch)
            For Each p As IPoint In pts
                pl.AddPoint(p)
            Next
            Return pl
        End Function
    End Class

    Public Class NewLineFeedbackClass
        Inherits NewLineFeedback
    End Class

    Public Class NewPolygonFeedback
        Inherits FeedbackBase
        Implements INewPolygonFeedback

        Public Function [Stop]() As IPolygon Implements INewPolygonFeedback.Stop
            Finish()
            Dim pg As New Polygon
            For Each p As IPoint In m_points
                pg.AddPoint(p)
            Next
            pg.Close()
            Return pg
        End Function
    End Class

    Public Class NewCircleFeedback
        Inherits FeedbackBase
        Implements INewCircleFeedback

        Public Overrides ReadOnly Property IsCircle As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>A full circle centred on the start point through the last point.</summary>
        Public Function [Stop]() As ICircularArc Implements INewCircleFeedback.Stop
            Finish()
            Dim rim As IPoint = If(m_current, m_points(0))
            Dim arc As New CircularArc
            arc.PutCoords(m_points(0), rim, rim)
            Return arc
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewGeography = 1
        esriViewGeoSelection = 2
        esriViewGraphics = 4
        esriViewForeground = 32
    End Enum

    Public Interface ILayer
        Property Name As String
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureSelection
        ReadOnly Property SelectionSet As ISelectionSet
        Sub Clear()
        Sub Add(ByVal Feature As IFeature)
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        Function [Next]() As ILayer
    End Interface

    Public Interface IMap
        ReadOnly Property Name As String
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Layers(Optional ByVal uid As esriSystem.UID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
    End Interface

    Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface ILineElement
        Property Symbol As Display.ILineSymbol
    End Interface

    Public Interface IFillShapeElement
        Property Symbol As Display.IFillSymbol
    End Interface

    Public Class LineElement
        Implements IElement, ILineElement
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Symbol As Display.ILineSymbol Implements ILineElement.Symbol
    End Class

    Public Class PolygonElement
        Implements IElement, IFillShapeElement
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Symbol As Display.IFillSymbol Implements IFillShapeElement.Symbol
    End Class

    Public Interface IGraphicsContainer
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteAllElements()
    End Interface

    Public Interface IActiveView
        ReadOnly Property ScreenDisplay As Display.IScreenDisplay
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_pos As Integer
        Public Sub New(ByVal layers As IEnumerable(Of ILayer))
            m_layers = layers.ToList()
        End Sub
        Public Sub Reset() Implements IEnumLayer.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_pos >= m_layers.Count Then Return Nothing
            m_pos += 1
            Return m_layers(m_pos - 1)
        End Function
    End Class

    ''' <summary>A layer showing one feature class, with its selection.</summary>
    Public Class FeatureLayer
        Implements IFeatureLayer, IFeatureSelection, IGeoDataset

        Private m_class As IFeatureClass
        Private m_selection As SelectionSet

        Public Property Name As String Implements ILayer.Name

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_class
            End Get
            Set(ByVal value As IFeatureClass)
                m_class = value
                m_selection = New SelectionSet(CType(value, Geodatabase.FeatureClass))
            End Set
        End Property

        Public ReadOnly Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return m_selection
            End Get
        End Property

        Public Sub Clear() Implements IFeatureSelection.Clear
            m_selection.IDs.Clear()
        End Sub

        Public Sub Add(ByVal Feature As IFeature) Implements IFeatureSelection.Add
            m_selection.Add(Feature.OID)
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(m_class, IGeoDataset).SpatialReference
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(m_class, IGeoDataset).Extent
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
        ReadOnly Property ActiveView As Carto.IActiveView
        ReadOnly Property FocusMap As Carto.IMap
    End Interface

    ''' <summary>The ArcMap document, which the host program provides.</summary>
    Public MustInherit Class MxDocument
        Implements IMxDocument, Framework.IDocument
        Public MustOverride ReadOnly Property ActiveView As Carto.IActiveView Implements IMxDocument.ActiveView
        Public MustOverride ReadOnly Property FocusMap As Carto.IMap Implements IMxDocument.FocusMap
        Public MustOverride ReadOnly Property CommandBars As Framework.ICommandBars Implements Framework.IDocument.CommandBars
    End Class

    Public Interface ITableWindow
        ReadOnly Property Layer As Carto.ILayer
        Property ShowSelected As Boolean
        Sub UpdateSelection(ByVal selectionSet As ISelectionSet)
        Sub Refresh()
    End Interface

    Public Interface ITableWindow2
        Inherits ITableWindow
        Function FindViaLayer(ByVal layer As Carto.ILayer) As ITableWindow
    End Interface

    ''' <summary>
    ''' Finds the host's open table windows: the host lists them in OpenWindows while they show.
    ''' </summary>
    Public Class TableWindowClass
        Implements ITableWindow2

        Public Shared ReadOnly OpenWindows As New List(Of ITableWindow)

        Public Function FindViaLayer(ByVal layer As Carto.ILayer) As ITableWindow Implements ITableWindow2.FindViaLayer
            Return OpenWindows.FirstOrDefault(Function(w) w.Layer Is layer)
        End Function

        Public ReadOnly Property Layer As Carto.ILayer Implements ITableWindow.Layer
        Public Property ShowSelected As Boolean Implements ITableWindow.ShowSelected

        ''' <summary>
        ''' UpdateSelection and Refresh do nothing on this finder object, unlike an ArcMap table
        ''' window, which updates its rows. Rows change only through the host window that
        ''' FindViaLayer returns.
        ''' </summary>
        Public Sub UpdateSelection(ByVal selectionSet As ISelectionSet) Implements ITableWindow.UpdateSelection
        End Sub

        Public Sub Refresh() Implements ITableWindow.Refresh
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Editor
    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Public Interface IAnchorPoint
        Sub MoveTo(ByVal point As IPoint, ByVal display As Global.ESRI.ArcGIS.Display.IDisplay)
    End Interface

    Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        ReadOnly Property Map As Carto.IMap
        ReadOnly Property EditWorkspace As IWorkspace
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        ReadOnly Property SelectionAnchor As IAnchorPoint
        ReadOnly Property Display As Global.ESRI.ArcGIS.Display.IScreenDisplay
    End Interface

    Public Interface IEditLayers
        ReadOnly Property CurrentLayer As Carto.IFeatureLayer
        Sub SetCurrentLayer(ByVal layer As Carto.IFeatureLayer, ByVal subtype As Integer)
    End Interface

    Public Delegate Sub IEditEvents_OnCurrentLayerChangedEventHandler()
    Public Delegate Sub IEditEvents_OnSaveEditsEventHandler()
    Public Delegate Sub IEditEvents_OnStopEditingEventHandler(ByVal save As Boolean)

    Public Interface IEditEvents_Event
        Event OnCurrentLayerChanged As IEditEvents_OnCurrentLayerChangedEventHandler
        Event OnSaveEdits As IEditEvents_OnSaveEditsEventHandler
        Event OnStopEditing As IEditEvents_OnStopEditingEventHandler
    End Interface
End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs
    ''' <summary>
    ''' A component category: the class ids registered in it, taken from the registry key. Each
    ''' category class closes the generic type, so each keeps its own list.
    ''' </summary>
    Public MustInherit Class ComponentCategory(Of TCategory)
        Public Shared ReadOnly ClassIds As New List(Of Guid)

        Private Shared Function ClassIdOf(ByVal regKey As String) As Guid
            Return New Guid(regKey.Substring(regKey.LastIndexOf("{"c) + 1).TrimEnd("}"c))
        End Function

        ''' <summary>
        ''' Registering here only adds the class id, parsed from the braces at the end of the key,
        ''' to this in-memory list. The ArcObjects Register writes the category under the given
        ''' registry key instead.
        ''' </summary>
        Public Shared Sub Register(ByVal regKey As String)
            If Not ClassIds.Contains(ClassIdOf(regKey)) Then ClassIds.Add(ClassIdOf(regKey))
        End Sub

        Public Shared Sub Unregister(ByVal regKey As String)
            ClassIds.Remove(ClassIdOf(regKey))
        End Sub
    End Class

    Public NotInheritable Class MxCommands
        Inherits ComponentCategory(Of MxCommands)
    End Class

    Public NotInheritable Class MxCommandBars
        Inherits ComponentCategory(Of MxCommandBars)
    End Class

    Public NotInheritable Class MxDockableWindows
        Inherits ComponentCategory(Of MxDockableWindows)
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.BaseClasses
    Public MustInherit Class BaseCommand
        Implements SystemUI.ICommand

        Protected m_bitmap As Bitmap
        Protected m_caption As String
        Protected m_category As String
        Protected m_message As String
        Protected m_name As String
        Protected m_toolTip As String
        Protected m_helpFile As String
        Protected m_helpID As Integer
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean

        Public Overridable ReadOnly Property Bitmap As Integer Implements SystemUI.ICommand.Bitmap
            Get
                Return If(m_bitmap Is Nothing, 0, m_bitmap.GetHbitmap().ToInt32())
            End Get
        End Property

        Public Overridable ReadOnly Property Caption As String Implements SystemUI.ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Category As String Implements SystemUI.ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        Public Overridable ReadOnly Property Checked As Boolean Implements SystemUI.ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled As Boolean Implements SystemUI.ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public Overridable ReadOnly Property HelpContextID As Integer Implements SystemUI.ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property

        Public Overridable ReadOnly Property HelpFile As String Implements SystemUI.ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public Overridable ReadOnly Property Message As String Implements SystemUI.ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements SystemUI.ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public Overridable ReadOnly Property Tooltip As String Implements SystemUI.ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public Overridable Sub OnClick() Implements SystemUI.ICommand.OnClick
        End Sub

        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements SystemUI.ICommand.OnCreate
    End Class

    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements SystemUI.ITool

        Protected m_cursor As System.Windows.Forms.Cursor
        Protected m_deactivate As Boolean = True

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseUp
        End Sub

        Public Overridable Sub OnDblClick() Implements SystemUI.ITool.OnDblClick
        End Sub

        Public Overridable Function Deactivate() As Boolean Implements SystemUI.ITool.Deactivate
            Return m_deactivate
        End Function
    End Class

    ''' <summary>A toolbar definition: its items' ProgIds in order, with the groups.</summary>
    Public MustInherit Class BaseToolbar
        Implements Framework.IToolBarDef

        Private ReadOnly m_items As New List(Of Framework.ItemDef)
        Private m_beginGroup As Boolean

        Protected Sub AddItem(ByVal itemID As String)
            m_items.Add(New Framework.ItemDef With {.ID = itemID, .Group = m_beginGroup})
            m_beginGroup = False
        End Sub

        Protected Sub BeginGroup()
            m_beginGroup = True
        End Sub

        Public ReadOnly Property ItemCount As Integer Implements Framework.IToolBarDef.ItemCount
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>
        ''' Only ID and Group are copied, and SubType is left as the caller set it. ArcObjects'
        ''' BaseToolbar also takes a subtype per item and hands it back here.
        ''' </summary>
        Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As Framework.IItemDef) Implements Framework.IToolBarDef.GetItemInfo
            itemDef.ID = m_items(pos).ID
            itemDef.Group = m_items(pos).Group
        End Sub

        Public MustOverride ReadOnly Property Caption As String Implements Framework.IToolBarDef.Caption
        Public MustOverride ReadOnly Property Name As String Implements Framework.IToolBarDef.Name
    End Class
End Namespace
