' Stand-in for ArcMap's attribute table window and dockable-window frame.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

''' <summary>A layer's attribute table; listed in TableWindowClass.OpenWindows while open.</summary>
Public Class TableWindow
    Inherits Form
    Implements ITableWindow

    Public ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
    Private ReadOnly m_layer As IFeatureLayer

    Public Sub New(ByVal layer As IFeatureLayer)
        m_layer = layer
        Text = "Table: " & layer.Name
        Size = New Size(700, 300)
        Controls.Add(Grid)
        TableWindowClass.OpenWindows.Add(Me)
        AddHandler FormClosed, Sub() TableWindowClass.OpenWindows.Remove(Me)
        Refresh()
    End Sub

    Public ReadOnly Property Layer As ILayer Implements ITableWindow.Layer
        Get
            Return m_layer
        End Get
    End Property

    Public Property ShowSelected As Boolean Implements ITableWindow.ShowSelected

    Public Sub UpdateSelection(ByVal selectionSet As ISelectionSet) Implements ITableWindow.UpdateSelection
        Refresh()
    End Sub

    ''' <summary>Reloads the rows (only the selected ones when ShowSelected), the shape as its type.</summary>
    Public Overrides Sub Refresh() Implements ITableWindow.Refresh
        Dim fc As IFeatureClass = m_layer.FeatureClass
        Dim table As New DataTable
        For i As Integer = 0 To fc.Fields.FieldCount - 1
            table.Columns.Add(fc.Fields.Field(i).Name, GetType(String))
        Next
        Dim selected As New HashSet(Of Integer)(CType(CType(m_layer, IFeatureSelection).SelectionSet, SelectionSet).IDs)
        Dim cur As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            If Not ShowSelected OrElse selected.Contains(f.OID) Then
                ' Column 1 is always taken as the shape field and filled with the geometry type.
                ' ArcMap shows the type in whichever column holds the shape.
                table.Rows.Add(Enumerable.Range(0, fc.Fields.FieldCount).Select(
                    Function(i) If(i = 1, fc.ShapeType.ToString().Replace("esriGeometry", ""), Convert.ToString(f.Value(i), Globalization.CultureInfo.InvariantCulture))).ToArray())
            End If
            f = cur.NextFeature()
        End While
        Grid.DataSource = table
        MyBase.Refresh()
    End Sub
End Class

''' <summary>A dockable window: the definition's control, shown in the main window's side panel.</summary>
Public Class DockableWindow
    Implements IDockableWindow

    Private ReadOnly m_session As Session
    Public ReadOnly Definition As IDockableWindowDef
    Public ReadOnly Content As Control
    Private m_visible As Boolean

    Public Sub New(ByVal session As Session, ByVal definition As IDockableWindowDef)
        m_session = session
        Me.Definition = definition
        Content = Control.FromHandle(New IntPtr(definition.ChildHWND))
        Content.Dock = DockStyle.Fill
        session.DockPanel.Controls.Add(Content)
        session.DockPanel.Width = Math.Max(session.DockPanel.Width, Content.Width)
    End Sub

    Public ReadOnly Property Caption As String Implements IDockableWindow.Caption
        Get
            Return Definition.Caption
        End Get
    End Property

    Public Sub Show(ByVal Show As Boolean) Implements IDockableWindow.Show
        m_visible = Show
        ' Shows or hides the whole side panel in this stub, so every dockable window added to it
        ' shows or hides together, while ArcMap shows or hides only this window.
        m_session.DockPanel.Visible = Show
    End Sub

    Public Function IsVisible() As Boolean Implements IDockableWindow.IsVisible
        Return m_visible
    End Function
End Class
