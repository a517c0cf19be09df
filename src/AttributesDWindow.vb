' Provides an ArcMap dockable window with three jobs: writing crater attribute codes to the one
' selected feature of the editor's target layer, copying an integer from one selected source
' feature onto every selected target feature, and adding or setting a FLAG field. OnCreate stores
' the application hook in OtherSubsFuncts.g_App. Every later handler uses g_App to find the editor
' and the map document, so nothing works until ArcMap has called OnCreate. The Link tab combo
' boxes record the chosen layer and field names in shared OtherSubsFuncts fields, and
' btnLink_Click reads them back rather than the combo text. Editor save and stop events are
' tracked so that stopping an edit session without saving unchecks the link box and clears that
' shared link state.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' ProgId and the three GUIDs (class, interface, events) expose the window as a COM class; the
''' shared register functions below place it in the dockable-window category so ArcMap can list and
''' create it.
''' </summary>
<ProgId("CraterHelperClassLibrary.AttributesDWindow"), ComClass("1a4b0851-8e82-4e77-9175-96658aa14bee", "1d306b93-84c6-4466-9558-739389353e97", "a968baa8-7b8b-437b-bc97-10612c531fb3")> _
Public Class AttributesDWindow
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly and only adds the category entry; the COM class
    ''' registration itself comes from the ComClass attribute.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape literal braces in String.Format, so the key ends in the type's
        ' GUID wrapped in single braces, e.g. "HKEY_CLASSES_ROOT\CLSID\{1a4b0851-...}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Register(regKey)
    End Sub
    ''' <summary>
    ''' Builds the same key as registration so the category entry that was added is the one removed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Editor event source; both SetEditEvent subs assign it from the same extension lookup before
    ''' subscribing.
    ''' </summary>
    Private p_editEvents As IEditEvents_Event
    ''' <summary>
    ''' Set by OnSaveEdits and read then reset by OnStopEditing, so a stop that follows a save can
    ''' be told apart from a stop that discards edits.
    ''' </summary>
    Private p_bSaveEdits As Boolean

    ''' <summary>
    ''' The combo boxes are filled here once, so their item lists are fixed for the life of the
    ''' window.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        '*******************************************
        '** Setup Combo Boxes on Attribute Tab    **
        '*******************************************
        cmbIntMorph.Items.Add("")
        cmbIntMorph.Items.Add("SY")
        cmbIntMorph.Items.Add("AP")
        cmbIntMorph.Items.Add("sP")
        cmbIntMorph.Items.Add("Pk")
        cmbIntMorph.Items.Add("PR")
        cmbIntMorph.Items.Add("FD")
        cmbIntMorph.Items.Add("WT")
        ' Index 0 is the empty entry, so the window opens with no interior code; pressing the set
        ' button then writes an empty string to INTERIOR_M.
        cmbIntMorph.SelectedIndex = 0

        '*** Ej Morph ***
        cmbEjType.Items.Add("SLE")
        cmbEjType.Items.Add("DLE")
        cmbEjType.Items.Add("MLE")
        cmbEjType.Items.Add("Pd")
        ' Setting SelectedIndex raises SelectedIndexChanged, which runs EjMorphText, so txtEjMorph
        ' already reads "SLE" when the window opens.
        cmbEjType.SelectedIndex = 0
        cmbEjB.Items.Add("")
        cmbEjB.Items.Add("R")
        cmbEjB.Items.Add("P")
        cmbEjB.SelectedIndex = 0
        cmbEjC.Items.Add("")
        cmbEjC.Items.Add("C")
        cmbEjC.Items.Add("S")
        ' cmbEjC and cmbEjD get no initial selection, so their Text stays empty and adds nothing
        ' to the ejecta code until the user picks an item.
        cmbEjD.Items.Add("")
        cmbEjD.Items.Add("Rd")

        '** Preservation **
        cmbPreservation.Items.Add("-1")
        cmbPreservation.Items.Add("0")
        cmbPreservation.Items.Add("1")
        cmbPreservation.Items.Add("2")
        cmbPreservation.Items.Add("3")
        cmbPreservation.Items.Add("4")
        cmbPreservation.Items.Add("5")
        cmbPreservation.Items.Add("6")
        cmbPreservation.Items.Add("7")
        cmbPreservation.SelectedIndex = 0

        '** Link state follows the check box **
        OtherSubsFuncts.g_LinkFeatures = chkLinkFeatures.Checked

    End Sub

    'Properties and methods for the .NET DockableWindowDef class must be implemented
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            ' Title that ArcMap shows on the docked window.
            Return "Set Attributes/Link Features"
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' ArcMap hosts this control by its window handle, so the handle is created when this
            ' property is first read.
            Return Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            ' Name here is the inherited Control.Name; the interface member is implemented as
            ' Name1 because the class already has a Name property.
            Return Name
        End Get
    End Property

    ' Create the event handler
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' hook is the ArcMap application; storing it in the shared g_App makes it reachable from
        ' the handlers here and from OtherSubsFuncts.
        OtherSubsFuncts.g_App = hook

        ' Save must be hooked as well as stop, because OnStopEditing relies on OnSaveEdits having
        ' set the flag earlier in the session.
        SetEditEvent_OnSave()
        SetEditEvent_OnStop()
    End Sub
    ' Destroy the event  handler
    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        ' Drops the reference to the editor event source.
        p_editEvents = Nothing
    End Sub

    ' Hook the editor's save and stop events to the handlers below.
    Private Sub SetEditEvent_OnSave()
        ' The editor extension object is assigned to the event interface through implicit
        ' conversion, which lets AddHandler subscribe to its events.
        p_editEvents = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")
        AddHandler p_editEvents.OnSaveEdits, AddressOf OnSaveEdits
    End Sub
    Private Sub SetEditEvent_OnStop()
        p_editEvents = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")
        AddHandler p_editEvents.OnStopEditing, AddressOf OnStopEditing
    End Sub

    ' Outlines what should happen when saved.
    Private Sub OnSaveEdits()
        ' A save always comes before the stop in a session that keeps its edits, so this flag is
        ' already true when OnStopEditing runs.
        p_bSaveEdits = True
    End Sub
    ' Outlines what should happen when you stop.
    Private Sub OnStopEditing()
        ' Example: edit, save, stop leaves the box checked; edit then stop without saving unchecks
        ' it, which raises chkLinkFeatures_CheckedChanged and clears the shared link layers and
        ' fields.
        If p_bSaveEdits = False Then
            chkLinkFeatures.CheckState = CheckState.Unchecked
        End If
        ' Reset so the next edit session starts as unsaved.
        p_bSaveEdits = False
    End Sub
    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            ' The window passes no user data to ArcMap.
            Return Nothing
        End Get
    End Property

    '*************************************************************
    '** Selections From the 'Set Attributes/Link Features' Tab **
    '*************************************************************
#Region "ATTRIBUTES TAB"

    '*******************************************
    '** Setup Settings On The Attribute Tab   **
    '*******************************************
    Private Sub btnIntMorphSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnIntMorphSet.Click
        ' The attribute set buttons share one guard order: get the target layer, check it is
        ' editable, require exactly one selected feature, then require the field; any failure
        ' exits before a value is written.
        Dim pFC As IFeatureClass
        Dim pFields As IFields
        Dim pFLayer As IFeatureLayer
        pFLayer = OtherSubsFuncts.GetTargetLayer

        ' Return without writing when the target layer is not usable for editing.
        If OtherSubsFuncts.A_CheckEditLayer(pFLayer) = False Then
            Exit Sub
        End If
        If OtherSubsFuncts.CheckSelectionIs1(pFLayer) = False Then
            Exit Sub
        End If

        pFC = pFLayer.FeatureClass

        pFields = pFC.Fields

        ' FindField returns -1 when the field is absent; the handler then returns with no message,
        ' so a layer without INTERIOR_M is silently skipped.
        If pFields.FindField("INTERIOR_M") = -1 Then
            Exit Sub
        End If

        ' Writes the combo text exactly as shown, including the empty first item.
        OtherSubsFuncts.AssignFieldValue(pFLayer, "INTERIOR_M", cmbIntMorph.Text)

    End Sub

    'Sub to show Ejecta_M text 
    Private Sub cmbEjType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEjType.SelectedIndexChanged
        ' All four ejecta combos call EjMorphText on change, so the text box always reflects their
        ' current combination.
        EjMorphText()
    End Sub
    Private Sub cmbEjB_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEjB.SelectedIndexChanged
        EjMorphText()
    End Sub
    Private Sub cmbEjC_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEjC.SelectedIndexChanged
        EjMorphText()
    End Sub
    Private Sub cmbEjD_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEjD.SelectedIndexChanged
        EjMorphText()
    End Sub

    ''' <summary>
    ''' Follows the same guard order as btnIntMorphSet, but checks EJECTA_M and writes the built
    ''' ejecta text.
    ''' </summary>
    Private Sub btnEjMorphSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEjMorphSet.Click
        Dim pFC As IFeatureClass
        Dim pFields As IFields

        Dim pFLayer As IFeatureLayer
        pFLayer = OtherSubsFuncts.GetTargetLayer

        If OtherSubsFuncts.A_CheckEditLayer(pFLayer) = False Then
            Exit Sub
        End If
        If OtherSubsFuncts.CheckSelectionIs1(pFLayer) = False Then
            Exit Sub
        End If

        pFC = pFLayer.FeatureClass

        pFields = pFC.Fields

        If pFields.FindField("EJECTA_M") = -1 Then
            Exit Sub
        End If

        ' Writes the text box contents, e.g. "DLE", "R", "C" and an empty D give "DLERC".
        OtherSubsFuncts.AssignFieldValue(pFLayer, "EJECTA_M", txtEjMorph.Text)

    End Sub

    Private Sub btnPreservationSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreservationSet.Click
        ' The numeric test runs before any layer checks, so bad text shows a message without
        ' touching the layer. IsNumeric accepts decimals and CInt rounds half to even, so "2.5" is
        ' written as 2 and "3.5" as 4.
        If IsNumeric(cmbPreservation.Text) Then
            Dim pFC As IFeatureClass
            Dim pFields As IFields
            Dim pFLayer As IFeatureLayer

            pFLayer = OtherSubsFuncts.GetTargetLayer
            If OtherSubsFuncts.A_CheckEditLayer(pFLayer) = False Then
                Exit Sub
            End If
            If OtherSubsFuncts.CheckSelectionIs1(pFLayer) = False Then
                Exit Sub
            End If

            pFC = pFLayer.FeatureClass

            pFields = pFC.Fields

            If pFields.FindField("PRESERV") = -1 Then
                Exit Sub
            End If

            OtherSubsFuncts.AssignFieldValue(pFLayer, "PRESERV", CInt(cmbPreservation.Text))

        Else
            MsgBox("On the 'Set Attributes/Link Features' window, under 'Ejecta' tab:" + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                   "Make sure 'Preservation' value is numeric.", MsgBoxStyle.Exclamation, "Invalid Value")
        End If

    End Sub

    ''' <summary>
    ''' Writes three fields in order, and each missing field ends the whole handler: a missing
    ''' INTERIOR_M writes nothing, while a missing PRESERV leaves the two morphology fields already
    ''' written.
    ''' </summary>
    Private Sub btnSetAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetAll.Click
        Dim pFC As IFeatureClass
        Dim pFields As IFields
        Dim pFLayer As IFeatureLayer
        pFLayer = OtherSubsFuncts.GetTargetLayer

        If OtherSubsFuncts.A_CheckEditLayer(pFLayer) = False Then
            Exit Sub
        End If
        If OtherSubsFuncts.CheckSelectionIs1(pFLayer) = False Then
            Exit Sub
        End If

        pFC = pFLayer.FeatureClass

        pFields = pFC.Fields

        If pFields.FindField("INTERIOR_M") = -1 Then
            Exit Sub
        End If

        OtherSubsFuncts.AssignFieldValue(pFLayer, "INTERIOR_M", cmbIntMorph.Text)

        If pFields.FindField("EJECTA_M") = -1 Then
            Exit Sub
        End If

        OtherSubsFuncts.AssignFieldValue(pFLayer, "EJECTA_M", txtEjMorph.Text)

        If pFields.FindField("PRESERV") = -1 Then
            Exit Sub
        End If
        ' Here the numeric test follows the first two writes, so invalid preservation text still
        ' leaves INTERIOR_M and EJECTA_M set on the feature.
        If IsNumeric(cmbPreservation.Text) Then
            OtherSubsFuncts.AssignFieldValue(pFLayer, "PRESERV", CInt(cmbPreservation.Text))
        Else
            MsgBox("On the 'Set Attributes/Link Features' window, under 'Ejecta' tab:" + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                   "Make sure 'Preservation' value is numeric.", MsgBoxStyle.Exclamation, "Invalid Value")
        End If

    End Sub

    '** Shows tooltips on Attribute pane **
    Private Sub btnShowDefs_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShowDefs.CheckedChanged
        ' Flips visibility on every change instead of copying the checked state, so the panel
        ' matches the button only while both start in matching states.
        If pnlDefs.Visible = False Then
            pnlDefs.Visible = True
        Else
            pnlDefs.Visible = False
        End If
    End Sub

