' Stand-in for ArcMap's map view, map, editor and Select Elements tool (the host's parts that the
' add-in calls). The view draws layers, selection, graphic elements and feedbacks in plain lines;
' pixels map to map units over the layers' full extent.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Public Class MapModel
    Implements IMap, ISelectionEvents

    Private ReadOnly m_session As Session
    Public ReadOnly LayerList As List(Of IFeatureLayer)

    Public Sub New(ByVal session As Session, ByVal name As String, ByVal layers As List(Of IFeatureLayer))
        m_session = session
        Me.Name = name
        LayerList = layers
        If layers.Count > 0 Then SpatialReference = CType(layers(0), IGeoDataset).SpatialReference
    End Sub

    Public ReadOnly Property Name As String Implements IMap.Name
    Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

    ''' <summary>All layers here are feature layers, so any UID filter lists them all.</summary>
    Public ReadOnly Property Layers(Optional ByVal uid As UID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
        Get
            Return New EnumLayer(LayerList.Cast(Of ILayer)())
        End Get
    End Property

    Public Sub SelectionChanged() Implements ISelectionEvents.SelectionChanged
        m_session.View.Invalidate()
        For Each w As TableWindow In ESRI.ArcGIS.ArcMapUI.TableWindowClass.OpenWindows
            w.Refresh()
        Next
    End Sub
End Class

Public Class MapView
    Inherits UserControl
    Implements IActiveView, IScreenDisplay, IDisplayTransformation, IGraphicsContainer

    Private ReadOnly m_session As Session
    Public ReadOnly Elements As New List(Of IElement)

    Public Sub New(ByVal session As Session)
        m_session = session
        BackColor = Color.White
        DoubleBuffered = True
        Size = New Size(800, 600)
    End Sub

    Private m_extent As IEnvelope

    ''' <summary>The layers' full extent at opening, in map units, with a margin; edits keep the view.</summary>
    Public Function FullExtent() As IEnvelope
        If m_extent IsNot Nothing Then Return m_extent
        Dim xs As New List(Of Double), ys As New List(Of Double)
        For Each l As IFeatureLayer In m_session.Map.LayerList
            Dim e As IEnvelope = CType(l, IGeoDataset).Extent
            If e.Width = 0 AndAlso e.Height = 0 AndAlso e.XMin = 0 AndAlso e.YMin = 0 Then Continue For
            Dim g As IGeometry = CType(e, IClone).Clone()
            g.Project(m_session.Map.SpatialReference)
            xs.Add(g.Envelope.XMin) : xs.Add(g.Envelope.XMax)
            ys.Add(g.Envelope.YMin) : ys.Add(g.Envelope.YMax)
        Next
        Dim env As New Envelope With {.XMin = -1, .XMax = 1, .YMin = -1, .YMax = 1}
        If xs.Count > 0 Then
            Dim mx As Double = Math.Max(xs.Max() - xs.Min(), ys.Max() - ys.Min()) * 0.1 + 0.000001
            env = New Envelope With {.XMin = xs.Min() - mx, .XMax = xs.Max() + mx, .YMin = ys.Min() - mx, .YMax = ys.Max() + mx}
        End If
        m_extent = env
        Return env
    End Function

    ''' <summary>Map units per pixel and the map point at the top-left pixel.</summary>
    Private Sub Scale(ByRef unit As Double, ByRef left As Double, ByRef top As Double)
        Dim e As IEnvelope = FullExtent()
        Dim w As Integer = Math.Max(ClientSize.Width, 1), h As Integer = Math.Max(ClientSize.Height, 1)
        ' The scale is always fitted to FullExtent and never follows zoom or pan, whereas ArcMap's
        ' display transformation tracks the current visible extent.
        unit = Math.Max(e.Width / w, e.Height / h)
        left = (e.XMin + e.XMax) / 2 - unit * w / 2
        top = (e.YMin + e.YMax) / 2 + unit * h / 2
    End Sub

    Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
        Dim unit, left, top As Double
        Scale(unit, left, top)
        Dim p As New ESRI.ArcGIS.Geometry.Point
        p.PutCoords(left + x * unit, top - y * unit)
        p.SpatialReference = m_session.Map.SpatialReference
        Return p
    End Function

    Public Function FromMapPoint(ByVal p As IPoint) As PointF
        Dim unit, left, top As Double
        Scale(unit, left, top)
        Return New PointF(CSng((p.X - left) / unit), CSng((top - p.Y) / unit))
    End Function

    ' IActiveView, IScreenDisplay, IGraphicsContainer
    Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
        Get
            Return Me
        End Get
    End Property

    Public Sub RefreshView() Implements IActiveView.Refresh
        Invalidate()
    End Sub

    ''' <summary>
    ''' Phase, data and envelope are ignored and the whole control repaints, whereas ArcMap's
    ''' PartialRefresh redraws only the given phase within the envelope.
    ''' </summary>
    Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
        Invalidate()
    End Sub

    ''' <summary>
    ''' The rectangle, erase flag and cache id are ignored; the whole control is always repainted.
    ''' </summary>
    Public Sub InvalidateDisplay(ByVal rect As IEnvelope, ByVal [erase] As Boolean, ByVal cacheID As Short) Implements IScreenDisplay.Invalidate
        Invalidate()
    End Sub

    Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
        Elements.Add(Element)
        Invalidate()
    End Sub

    Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
        Elements.Clear()
        Invalidate()
    End Sub

    ''' <summary>The lines of a geometry in pixels: its parts, or a small cross for a point.</summary>
    Private Function PixelParts(ByVal g As IGeometry) As List(Of PointF())
        Dim l As New List(Of PointF())
        If g Is Nothing Then Return l
        Dim c As IGeometry = CType(CType(g, IClone).Clone(), IGeometry)
        If c.SpatialReference IsNot Nothing Then c.Project(m_session.Map.SpatialReference)
        If TypeOf c Is IPoint Then
            l.Add({FromMapPoint(CType(c, IPoint))})
        ElseIf TypeOf c Is IGeometryCollection Then
            Dim gc As IGeometryCollection = CType(c, IGeometryCollection)
            For i As Integer = 0 To gc.GeometryCount - 1
                Dim pc As IPointCollection = CType(gc.Geometry(i), IPointCollection)
                l.Add(Enumerable.Range(0, pc.PointCount).Select(Function(k) FromMapPoint(pc.Point(k))).ToArray())
            Next
        End If
        Return l
    End Function

    Private Sub Draw(ByVal gr As Graphics, ByVal g As IGeometry, ByVal pen As Pen)
        For Each part As PointF() In PixelParts(g)
            If part.Length = 1 Then
                gr.DrawEllipse(pen, part(0).X - 4, part(0).Y - 4, 8, 8)
            ElseIf part.Length > 1 Then
                gr.DrawLines(pen, part)
            End If
        Next
    End Sub

    Private Shared Function ColorOf(ByVal c As IColor) As Color
        Dim rgb As RgbColor = TryCast(c, RgbColor)
        Return If(rgb Is Nothing, Color.Black, rgb.ToColor())
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim gr As Graphics = e.Graphics
        For Each l As IFeatureLayer In m_session.Map.LayerList
            Dim sel As ISelectionSet = CType(l, IFeatureSelection).SelectionSet
            Dim cur As IFeatureCursor = l.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            Dim selected As New HashSet(Of Integer)(CType(sel, SelectionSet).IDs)
            While f IsNot Nothing
                Using p As New Pen(If(selected.Contains(f.OID), Color.Cyan, Color.DimGray), If(selected.Contains(f.OID), 3, 1))
                    Draw(gr, f.Shape, p)
                End Using
                f = cur.NextFeature()
            End While
        Next
        For Each el As IElement In Elements
            Dim sym As ILineSymbol = If(TypeOf el Is ILineElement, CType(el, ILineElement).Symbol, CType(el, IFillShapeElement).Symbol?.Outline)
            Using p As New Pen(If(sym Is Nothing, Color.Black, ColorOf(sym.Color)), 1.5F)
                Draw(gr, el.Geometry, p)
            End Using
        Next
        Using p As New Pen(Color.Black) With {.DashStyle = Drawing2D.DashStyle.Dash}
            For Each fb As FeedbackBase In FeedbackBase.Active.Where(Function(x) x.Display Is Me)
                Dim pts As PointF() = fb.Sketch.Select(Function(q) FromMapPoint(q)).ToArray()
                If fb.IsCircle AndAlso pts.Length > 1 Then
                    Dim r As Single = CSng(Math.Sqrt((pts(1).X - pts(0).X) ^ 2 + (pts(1).Y - pts(0).Y) ^ 2))
                    gr.DrawEllipse(p, pts(0).X - r, pts(0).Y - r, 2 * r, 2 * r)
                ElseIf pts.Length > 1 Then
                    gr.DrawLines(p, pts)
                End If
            Next
        End Using
    End Sub

    Public Shared Function ButtonOf(ByVal b As MouseButtons) As Integer
        Return If(b = MouseButtons.Left, 1, If(b = MouseButtons.Right, 2, If(b = MouseButtons.Middle, 4, 0)))
    End Function

    Public Shared Function ShiftState() As Integer
        Return If((ModifierKeys And Keys.Shift) <> 0, 1, 0) Or If((ModifierKeys And Keys.Control) <> 0, 2, 0)
    End Function

    Private ReadOnly Property CurrentTool As ITool
        Get
            Dim item As CommandItem = TryCast(m_session.App.CurrentTool, CommandItem)
            Return If(item Is Nothing, Nothing, TryCast(item.Command, ITool))
        End Get
    End Property

    ' The map's mouse events go to the current tool, in pixels.
    Public Sub MouseDownAt(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        CurrentTool?.OnMouseDown(button, shift, x, y)
    End Sub

    Public Sub MouseMoveAt(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        CurrentTool?.OnMouseMove(button, shift, x, y)
    End Sub

    Public Sub MouseUpAt(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        CurrentTool?.OnMouseUp(button, shift, x, y)
    End Sub

    Public Sub DoubleClickAt()
        CurrentTool?.OnDblClick()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Clicks = 1 Then MouseDownAt(ButtonOf(e.Button), ShiftState(), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        MouseMoveAt(ButtonOf(e.Button), ShiftState(), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Clicks <= 1 Then MouseUpAt(ButtonOf(e.Button), ShiftState(), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        DoubleClickAt()
    End Sub
End Class

''' <summary>ArcMap's Select Elements tool: selects the features under a click; Shift adds.</summary>
Public Class SelectTool
    Implements ICommand, ITool

    Private ReadOnly m_session As Session

    Public Sub New(ByVal session As Session)
        m_session = session
    End Sub

    Public ReadOnly Property Bitmap As Integer Implements ICommand.Bitmap
    Public ReadOnly Property Caption As String = "Select Elements" Implements ICommand.Caption
    Public ReadOnly Property Category As String = "Selection" Implements ICommand.Category
    Public ReadOnly Property Checked As Boolean Implements ICommand.Checked
    Public ReadOnly Property Enabled As Boolean = True Implements ICommand.Enabled
    Public ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
    Public ReadOnly Property HelpFile As String Implements ICommand.HelpFile
    Public ReadOnly Property Message As String = "Selects features" Implements ICommand.Message
    Public ReadOnly Property Name As String = "esriArcMapUI.SelectTool" Implements ICommand.Name
    Public ReadOnly Property Tooltip As String = "Select Elements" Implements ICommand.Tooltip

    Public Sub OnClick() Implements ICommand.OnClick
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
    End Sub

    ''' <summary>Features within 5 pixels of the click, in every layer.</summary>
    Public Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseDown
        ' Unlike ArcMap's Select Elements tool, which picks graphic elements, this one selects
        ' features of the layers.
        Dim view As MapView = m_session.View
        Dim click As New PointF(x, y)
        For Each l As IFeatureLayer In m_session.Map.LayerList
            Dim sel As IFeatureSelection = CType(l, IFeatureSelection)
            If (shift And 1) = 0 Then sel.Clear()
            Dim cur As IFeatureCursor = l.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature()
            While f IsNot Nothing
                If Hits(f.Shape, click) Then sel.Add(f)
                f = cur.NextFeature()
            End While
        Next
        m_session.Map.SelectionChanged()
    End Sub

    Private Function Hits(ByVal g As IGeometry, ByVal click As PointF) As Boolean
        If g Is Nothing Then Return False
        Dim c As IGeometry = CType(CType(g, IClone).Clone(), IGeometry)
        c.Project(m_session.Map.SpatialReference)
        If TypeOf c Is IPoint Then
            Dim p As PointF = m_session.View.FromMapPoint(CType(c, IPoint))
            Return Math.Abs(p.X - click.X) <= 5 AndAlso Math.Abs(p.Y - click.Y) <= 5
        End If
        Dim pc As IPointCollection = CType(c, IPointCollection)
        Dim pts As PointF() = Enumerable.Range(0, pc.PointCount).Select(Function(k) m_session.View.FromMapPoint(pc.Point(k))).ToArray()
        For i As Integer = 0 To pts.Length - 2
            If SegmentDistance(click, pts(i), pts(i + 1)) <= 5 Then Return True
        Next
        Return False
    End Function

    Private Shared Function SegmentDistance(ByVal p As PointF, ByVal a As PointF, ByVal b As PointF) As Double
        Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
        Dim t As Double = If(dx = 0 AndAlso dy = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy))))
        Return Math.Sqrt((p.X - a.X - t * dx) ^ 2 + (p.Y - a.Y - t * dy) ^ 2)
    End Function

    Public Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseMove
    End Sub

    Public Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseUp
    End Sub

    Public Sub OnDblClick() Implements ITool.OnDblClick
    End Sub

    Public Function Deactivate() As Boolean Implements ITool.Deactivate
        Return True
    End Function
End Class

''' <summary>ArcMap's editor extension, "ESRI Object Editor".</summary>
Public Class Editor
    Implements IExtension, IEditor, IEditLayers, IEditEvents_Event, IAnchorPoint

    Private ReadOnly m_session As Session
    Private m_state As esriEditState
    Private m_workspace As IWorkspace
    Private m_current As IFeatureLayer

    Public Event OnCurrentLayerChanged As IEditEvents_OnCurrentLayerChangedEventHandler Implements IEditEvents_Event.OnCurrentLayerChanged
    Public Event OnSaveEdits As IEditEvents_OnSaveEditsEventHandler Implements IEditEvents_Event.OnSaveEdits
    Public Event OnStopEditing As IEditEvents_OnStopEditingEventHandler Implements IEditEvents_Event.OnStopEditing

    Public Sub New(ByVal session As Session)
        m_session = session
    End Sub

    Public ReadOnly Property Name As String = "ESRI Object Editor" Implements IExtension.Name

    Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
        Get
            Return m_state
        End Get
    End Property

    Public ReadOnly Property Map As IMap Implements IEditor.Map
        Get
            Return m_session.Map
        End Get
    End Property

    Public ReadOnly Property EditWorkspace As IWorkspace Implements IEditor.EditWorkspace
        Get
            Return m_workspace
        End Get
    End Property

    ''' <summary>Starts an edit session with the first layer of the workspace as the target.</summary>
    Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
        If m_state = esriEditState.esriStateEditing Then Exit Sub
        CType(workspace, IWorkspaceEdit).StartEditing(True)
        m_workspace = workspace
        m_state = esriEditState.esriStateEditing
        m_current = m_session.Map.LayerList.FirstOrDefault()
        SyncTarget()
    End Sub

    ''' <summary>Saving raises OnSaveEdits first; both raise OnStopEditing.</summary>
    Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
        If m_state = esriEditState.esriStateNotEditing Then Exit Sub
        CType(m_workspace, IWorkspaceEdit).StopEditing(saveChanges)
        m_state = esriEditState.esriStateNotEditing
        m_current = Nothing
        SyncTarget()
        If saveChanges Then RaiseEvent OnSaveEdits()
        RaiseEvent OnStopEditing(saveChanges)
        m_session.Map.SelectionChanged()
    End Sub

    ''' <summary>The Save Edits menu item: writes the shapefiles and keeps editing.</summary>
    Public Sub SaveEdits()
        If m_state = esriEditState.esriStateNotEditing Then Exit Sub
        CType(m_workspace, IWorkspaceEdit).StopEditing(True)
        CType(m_workspace, IWorkspaceEdit).StartEditing(True)
        RaiseEvent OnSaveEdits()
    End Sub

    ''' <summary>The Stop Editing menu item asks whether to save.</summary>
    Public Sub AskStopEditing()
        If m_state = esriEditState.esriStateNotEditing Then Exit Sub
        Dim r As MsgBoxResult = MsgBox("Do you want to save your edits?", MsgBoxStyle.YesNoCancel, "Save")
        If r <> MsgBoxResult.Cancel Then StopEditing(r = MsgBoxResult.Yes)
    End Sub

    ''' <summary>
    ''' This does nothing here, whereas in ArcMap StartOperation opens an edit operation that
    ''' StopOperation closes and places on the undo stack.
    ''' </summary>
    Public Sub StartOperation() Implements IEditor.StartOperation
    End Sub

    ''' <summary>
    ''' The menu text is ignored and no undo entry is made; the only effect is a repaint.
    ''' </summary>
    Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
        m_session.View.Invalidate()
    End Sub

    Public ReadOnly Property SelectionAnchor As IAnchorPoint Implements IEditor.SelectionAnchor
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The anchor never moves in this stub, whereas in ArcMap MoveTo places the selection anchor at
    ''' the point.
    ''' </summary>
    Public Sub MoveTo(ByVal point As IPoint, ByVal display As IDisplay) Implements IAnchorPoint.MoveTo
    End Sub

    Public ReadOnly Property Display As IScreenDisplay Implements IEditor.Display
        Get
            Return m_session.View
        End Get
    End Property

    Public ReadOnly Property CurrentLayer As IFeatureLayer Implements IEditLayers.CurrentLayer
        Get
            Return m_current
        End Get
    End Property

    ''' <summary>
    ''' The subtype is ignored, whereas ArcMap also makes it the current subtype for new features.
    ''' </summary>
    Public Sub SetCurrentLayer(ByVal layer As IFeatureLayer, ByVal subtype As Integer) Implements IEditLayers.SetCurrentLayer
        If m_state = esriEditState.esriStateNotEditing Then Exit Sub
        m_current = layer
        SyncTarget()
        RaiseEvent OnCurrentLayerChanged()
    End Sub

    Private Sub SyncTarget()
        m_session.TargetCombo.Items.Clear()
        If m_state = esriEditState.esriStateEditing Then
            m_session.TargetCombo.Items.AddRange(m_session.Map.LayerList.Select(Function(l) CObj(l.Name)).ToArray())
            If m_current IsNot Nothing Then m_session.TargetCombo.SelectedItem = m_current.Name
        End If
    End Sub
End Class