#End Region

    '***********************************************
    '** Selections From the 'Set Links' Tab       **
    '***********************************************
#Region "LINK TAB"

    '*******************************************
    '** Setup Settings On The Link Tab        **
    '*******************************************
    Private Sub btnShowHelp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShowHelp.CheckedChanged
        ' Same flip logic as the definitions panel on the attribute tab.
        If pnlHelp.Visible = False Then
            pnlHelp.Visible = True
        Else
            pnlHelp.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Turning the box on requires an edit session; turning it off resets all shared link state and
    ''' the Link tab controls.
    ''' </summary>
    Private Sub chkLinkFeatures_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLinkFeatures.CheckedChanged
        '** Check to see if in edit session **
        If chkLinkFeatures.Checked = True Then
            Dim pEditor As IEditor
            pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")

            ' Unchecking here raises this handler again with Checked false, so the clearing branch
            ' runs before this call reaches Exit Sub.
            If pEditor.EditState = esriEditState.esriStateNotEditing Then
                MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
                chkLinkFeatures.CheckState = CheckState.Unchecked
                Exit Sub
            End If

        End If

        ' Clears the shared layer and field names to Nothing so btnLink_Click cannot reuse a stale
        ' pairing, and disables the controls that set them.
        If chkLinkFeatures.Checked = False Then
            OtherSubsFuncts.SetSelectElementTool()
            OtherSubsFuncts.g_LinkFeatures = False
            OtherSubsFuncts.g_sLinkPoint = Nothing
            OtherSubsFuncts.g_sLinkPointField = Nothing
            OtherSubsFuncts.g_sLinkPolyline = Nothing
            OtherSubsFuncts.g_sLinkPolylineField = Nothing
            cmbTLayer.Enabled = False
            cmbTField.Enabled = False
            cmbSLayer.Enabled = False
            cmbSField.Enabled = False
            btnLink.Enabled = False

            '** Clear Layer/Field Selections in Combo Boxes **
            cmbTLayer.SelectedIndex = -1
            ' Setting index -1 raises SelectedIndexChanged when a layer was selected; those
            ' handlers clear the field lists and set the shared names to "".
            cmbSLayer.SelectedIndex = -1
        Else
            ' Enables the controls but chooses no layers; the layer lists are filled only when
            ' each combo is dropped down.
            OtherSubsFuncts.g_LinkFeatures = True
            cmbTLayer.Enabled = True
            cmbTField.Enabled = True
            cmbSLayer.Enabled = True
            cmbSField.Enabled = True
            btnLink.Enabled = True
        End If
    End Sub

    '*******************************************
    '** Setup Settings On The Link Tab        **
    '*******************************************
#Region "Setting the dropdown selections"
    ''' <summary>
    ''' Rebuilds the target list each time it opens, so it tracks layers added or removed from the
    ''' map and excludes whatever is currently chosen as source.
    ''' </summary>
    Private Sub cmbTLayer_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTLayer.DropDown
        Dim pEditor As IEditor
        Dim pMxDoc As IMxDocument
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim pEnumLayer As IEnumLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")
        ' The list is cleared before the edit-session check, so outside a session the combo opens
        ' empty.
        cmbTLayer.Items.Clear()

        '** Check to see if in edit session **
        If pEditor.EditState = esriEditState.esriStateNotEditing Then
            MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
            Exit Sub
        End If

        Dim pUID As New UID
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'FeatureLayers only

        pMxDoc = OtherSubsFuncts.g_App.Document
        ' The True argument makes the enumeration include layers nested inside group layers.
        pEnumLayer = pMxDoc.FocusMap.Layers(pUID, True)
        pLayer = pEnumLayer.Next()

        '** Only layers in the edit workspace are listed **
        Do Until pLayer Is Nothing
            ' Case-insensitive match, so "Craters" chosen as source also hides "CRATERS" here;
            ' this keeps one layer from being both target and source.
            If UCase(pLayer.Name) <> UCase(cmbSLayer.Text) Then
                pFeatureLayer = pLayer
                pDataset = pFeatureLayer.FeatureClass
                pWorkspace = pDataset.Workspace
                ' Only layers whose workspace path matches the edited workspace, ignoring case,
                ' are listed, so every listed layer can be written in the current session.
                If UCase(pWorkspace.PathName) = UCase(pEditor.EditWorkspace.PathName) Then
                    cmbTLayer.Items.Add(pLayer.Name)
                End If
            End If
            pLayer = pEnumLayer.Next

        Loop


    End Sub
    ''' <summary>
    ''' If the list closed with nothing chosen, clear the shared target name and the stale field
    ''' list.
    ''' </summary>
    Private Sub cmbTLayer_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTLayer.DropDownClosed
        OtherSubsFuncts.SetSelectElementTool()
        If cmbTLayer.Text = "" Then
            OtherSubsFuncts.g_sLinkPolyline = ""
            cmbTField.Items.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Records the target layer name in the shared field, then lists that layer's candidate link
    ''' fields.
    ''' </summary>
    Private Sub cmbTLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTLayer.SelectedIndexChanged
        Dim pFC As IFeatureClass
        Dim pFields As IFields
        Dim pFLayer As IFeatureLayer
        cmbTField.Items.Clear()
        If cmbTLayer.SelectedIndex > -1 Then
            OtherSubsFuncts.g_sLinkPolyline = cmbTLayer.Text
            ' The layer is found again by its name, so the field list comes from the layer named
            ' in the shared field.
            pFLayer = OtherSubsFuncts.GetEditLayerByName(OtherSubsFuncts.g_sLinkPolyline)
            pFC = pFLayer.FeatureClass
            pFields = pFC.Fields

            Dim n As Long
            Dim sLenField As String
            ' Target fields are long integers other than the OID field; short integer, double and
            ' text fields are never listed.
            For n = 0 To pFields.FieldCount - 1
                '** Only integer fields other than the OID field are added **
                If pFields.Field(n).Type = esriFieldType.esriFieldTypeInteger AndAlso UCase(pFields.Field(n).Name) <> UCase(pFC.OIDFieldName) Then
                    'Exclude Length/Shape Length fields. 
                    Try
                        ' Accessing Name throws when the class has no length field, e.g. a point
                        ' class; the Catch sets "" so no field is excluded for that reason.
                        sLenField = UCase(pFC.LengthField.Name)
                    Catch ex As Exception
                        sLenField = ""
                    End Try
                    If UCase(pFields.Field(n).Name) <> UCase(sLenField) AndAlso UCase(pFields.Field(n).Name) <> UCase(pFC.ShapeFieldName) Then
                        cmbTField.Items.Add(pFields.Field(n).Name)
                    End If
                End If
            Next
        Else
            ' With no selection, clear both the target layer name and the target field name.
            OtherSubsFuncts.g_sLinkPolyline = ""
            OtherSubsFuncts.g_sLinkPolylineField = ""
        End If
    End Sub
    ''' <summary>
    ''' Stores the field on close as well as on selection change, so the shared name matches
    ''' whatever text the combo shows.
    ''' </summary>
    Private Sub cmbTField_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTField.DropDownClosed
        OtherSubsFuncts.SetSelectElementTool()
        OtherSubsFuncts.g_sLinkPolylineField = cmbTField.Text
    End Sub
    Private Sub cmbTField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTField.SelectedIndexChanged
        OtherSubsFuncts.g_sLinkPolylineField = cmbTField.Text
    End Sub
    ''' <summary>
    ''' Mirror of cmbTLayer_DropDown for the source layer, excluding the layer chosen as target.
    ''' </summary>
    Private Sub cmbSLayer_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSLayer.DropDown
        Dim pEditor As IEditor
        Dim pMxDoc As IMxDocument
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim pEnumLayer As IEnumLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        cmbSLayer.Items.Clear()
        pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")

        '** Check to see if in edit session **
        If pEditor.EditState = esriEditState.esriStateNotEditing Then
            MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
            Exit Sub
        End If

        Dim pUID As New UID
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'FeatureLayers only

        pMxDoc = OtherSubsFuncts.g_App.Document
        pEnumLayer = pMxDoc.FocusMap.Layers(pUID, True)
        ' The UID is only needed to build the enumeration, so it is released before the loop.
        pUID = Nothing
        pLayer = pEnumLayer.Next()

        '** Only layers in the edit workspace are listed **
        Do Until pLayer Is Nothing
            If UCase(pLayer.Name) <> UCase(cmbTLayer.Text) Then

                pFeatureLayer = pLayer
                pDataset = pFeatureLayer.FeatureClass
                pWorkspace = pDataset.Workspace
                If UCase(pWorkspace.PathName) = UCase(pEditor.EditWorkspace.PathName) Then
                    cmbSLayer.Items.Add(pLayer.Name)
                End If
            End If
            pLayer = pEnumLayer.Next
        Loop
    End Sub
    Private Sub cmbSLayer_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSLayer.DropDownClosed
        OtherSubsFuncts.SetSelectElementTool()
        If cmbSLayer.Text = "" Then
            OtherSubsFuncts.g_sLinkPoint = ""
            cmbSField.Items.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Records the source layer name in the shared field, then lists its usable fields.
    ''' </summary>
    Private Sub cmbSLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSLayer.SelectedIndexChanged
        Dim pFC As IFeatureClass
        Dim pFields As IFields
        Dim pFLayer As IFeatureLayer
        cmbSField.Items.Clear()
        ' Unlike the target list, the source list includes the OID field along with long integer
        ' fields; e.g. a point class with OBJECTID and an integer CRATER_ID lists both.
        If cmbSLayer.SelectedIndex > -1 Then
            OtherSubsFuncts.g_sLinkPoint = cmbSLayer.Text
            pFLayer = OtherSubsFuncts.GetEditLayerByName(OtherSubsFuncts.g_sLinkPoint)
            pFC = pFLayer.FeatureClass
            pFields = pFC.Fields

            Dim n As Long
            For n = 0 To pFields.FieldCount - 1
                If UCase(pFields.Field(n).Name) = UCase(pFC.OIDFieldName) Then
                    cmbSField.Items.Add(pFields.Field(n).Name)
                ElseIf pFields.Field(n).Type = esriFieldType.esriFieldTypeInteger Then
                    cmbSField.Items.Add(pFields.Field(n).Name)
                End If
            Next n
        Else
            OtherSubsFuncts.g_sLinkPoint = ""
            OtherSubsFuncts.g_sLinkPointField = ""
        End If
    End Sub
    ''' <summary>
    ''' A chosen field is already stored by SelectedIndexChanged, so on close only the empty case is
    ''' handled here.
    ''' </summary>
    Private Sub cmbSField_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSField.DropDownClosed
        OtherSubsFuncts.SetSelectElementTool()
        If cmbSField.Text = "" Then
            OtherSubsFuncts.g_sLinkPointField = ""
        End If
    End Sub
    Private Sub cmbSField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSField.SelectedIndexChanged
        OtherSubsFuncts.g_sLinkPointField = cmbSField.Text
    End Sub
#End Region

    '*****************************************
    '** Button For Linking Selected Features   
    '*****************************************
    Private Sub btnLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLink.Click

        ' Copies one integer from the single selected source feature into the chosen field of
        ' every selected target feature.
        Dim pFLayer_T As IFeatureLayer
        Dim pFLayer_S As IFeatureLayer

        Dim pEditor As IEditor
        Dim pSelection_T As IFeatureSelection
        Dim pSelection_S As IFeatureSelection
        Dim pFClass_T As IFeatureClass
        Dim pFields_T As IFields
        Dim pFClass_S As IFeatureClass
        Dim pFields_S As IFields
        Dim pFeatCursor As IFeatureCursor
        Dim pFeat As IFeature
        Dim nVal As Integer
        Dim n As Integer
        Dim m As Integer

        'Check to see if in edit session 
        pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")
        If pEditor.EditState = esriEditState.esriStateNotEditing Then
            MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
            Exit Sub
        End If

        'Check for a selected layer from the combo boxes 
        If cmbTLayer.Text = "" Then
            MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "Select a 'Target Layer'.", MsgBoxStyle.Exclamation, "No Target Layer")
            Exit Sub
        End If
        If cmbSLayer.Text = "" Then
            MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "Select a 'Source Layer'.", MsgBoxStyle.Exclamation, "No Source Layer")
            Exit Sub
        End If

        'Check for a selected field from the combo boxes
        If cmbTField.Text = "" Then
            MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "Select a 'Target Field'.", MsgBoxStyle.Exclamation, "No Target Field")
            Exit Sub
        End If

        '** Get selected features from Polyline'Target' layer
        pFLayer_T = OtherSubsFuncts.GetEditLayerByName(OtherSubsFuncts.g_sLinkPolyline)
        ' Feature layers also implement IFeatureSelection, so this cast gives access to the
        ' layer's current map selection.
        pSelection_T = pFLayer_T

        '** Get selected features from Point 'Source' layer
        pFLayer_S = OtherSubsFuncts.GetEditLayerByName(OtherSubsFuncts.g_sLinkPoint)
        pSelection_S = pFLayer_S

        '** Check to verify PolyLine 'Target' features have been selected 
        If pSelection_T.SelectionSet.Count = 0 Then
            MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "At least 1 feature needs to be selected from the 'Target Layer'.", MsgBoxStyle.Exclamation, "No Features Selected")
            Exit Sub
        End If
        If pSelection_S.SelectionSet.Count < 1 Then
            MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "1 feature needs to be selected from the 'Source Layer'.", MsgBoxStyle.Exclamation, "No Feature Selected")
            Exit Sub
        End If
        If pSelection_S.SelectionSet.Count > 1 Then
            MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                   Chr(10) + Chr(13) + Chr(10) + _
                   "Only 1 feature needs to be selected from the 'Source Layer'.", MsgBoxStyle.Exclamation, "More than 1 Feature Selected")
            Exit Sub
        End If

        '** Get the value to use from the selected point feature 'Source' layer 
        pFClass_S = pFLayer_S.FeatureClass
        pFields_S = pFClass_S.Fields
        pFeatCursor = Nothing

        n = pFields_S.FindField(cmbSField.Text)
        If n = -1 Then Exit Sub
        ' A Nothing filter returns every selected row, and recycling False gives each fetched
        ' feature its own object.
        pSelection_S.SelectionSet.Search(Nothing, False, pFeatCursor)
        pFeat = pFeatCursor.NextFeature
        Try
            ' CInt fails on a null value and the Catch reports it; e.g. a source OID of 17 gives
            ' nVal 17, which is then written to every target.
            nVal = CInt(pFeat.Value(n))
        Catch ex As Exception
            MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" + Chr(13) + _
                    Chr(10) + Chr(13) + Chr(10) + _
                    "The point feature you are trying to link to the polyline has a missing/wrong type [" & _
                    cmbSField.Text & "] value.", MsgBoxStyle.Exclamation, "Link Error")
            Exit Sub
        End Try

        '** Set the 'Target' polyline value to the selected point
        'feature 'Source' layer's field value 
        pFClass_T = pFLayer_T.FeatureClass
        pFields_T = pFClass_T.Fields
        pFeatCursor = Nothing

        n = pFields_T.FindField(cmbTField.Text)
        If n = -1 Then Exit Sub
        pSelection_T.SelectionSet.Search(Nothing, False, pFeatCursor)
        pFeat = pFeatCursor.NextFeature
        ' Runs once per selected target, advancing the cursor each pass; each store is its own
        ' edit operation, so three selected polylines give three separate "Modify Feature" undo
        ' steps.
        For m = 0 To pSelection_T.SelectionSet.Count - 1
            pFeat.Value(n) = nVal
            pEditor.StartOperation()
            pFeat.Store()
            pEditor.StopOperation("Modify Feature")
            pFeat = pFeatCursor.NextFeature
        Next

        ' Redraws every screen cache so labels or symbols based on the changed field update at
        ' once.
        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

    End Sub
#End Region

    '**************************************************
    '** 'Set Attributes/Link Features' TabFlag **
    '**************************************************
#Region "Tab Flag Code"

    '*********************************************
    '** Add flag button assigns a coding domain **
    '*********************************************
    Private Sub btnAddFlagField_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddFlagField.Click
        ' Any exception in this handler, for example g_App not yet set, is reported as the toolbar
        ' message rather than raised.
        Try
            Dim i As Integer
            Dim pEditor As IEditor

            pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")

            '** Check to see if in edit session **
            If pEditor.EditState = esriEditState.esriStateNotEditing Then
                MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
                Exit Sub
            End If

            Dim pFLayer As IFeatureLayer
            Dim pFC As IFeatureClass
            Dim pFL_all As IFields

            pFLayer = OtherSubsFuncts.GetTargetLayer
            pFC = pFLayer.FeatureClass
            pFL_all = pFC.Fields

            '** Make sure field doesn't already exist 
            i = pFL_all.FindField("FLAG")
            ' Returns with a message when FLAG already exists on the target class.
            If i > -1 Then
                MsgBox("The [FLAG] field already exists.", MsgBoxStyle.Exclamation, "Field Already Exists")
                Exit Sub
            End If

            ' Adds a field named FLAG to the target layer's feature class.
            OtherSubsFuncts.AddFlagField(pFLayer, "FLAG")
        Catch ex As Exception
            MsgBox("This functionality is enabled when using the 'Crater Helper' toolbar.", MsgBoxStyle.Information, "Crater Helper")
        End Try
    End Sub

    '********************************************************
    '** True/False button controls assigned flag settings  **
    '********************************************************
    Private Sub btnFlagTrue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFlagTrue.Click
        Try
            Dim pEditor As IEditor
            pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")

            '** Check to see if in edit session **
            If pEditor.EditState = esriEditState.esriStateNotEditing Then
                MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
                Exit Sub
            End If

            Dim pFLayer As IFeatureLayer
            Dim pSel As IFeatureSelection

            ' Unlike the attribute set buttons, the flag buttons accept any number of selected
            ' features, as long as there is at least one.
            pFLayer = OtherSubsFuncts.GetTargetLayer

            pSel = pFLayer

            '** Check for selected feature
            If pSel.SelectionSet.Count < 1 Then
                MsgBox("From the Editor toolbar 'Target' layer: " + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                            "There are no selected features in the layer being edited.", MsgBoxStyle.Exclamation, "Unable to Flag Feature(s)")
                Exit Sub
            Else
                ' The true button writes 1 to FLAG on the selected features.
                OtherSubsFuncts.AssignFlagFieldValue(pFLayer, "FLAG", 1)
            End If

        Catch ex As Exception
            MsgBox("This functionality is enabled when using the 'Crater Helper' toolbar.", MsgBoxStyle.Information, "Crater Helper")
        End Try
    End Sub

    Private Sub btnFlagFalse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFlagFalse.Click
        Try
            Dim pEditor As IEditor
            pEditor = OtherSubsFuncts.g_App.FindExtensionByName("ESRI Object Editor")

            '** Check to see if in edit session **
            If pEditor.EditState = esriEditState.esriStateNotEditing Then
                MsgBox("Edit session required.", MsgBoxStyle.Exclamation, "No Edit Session")
                Exit Sub
            End If

            Dim pFLayer As IFeatureLayer
            Dim pSel As IFeatureSelection
            pFLayer = OtherSubsFuncts.GetTargetLayer
            pSel = pFLayer

            '** Check for selected feature
            If pSel.SelectionSet.Count < 1 Then
                MsgBox("From the Editor toolbar 'Target' layer: " + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _
                            "There are no selected features in the layer being edited.", MsgBoxStyle.Exclamation, "Unable to Flag Feature(s)")
                Exit Sub
            Else
                ' The false button writes 0, the counterpart of the 1 written by btnFlagTrue.
                OtherSubsFuncts.AssignFlagFieldValue(pFLayer, "FLAG", 0)
            End If

        Catch ex As Exception
            MsgBox("This functionality is enabled when using the 'Crater Helper' toolbar.", MsgBoxStyle.Information, "Crater Helper")
        End Try

    End Sub
#End Region

    '** Builds the Ejecta_M text from the ejecta combo boxes **
    Private Sub EjMorphText()
        ' Joins the four selections in a fixed order with no separators, e.g. "MLE", "", "S" and
        ' "Rd" give "MLESRd".
        txtEjMorph.Text = cmbEjType.Text & cmbEjB.Text & cmbEjC.Text & cmbEjD.Text
    End Sub

End Class
