' Measures geometry drawn in an ArcMap edit session and writes the results into attribute fields
' of the editor's target layer or of two named link layers. Callers set the public globals.
' ToolSelect validates the layers for g_CraterHMode and offers to add missing fields, and RunMode
' then dispatches on the same mode to move or create points, compute geodesic lengths, axes, areas
' and perimeters, and store them on the selected feature. Geometry is converted to the map's
' geographic system, passes through temporary azimuthal-equidistant or transverse-Mercator
' systems, and is converted back before it is stored or drawn. All editor access goes through
' g_App, which must be set before any member is called.
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

''' <summary>
''' Module members are shared across the whole add-in. The public fields below are therefore the
''' state that passes between the callers and these routines from one call to the next.
''' </summary>
Public Module OtherSubsFuncts

    'Universal application variable
    Public g_App As ESRI.ArcGIS.Framework.IApplication

    'Mode selection variable
    Public g_CraterHMode As Integer
    ''' <summary>
    ''' g_CraterHMode picks the branch in ToolSelect, RunMode, FindMissingFields and
    ''' ClearRefreshInvalidate, and ToolSelect rejects -1. g_CraterHMode2 is set only to 8, by
    ''' RunMode mode 10, and to 6, by ReClickTool. SixPtEllipse treats a value of 8 like mode 8 and
    ''' builds the minor-axis line instead of the major-axis line.
    ''' </summary>
    Public g_CraterHMode2 As Integer

    'Extent selection variable
    Public g_ExtentEnabled As Boolean

    'Global variables used to build/link secondary features
    Public g_LinkFeatures As Boolean
    ''' <summary>
    ''' ToolSelect sets g_CreateGraphic and g_CreateDiameterGraphic for each mode, and
    ''' ClearRefreshInvalidate clears them after every RunMode. This module only writes them.
    ''' </summary>
    Public g_CreateGraphic As Boolean

    Public g_CreateDiameterGraphic As Boolean
    ''' <summary>
    ''' When True, MovePoint and CreatePoint place the feature at the supplied point. When False,
    ''' they use the midpoint of the supplied line. ToolSelect also turns both graphic flags off
    ''' while this flag is True.
    ''' </summary>
    Public g_MovePt As Boolean

    ''' <summary>
    ''' GetEditLayerByName matches the layer names case-insensitively against every map layer, and
    ''' the field names are looked up with FindField. LinkFeatures copies the point field's value
    ''' into the polyline field.
    ''' </summary>
    Public g_sLinkPoint As String
    Public g_sLinkPolyline As String
    Public g_sLinkPolylineField As String
    Public g_sLinkPointField As String

    ''' <summary>
    ''' These hold the envelope of the last geometry passed to GetGeometryExtent, in that geometry's
    ''' coordinates. RunMode copies them into the X_MIN, X_MAX, Y_MIN and Y_MAX fields when
    ''' g_ExtentEnabled is True, and zeroes them at the end of every run.
    ''' </summary>
    Public g_EXmin As Double
    Public g_EXmax As Double
    Public g_EYmin As Double
    Public g_EYmax As Double

    ''' <summary>
    ''' Used by ToRad, ToDeg, ATan2, the bearing wrap in SphericalTriangleArea2 and the lobate ratio
    ''' in CalculateEjAreaVals.
    ''' </summary>
    Public Const Pi As Double = 3.14159265358979

    'The field names
    Public Const g_fLat As String = "LAT"
    ''' <summary>
    ''' FindMissingFields creates these fields and RunMode fills them, so renaming one here changes
    ''' both sides. FLAG is an integer of length 1, INTERIOR_M and EJECTA_M are strings, and PRESERV
    ''' is an integer. The rest are doubles with 2 decimals, except RIM_DIA, which has 5.
    ''' </summary>
    Public Const g_fLon As String = "LON"
    Public Const g_fRimDia As String = "RIM_DIA"
    Public Const g_fMinorAxis As String = "MINOR_AXIS"
    Public Const g_fMajorAzim As String = "MAJOR_AZIM"
    Public Const g_fCenterPk As String = "CENTER_PK"
    Public Const g_fCenterPt As String = "CENTER_PT"
    Public Const g_fEjExtent1 As String = "EJEXTENT_1"
    Public Const g_fEjExtent2 As String = "EJEXTENT_2"
    Public Const g_fEjArea1 As String = "EJAREA_1"
    Public Const g_fEjArea2 As String = "EJAREA_2"
    Public Const g_fEjPerim1 As String = "EJPERIM_1"
    Public Const g_fEjPerim2 As String = "EJPERIM_2"
    Public Const g_fEjLobate1 As String = "EJLOBATE_1"
    Public Const g_fEjLobate2 As String = "EJLOBATE_2"
    Public Const g_fIntMorph As String = "INTERIOR_M"
    Public Const g_fEjectMorph As String = "EJECTA_M"
    Public Const g_fPreserv As String = "PRESERV"
    Public Const g_fFlag As String = "FLAG"
    Public Const g_fEXmin As String = "X_MIN"
    Public Const g_fEXmax As String = "X_MAX"
    Public Const g_fEYmin As String = "Y_MIN"
    Public Const g_fEYmax As String = "Y_MAX"


    'When the tool is clicked, check for object/field validity
    Public Sub ToolSelect()

        ' The checks run in a fixed order. The first failure shows a message, switches tools
        ' through SetSelectElementTool and returns, so FindMissingFields is reached only when
        ' every check for the current mode passes.
        Dim pTargetLayer As IFeatureLayer
        Dim pLinkPolyl As IFeatureLayer
        Dim pLinkPoint As IFeatureLayer
        Dim pLinkPolylnField As IField
        Dim pLinkPointField As IField

        ' The link layers and fields are looked up for every mode, although only modes 6 and 7
        ' test them here. GetFieldByName returns Nothing for a Nothing layer, so an unset link
        ' layer does not stop the other modes.
        pTargetLayer = GetTargetLayer()
        pLinkPolyl = GetEditLayerByName(g_sLinkPolyline)
        pLinkPoint = GetEditLayerByName(g_sLinkPoint)

        pLinkPolylnField = GetFieldByName(g_sLinkPolylineField, pLinkPolyl)
        pLinkPointField = GetFieldByName(g_sLinkPointField, pLinkPoint)

        'A 'Target' feature class is required
        If pTargetLayer Is Nothing Then
            MsgBox("From the Editor toolbar: " & vbNewLine & vbNewLine & _
                        "Edit session and 'Target' feature class required.", MsgBoxStyle.Exclamation, _
                        "No Edit Session")
            SetSelectElementTool()
            Exit Sub
        End If

        'A functioning 'Mode' is required
        If g_CraterHMode = -1 Then
            MsgBox("From the Crater Helper toolbar: " & vbNewLine & vbNewLine & _
                    "Make sure the 'Mode' is valid.", MsgBoxStyle.Exclamation, "Mode Doesn't Exist")
            SetSelectElementTool()
            Exit Sub
        End If

        ' Mode 5 stores a new polyline in the target layer, so the target must be a polyline
        ' layer, and neither graphic flag is raised.
        If g_CraterHMode = 5 Then

            If pTargetLayer.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                MsgBox("From the Editor toolbar: " & vbNewLine & vbNewLine & _
                            "Make sure the 'Target' layer is a polyline layer.", MsgBoxStyle.Exclamation, "Wrong Feature Type")
                SetSelectElementTool()
                Exit Sub
            End If
            g_CreateGraphic = False
            g_CreateDiameterGraphic = False

        ElseIf g_CraterHMode = 6 Or g_CraterHMode = 7 Then

            ' Modes 6 and 7 write to the link layers instead of the target. The polyline layer,
            ' its field, the point layer and its field are each required, in that order, and each
            ' layer must have the matching geometry type.
            If pLinkPolyl Is Nothing Then
                MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Select a 'Target Layer'.", MsgBoxStyle.Exclamation, "No Target Layer")
                SetSelectElementTool()
                Exit Sub
            End If

            If pLinkPolyl.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Make sure the 'Target Layer' is a polyline layer.", MsgBoxStyle.Exclamation, "Wrong Feature Type")
                SetSelectElementTool()
                Exit Sub
            End If

            If pLinkPolylnField Is Nothing Then
                MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Select a 'Target Layer' field.", MsgBoxStyle.Exclamation, "No Target Layer Field")
                SetSelectElementTool()
                Exit Sub
            End If

            If pLinkPoint Is Nothing Then
                MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Select a 'Source Layer'.", MsgBoxStyle.Exclamation, "No Source Layer")
                SetSelectElementTool()
                Exit Sub
            End If

            If pLinkPoint.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                MsgBox("From the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Make sure the 'Source Layer' is a point layer.", MsgBoxStyle.Exclamation, "Wrong Feature Type")
                SetSelectElementTool()
                Exit Sub
            End If

            If pLinkPointField Is Nothing Then
                MsgBox("On the 'Set Attributes/Link Features' window, under 'Link' tab:" & vbNewLine & vbNewLine & _
                                    "Select a 'Source Layer' field.", MsgBoxStyle.Exclamation, "No Source Layer Field")
                SetSelectElementTool()
                Exit Sub
            End If

            ' Only the diameter graphic flag is raised for the two linked modes.
            g_CreateDiameterGraphic = True
            g_CreateGraphic = False

        Else

            ' Every other mode value, including 0 to 4 and 8 to 18, needs a point target layer.
            If pTargetLayer.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                MsgBox("From the Editor toolbar: " & vbNewLine & vbNewLine & _
                            "Make sure the 'Target' layer is a point layer.", MsgBoxStyle.Exclamation, "Wrong Feature Type")
                SetSelectElementTool()
                Exit Sub
            End If

            'If all checks pass, allow the tool to be used
            If g_MovePt = True Then
                ' Both flags are the inverse of g_MovePt: off when the point comes from a single
                ' supplied point, on when it is derived from a drawn line.
                g_CreateGraphic = False
                g_CreateDiameterGraphic = False
            Else
                g_CreateGraphic = True
                g_CreateDiameterGraphic = True
            End If

        End If

        ' Runs only after all checks pass. Each missing field prompts the user, and accepting
        ' stops the edit session, adds the field and restarts editing on that layer.
        FindMissingFields(pTargetLayer, pLinkPolyl, pLinkPoint)

    End Sub

    'Branching point for future Add-in tool development
    Public Sub RunMode(ByVal pLine As IPolyline, ByVal pPoint As IPoint, ByVal pPolygon As IPolygon, _
        ByVal pEAPtColl As IPointCollection, ByVal SMajAxisAzim As Double, ByVal pSpatRef As ISpatialReference)

        ' pLine, pPoint and pEAPtColl are in map coordinates, since the DeProject helpers label
        ' them with the map's system. pSpatRef is the system the helpers assign to the converted
        ' geometry, and modes 9 and 10 write SMajAxisAzim unchanged. Field writes go through
        ' AssignFieldValue, which acts only when exactly one feature is selected. Flag writes
        ' reach every selected feature.
        Dim pEditor As IEditor
        Dim pTargetLayer As IFeatureLayer
        Dim pLinkPolyl As IFeatureLayer
        Dim pLinkPoint As IFeatureLayer
        Dim iRimDia, iMinorAxis, iCenterPT As Double
        Dim iCenterPK As Double
        Dim iEjExt1, iEjExt2 As Double
        Dim AssignVals As EJATTS
        Dim pEjArea1, pEjEA2 As IPolygon
        Dim PL1, PL2 As IPolyline
        Dim pPTLL As PTLATLON
        Dim ItsLinked As Boolean

        ' The layers are looked up again here rather than received from ToolSelect. Renaming or
        ' removing a link layer between the two calls therefore changes what RunMode sees.
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pTargetLayer = GetTargetLayer()
        pLinkPolyl = GetEditLayerByName(g_sLinkPolyline)
        pLinkPoint = GetEditLayerByName(g_sLinkPoint)


        Select Case g_CraterHMode

            ' Mode 0 moves the single selected target point, either to pPoint or to the midpoint
            ' of pLine, after converting the input to the map's geographic system. The returned
            ' PTLATLON holds the new position for LAT and LON. If the selection is not exactly one
            ' feature, MovePoint returns zeros and the field writes are skipped after a message.
            Case 0
                If g_MovePt = True Then
                    pPTLL = MovePoint(pTargetLayer, DeProjectPoint(pPoint), Nothing, pSpatRef)
                Else
                    pPTLL = MovePoint(pTargetLayer, Nothing, DeProjectLine(pLine), pSpatRef)
                End If
                AssignFieldValue(pTargetLayer, g_fLat, pPTLL.LAT)
                AssignFieldValue(pTargetLayer, g_fLon, pPTLL.LON)
                pPTLL = Nothing

                ' The extent fields are written only when the switch is on. The values are
                ' whatever GetGeometryExtent last stored, or zero if it has not run since the
                ' previous RunMode.
                If g_ExtentEnabled = True Then
                    AssignFieldValue(pTargetLayer, g_fEXmin, g_EXmin)
                    AssignFieldValue(pTargetLayer, g_fEXmax, g_EXmax)
                    AssignFieldValue(pTargetLayer, g_fEYmin, g_EYmin)
                    AssignFieldValue(pTargetLayer, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)


            ' Mode 1 creates a new target point instead. CreatePoint clears the layer's selection
            ' and selects only the new feature, so the following single-selection writes land on
            ' it.
            Case 1
                If g_MovePt = True Then
                    pPTLL = CreatePoint(pTargetLayer, DeProjectPoint(pPoint), Nothing, pSpatRef)
                Else
                    pPTLL = CreatePoint(pTargetLayer, Nothing, DeProjectLine(pLine), pSpatRef)
                End If
                AssignFieldValue(pTargetLayer, g_fLat, pPTLL.LAT)
                AssignFieldValue(pTargetLayer, g_fLon, pPTLL.LON)
                pPTLL = Nothing

                If g_ExtentEnabled = True Then
                    AssignFieldValue(pTargetLayer, g_fEXmin, g_EXmin)
                    AssignFieldValue(pTargetLayer, g_fEXmax, g_EXmax)
                    AssignFieldValue(pTargetLayer, g_fEYmin, g_EYmin)
                    AssignFieldValue(pTargetLayer, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 2 stores the geodesic distance between the two end points of the drawn line, in
            ' kilometres when the spheroid axes are metres. Intermediate vertices are ignored, and
            ' the spheroid comes from the same map GCS that DeProjectLine converts into.
            Case 2
                iRimDia = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fRimDia, iRimDia)
                iRimDia = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 3 combines mode 0's line-midpoint move with mode 2's rim diameter on the same
            ' selected point.
            Case 3
                pPTLL = MovePoint(pTargetLayer, Nothing, DeProjectLine(pLine), pSpatRef)
                AssignFieldValue(pTargetLayer, g_fLat, pPTLL.LAT)
                AssignFieldValue(pTargetLayer, g_fLon, pPTLL.LON)
                pPTLL = Nothing


                iRimDia = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fRimDia, iRimDia)
                iRimDia = 0

                If g_ExtentEnabled = True Then
                    AssignFieldValue(pTargetLayer, g_fEXmin, g_EXmin)
                    AssignFieldValue(pTargetLayer, g_fEXmax, g_EXmax)
                    AssignFieldValue(pTargetLayer, g_fEYmin, g_EYmin)
                    AssignFieldValue(pTargetLayer, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 4 is mode 3 with a newly created point in place of the moved one.
            Case 4
                pPTLL = CreatePoint(pTargetLayer, Nothing, DeProjectLine(pLine), pSpatRef)
                AssignFieldValue(pTargetLayer, g_fLat, pPTLL.LAT)
                AssignFieldValue(pTargetLayer, g_fLon, pPTLL.LON)
                pPTLL = Nothing

                iRimDia = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fRimDia, iRimDia)
                iRimDia = 0

                If g_ExtentEnabled = True Then
                    AssignFieldValue(pTargetLayer, g_fEXmin, g_EXmin)
                    AssignFieldValue(pTargetLayer, g_fEXmax, g_EXmax)
                    AssignFieldValue(pTargetLayer, g_fEYmin, g_EYmin)
                    AssignFieldValue(pTargetLayer, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 5 turns the collected points into a polyline, converts it to geographic
            ' coordinates and stores it as a new feature of the target layer, which CreatePolyline
            ' adds to the selection. CheckBeforeLink then requires both link layers and exactly
            ' one selected link point before LinkFeatures copies the link value.
            Case 5
                PL1 = GeneratePolyline(pEAPtColl)
                CreatePolyline(pTargetLayer, DeProjectPolyline(PL1))
                PL1 = Nothing
                ItsLinked = CheckBeforeLink()
                If ItsLinked = True Then
                    LinkFeatures()
                End If
                ' The extents go to the selected link point, not to the new polyline, and only
                ' when the link succeeded.
                If g_ExtentEnabled = True And ItsLinked = True Then
                    AssignFieldValue(pLinkPoint, g_fEXmin, g_EXmin)
                    AssignFieldValue(pLinkPoint, g_fEXmax, g_EXmax)
                    AssignFieldValue(pLinkPoint, g_fEYmin, g_EYmin)
                    AssignFieldValue(pLinkPoint, g_fEYmax, g_EYmax)
                    AssignFlagFieldValue(pLinkPoint, g_fFlag, 1)
                End If
                ItsLinked = False
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 6 moves the selected link point to the line midpoint and records its position
            ' and diameter. It then adds the collected outline to the link polyline layer and
            ' links the two.
            Case 6
                pPTLL = MovePoint(pLinkPoint, Nothing, DeProjectLine(pLine), pSpatRef)
                AssignFieldValue(pLinkPoint, g_fLat, pPTLL.LAT)
                AssignFieldValue(pLinkPoint, g_fLon, pPTLL.LON)
                pPTLL = Nothing
                iRimDia = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pLinkPoint, g_fRimDia, iRimDia)
                iRimDia = 0
                PL1 = GeneratePolyline(pEAPtColl)
                CreatePolyline(pLinkPolyl, DeProjectPolyline(PL1))
                PL1 = Nothing
                ItsLinked = CheckBeforeLink()
                If ItsLinked = True Then
                    LinkFeatures()
                End If
                ItsLinked = False

                If g_ExtentEnabled = True Then
                    AssignFieldValue(pLinkPoint, g_fEXmin, g_EXmin)
                    AssignFieldValue(pLinkPoint, g_fEXmax, g_EXmax)
                    AssignFieldValue(pLinkPoint, g_fEYmin, g_EYmin)
                    AssignFieldValue(pLinkPoint, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pLinkPoint, g_fFlag, 1)
                AssignFlagFieldValue(pLinkPolyl, g_fFlag, 1)

            ' Mode 7 matches mode 6 with a created point. CreatePoint leaves the new link point as
            ' the only selected point, so CheckBeforeLink's single-selection test passes for it.
            Case 7
                pPTLL = CreatePoint(pLinkPoint, Nothing, DeProjectLine(pLine), pSpatRef)
                AssignFieldValue(pLinkPoint, g_fLat, pPTLL.LAT)
                AssignFieldValue(pLinkPoint, g_fLon, pPTLL.LON)
                pPTLL = Nothing
                iRimDia = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pLinkPoint, g_fRimDia, iRimDia)
                iRimDia = 0
                PL1 = GeneratePolyline(pEAPtColl)
                CreatePolyline(pLinkPolyl, DeProjectPolyline(PL1))
                PL1 = Nothing
                ItsLinked = CheckBeforeLink()
                If ItsLinked = True Then
                    LinkFeatures()
                End If
                ItsLinked = False

                If g_ExtentEnabled = True Then
                    AssignFieldValue(pLinkPoint, g_fEXmin, g_EXmin)
                    AssignFieldValue(pLinkPoint, g_fEXmax, g_EXmax)
                    AssignFieldValue(pLinkPoint, g_fEYmin, g_EYmin)
                    AssignFieldValue(pLinkPoint, g_fEYmax, g_EYmax)
                End If

                AssignFlagFieldValue(pLinkPoint, g_fFlag, 1)
                AssignFlagFieldValue(pLinkPolyl, g_fFlag, 1)

            ' Modes 8 to 14 each write one geodesic line length, except mode 9, which writes the
            ' azimuth supplied by the caller.
            Case 8
                iMinorAxis = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fMinorAxis, iMinorAxis)
                iMinorAxis = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 9
                AssignFieldValue(pTargetLayer, g_fMajorAzim, SMajAxisAzim)
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 10 sets g_CraterHMode2 to 8, which makes SixPtEllipse construct the minor-axis
            ' line while this mode is active. It then writes the minor axis and the major-axis
            ' azimuth together.
            Case 10
                g_CraterHMode2 = 8
                iMinorAxis = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fMinorAxis, iMinorAxis)
                iMinorAxis = 0
                AssignFieldValue(pTargetLayer, g_fMajorAzim, SMajAxisAzim)
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 11
                iCenterPK = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fCenterPk, iCenterPK)
                iCenterPK = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 12
                iCenterPT = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fCenterPt, iCenterPT)
                iCenterPT = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 13
                iEjExt1 = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fEjExtent1, iEjExt1)
                iEjExt1 = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 14
                iEjExt2 = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fEjExtent2, iEjExt2)
                iEjExt2 = 0
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Mode 15 closes the collected outline into a polygon and stores its area in square
            ' kilometres, its perimeter in kilometres and the lobate ratio from
            ' CalculateEjAreaVals. Mode 16 writes the same values into the second set of fields.
            Case 15
                PL1 = GeneratePolyline(pEAPtColl)
                pEjArea1 = GeneratePolygonFromPolyline(PL1)
                AssignVals = CalculateEjAreaVals(PL1, pEjArea1, GetGCS(pEditor.Map.SpatialReference), pSpatRef)
                PL1 = Nothing
                pEjArea1 = Nothing
                AssignFieldValue(pTargetLayer, g_fEjArea1, AssignVals.Area)
                AssignFieldValue(pTargetLayer, g_fEjPerim1, AssignVals.Perim)
                AssignFieldValue(pTargetLayer, g_fEjLobate1, AssignVals.Lobate)
                AssignVals = Nothing
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 16
                PL2 = GeneratePolyline(pEAPtColl)
                pEjEA2 = GeneratePolygonFromPolyline(PL2)
                AssignVals = CalculateEjAreaVals(PL2, pEjEA2, GetGCS(pEditor.Map.SpatialReference), pSpatRef)
                PL2 = Nothing
                pEjEA2 = Nothing
                AssignFieldValue(pTargetLayer, g_fEjArea2, AssignVals.Area)
                AssignFieldValue(pTargetLayer, g_fEjPerim2, AssignVals.Perim)
                AssignFieldValue(pTargetLayer, g_fEjLobate2, AssignVals.Lobate)
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            ' Modes 17 and 18 write the matching extent distance first, then the area values of
            ' modes 15 and 16.
            Case 17
                iEjExt1 = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fEjExtent1, iEjExt1)
                iEjExt1 = 0
                PL1 = GeneratePolyline(pEAPtColl)
                pEjArea1 = GeneratePolygonFromPolyline(PL1)
                AssignVals = CalculateEjAreaVals(PL1, pEjArea1, GetGCS(pEditor.Map.SpatialReference), pSpatRef)
                PL1 = Nothing
                pEjArea1 = Nothing
                AssignFieldValue(pTargetLayer, g_fEjArea1, AssignVals.Area)
                AssignFieldValue(pTargetLayer, g_fEjPerim1, AssignVals.Perim)
                AssignFieldValue(pTargetLayer, g_fEjLobate1, AssignVals.Lobate)
                AssignVals = Nothing
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)

            Case 18
                iEjExt2 = CalculateGeodeticDist(DeProjectLine(pLine), GetGCS(pEditor.Map.SpatialReference))
                AssignFieldValue(pTargetLayer, g_fEjExtent2, iEjExt2)
                iEjExt2 = 0
                PL2 = GeneratePolyline(pEAPtColl)
                pEjEA2 = GeneratePolygonFromPolyline(PL2)
                AssignVals = CalculateEjAreaVals(PL2, pEjEA2, GetGCS(pEditor.Map.SpatialReference), pSpatRef)
                PL2 = Nothing
                pEjEA2 = Nothing
                AssignFieldValue(pTargetLayer, g_fEjArea2, AssignVals.Area)
                AssignFieldValue(pTargetLayer, g_fEjPerim2, AssignVals.Perim)
                AssignFieldValue(pTargetLayer, g_fEjLobate2, AssignVals.Lobate)
                AssignFlagFieldValue(pTargetLayer, g_fFlag, 1)
        End Select
        ' Zeroing the extent globals after every run keeps one feature's extent from being written
        ' to the next. A later run that writes extents without a new GetGeometryExtent call stores
        ' 0.
        pEditor = Nothing
        g_EXmin = 0
        g_EXmax = 0
        g_EYmin = 0
        g_EYmax = 0

        ' After the mode runs, the graphic flags are cleared and the view refreshed, and the
        ' current tool is executed again. The editor's selection listeners are then notified, and
        ' the table windows of all three layers are refreshed. UpdateAttWin ignores a Nothing
        ' layer.
        ClearRefreshInvalidate(pTargetLayer)
        ReClickTool()
        UpdateEditAttWin()
        UpdateAttWin(pTargetLayer)
        UpdateAttWin(pLinkPolyl)
        UpdateAttWin(pLinkPoint)
        pLinkPolyl = Nothing
        pLinkPoint = Nothing
        pTargetLayer = Nothing
        ' Forces a collection and waits for finalizers. The runtime wrappers of the COM objects
        ' released above then drop their references without waiting for a natural collection.
        CollectGarbage()

    End Sub

    'Checks to see the necessary fields exist.  If not, offer to add them to the layer.
    Public Sub FindMissingFields(ByVal pFLayer As IFeatureLayer, ByVal pLinkPolyl As IFeatureLayer, ByVal pLinkPoint As IFeatureLayer)

        ' FLAG is offered for all three layers before the mode-specific fields. AddFlagField
        ' returns at once for a Nothing layer, so unset link layers are skipped.
        AddFlagField(pFLayer, g_fFlag)
        AddFlagField(pLinkPolyl, g_fFlag)
        AddFlagField(pLinkPoint, g_fFlag)

        Select Case g_CraterHMode

            Case 0
                ' The length argument is left empty because AddField uses it only for integer and
                ' string fields. Doubles get scale 2 and precision 18.
                AddField(pFLayer, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                If g_ExtentEnabled = True Then
                    AddField(pFLayer, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 1
                AddField(pFLayer, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                If g_ExtentEnabled = True Then
                    AddField(pFLayer, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 2
                ' The rim diameter keeps 5 decimals, while every other double keeps 2.
                AddField(pFLayer, g_fRimDia, esriFieldType.esriFieldTypeDouble, , 5, 18)
                If g_ExtentEnabled = True Then
                    AddField(pFLayer, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 3
                AddField(pFLayer, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fRimDia, esriFieldType.esriFieldTypeDouble, , 5, 18)
                If g_ExtentEnabled = True Then
                    AddField(pFLayer, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 4
                AddField(pFLayer, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fRimDia, esriFieldType.esriFieldTypeDouble, , 5, 18)
                If g_ExtentEnabled = True Then
                    AddField(pFLayer, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pFLayer, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 5
                ' Mode 5 adds the extent fields to the link source point layer, because
                ' RunMode writes the extent there. Mode 5 runs without a source layer too.
                If g_ExtentEnabled = True AndAlso Not pLinkPoint Is Nothing AndAlso pLinkPoint.FeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                    AddField(pLinkPoint, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 6
                ' Modes 6 and 7 put their fields on the link point layer, because RunMode writes
                ' position, diameter and extents there. The link polyline layer only gets FLAG.
                AddField(pLinkPoint, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pLinkPoint, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pLinkPoint, g_fRimDia, esriFieldType.esriFieldTypeDouble, , 5, 18)
                If g_ExtentEnabled = True Then
                    AddField(pLinkPoint, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            Case 7
                AddField(pLinkPoint, g_fLat, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pLinkPoint, g_fLon, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pLinkPoint, g_fRimDia, esriFieldType.esriFieldTypeDouble, , 5, 18)
                If g_ExtentEnabled = True Then
                    AddField(pLinkPoint, g_fEXmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEXmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmin, esriFieldType.esriFieldTypeDouble, , 2, 18)
                    AddField(pLinkPoint, g_fEYmax, esriFieldType.esriFieldTypeDouble, , 2, 18)
                End If

            ' Modes 8 to 18 never add extent fields, matching RunMode, which writes no extents for
            ' them.
            Case 8
                AddField(pFLayer, g_fMinorAxis, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 9
                AddField(pFLayer, g_fMajorAzim, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 10
                AddField(pFLayer, g_fMinorAxis, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fMajorAzim, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 11
                AddField(pFLayer, g_fCenterPk, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 12
                AddField(pFLayer, g_fCenterPt, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 13
                AddField(pFLayer, g_fEjExtent1, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 14
                AddField(pFLayer, g_fEjExtent2, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 15
                AddField(pFLayer, g_fEjArea1, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjPerim1, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjLobate1, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 16
                AddField(pFLayer, g_fEjArea2, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjPerim2, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjLobate2, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 17
                AddField(pFLayer, g_fEjExtent1, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjArea1, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjPerim1, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjLobate1, esriFieldType.esriFieldTypeDouble, , 2, 18)

            Case 18
                AddField(pFLayer, g_fEjExtent2, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjArea2, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjPerim2, esriFieldType.esriFieldTypeDouble, , 2, 18)
                AddField(pFLayer, g_fEjLobate2, esriFieldType.esriFieldTypeDouble, , 2, 18)

        End Select

    End Sub

    'Search/add function
    Public Sub AddField(ByVal FLayer As IFeatureLayer, ByVal FieldName As String, _
    ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, Optional ByVal FieldLength As Integer = Nothing, _
    Optional ByVal FieldScale As Integer = Nothing, Optional ByVal FieldPrecision As Integer = Nothing)

        'Declare variables
        Dim iFieldIndex As Integer
        ' Optional Integer arguments defaulted to Nothing become 0. A field missing from the layer
        ' is offered to the user. On Yes, the edit session is stopped (saving or discarding edits
        ' as chosen), the field is added, editing restarts and the layer becomes the target again.
        ' On No nothing changes, and later writes to that field are skipped because FindField
        ' returns -1.
        Dim pEditor As IEditor
        Dim CanSave As Boolean
        Dim result As MsgBoxResult
        Dim pFClass As IFeatureClass
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim pEditLayers As IEditLayers
        Dim pFields As IFields

        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Exit if selected layer is nothing
        If FLayer Is Nothing Then
            Exit Sub
        End If

        'Determine FieldIndex from FieldName
        pFClass = FLayer.FeatureClass
        pFields = pFClass.Fields
        ' FindField returns -1 when no field has that name. Any other value means the field
        ' already exists, and the user is not asked anything.
        iFieldIndex = pFields.FindField(FieldName)

        'If iFieldIndex <>-1, the field exists.  '=-1 the field is not present in the layer.
        If iFieldIndex = -1 Then
            result = MsgBox("There is no '" & FieldName & "' in the layer: '" & FLayer.Name & "'. Add now?", _
                                MsgBoxStyle.YesNo, "Missing Field")
            If result = MsgBoxResult.Yes Then
                'Save prior edits if possible
                result = MsgBox("Save existing edits?", MsgBoxStyle.YesNo, "Stop Editing Session")
                If result = MsgBoxResult.Yes Then
                    CanSave = True
                Else
                    CanSave = False
                End If
                ' The schema change is made with no edit session open. StopEditing(True) saves
                ' pending edits and StopEditing(False) discards them.
                pEditor.StopEditing(CanSave)

                'Create and modify field attributes
                pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                With pFieldEdit
                    .Name = FieldName
                    .Type = FieldType
                    ' Only doubles use scale and precision, and only integer and string fields use
                    ' length. Any other type is created with just its name and type.
                    If FieldType = esriFieldType.esriFieldTypeDouble Then
                        .Scale = FieldScale
                        .Precision = FieldPrecision
                    ElseIf FieldType = esriFieldType.esriFieldTypeInteger Then
                        .Length = FieldLength
                    ElseIf FieldType = esriFieldType.esriFieldTypeString Then
                        .Length = FieldLength
                    End If
                End With

                'Set variable to the modified field attributes
                pField = pFieldEdit

                'Create the new field in the layer
                pFClass.AddField(pField)

                'Reselect edit layer
                pDataset = FLayer.FeatureClass
                pWorkspace = pDataset.Workspace
                ' Editing restarts on the workspace that owns this layer's feature class, and
                ' SetCurrentLayer makes the layer the edit target again with subtype 0.
                pEditor.StartEditing(pWorkspace)
                pEditLayers = pEditor
                pEditLayers.SetCurrentLayer(FLayer, 0)

                ' The active tool is switched here as in ToolSelect's failure paths, so the
                ' measuring tool must be chosen again after a field is added.
                SetSelectElementTool()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the integer FLAG field (length 1) that RunMode sets to 1 on processed features. Unlike
    ''' AddField, it asks only once: Yes saves edits, No discards them, and Cancel switches tools
    ''' and leaves the layer and the session untouched. After a Cancel, AssignFlagFieldValue finds
    ''' no field and writes nothing. A Nothing layer returns at once.
    ''' </summary>
    Public Sub AddFlagField(ByVal FLayer As IFeatureLayer, ByVal FieldName As String)

        'Declare variables
        Dim iFieldIndex As Integer
        Dim pEditor As IEditor
        Dim CanSave As Boolean
        Dim result As MsgBoxResult
        Dim pFClass As IFeatureClass
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim pEditLayers As IEditLayers
        Dim pFields As IFields

        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Exit if selected layer is nothing
        If FLayer Is Nothing Then
            Exit Sub
        End If

        'Determine FieldIndex from FieldName
        pFClass = FLayer.FeatureClass
        pFields = pFClass.Fields
        iFieldIndex = pFields.FindField(FieldName)

        'If iFieldIndex <>-1, the field exists.  '=-1 the field is not present in the layer.
        If iFieldIndex = -1 Then
            result = MsgBox("Adding [FLAG] field: Save existing edits?" & vbNewLine & vbNewLine & _
                            "Adding this field is necessary to continue." & vbNewLine & _
                            "Select 'Cancel' to change any existing edits.", MsgBoxStyle.YesNoCancel, Title:="Stopping Edit Session")
            If result = MsgBoxResult.Yes Then
                CanSave = True
            ElseIf result = MsgBoxResult.No Then
                CanSave = False
            ElseIf result = MsgBoxResult.Cancel Then
                SetSelectElementTool()
                Exit Sub
            End If

            pEditor.StopEditing(CanSave)

            'Create and modify field attributes
            pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
            With pFieldEdit
                .Name = FieldName
                .Type = esriFieldType.esriFieldTypeInteger
                .Length = 1
            End With

            'Set variable to the modified field attributes
            pField = pFieldEdit

            'Create the new field in the layer
            pFClass.AddField(pField)

            'Reselect edit layer
            pDataset = FLayer.FeatureClass
            pWorkspace = pDataset.Workspace
            pEditor.StartEditing(pWorkspace)
            pEditLayers = pEditor
            pEditLayers.SetCurrentLayer(FLayer, 0)

            SetSelectElementTool()

        End If

    End Sub

    ''' <summary>
    ''' Copies the vertices of the collected point collection into a new polyline with
    ''' SetPointCollection. No spatial reference is assigned here, so callers label or project the
    ''' result afterwards.
    ''' </summary>
    Public Function GeneratePolyline(ByVal pEAPtColl As IPointCollection) As IPolyline
        Dim pLine As IPolyline
        Dim pPtColl As IPointCollection

        pLine = New Polyline
        pPtColl = pLine

        pPtColl.SetPointCollection(pEAPtColl)

        GeneratePolyline = pLine
    End Function

    ''' <summary>
    ''' Turns each path of a clone of the polyline into a ring of a new polygon, leaving the
    ''' caller's polyline unchanged; a three-path line yields three rings. SimplifyPreserveFromTo
    ''' then makes the rings topologically valid while keeping their from and to points. No spatial
    ''' reference is assigned to the polygon here.
    ''' </summary>
    Public Function GeneratePolygonFromPolyline(ByVal pPolyline As IPolyline) As IPolygon
        Dim pGeoColl As IGeometryCollection
        Dim pEAGeoColl As IGeometryCollection
        Dim pSegColl As ISegmentCollection
        Dim iEAGeomCnt As Long
        Dim pPolygon As IPolygon
        Dim pClone As IClone

        pGeoColl = New Polygon
        pClone = pPolyline
        pEAGeoColl = pClone.Clone

        'Build a ring from each path of the polyline
        For iEAGeomCnt = 0 To (pEAGeoColl.GeometryCount - 1)

            pSegColl = New Ring
            pSegColl.AddSegmentCollection(pEAGeoColl.Geometry(iEAGeomCnt))
            pGeoColl.AddGeometry(pSegColl)

        Next iEAGeomCnt

        pPolygon = pGeoColl
        pPolygon.SimplifyPreserveFromTo()

        GeneratePolygonFromPolyline = pPolygon

    End Function

    ''' <summary>
    ''' Returns a clone of the point in the map's geographic system. The clone is labelled with the
    ''' map's spatial reference and projected to its GCS only when the map is projected, so a map
    ''' already in a GCS yields an unprojected copy. A map without a GCS shows a message and returns
    ''' Nothing. The caller's point is not modified.
    ''' </summary>
    Public Function DeProjectPoint(ByVal pPoint As IPoint) As IPoint
        Dim pEditor As IEditor
        Dim pGCS As IGeographicCoordinateSystem
        Dim pSpatRef As ISpatialReference
        Dim pGeo As IGeometry
        Dim pClone As IClone

        'initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pClone = pPoint

        pGeo = pClone.Clone
        If pGeo Is Nothing Then
            DeProjectPoint = Nothing
            Exit Function
        End If

        pSpatRef = pEditor.Map.SpatialReference
        pGCS = GetGCS(pSpatRef)
        If pGCS Is Nothing Then
            MsgBox("The '" & pEditor.Map.Name & "' Data Frame has no Coordinate System associated with it.", MsgBoxStyle.Exclamation)
            DeProjectPoint = Nothing
            Exit Function
        End If

        pGeo.SpatialReference = pSpatRef
        If TypeOf (pSpatRef) Is IProjectedCoordinateSystem Then
            pGeo.Project(pGCS)
        End If

        DeProjectPoint = pGeo

    End Function

    ''' <summary>
    ''' Performs the same conversion as DeProjectPoint for a line. A zero-length line returns
    ''' Nothing, as does a map without a geographic system, and callers then pass that Nothing on.
    ''' </summary>
    Public Function DeProjectLine(ByVal pLine As IPolyline) As IPolyline
        Dim pEditor As IEditor
        Dim pGCS As IGeographicCoordinateSystem
        Dim pGeo As IGeometry
        Dim pSpatRef As ISpatialReference
        Dim pClone As IClone

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pClone = pLine

        pGeo = pClone.Clone
        If pLine.Length = 0 Then
            DeProjectLine = Nothing
            Exit Function
        End If

        If pGeo Is Nothing Then
            DeProjectLine = Nothing
            Exit Function
        End If

        pSpatRef = pEditor.Map.SpatialReference
        pGCS = GetGCS(pSpatRef)
        If pGCS Is Nothing Then
            MsgBox("The '" & pEditor.Map.Name & "' Data Frame has no Coordinate System associated with it.", MsgBoxStyle.Exclamation)
            DeProjectLine = Nothing
            Exit Function
        End If

        pGeo.SpatialReference = pSpatRef
        If TypeOf (pSpatRef) Is IProjectedCoordinateSystem Then
            pGeo.Project(pGCS)
        End If

        DeProjectLine = pGeo
    End Function

    ''' <summary>
    ''' Performs the same conversion for the collected outline in modes 5 to 7. A zero-length line
    ''' or a map without a GCS returns Nothing.
    ''' </summary>
    Public Function DeProjectPolyline(ByVal pPolyline As IPolyline) As IPolyline
        Dim pEditor As IEditor
        Dim pGCS As IGeographicCoordinateSystem
        Dim pGeo As IGeometry
        Dim pSpatRef As ISpatialReference
        Dim pClone As IClone

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pClone = pPolyline

        pGeo = pClone.Clone
        If pPolyline.Length = 0 Then
            DeProjectPolyline = Nothing
            Exit Function
        End If

        pSpatRef = pEditor.Map.SpatialReference
        pGCS = GetGCS(pSpatRef)
        If pGCS Is Nothing Then
            MsgBox("The '" & pEditor.Map.Name & "' Data Frame has no Coordinate System associated with it.", MsgBoxStyle.Exclamation)
            DeProjectPolyline = Nothing
            Exit Function
        End If

        pGeo.SpatialReference = pSpatRef
        If TypeOf (pSpatRef) Is IProjectedCoordinateSystem Then
            pGeo.Project(pGCS)
        End If

        DeProjectPolyline = pGeo

    End Function

    ''' <summary>
    ''' Polygon version of the conversion. The Length tested is the perimeter, so a polygon whose
    ''' rings have no length returns Nothing.
    ''' </summary>
    Public Function DeProjectPolygon(ByVal pPoly As IPolygon) As IPolygon
        Dim pEditor As IEditor
        Dim pGCS As IGeographicCoordinateSystem
        Dim pGeo As IGeometry
        Dim pSpatRef As ISpatialReference
        Dim pClone As IClone

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pClone = pPoly

        pGeo = pClone.Clone
        If pPoly.Length = 0 Then
            DeProjectPolygon = Nothing
            Exit Function
        End If

        pSpatRef = pEditor.Map.SpatialReference
        pGCS = GetGCS(pSpatRef)
        If pGCS Is Nothing Then
            MsgBox("The '" & pEditor.Map.Name & "' Data Frame has no Coordinate System associated with it.", MsgBoxStyle.Exclamation)
            DeProjectPolygon = Nothing
            Exit Function
        End If

        pGeo.SpatialReference = pSpatRef
        If TypeOf (pSpatRef) Is IProjectedCoordinateSystem Then
            pGeo.Project(pGCS)
        End If

        DeProjectPolygon = pGeo

    End Function

    ''' <summary>
    ''' Returns the spatial reference itself when it is geographic, the GCS beneath it when it is
    ''' projected, and Nothing for anything else, such as an unknown system. Clearing the locals
    ''' after the return value is assigned does not affect the result.
    ''' </summary>
    Public Function GetGCS(ByVal pSpatialReference As ISpatialReference) As IGeographicCoordinateSystem
        Dim pPCS As IProjectedCoordinateSystem
        Dim pGCS As IGeographicCoordinateSystem

        pGCS = Nothing

        If TypeOf (pSpatialReference) Is IGeographicCoordinateSystem Then
            pGCS = pSpatialReference
        ElseIf TypeOf (pSpatialReference) Is IProjectedCoordinateSystem Then
            pPCS = pSpatialReference
            pGCS = pPCS.GeographicCoordinateSystem
        End If

        GetGCS = pGCS

        pPCS = Nothing
        pGCS = Nothing
    End Function

    ''' <summary>
    ''' Builds a metre-based transverse Mercator system on pGCS, centred on pGeo's envelope, whose
    ''' coordinates must be in pGCS degrees. Slots 0 and 1 are zeroed, slot 2 gets the envelope's
    ''' centre X, slot 4 its centre Y, and slot 3 keeps its default. For an upper-left corner at
    ''' (10, 20) with width 4 and height 2, X = 10 + 4/2 = 12 and Y = 20 - 2/2 = 19.
    ''' </summary>
    Public Function CreateTMercatorPCS(ByVal pGeo As ESRI.ArcGIS.Geometry.IGeometry, _
                                       ByVal pGCS As IGeographicCoordinateSystem) As IProjectedCoordinateSystem4GEN
        Dim pFactory As ISpatialReferenceFactory2
        Dim pPCS As IProjectedCoordinateSystemEdit
        Dim pPCS4GEN As IProjectedCoordinateSystem4GEN
        Dim pProjection As IProjectionGEN
        Dim pLinearUnit As ILinearUnit
        Dim pParameters() As IParameter
        Dim pParameter As IParameter

        pFactory = New SpatialReferenceEnvironmentClass
        pProjection = pFactory.CreateProjection(esriSRProjectionType.esriSRProjection_TransverseMercator)
        pLinearUnit = pFactory.CreateUnit(esriSRUnitType.esriSRUnit_Meter)
        pParameters = pProjection.GetDefaultParameters()

        pParameter = pParameters(0)
        pParameter.Value = 0

        pParameter = pParameters(1)
        pParameter.Value = 0

        pParameter = pParameters(2)
        pParameter.Value = pGeo.Envelope.UpperLeft.X + ((pGeo.Envelope.Width) / 2)

        pParameter = pParameters(4)
        pParameter.Value = pGeo.Envelope.UpperLeft.Y - ((pGeo.Envelope.Height) / 2)

        pPCS = New ESRI.ArcGIS.Geometry.ProjectedCoordinateSystem
        pPCS.Define("Custom_TMercator", "CUST_TMERC", "CTM", "Shape Calculations", _
                    "When calculating shapes", pGCS, pLinearUnit, pProjection, pParameters)

        pPCS4GEN = pPCS

        CreateTMercatorPCS = pPCS4GEN
    End Function

    ''' <summary>
    ''' Builds a metre-based azimuthal equidistant system on pGCS with its centre at Origin, given
    ''' in pGCS degrees. Slots 0 and 1 are zeroed, and slots 2 and 3 take Origin.X and Origin.Y.
    ''' Distances and directions from Origin are true in this system, which the midpoint and axis
    ''' construction in MovePoint, CreatePoint, ThreePtCircle and SixPtEllipse use.
    ''' </summary>
    Public Function CreateAzEquiDistPCS(ByVal Origin As IPoint, ByVal pGCS As IGeographicCoordinateSystem) As IProjectedCoordinateSystem4GEN
        Dim pFactory As ISpatialReferenceFactory2
        Dim pPCS4GEN As IProjectedCoordinateSystem4GEN
        Dim pPCS As IProjectedCoordinateSystemEdit
        Dim pProjection As IProjectionGEN
        Dim pLinearUnit As ILinearUnit
        Dim pParameter As IParameter
        Dim pParameters() As IParameter

        pFactory = New SpatialReferenceEnvironmentClass
        pProjection = pFactory.CreateProjection(esriSRProjectionType.esriSRProjection_AzimuthalEquidistant)
        pLinearUnit = pFactory.CreateUnit(esriSRUnitType.esriSRUnit_Meter)
        pParameters = pProjection.GetDefaultParameters()

        pParameter = pParameters(0)
        pParameter.Value = 0

        pParameter = pParameters(1)
        pParameter.Value = 0

        pParameter = pParameters(2)
        pParameter.Value = Origin.X

        pParameter = pParameters(3)
        pParameter.Value = Origin.Y

        pPCS = New ESRI.ArcGIS.Geometry.ProjectedCoordinateSystem
        pPCS.Define("Custom_AziEquiDist", "CUST_AED", "CAED", "Azimuth_Distance Calculations", _
                    "When calculating Azimuth and Distances", pGCS, pLinearUnit, pProjection, pParameters)

        pPCS4GEN = pPCS

        CreateAzEquiDistPCS = pPCS4GEN
    End Function

    ''' <summary>
    ''' Passes only the first and last vertex to GetGeodeticDistKm, reading Y as latitude and X as
    ''' longitude in degrees, with the axes of pGCS's spheroid. A line drawn through three vertices
    ''' is measured straight from the first to the third. RunMode passes the line through
    ''' DeProjectLine first so that its coordinates are geographic.
    ''' </summary>
    Public Function CalculateGeodeticDist(ByVal pLine As IPolyline, ByVal pGCS As IGeographicCoordinateSystem) As Double
        Dim FromX As Double
        Dim FromY As Double
        Dim ToX As Double
        Dim ToY As Double
        Dim GeoDist As Double

        FromX = pLine.FromPoint.X
        FromY = pLine.FromPoint.Y
        ToX = pLine.ToPoint.X
        ToY = pLine.ToPoint.Y

        GeoDist = GetGeodeticDistKm(FromY, FromX, ToY, ToX, pGCS.Datum.Spheroid.SemiMajorAxis, _
                                    pGCS.Datum.Spheroid.SemiMinorAxis)
        CalculateGeodeticDist = GeoDist

    End Function

    ''' <summary>
    ''' Simplifies the polygon, labels it and the polyline with the map's system, and projects both
    ''' in place into pSpatRef, so the caller's geometries change. SphericalPolygonArea2 gives the
    ''' area in square metres, divided here by 1,000,000. SpheroidalPolylineLength2 gives the
    ''' perimeter already in kilometres. Both read X and Y as degrees, so pSpatRef is expected to be
    ''' geographic. The EJATTS result is returned boxed as Object.
    ''' </summary>
    Public Function CalculateEjAreaVals(ByVal pPolyline As IPolyline, ByVal pEAPolygon As IPolygon, _
                                        ByVal pGCS As IGeographicCoordinateSystem, ByVal pSpatRef As ISpatialReference) As Object
        Dim pEditor As IEditor
        Dim pGeo As IGeometry
        Dim pTopoOp As ITopologicalOperator
        Dim AssignVals As EJATTS

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        pTopoOp = pEAPolygon
        pTopoOp.Simplify()

        pGeo = pEAPolygon
        pGeo.SpatialReference = pEditor.Map.SpatialReference
        pGeo.Project(pSpatRef)
        AssignVals.Area = SphericalPolygonArea2(pEAPolygon, pGCS.Datum.Spheroid.SemiMajorAxis, _
        pGCS.Datum.Spheroid.SemiMinorAxis) / 1000000 '(m^2 to km^2)
        pGeo = Nothing

        pGeo = pPolyline
        pGeo.SpatialReference = pEditor.Map.SpatialReference
        pGeo.Project(pSpatRef)
        AssignVals.Perim = SpheroidalPolylineLength2(pPolyline, pGCS.Datum.Spheroid.SemiMajorAxis, _
        pGCS.Datum.Spheroid.SemiMinorAxis)
        ' Lobate is the perimeter divided by the perimeter of a circle of equal area, so a circle
        ' gives 1. A circle of radius r km has perimeter 2πr and area πr², and sqrt(4π·πr²) = 2πr.
        ' An area of 0 yields an infinite or NaN ratio, because Double division does not throw.
        AssignVals.Lobate = AssignVals.Perim / Math.Sqrt(4 * Pi * AssignVals.Area)

        CalculateEjAreaVals = AssignVals
    End Function

    ''' <summary>
    ''' Moves the single selected feature of FLayer and returns its new X in LON and Y in LAT. With
    ''' g_MovePt, the point takes pPoint's coordinates. Otherwise pLine, labelled pSpatRef, is
    ''' projected in place into an azimuthal equidistant system centred on its first vertex, and the
    ''' point is taken half its length along it. Both are then projected into the layer's system
    ''' before the shape is stored.
    ''' </summary>
    Public Function MovePoint(ByVal FLayer As IFeatureLayer, ByVal pPoint As IPoint, ByVal pLine As IPolyline, _
                              ByVal pSpatRef As ISpatialReference) As PTLATLON

        Dim pEditor As IEditor
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pGeo As IGeometry2
        Dim pNewPoint As IPoint
        Dim pEOPoint As IPoint
        Dim pFeatureSelect As IFeatureSelection
        Dim pGeoLine As IGeometry
        Dim pSpatRef2 As ISpatialReference
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatRef3 As ISpatialReference
        Dim ReturnPTLL As PTLATLON

        ' Nothing assigned to a Double is 0, so a failed selection check returns LAT = 0 and LON =
        ' 0.
        ReturnPTLL.LAT = Nothing
        ReturnPTLL.LON = Nothing
        pGeoLine = Nothing
        pSpatRef2 = Nothing


        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Selection check
        If CheckSelectionIs1(FLayer) = False Then
            Exit Function
        End If

        pFeatureSelect = FLayer

        'Begin processes
        pFeatureCursor = Nothing
        ' The cursor is filled through the ByRef argument. With exactly one selected feature, the
        ' first NextFeature returns that feature.
        pFeatureSelect.SelectionSet.Search(Nothing, False, pFeatureCursor)


        ' The edit operation opens before the feature is read and closes after Store, so the move
        ' is one undo step named Modify Feature.
        pEditor.StartOperation()
        pFeature = pFeatureCursor.NextFeature
        pEOPoint = pFeature.Shape
        pNewPoint = New PointClass

        'Move the target point to a new coordinate pair within a feature class
        'while maintaining its original selection and feature class membership
        If g_MovePt = True Then
            pNewPoint.PutCoords(pPoint.X, pPoint.Y)
        Else
            pSpatRef2 = CreateAzEquiDistPCS(pLine.FromPoint, GetGCS(pEditor.Map.SpatialReference))
            pGeoLine = pLine
            pGeoLine.SpatialReference = pSpatRef
            pGeoLine.Project(pSpatRef2)
            ' Half the projected length, in metres, locates the point at true half distance from
            ' the first vertex on a two-vertex line; a 10 km line yields the point 5 km from its
            ' start. The extension setting matters only for distances beyond the line's ends.
            pLine.QueryPoint(esriSegmentExtension.esriExtendTangents, pLine.Length / 2, False, pNewPoint)
        End If


        pGeoDataSet = FLayer
        pSpatRef3 = pGeoDataSet.SpatialReference

        pGeo = pNewPoint
        ' The new point is labelled with the system its coordinates are in: pSpatRef for a
        ' supplied point, the local azimuthal system for a midpoint. It is then projected into the
        ' layer's system, so the stored shape matches the feature class.
        If g_MovePt = True Then
            pGeo.SpatialReference = pSpatRef
            pGeo.Project(pSpatRef3)
        Else
            pGeo.SpatialReference = pSpatRef2
            pGeoLine.SpatialReference = pSpatRef2
            pGeo.Project(pSpatRef3)
            pGeoLine.Project(pSpatRef3)
        End If


        pFeature.Shape = pNewPoint
        ' The editor's selection anchor is moved to the new position as well.
        pEditor.SelectionAnchor.MoveTo(pNewPoint, pEditor.Display)
        pFeature.Store()
        pEditor.StopOperation("Modify Feature")

        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

        ' For a projected layer, the point is projected back into pSpatRef so that the returned
        ' LAT and LON are geographic. For a geographic layer, the stored coordinates are returned
        ' as they are.
        If TypeOf (pSpatRef3) Is IProjectedCoordinateSystem Then
            pGeo.SpatialReference = pSpatRef3
            pGeo.Project(pSpatRef)
        End If

        ReturnPTLL.LAT = pNewPoint.Y
        ReturnPTLL.LON = pNewPoint.X
        MovePoint = ReturnPTLL

    End Function

    ''' <summary>
    ''' Always uses the midpoint of pPolyline, as MovePoint does when g_MovePt is False. For a
    ''' projected layer it also projects the line back into pSpatRef. The caller's polyline is
    ''' projected in place along the way.
    ''' </summary>
    Public Function MovePointAlongPLine(ByVal FLayer As IFeatureLayer, ByVal pPolyline As IPolyline, _
                                        ByVal pSpatRef As ISpatialReference) As PTLATLON

        Dim pEditor As IEditor
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pGeo As IGeometry2
        Dim pNewPoint As IPoint
        Dim pEOPoint As IPoint
        Dim pFeatureSelect As IFeatureSelection
        Dim pGeoLine As IGeometry
        Dim pSpatRef2 As ISpatialReference
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatRef3 As ISpatialReference
        Dim ReturnPTLL As PTLATLON

        ReturnPTLL.LAT = Nothing
        ReturnPTLL.LON = Nothing
        pGeoLine = Nothing
        pSpatRef2 = Nothing


        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Selection check
        If CheckSelectionIs1(FLayer) = False Then
            Exit Function
        End If

        pFeatureSelect = FLayer

        'Begin processes
        pFeatureCursor = Nothing
        pFeatureSelect.SelectionSet.Search(Nothing, False, pFeatureCursor)


        pEditor.StartOperation()
        pFeature = pFeatureCursor.NextFeature
        pEOPoint = pFeature.Shape
        pNewPoint = New PointClass

        'Move the target point to a new coordinate pair within a feature class
        'while maintaining its original selection and feature class membership
        pSpatRef2 = CreateAzEquiDistPCS(pPolyline.FromPoint, GetGCS(pEditor.Map.SpatialReference))
        pGeoLine = pPolyline
        pGeoLine.SpatialReference = pSpatRef
        pGeoLine.Project(pSpatRef2)
        pPolyline.QueryPoint(esriSegmentExtension.esriExtendTangents, pPolyline.Length / 2, False, pNewPoint)

        ' pGeo and pNewPoint are the same object, so the projections below also move the point
        ' that is stored.
        pGeo = pNewPoint

        pGeoDataSet = FLayer
        pSpatRef3 = pGeoDataSet.SpatialReference

        pGeoLine.SpatialReference = pSpatRef2
        pGeoLine.Project(pSpatRef3)
        pGeo.SpatialReference = pSpatRef2
        pGeo.Project(pSpatRef3)

        pFeature.Shape = pNewPoint
        pEditor.SelectionAnchor.MoveTo(pNewPoint, pEditor.Display)
        pFeature.Store()
        pEditor.StopOperation("Modify Feature")

        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

        If TypeOf (pSpatRef3) Is IProjectedCoordinateSystem Then
            pGeoLine.SpatialReference = pSpatRef3
            pGeoLine.Project(pSpatRef)

            pGeo.SpatialReference = pSpatRef3
            pGeo.Project(pSpatRef)
        End If

        ReturnPTLL.LAT = pNewPoint.Y
        ReturnPTLL.LON = pNewPoint.X
        MovePointAlongPLine = ReturnPTLL

    End Function

    ''' <summary>
    ''' Creates a new point feature instead of moving one. The layer's selection is cleared first
    ''' and the new feature is added after it is stored, so afterwards it is the only selected
    ''' feature, which the following single-selection field writes need. Position and return value
    ''' follow MovePoint's rules, including the g_MovePt choice and the projection back to pSpatRef.
    ''' </summary>
    Public Function CreatePoint(ByVal FLayer As IFeatureLayer, ByVal pPoint As IPoint, ByVal pLine As IPolyline, _
                                ByVal pSpatRef As ISpatialReference) As PTLATLON

        Dim pFeatClass As IFeatureClass
        Dim pEditor As IEditor
        Dim pFeature As IFeature
        Dim pGeo As IGeometry2
        Dim pNewPoint As IPoint
        Dim pSelect As IFeatureSelection
        Dim pGeoLine As IGeometry
        Dim pSpatRef2 As ISpatialReference
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatRef3 As ISpatialReference
        Dim ReturnPTLL As PTLATLON

        ReturnPTLL.LAT = Nothing
        ReturnPTLL.LON = Nothing
        pGeoLine = Nothing
        pSpatRef2 = Nothing

        'Initialize variables
        pFeatClass = FLayer.FeatureClass
        pSelect = FLayer
        pSelect.Clear()

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Begin processes
        pFeature = pFeatClass.CreateFeature
        pNewPoint = New PointClass

        'Assign the new x,y to a new feature in the layer, store it and select it
        If g_MovePt = True Then
            pNewPoint.PutCoords(pPoint.X, pPoint.Y)
        Else
            pSpatRef2 = CreateAzEquiDistPCS(pLine.FromPoint, GetGCS(pEditor.Map.SpatialReference))
            pGeoLine = pLine
            pGeoLine.SpatialReference = pSpatRef
            pGeoLine.Project(pSpatRef2)
            pLine.QueryPoint(esriSegmentExtension.esriExtendTangents, pLine.Length / 2, False, pNewPoint)
        End If

        pGeoDataSet = FLayer
        pSpatRef3 = pGeoDataSet.SpatialReference

        pGeo = pNewPoint
        If g_MovePt = True Then
            pGeo.SpatialReference = pSpatRef
            pGeo.Project(pSpatRef3)
        Else
            pGeo.SpatialReference = pSpatRef2
            pGeoLine.SpatialReference = pSpatRef2
            pGeo.Project(pSpatRef3)
            pGeoLine.Project(pSpatRef3)
        End If

        pFeature.Shape = pNewPoint
        ' Only the Store call sits inside the edit operation, which appears in the undo list as
        ' Create Feature.
        pEditor.StartOperation()
        pFeature.Store()
        pEditor.StopOperation("Create Feature")
        pSelect.Add(pFeature)
        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

        If TypeOf (pSpatRef3) Is IProjectedCoordinateSystem Then
            pGeo.SpatialReference = pSpatRef3
            pGeo.Project(pSpatRef)
        End If

        ReturnPTLL.LAT = pNewPoint.Y
        ReturnPTLL.LON = pNewPoint.X
        CreatePoint = ReturnPTLL

    End Function

    ''' <summary>
    ''' Line-midpoint variant of CreatePoint that ignores g_MovePt. Unlike CreatePoint, it opens the
    ''' edit operation before creating the feature, and it also projects the line back into pSpatRef
    ''' for a projected layer.
    ''' </summary>
    Public Function CreatePointAlongPLine(ByVal FLayer As IFeatureLayer, ByVal pPolyline As IPolyline, _
                                            ByVal pSpatRef As ISpatialReference) As PTLATLON

        Dim pFeatClass As IFeatureClass
        Dim pEditor As IEditor
        Dim pFeature As IFeature
        Dim pGeo As IGeometry2
        Dim pNewPoint As IPoint
        Dim pSelect As IFeatureSelection
        Dim pGeoLine As IGeometry
        Dim pSpatRef2 As ISpatialReference
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatRef3 As ISpatialReference
        Dim ReturnPTLL As PTLATLON

        ReturnPTLL.LAT = Nothing
        ReturnPTLL.LON = Nothing
        pGeoLine = Nothing
        pSpatRef2 = Nothing

        'Initialize variables
        pFeatClass = FLayer.FeatureClass
        pSelect = FLayer
        pSelect.Clear()

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Begin processes
        pEditor.StartOperation()
        pFeature = pFeatClass.CreateFeature
        pNewPoint = New PointClass

        'Assign the midpoint of the polyline to a new feature in the layer, store it and select it
        pSpatRef2 = CreateAzEquiDistPCS(pPolyline.FromPoint, GetGCS(pEditor.Map.SpatialReference))
        pGeoLine = pPolyline
        pGeoLine.SpatialReference = pSpatRef
        pGeoLine.Project(pSpatRef2)
        pPolyline.QueryPoint(esriSegmentExtension.esriExtendTangents, pPolyline.Length / 2, False, pNewPoint)

        pGeo = pNewPoint

        pGeoDataSet = FLayer
        pSpatRef3 = pGeoDataSet.SpatialReference

        pGeoLine.SpatialReference = pSpatRef2
        pGeoLine.Project(pSpatRef3)

        pGeo.SpatialReference = pSpatRef2
        pGeo.Project(pSpatRef3)

        pFeature.Shape = pNewPoint
        pFeature.Store()
        pEditor.StopOperation("Create Feature")
        pSelect.Add(pFeature)
        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

        If TypeOf (pSpatRef3) Is IProjectedCoordinateSystem Then
            pGeoLine.SpatialReference = pSpatRef3
            pGeoLine.Project(pSpatRef)

            pGeo.SpatialReference = pSpatRef3
            pGeo.Project(pSpatRef)
        End If

        ReturnPTLL.LAT = pNewPoint.Y
        ReturnPTLL.LON = pNewPoint.X
        CreatePointAlongPLine = ReturnPTLL

    End Function

    ''' <summary>
    ''' Stores pPolyline as a new feature of FLayer and adds it to the selection without clearing
    ''' the selection first. The polyline is projected in place only when the layer is projected;
    ''' for a geographic layer it is stored as received, so callers pass geographic geometry from
    ''' DeProjectPolyline.
    ''' </summary>
    Public Sub CreatePolyline(ByVal FLayer As IFeatureLayer, ByVal pPolyline As IPolyline)

        Dim pFeatClass As IFeatureClass
        Dim pSelect As IFeatureSelection
        Dim pEditor As IEditor
        Dim pGeo As IGeometry
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatRef As ISpatialReference

        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pGeo = pPolyline
        pGeoDataSet = FLayer
        pSpatRef = pGeoDataSet.SpatialReference
        If TypeOf (pSpatRef) Is IProjectedCoordinateSystem Then
            pGeo.Project(pSpatRef)
        End If

        pFeatClass = FLayer.FeatureClass
        pSelect = FLayer

        Dim pFeature As IFeature
        pFeature = pFeatClass.CreateFeature
        ' An exception while setting the shape, storing or selecting is caught here and reported
        ' with a message. The feature created above is not stored in that case.
        Try
            pFeature.Shape = pPolyline

            pEditor.StartOperation()
            pFeature.Store()
            pEditor.StopOperation("Create Feature")
            pSelect.Add(pFeature)
            pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
        Catch ex As Exception

            MsgBox("Unable to generate geometry." & vbNewLine & vbNewLine & _
                  "Make sure the attempted operation does not take place near the end of the coodinate system:" & _
                  vbNewLine & vbTab & "e.g. 180 degree boundary.", _
                  MsgBoxStyle.Exclamation, "Operation Error")

        End Try

    End Sub

    ''' <summary>
    ''' Writes Value into FieldName of the single selected feature of pFLayer in one edit operation.
    ''' A Nothing layer or a missing field returns silently, and a selection of zero or several
    ''' features returns after CheckSelectionIs1's message. The selection is checked before the
    ''' field, so that message appears even when the field is absent.
    ''' </summary>
    Public Sub AssignFieldValue(ByVal pFLayer As IFeatureLayer, ByVal FieldName As String, ByVal Value As Object)

        Dim iFieldIndex As Integer
        Dim pEditor As IEditor
        Dim pFCursor As IFeatureCursor
        Dim pFClass As IFeatureClass
        Dim pFeature As IFeature
        Dim pFields As IFields
        Dim pQFilter As IQueryFilter
        Dim pFSelect As IFeatureSelection

        'Return if selected layer is nothing
        If pFLayer Is Nothing Then
            Exit Sub
        End If

        'Return if selected features are < 1
        If CheckSelectionIs1(pFLayer) = False Then
            Exit Sub
        End If

        'Initialize variables
        pFClass = pFLayer.FeatureClass
        pFields = pFClass.Fields
        pFSelect = pFLayer
        pQFilter = Nothing
        pFCursor = Nothing

        'Determine FieldIndex from FieldName
        iFieldIndex = pFields.FindField(FieldName)

        If iFieldIndex = -1 Then
            Exit Sub
        End If

        ' With the selection checked to hold exactly one feature, the first NextFeature is the
        ' feature to update.
        pFSelect.SelectionSet.Search(Nothing, False, pFCursor)

        'Returns 1 pFeature
        pFeature = pFCursor.NextFeature

        'Begin modifications
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pEditor.StartOperation()
        ' Each field write is its own edit operation named Modify Feature, so one RunMode call can
        ' add several undo steps. Mode 3 adds at least five: the move, LAT, LON, RIM_DIA and FLAG.
        pFeature.Value(iFieldIndex) = Value
        pFeature.Store()
        pEditor.StopOperation("Modify Feature")
        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

    End Sub

    ''' <summary>
    ''' Sets FieldName to Value on every selected feature, with one edit operation per feature, so
    ''' three selected features make three undo steps. A missing field returns silently, and an
    ''' empty selection makes the loop run zero times (0 To -1). pFlayer must not be Nothing.
    ''' </summary>
    Public Sub AssignFlagFieldValue(ByVal pFlayer As IFeatureLayer, ByVal FieldName As String, ByVal Value As Integer)

        Dim iFieldIndex As Integer
        Dim pEditor As IEditor
        Dim pFeatClass As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pFields As IFields
        Dim pFSelect As IFeatureSelection
        Dim loop_var As Integer

        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pFeatClass = pFlayer.FeatureClass
        pFields = pFeatClass.Fields
        pFSelect = pFlayer
        pFCursor = Nothing

        'Determine FieldIndex from FieldName
        iFieldIndex = pFields.FindField(FieldName)

        'Exit if the field does not exist
        If iFieldIndex = -1 Then
            Exit Sub
        End If

        'Begin processes
        pFSelect.SelectionSet.Search(Nothing, False, pFCursor)
        pFeature = pFCursor.NextFeature

        'Assign the value to all selected features
        For loop_var = 0 To pFSelect.SelectionSet.Count - 1
            ' The cursor is advanced after each store, so the loop walks the selection in cursor
            ' order.
            pFeature.Value(iFieldIndex) = Value
            pEditor.StartOperation()
            pFeature.Store()
            pEditor.StopOperation("Modify Feature")
            pFeature = pFCursor.NextFeature
        Next

        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

    End Sub

    ''' <summary>
    ''' Returns True only for exactly one selected feature, with a different message for none and
    ''' for several. AssignFieldValue, MovePoint, MovePointAlongPLine and CheckBeforeLink call it
    ''' before reading the first cursor row.
    ''' </summary>
    Public Function CheckSelectionIs1(ByVal Flayer As IFeatureLayer) As Boolean

        'Declare variables
        Dim pFSelect As IFeatureSelection
        Dim pSelectedSet As ISelectionSet

        'Initialize variables
        pFSelect = Flayer
        pSelectedSet = pFSelect.SelectionSet

        'If <1 selected then show an informational message
        If pSelectedSet.Count < 1 Then
            MsgBox("1 feature needs to be selected.", MsgBoxStyle.Exclamation, "No Feature Selected")
            Return False
        End If

        'If >1 selected then show an informational message
        If pSelectedSet.Count > 1 Then
            MsgBox("Only 1 feature needs to be selected.", MsgBoxStyle.Exclamation, "More than 1 Feature Selected")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fits the outline points with two least-squares lines, y on x and x on y, evaluates each
    ''' across the matching side of the outline's envelope, and keeps the longer as the major axis.
    ''' Coordinates are expected in the planar system pTMSpatRef. pPolyGeom is then projected in
    ''' place to the map system and returned as pEAPtColl together with the densified axis.
    ''' </summary>
    Public Function MultiPPolygon(ByVal pPointColl As IPointCollection, ByVal pPolyGeom As IGeometry, _
                                  ByVal pTMSpatRef As ISpatialReference) As BPOLYG
        Dim xAvg As Double
        Dim yAvg As Double
        Dim vrx As Double
        Dim vry As Double
        Dim diffx As Double
        Dim diffy As Double
        Dim voxy As Double
        Dim Num As Long
        Dim pPtCoord As IPoint
        Dim pEditor As IEditor
        Dim loop_var As Integer
        Dim xSigma As Double
        Dim ySigma As Double
        Dim xSqSum As Double
        Dim ySqSum As Double
        Dim m As Double
        Dim h As Double
        Dim b As Double
        Dim g As Double
        Dim Ox As Double
        Dim Oy As Double
        Dim Envelope As IEnvelope
        Dim MinX As Double
        Dim MaxX As Double
        Dim LowY As Double
        Dim HiY As Double
        Dim UMinX As Double
        Dim UMaxX As Double
        Dim ULowY As Double
        Dim UHiY As Double
        Dim pLowPoint As IPoint
        Dim pHiPoint As IPoint
        Dim pULowPoint As IPoint
        Dim pUHiPoint As IPoint
        Dim LLine As ILine
        Dim UPLine As ILine
        Dim pMajAxis As IPolyline
        Dim pEAPtColl As IPointCollection
        Dim BPOLYGON As BPOLYG

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Determine first independent variable
        Num = pPointColl.PointCount

        ' The first pass sums x, y and x·y for the means below. An empty collection divides by
        ' zero and gives NaN means.
        For loop_var = 0 To (pPointColl.PointCount - 1)

            pPtCoord = pPointColl.Point(loop_var)
            vrx = pPtCoord.X
            vry = pPtCoord.Y

            xAvg = xAvg + vrx
            yAvg = yAvg + vry

            voxy = voxy + (vrx * vry)

        Next loop_var

        xAvg = xAvg / Num
        yAvg = yAvg / Num

        For loop_var = 0 To (pPointColl.PointCount - 1)

            pPtCoord = pPointColl.Point(loop_var)
            vrx = pPtCoord.X
            vry = pPtCoord.Y

            diffx = vrx - xAvg
            diffy = vry - yAvg

            xSigma = xSigma + (diffx ^ 2)
            ySigma = ySigma + (diffy ^ 2)

        Next loop_var

        ' The sample standard deviations divide by Num - 1. Squaring them and multiplying back by
        ' Num - 1 recovers the plain sums of squared deviations, Sxx and Syy. A single point gives
        ' 0/0, which is NaN.
        xSigma = Math.Sqrt(xSigma / (Num - 1))
        ySigma = Math.Sqrt(ySigma / (Num - 1))

        xSqSum = (Num - 1) * (xSigma ^ 2)
        ySqSum = (Num - 1) * (ySigma ^ 2)

        ' Ox and Oy are the same value, Sxy = Σxy − n·x̄·ȳ.
        Ox = voxy - (Num * xAvg * yAvg)
        Oy = voxy - (Num * yAvg * xAvg)

        ' The slopes are m = Sxy/Sxx for y on x and h = Sxy/Syy for x on y, and the intercepts
        ' make each line pass through the mean point. For (0,0), (1,1), (2,2): the means are 1,
        ' Σxy = 5, Sxy = 2 and Sxx = Syy = 2, so m = h = 1 and b = g = 0. Points sharing one X
        ' make Sxx zero and m infinite.
        m = Ox / xSqSum
        h = Oy / ySqSum

        b = yAvg - (m * xAvg)
        g = xAvg - (h * yAvg)

        ' The y-on-x line is evaluated at the envelope's XMin and XMax, and the x-on-y line at its
        ' YMin and YMax.
        Envelope = pPolyGeom.Envelope
        MinX = Envelope.XMin
        MaxX = Envelope.XMax
        LowY = (m * MinX) + b
        HiY = (m * MaxX) + b

        Envelope = pPolyGeom.Envelope
        ULowY = Envelope.YMin
        UHiY = Envelope.YMax
        UMinX = (h * ULowY) + g
        UMaxX = (h * UHiY) + g


        LLine = New Line
        pLowPoint = New Point
        pLowPoint.PutCoords(MinX, LowY)
        LLine.FromPoint = pLowPoint

        pHiPoint = New Point
        pHiPoint.PutCoords(MaxX, HiY)
        LLine.ToPoint = pHiPoint


        UPLine = New Line
        pULowPoint = New Point
        pULowPoint.PutCoords(UMinX, ULowY)
        UPLine.FromPoint = pULowPoint

        pUHiPoint = New Point
        pUHiPoint.PutCoords(UMaxX, UHiY)
        UPLine.ToPoint = pUHiPoint

        pMajAxis = New Polyline

        ' The longer of the two envelope-clipped lines becomes the major axis. On a tie, the
        ' x-on-y line is chosen.
        If LLine.Length > UPLine.Length Then
            pMajAxis.FromPoint = LLine.FromPoint
            pMajAxis.ToPoint = LLine.ToPoint
        Else
            pMajAxis.FromPoint = UPLine.FromPoint
            pMajAxis.ToPoint = UPLine.ToPoint
        End If

        ' pEAPtColl refers to the same object as pPolyGeom, so projecting pPolyGeom also changes
        ' the returned point collection and the caller's geometry.
        pEAPtColl = pPolyGeom
        pPolyGeom.SpatialReference = pTMSpatRef
        pPolyGeom.Project(pEditor.Map.SpatialReference)

        ' Densifying to segments of at most one 360th of the axis length (a 720 m axis gives 2 m
        ' steps) makes the projected axis carry many intermediate vertices instead of two.
        pMajAxis.Densify((pMajAxis.Length / 360), 0)

        pMajAxis.SpatialReference = pTMSpatRef
        pMajAxis.Project(pEditor.Map.SpatialReference)

        BPOLYGON.Polyline = pMajAxis
        BPOLYGON.pEAPtColl = pEAPtColl

        MultiPPolygon = BPOLYGON

    End Function

    ''' <summary>
    ''' Computes the circle through three points given in the planar system pTMSpatRef. It returns
    ''' the circle as a 361-vertex polygon projected to the map system, with a diameter line through
    ''' the centre and the point left in pEOPoint after reordering. Vertical chords that reordering
    ''' cannot avoid, or two horizontal chords, return an empty B3PTCR. Exceptions show a message
    ''' and return Nothing members.
    ''' </summary>
    Public Function ThreePtCircle(ByVal pPointColl As IPointCollection4, ByVal pTMSpatRef As ISpatialReference, _
                                  ByVal pSpatRef As ISpatialReference) As B3PTCR
        Dim pEditor As IEditor
        Dim pMinorAxis As IPolyline
        Dim pAEDSpatialRef As ISpatialReference
        Dim pPtColl As IPointCollection4
        Dim angle As Double
        Dim theta As Double
        Dim TY As Double
        Dim FX As Double
        Dim FY As Double
        Dim VX As Double
        Dim VY As Double
        Dim AB As Double
        Dim AC As Double
        Dim BC As Double
        Dim s As Double
        Dim CenterY As Double
        Dim CenterX As Double
        Dim pFPoint As IPoint
        Dim pEOPoint As IPoint
        Dim pLPoint As IPoint
        Dim iPoint As IPoint
        Dim Radius As Double
        Dim pCircle As IPolygon
        Dim B3C As B3PTCR
        Dim B3PN As B3PTCR

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        Try
            'Assign the three selected points
            pEOPoint = pPointColl.Point(0)
            pLPoint = pPointColl.Point(1)
            pFPoint = pPointColl.Point(2)

            'Reorder the points when two of them share an X or Y coordinate
            If pEOPoint.X = pLPoint.X Or pEOPoint.Y = pLPoint.Y Then
                ' When the first two points share an X or a Y coordinate, the second and third
                ' points are swapped.
                iPoint = pLPoint
                pLPoint = pFPoint
                pFPoint = iPoint
            End If

            '3 point calculations
            If pLPoint.X = pFPoint.X Then
                ' When the second chord is vertical, the first and second points are swapped
                ' instead.
                iPoint = pEOPoint
                pEOPoint = pLPoint
                pLPoint = iPoint
            End If

            ' TY and FY are the slopes of the first-to-second and second-to-third chords. A
            ' vertical chord that remains returns the empty structure.
            If pEOPoint.X <> pLPoint.X Then
                TY = (pLPoint.Y - pEOPoint.Y) / (pLPoint.X - pEOPoint.X)
            Else
                ThreePtCircle = B3C
                Exit Function
            End If

            If pLPoint.X <> pFPoint.X Then
                FY = (pFPoint.Y - pLPoint.Y) / (pFPoint.X - pLPoint.X)
            Else
                ThreePtCircle = B3C
                Exit Function
            End If


            ' Two horizontal chords mean three points on one horizontal line, which no circle
            ' passes through.
            If TY = 0 And FY = 0 Then
                ThreePtCircle = B3C
                Exit Function
            End If

            ' The centre comes from the two perpendicular bisectors: x = [TY·FY·(y1 − y3) + FY·(x1
            ' + x2) − TY·(x2 + x3)] / (2·(FY − TY)). For (0,0), (1,1), (2,0): TY = 1, FY = −1 and
            ' x = (0 − 1 − 3)/(−4) = 1. The first chord's bisector then gives y = −(1 − 0.5)/1 +
            ' 0.5 = 0, so the centre is (1,0).
            CenterX = ((TY * FY * (pEOPoint.Y - pFPoint.Y)) + _
                 (FY * (pEOPoint.X + pLPoint.X)) - (TY * (pLPoint.X + pFPoint.X))) / (2 * (FY - TY))

            ' The y coordinate uses the bisector of a chord with a non-zero slope, so the division
            ' by the slope is defined.
            If TY <> 0 Then
                CenterY = ((((-1) * ((CenterX - ((pEOPoint.X + pLPoint.X) / 2)) / TY)) + ((pEOPoint.Y + pLPoint.Y) / 2)))
            Else
                CenterY = ((((-1) * ((CenterX - ((pLPoint.X + pFPoint.X) / 2)) / FY)) + ((pLPoint.Y + pFPoint.Y) / 2)))
            End If

            iPoint = New Point
            iPoint.PutCoords(CenterX, CenterY)

            AB = Math.Sqrt(((pEOPoint.X - pLPoint.X) * (pEOPoint.X - pLPoint.X)) + _
                           ((pEOPoint.Y - pLPoint.Y) * (pEOPoint.Y - pLPoint.Y)))
            BC = Math.Sqrt(((pLPoint.X - pFPoint.X) * (pLPoint.X - pFPoint.X)) + _
                           ((pLPoint.Y - pFPoint.Y) * (pLPoint.Y - pFPoint.Y)))
            AC = Math.Sqrt(((pFPoint.X - pEOPoint.X) * (pFPoint.X - pEOPoint.X)) + _
                           ((pFPoint.Y - pEOPoint.Y) * (pFPoint.Y - pEOPoint.Y)))

            ' The radius is the product of the sides over four times the triangle's area from
            ' Heron's formula. In the example the sides are √2, √2 and 2, s = √2 + 1, the area is
            ' 1 and the radius is 4/4 = 1.
            s = ((AB + BC + AC) / 2)
            Radius = (AB * BC * AC) / (4 * (Math.Sqrt(s * (s - AB) * (s - BC) * (s - AC))))

            pPtColl = New Polygon
            theta = 0

            ' Theta runs from 0 to 360 in whole degrees, giving 361 vertices. FX and FY reduce to
            ' R·|cos θ| and R·|sin θ|, and the quadrant tests restore their signs. The rotation by
            ' ToRad(0) leaves them unchanged before they are offset by the centre.
            Do While theta <= 360
                angle = ToRad(theta)
                FX = Math.Sqrt(((Radius ^ 2) * (Radius ^ 2)) / ((Radius ^ 2) + ((Radius ^ 2) * (Math.Tan(angle) ^ 2))))
                FY = Math.Sqrt(((Radius ^ 2) * ((Radius ^ 2) - (FX ^ 2))) / (Radius ^ 2))

                'Move quadrat coordinates to respective sections within the plane
                If theta >= 90 And theta < 180 Then
                    FX = (-1) * FX
                ElseIf theta >= 180 And theta < 270 Then
                    FX = (-1) * FX
                    FY = (-1) * FY
                ElseIf theta >= 270 Then
                    FY = (-1) * FY
                End If

                'Read coordinates into circle geometry
                VX = (FX * Math.Cos(ToRad(0))) - (FY * Math.Sin(ToRad(0)))
                VY = (FX * Math.Sin(ToRad(0))) + (FY * Math.Cos(ToRad(0)))
                pLPoint = New Point
                pLPoint.X = VX + iPoint.X
                pLPoint.Y = VY + iPoint.Y
                pPtColl.AddPoint(pLPoint)

                theta = theta + 1

            Loop

            ' The circle is labelled with the planar system and projected to the map system.
            pCircle = pPtColl
            pCircle.SpatialReference = pTMSpatRef
            pCircle.Project(pEditor.Map.SpatialReference)

            ' The centre is projected to pSpatRef and becomes the origin of a local azimuthal
            ' equidistant system. The chosen rim point is projected into that system from the
            ' planar one, and the centre from pSpatRef, so the centre lands at the origin.
            iPoint.SpatialReference = pTMSpatRef
            iPoint.Project(pSpatRef)

            pAEDSpatialRef = CreateAzEquiDistPCS(iPoint, GetGCS(pEditor.Map.SpatialReference))
            pEOPoint.SpatialReference = pTMSpatRef
            pEOPoint.Project(pAEDSpatialRef)

            iPoint.SpatialReference = pSpatRef
            iPoint.Project(pAEDSpatialRef)

            ' ExtendDLine extends the centre-to-rim radius backwards through the centre, giving a
            ' full diameter. The line is densified to about 360 segments and projected to the map
            ' system.
            pMinorAxis = ExtendDLine(iPoint, pEOPoint)
            pMinorAxis.SpatialReference = pAEDSpatialRef
            pMinorAxis.Densify(pMinorAxis.Length / 360, 0)
            pMinorAxis.Project(pEditor.Map.SpatialReference)

            B3C.Polygon = pCircle
            B3C.Polyline = pMinorAxis
            ThreePtCircle = B3C

        Catch ex As Exception

            MsgBox("Unable to generate geometry." & vbNewLine & vbNewLine & _
                  "Make sure the attempted operation does not take place near the end of the coodinate system:" & _
                  vbNewLine & vbTab & "e.g. 180 degree boundary.", _
                  MsgBoxStyle.Exclamation, "Operation Error")

            B3PN.Polygon = Nothing
            B3PN.Polyline = Nothing
            ThreePtCircle = B3PN

        End Try

    End Function

    ''' <summary>
    ''' Fits a rotated ellipse to points in the planar system pTMSpatRef and returns it as a
    ''' 361-vertex polygon in map coordinates. It also returns an axis line, the minor axis in mode
    ''' 8 or when g_CraterHMode2 is 8 and the major axis otherwise, together with the major-axis
    ''' azimuth AMJAxAzim. Exceptions show a message and return Nothing members.
    ''' </summary>
    Public Function SixPtEllipse(ByVal pPointColl As IPointCollection4, ByVal pTMSpatRef As ISpatialReference, _
                                 ByVal pSpatRef As ISpatialReference) As B6PTEL
        Dim pEditor As IEditor
        Dim pLPoint As IPoint
        Dim pSAAPoint As IPoint
        Dim AEDSpatRef As ISpatialReference
        Dim loop_var As Integer
        Dim cx As Double
        Dim cy As Double
        Dim dx As Double
        Dim dy As Double
        Dim dxy As Double
        Dim dsq As Double
        Dim dsqxy As Double
        Dim sqdiff As Double
        Dim e As Double
        Dim dxsq As Double
        Dim dysq As Double
        Dim aJ As Double
        Dim aI As Double
        Dim RotAngle As Double
        Dim VZ As Double
        Dim VX As Double
        Dim VY As Double
        Dim x As Double
        Dim theta As Double
        Dim cAzim As Double
        Dim dx2 As Double
        Dim dy2 As Double
        Dim dxSqr As Double
        Dim dySqr As Double
        Dim MajorA As Double
        Dim MNAxAz As Double
        Dim eAzimuth As Double
        Dim MinorC As Double
        Dim MajorC As Double
        Dim sAzim As Double
        Dim AMJAxAzim As Double
        Dim iPoint As New Point
        Dim pTanPoint As IConstructPoint
        Dim pEll As IPolygon
        Dim pEllPts As IPointCollection4
        Dim DLine As IPolyline
        Dim B6RV As B6PTEL

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        Try
            ' The first pass averages the vertices into the centre pSAAPoint. A closed input ring
            ' counts its repeated first vertex twice.
            For loop_var = 0 To (pPointColl.PointCount - 1)
                VX = pPointColl.Point(loop_var).X
                VY = pPointColl.Point(loop_var).Y
                cx = cx + VX
                cy = cy + VY
            Next loop_var

            pSAAPoint = New Point
            pSAAPoint.X = cx / pPointColl.PointCount
            pSAAPoint.Y = cy / pPointColl.PointCount

            ' The second pass accumulates Σdx², Σdy² and Σdx·dy about the centre. These sums set
            ' the rotation and the axis lengths.
            For loop_var = 0 To (pPointColl.PointCount - 1)
                dx = pPointColl.Point(loop_var).X - pSAAPoint.X
                dy = pPointColl.Point(loop_var).Y - pSAAPoint.Y
                dxy = dxy + dx
                dsq = dsq + dy
                dxsq = dxsq + (dx ^ 2)
                dysq = dysq + (dy ^ 2)
                dsqxy = dsqxy + (dx * dy)
            Next loop_var

            aJ = 2 * dsqxy
            aI = dxsq - dysq
            sqdiff = (dxsq - dysq) ^ 2
            sqdiff = sqdiff + 4 * (dsqxy ^ 2)

            ' The rotation e is the arctangent of ((Σdx² − Σdy²) + sqrt((Σdx² − Σdy²)² +
            ' 4(Σdxdy)²)) / (2Σdxdy). Uncorrelated points (Σdxdy = 0) give e = 0, and a negative e
            ' is shifted by π/2 into the range 0 to π/2.
            If Math.Abs(aJ) > 0 Then
                e = Math.Atan((aI + Math.Sqrt(sqdiff)) / aJ)
            Else
                e = 0
            End If

            If e < 0 Then e = e + (Pi / 2)

            sAzim = Math.Sin(e)
            cAzim = Math.Cos(e)
            ' dx2 and dy2 are the semi-axes along the rotated axes. Each is the square root of the
            ' deviation sums resolved along one axis, scaled by the fixed factors in the
            ' expression.
            dx2 = Math.Sqrt(2) * Math.Sqrt(((dxsq * (cAzim ^ 2)) + _
                                  (-2 * dsqxy * sAzim * cAzim) + (dysq * (sAzim ^ 2))) / (2 - 1)) * 0.4
            dy2 = Math.Sqrt(2) * Math.Sqrt(((dxsq * (sAzim ^ 2)) + _
                                  (2 * dsqxy * sAzim * cAzim) + (dysq * (cAzim ^ 2))) / (2 - 1)) * 0.4

            ' MajorA is derived from e, and ToRad reads it as degrees to give the rotation
            ' RotAngle that every ellipse vertex receives.
            MajorA = 360 - (e * 57.2957795)

            pEllPts = New Polygon
            dxSqr = (dx2 ^ 2)
            dySqr = (dy2 ^ 2)
            RotAngle = ToRad(MajorA)

            ' One vertex is made per degree. VX = a·b / sqrt(b² + a²·tan²θ), VY follows from the
            ' ellipse equation, and the signs are restored per quadrant. Each vertex is then
            ' rotated by RotAngle and shifted to the centre. With a = 2, b = 1 and θ = 0, VX = 2
            ' and VY = 0.
            For loop_var = 0 To 360
                theta = ToRad(loop_var)

                VX = Math.Sqrt((dxSqr * dySqr) / (dySqr + (dxSqr * ((Math.Tan(theta)) ^ 2))))
                VY = Math.Sqrt((dySqr * (dxSqr - (VX ^ 2))) / dxSqr)

                If loop_var >= 90 And loop_var < 180 Then
                    VX = (-1) * VX
                ElseIf loop_var >= 180 And loop_var < 270 Then
                    VX = (-1) * VX
                    VY = (-1) * VY
                ElseIf loop_var >= 270 Then
                    VY = (-1) * VY
                End If

                x = VX * Math.Cos(RotAngle) - VY * Math.Sin(RotAngle)
                VZ = VX * Math.Sin(RotAngle) + VY * Math.Cos(RotAngle)

                iPoint = New Point
                iPoint.X = x + pSAAPoint.X
                iPoint.Y = VZ + pSAAPoint.Y
                pEllPts.AddPoint(iPoint)
            Next loop_var

            'Rotate the azimuth 90 degrees when the X semi-axis is the larger one
            AMJAxAzim = 360 - MajorA
            ' Subtracting 180 after the 90-degree rotation keeps the azimuth at or below 360; 300
            ' + 90 = 390 becomes 210.
            If dx2 > dy2 Then
                AMJAxAzim = AMJAxAzim + 90
                If AMJAxAzim > 360 Then
                    AMJAxAzim = AMJAxAzim - 180
                End If
            End If


            'This block of code plots a line in the forward azimuth of the extrapolated minor axis
            If AMJAxAzim < 90 Then
                ' The minor-axis direction is derived from the major azimuth: 30 gives 60, and 120
                ' gives 360 − 30 = 330. An azimuth of exactly 90 matches neither test and leaves
                ' MNAxAz at 0.
                MNAxAz = 90 - AMJAxAzim
            End If

            If AMJAxAzim > 90 Then
                MNAxAz = 360 - (AMJAxAzim - 90)
            End If

            ' The centre is copied into pLPoint so it can be projected without moving pSAAPoint.
            eAzimuth = ToRad(MNAxAz)
            pTanPoint = New Point
            pLPoint = New Point
            pLPoint.PutCoords(pSAAPoint.X, pSAAPoint.Y)

            ' MajorC and MinorC are the larger and smaller semi-axes, in the planar system's
            ' units. They serve as the construction distances below.
            If dx2 > dy2 Then
                MajorC = dx2
                MinorC = dy2
            Else
                MajorC = dy2
                MinorC = dx2
            End If

            sAzim = AMJAxAzim
            pEll = pEllPts
            pEll.SpatialReference = pTMSpatRef
            pEll.Project(pEditor.Map.SpatialReference)

            ' The centre goes from the planar system to pSpatRef to anchor a local azimuthal
            ' equidistant system. It is then projected into that system, where it sits at the
            ' origin.
            pLPoint.SpatialReference = pTMSpatRef
            pLPoint.Project(pSpatRef)

            AEDSpatRef = CreateAzEquiDistPCS(pLPoint, GetGCS(pEditor.Map.SpatialReference))
            pLPoint.SpatialReference = pSpatRef
            pLPoint.Project(AEDSpatRef)

            ' ConstructAngleDistance measures the angle in radians from the positive X axis. The
            ' minor-axis case adds a quarter turn and uses the minor semi-axis; otherwise the
            ' major semi-axis is laid along eAzimuth.
            If g_CraterHMode = 8 Or g_CraterHMode2 = 8 Then
                pTanPoint.ConstructAngleDistance(pLPoint, eAzimuth + ToRad(90), MinorC)
            Else
                pTanPoint.ConstructAngleDistance(pLPoint, eAzimuth, MajorC)
            End If

            ' ExtendDLine turns the centre-to-tip segment into a full axis through the centre. The
            ' axis is densified to about 360 segments before projection to the map system.
            DLine = ExtendDLine(pLPoint, pTanPoint)
            DLine.SpatialReference = AEDSpatRef
            DLine.Densify(DLine.Length / 360, 0)
            DLine.Project(pEditor.Map.SpatialReference)

            B6RV.Polygon = pEll
            B6RV.Polyline = DLine
            B6RV.SMajAxisAzim = sAzim

            SixPtEllipse = B6RV

        Catch ex As Exception

            MsgBox("Unable to generate geometry." & vbNewLine & vbNewLine & _
                  "Make sure the attempted operation does not take place near the end of the coodinate system:" & _
                  vbNewLine & vbTab & "e.g. 180 degree boundary.", _
                  MsgBoxStyle.Exclamation, "Operation Error")

            B6RV.Polygon = Nothing
            B6RV.Polyline = Nothing
            B6RV.SMajAxisAzim = Nothing
            SixPtEllipse = B6RV
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Returns a polyline from the reflection of TanPoint through Center to TanPoint, twice the
    ''' original length. QueryPoint with a negative distance and tangent extension finds the point
    ''' that far before the start. For Center (0,0) and TanPoint (3,4), the length is 5, the new
    ''' start is (-3,-4) and the line is 10 long.
    ''' </summary>
    Public Function ExtendDLine(ByVal Center As IPoint, ByVal TanPoint As IPoint) As IPolyline
        Dim GLine As IPolyline
        Dim PLine As IPoint

        GLine = New PolylineClass
        GLine.FromPoint = Center
        GLine.ToPoint = TanPoint
        PLine = New PointClass
        GLine.QueryPoint(esriSegmentExtension.esriExtendTangents, -(GLine.Length), False, PLine)
        GLine.FromPoint = PLine

        ExtendDLine = GLine

    End Function

    ''' <summary>
    ''' Adds a hollow polygon with a blue outline of width 0.4 to the active view's graphics
    ''' container and redraws only the graphics phase. The geometry is drawn in whatever system it
    ''' carries.
    ''' </summary>
    Public Sub CreatePolygonGraphic(ByVal pPolyGeom As IGeometry)

        Dim pColor As IRgbColor
        Dim pElement As IElement
        Dim pFEle As IFillShapeElement
        Dim pDoc As IDocument
        Dim pMxDoc As IMxDocument
        Dim pSymbol As ISimpleFillSymbol
        Dim pLSym As ISimpleLineSymbol

        pDoc = g_App.Document
        pMxDoc = pDoc
        pColor = New RgbColor
        pColor.RGB = RGB(0, 0, 255)

        pElement = New PolygonElement
        pElement.Geometry = pPolyGeom

        pLSym = New SimpleLineSymbol
        With pLSym
            .Color = pColor
            .Style = esriSimpleLineStyle.esriSLSSolid
            .Width = 0.4
        End With

        pSymbol = New SimpleFillSymbol
        With pSymbol
            .Style = esriSimpleFillStyle.esriSFSHollow
            .Outline = pLSym
        End With

        pFEle = pElement
        pFEle.Symbol = pSymbol

        pMxDoc.ActiveView.GraphicsContainer.AddElement(pFEle, 0)
        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Line counterpart of CreatePolygonGraphic, drawn as a red solid line of width 0.4 and
    ''' followed by the same graphics-only refresh.
    ''' </summary>
    Public Sub CreatePolylineGraphic(ByVal pPLine As IPolyline)
        'Red style graphic

        Dim pColor As IRgbColor
        Dim pElement As IElement
        Dim pLineEle As ILineElement
        Dim pDoc As IDocument
        Dim pMxDoc As IMxDocument
        Dim pLSym As ISimpleLineSymbol

        pDoc = g_App.Document
        pMxDoc = pDoc
        pColor = New RgbColor
        pColor.RGB = RGB(255, 0, 0)

        pLSym = New SimpleLineSymbol
        With pLSym
            .Color = pColor
            .Style = esriSimpleLineStyle.esriSLSSolid
            .Width = 0.4
        End With

        pLineEle = New LineElement
        pLineEle.Symbol = pLSym

        pElement = pLineEle
        pElement.Geometry = pPLine

        pMxDoc.ActiveView.GraphicsContainer.AddElement(pElement, 0)
        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Draws a red line graphic in the same style as CreatePolylineGraphic. The polyline is
    ''' assigned through an IPointCollection reference to the same object.
    ''' </summary>
    Public Sub CreateDiaGraph(ByVal pLine As IPolyline)

        Dim pColor As IRgbColor
        Dim pElement As IElement
        Dim pPColl As IPointCollection
        Dim pLineEle As ILineElement
        Dim pDoc As IDocument
        Dim pMxDoc As IMxDocument
        Dim pLSym As ISimpleLineSymbol

        pDoc = g_App.Document
        pMxDoc = pDoc
        pColor = New RgbColor
        pColor.RGB = RGB(255, 0, 0)

        pLSym = New SimpleLineSymbol
        With pLSym
            .Color = pColor
            .Style = esriSimpleLineStyle.esriSLSSolid
            .Width = 0.4
        End With

        pLineEle = New LineElement
        pLineEle.Symbol = pLSym

        pElement = pLineEle
        pPColl = pLine
        pElement.Geometry = pPColl

        pMxDoc.ActiveView.GraphicsContainer.AddElement(pElement, 0)
        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Draws the bounding rectangle of the geometry as seen in pSpatRef. A clone is labelled with
    ''' the map system and projected to pSpatRef, and GetGeometryExtent reads its envelope and also
    ''' sets the extent globals that RunMode stores. GenerateExtent builds the rectangle back in map
    ''' coordinates, and it is drawn with a red outline. The caller's geometry is not modified.
    ''' </summary>
    Public Sub CreateExtentGraphic(ByVal pPolyGeom As IGeometry, ByVal pSpatRef As ISpatialReference)

        Dim pColor As IRgbColor
        Dim pElement As IElement
        Dim pFEle As IFillShapeElement
        Dim pDoc As IDocument
        Dim pMxDoc As IMxDocument
        Dim pEditor As IEditor
        Dim pGEXT As GEXT
        Dim pGeometry As IGeometry
        Dim pGeo As IGeometry
        Dim pClone As IClone
        Dim pSymbol As ISimpleFillSymbol
        Dim pLSym As ISimpleLineSymbol

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pDoc = g_App.Document
        pMxDoc = pDoc

        pColor = New RgbColor
        pColor.RGB = RGB(255, 0, 0)

        'Project geometry to the given spatial reference
        pClone = pPolyGeom
        pGeo = pClone.Clone
        pGeo.SpatialReference = pEditor.Map.SpatialReference
        pGeo.Project(pSpatRef)
        pGEXT = GetGeometryExtent(pGeo)
        pGeometry = GenerateExtent(pGEXT, pSpatRef)

        pElement = New PolygonElement
        pElement.Geometry = pGeometry

        pLSym = New SimpleLineSymbol
        With pLSym
            .Color = pColor
            .Style = esriSimpleLineStyle.esriSLSSolid
            .Width = 0.4
        End With

        pSymbol = New SimpleFillSymbol
        With pSymbol
            .Style = esriSimpleFillStyle.esriSFSHollow
            .Outline = pLSym
        End With

        pFEle = pElement
        pFEle.Symbol = pSymbol

        pMxDoc.ActiveView.GraphicsContainer.AddElement(pFEle, 0)
        pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Builds the corners (xmin,ymin), (xmax,ymin), (xmax,ymax) and (xmin,ymax), closes the ring
    ''' and densifies it to segments of at most one 360th of its perimeter. After projection from
    ''' pSpatRef to the map system, the edges are drawn through intermediate vertices rather than as
    ''' four straight lines.
    ''' </summary>
    Public Function GenerateExtent(ByVal EX As GEXT, ByVal pSpatRef As ISpatialReference) As IGeometry
        Dim pEditor As IEditor
        Dim pGEoPoly As IGeometry
        Dim pPoly As IPolygon
        Dim pPoint As IPoint
        Dim pPtColl As IPointCollection
        Dim pClone As IClone

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pPtColl = New Polygon
        pPoint = New Point

        pPoint.PutCoords(EX.EXmin, EX.EYmin)
        pPtColl.AddPoint(pPoint)
        pPoint.PutCoords(EX.EXmax, EX.EYmin)
        pPtColl.AddPoint(pPoint)
        pPoint.PutCoords(EX.EXmax, EX.EYmax)
        pPtColl.AddPoint(pPoint)
        pPoint.PutCoords(EX.EXmin, EX.EYmax)
        pPtColl.AddPoint(pPoint)

        pPoly = pPtColl
        pPoly.Close()
        pPoly.Densify((pPoly.Length / 360), 0)
        pClone = pPoly
        pGEoPoly = pClone.Clone
        pGEoPoly.SpatialReference = pSpatRef
        pGEoPoly.Project(pEditor.Map.SpatialReference)

        GenerateExtent = pGEoPoly

    End Function

    ''' <summary>
    ''' Besides returning the envelope bounds, writes them to the extent globals, which RunMode
    ''' copies into the extent fields and then zeroes. The values are in the geometry's current
    ''' system.
    ''' </summary>
    Public Function GetGeometryExtent(ByVal GeomExt As IGeometry) As GEXT
        Dim Ex As GEXT

        g_EXmin = GeomExt.Envelope.XMin
        g_EXmax = GeomExt.Envelope.XMax
        g_EYmin = GeomExt.Envelope.YMin
        g_EYmax = GeomExt.Envelope.YMax

        Ex.EXmin = GeomExt.Envelope.XMin
        Ex.EXmax = GeomExt.Envelope.XMax
        Ex.EYmin = GeomExt.Envelope.YMin
        Ex.EYmax = GeomExt.Envelope.YMax

        GetGeometryExtent = Ex

    End Function

    ''' <summary>
    ''' Iterative geodesic inverse on the ellipsoid with the given axes, returning the distance in
    ''' axis units divided by 1000. The arguments are degrees, latitude before longitude. Coincident
    ''' points show a message and return 0. On a sphere of radius 6,371,000 m, two equator points 1
    ''' degree apart converge at once to 6,371,000 · 0.0174533 ≈ 111,194.93 m, returned as
    ''' 111.19493.
    ''' </summary>
    Public Function GetGeodeticDistKm( _
                        ByVal Lat1 As Double, ByVal Lon1 As Double, _
                        ByVal Lat2 As Double, ByVal Lon2 As Double, _
                        ByVal semiMajorAxis As Double, ByVal semiMinorAxis As Double) As Double

        'From Thaddeus Vincenty, 1975, SURVEY REVIEW, Vol XXIII, No 176, April 1975, 88-93
        'Vincenty's formulas use latitude/longitude and are iterative; they are suited
        'to computations over large distances

        Dim a As Double
        ' Several variables are reused. e holds the flattening and later the B coefficient, f the
        ' second reduced latitude and later the C coefficient, and w the longitude on the
        ' auxiliary sphere and finally the distance. c and g are overwritten after the loop.
        Dim b As Double
        Dim e As Double

        Dim f, s, f0, g, h, w, y, i, ff As Double
        Dim k, l, m, n As Double
        Dim c As Double
        Dim d As Double
        Dim p As Double
        Dim dLon As Double
        Dim iter As Integer

        Dim TheDis As Double

        a = semiMajorAxis
        b = semiMinorAxis
        e = (a - b) / a       'flattening

        ' f0 and f are reduced latitudes, atan((1 − flattening)·tan φ), and k, l, m and n hold
        ' their sines and cosines. w starts at the longitude difference.
        f0 = System.Math.Atan((1 - e) * System.Math.Tan(ToRad(Lat1)))
        f = System.Math.Atan((1 - e) * System.Math.Tan(ToRad(Lat2)))
        dLon = ToRad(Lon2 - Lon1)

        k = System.Math.Sin(f0)
        l = System.Math.Cos(f0)
        m = System.Math.Sin(f)
        n = System.Math.Cos(f)
        w = dLon
        iter = 0

        Dim lamdaP As Double
        Dim ic As Double
        Try
            Do
                c = System.Math.Sin(w)
                y = System.Math.Cos(w)
                d = System.Math.Sqrt(((n * c) * (n * c)) + (l * m - k * n * y) * (l * m - k * n * y))
                ' d is sin σ. It is 0 for coincident points and also for exactly antipodal ones,
                ' and in both cases the function reports coincident points and returns 0.
                If (d = 0) Then
                    MsgBox("Coincident points", MsgBoxStyle.Critical, "Vincenty's Formula Error")
                    GetGeodeticDistKm = 0
                    Exit Function
                End If
                ' g is cos σ, s is σ, i is sin α, ff is cos² α and h is cos 2σm.
                g = k * m + l * n * y
                s = ATan2(d, g)
                i = (l * n * c) / d
                ff = 1 - (i * i)
                h = g - (2 * k * m / ff)
                If Double.IsNaN(h) Then h = 0 ' trig values in Vincenty's formulas are undefined on equatorial lines, so the term is replaced by zero

                ' f now holds the C correction, and w becomes the next longitude estimate, with
                ' lamdaP keeping the previous estimate for the convergence test.
                f = (e / 16) * ff * (4 + e * (4 - (3 * ff)))
                lamdaP = w
                ic = (2 * h * h) - 1
                w = dLon + (1 - f) * e * i * (s + f * d * (h + f * g * ic))
                'Test for convergence; iterate again while the change is higher than 10^-12
                If System.Math.Abs(w - lamdaP) <= 0.000000000001 Or iter >= 100 Then Exit Do
                ' Once the counter reaches 100, the loop ends with the last estimate and shows no
                ' message. Only an exception reaches the Catch.
                iter = iter + 1
            Loop
        Catch ex As Exception
            MsgBox("Formula failed to converge.", MsgBoxStyle.Critical, "Vincenty's Formula Error")
            Return 0
        End Try


        ' ff becomes u² = cos² α · (a² − b²)/b², and p is a shared part of the A series.
        ff = ff * (a * a - b * b) / (b * b)
        p = (-175 * ff) + 320

        ' c is A and e is B, g becomes Δσ, and the distance is b·A·(σ − Δσ). On a sphere u² = 0,
        ' so A = 1, B = 0 and the distance is R·σ.
        c = 1 + (ff / 16384) * (4096 + ff * (-768 + ff * p))
        e = (ff / 1024) * (256 + ff * (-128 + ff * (74 - 47 * ff)))
        g = e * d * (h + (e / 4) * (g * ic - (e / 6) * h * (-3 + 4 * d * d) * (-3 + 4 * h * h)))
        w = b * c * (s - g)

        ' The distance is rounded to 5 decimals in the axes' units before the division by 1000.
        TheDis = System.Math.Round(w, 5)
        Return TheDis / 1000

    End Function

    ''' <summary>
    ''' Returns True only when both link layers exist with polyline and point geometry respectively,
    ''' and the point layer has exactly one selected feature. The layer checks fail silently, while
    ''' the selection check shows CheckSelectionIs1's message. The polyline layer's selection is not
    ''' checked.
    ''' </summary>
    Public Function CheckBeforeLink() As Boolean

        Dim pLinkPolyl As IFeatureLayer
        Dim pLinkPoint As IFeatureLayer

        pLinkPolyl = GetEditLayerByName(g_sLinkPolyline)
        pLinkPoint = GetEditLayerByName(g_sLinkPoint)

        'The Link-Polyline layer must exist
        If pLinkPolyl Is Nothing Then
            CheckBeforeLink = False
            Exit Function
        End If

        'The Link-Polyline feature type must be a polyline layer
        If pLinkPolyl.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
            CheckBeforeLink = False
            Exit Function
        End If

        'The Link-Point layer must exist
        If pLinkPoint Is Nothing Then
            CheckBeforeLink = False
            Exit Function
        End If

        'The Link-Point feature type must be a point layer
        If pLinkPoint.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
            CheckBeforeLink = False
            Exit Function
        End If

        'The Link-Point layer must have one feature selected
        If CheckSelectionIs1(pLinkPoint) = False Then
            CheckBeforeLink = False
            Exit Function
        End If

        pLinkPolyl = Nothing
        pLinkPoint = Nothing

        CheckBeforeLink = True

    End Function

    ''' <summary>
    ''' Copies the link value of the single selected link point into the first feature returned from
    ''' the link polyline layer's selection, in one edit operation. A missing field on either side
    ''' returns without writing. CInt rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14,
    ''' and it throws on a null or on text that is not numeric.
    ''' </summary>
    Public Sub LinkFeatures()

        Dim pEditor As IEditor
        Dim pLinkPolyl As IFeatureLayer
        Dim pLinkPoint As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pFeatClass2 As IFeatureClass
        Dim pSelSet As ISelectionSet
        Dim pFeatureSelect As IFeatureSelection
        Dim pSelSet2 As ISelectionSet
        Dim pFeatureSelect2 As IFeatureSelection
        Dim FieldInd As Object
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim LayIndex As Integer


        'Initialize variables
        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pLinkPolyl = GetEditLayerByName(g_sLinkPolyline)
        pLinkPoint = GetEditLayerByName(g_sLinkPoint)

        pFeatureSelect = pLinkPolyl
        pSelSet = pFeatureSelect.SelectionSet
        pFeatureSelect2 = pLinkPoint
        pSelSet2 = pFeatureSelect2.SelectionSet

        pFeatClass = pLinkPoint.FeatureClass
        pFeatClass2 = pLinkPolyl.FeatureClass

        'Get the link value from the selected point
        pFeatureCursor = Nothing
        ' FieldInd is declared as Object, so the -1 comparisons and the index conversions are
        ' resolved at run time.
        FieldInd = pFeatClass.FindField(g_sLinkPointField)
        If FieldInd = -1 Then
            Exit Sub
        End If
        pFeatureSelect2.SelectionSet.Search(Nothing, False, pFeatureCursor)
        pFeature = pFeatureCursor.NextFeature
        LayIndex = CInt(pFeature.Value(CInt(FieldInd)))
        pFeatureCursor = Nothing

        'Transfer the value to the selected polyline
        'Select link field
        FieldInd = pFeatClass2.FindField(g_sLinkPolylineField)
        If FieldInd = -1 Then
            Exit Sub
        End If
        pFeatureSelect.SelectionSet.Search(Nothing, False, pFeatureCursor)
        pFeature = pFeatureCursor.NextFeature
        ' Only the first selected polyline receives the value, because the cursor is read once.
        pFeature.Value(CInt(FieldInd)) = LayIndex

        'Make modifications to the pFeature
        pEditor.StartOperation()
        pFeature.Store()
        pEditor.StopOperation("Modify Feature")
        pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)

        pLinkPolyl = Nothing
        pLinkPoint = Nothing

    End Sub

    ''' <summary>
    ''' Returns the editor's current target layer through its IEditLayers interface. ToolSelect
    ''' treats a Nothing result as a missing edit session or target.
    ''' </summary>
    Public Function GetTargetLayer() As IFeatureLayer

        Dim pEdit As IEditor
        Dim pELayers As IEditLayers

        pEdit = g_App.FindExtensionByName("ESRI Object Editor")
        pELayers = pEdit
        GetTargetLayer = pELayers.CurrentLayer

    End Function

    ''' <summary>
    ''' Enumerates every layer of the editor's map, descending into group layers, and returns the
    ''' first whose name matches case-insensitively, cast to IFeatureLayer. With no match it returns
    ''' Nothing, and with duplicate names the first in enumeration order wins.
    ''' </summary>
    Public Function GetEditLayerByName(ByVal strLayerName As String) As IFeatureLayer

        Dim pEditor As IEditor
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pEnumLayer As IEnumLayer

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")

        'Collect an enumerated list of layers from the current map
        pEnumLayer = pEditor.Map.Layers(Nothing, True)
        pEnumLayer.Reset()
        pLayer = pEnumLayer.Next
        Do While Not (pLayer Is Nothing)
            If UCase(pLayer.Name) = UCase(strLayerName) Then
                pFeatureLayer = pLayer
                GetEditLayerByName = pFeatureLayer
                Exit Function
            End If
            pLayer = pEnumLayer.Next
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the layer is Nothing or has no such field.
    ''' </summary>
    Public Function GetFieldByName(ByVal FieldName As String, ByVal pFLayer As IFeatureLayer) As IField
        If pFLayer Is Nothing Then
            Return Nothing
        End If

        'Declare variables
        Dim iFieldIndex As Long
        Dim pFClass As IFeatureClass
        Dim pField As IField
        Dim pFields As IFields

        pFClass = pFLayer.FeatureClass
        pFields = pFClass.Fields

        'Determine FieldIndex from FieldName
        iFieldIndex = pFClass.Fields.FindField(FieldName)
        If iFieldIndex = -1 Then
            Return Nothing
        End If
        pField = pFields.Field(iFieldIndex)

        GetFieldByName = pField

    End Function

    ''' <summary>
    ''' Finds the command with the UID below in the application's command bars and makes it the
    ''' current tool. ToolSelect, A_CheckEditLayer, AddField and AddFlagField call it to change the
    ''' active tool.
    ''' </summary>
    Public Sub SetSelectElementTool()

        Dim pUID As UID
        Dim pCI As ICommandItem

        pUID = New UIDClass
        pUID.Value = "{9EBF3A1E-D0C0-11D0-802D-0000F8037368}"
        pCI = g_App.Document.CommandBars.Find(pUID, False, False)
        g_App.CurrentTool = pCI
    End Sub

    ''' <summary>
    ''' Clears both graphic flags and redraws. Modes 6 and 7 edit the link layers rather than
    ''' pFlayer, so they refresh the whole view, while other modes redraw only pFlayer's geography.
    ''' The editor display is invalidated in both cases.
    ''' </summary>
    Public Sub ClearRefreshInvalidate(ByVal pFlayer As IFeatureLayer)

        Dim pEditor As IEditor
        Dim pDoc As IDocument
        Dim pMxDoc As IMxDocument

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        pDoc = g_App.Document
        pMxDoc = pDoc

        g_CreateGraphic = False
        g_CreateDiameterGraphic = False

        If g_CraterHMode >= 6 And g_CraterHMode <= 7 Then
            pMxDoc.ActiveView.Refresh()
            pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
        Else
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pFlayer, Nothing)
            pEditor.Display.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
        End If

    End Sub

    ''' <summary>
    ''' Returns the signed sum of SphericalTriangleArea2 over every segment and its component's
    ''' centroid, in the square of the radius units. Components come from ConnectedComponentBag, and
    ''' segment end points are read as longitude X and latitude Y in degrees. Curved segments count
    ''' as straight chords between their end points.
    ''' </summary>
    Public Function SphericalPolygonArea2(ByVal pPolygon As IPolygon, ByVal dblEquatorialRadius As Double, ByVal dblPolarRadius As Double) As Double

        'This function returns the spherical area of a polygon by summing the areas of the
        'triangles formed by each segment and the centroid of its connected component. It can be
        'applied to any planet|sphere by supplying the equatorial and polar radii of interest

        Dim dblArea As Double
        Dim dblTriangleArea As Double
        Dim lngCompID As Long
        Dim lngSegID As Long
        Dim pArea As IArea
        Dim pCentroid As IPoint
        Dim pGComColl As IGeometryCollection
        Dim pPoint1 As IPoint
        Dim pPoint2 As IPoint
        Dim pPoly4 As IPolygon4
        Dim pSegment As ISegment
        Dim pSegColl As ISegmentCollection

        Dim Order As Double

        pPoly4 = pPolygon
        pGComColl = pPoly4.ConnectedComponentBag
        For lngCompID = 0 To pGComColl.GeometryCount - 1
            pPoly4 = pGComColl.Geometry(lngCompID)
            pArea = pPoly4
            pCentroid = pArea.Centroid
            pSegColl = pPoly4
            ' Each triangle's sign depends on which side of its segment the centroid lies, so
            ' triangles of opposite sign offset each other in the sum.
            For lngSegID = 0 To pSegColl.SegmentCount - 1
                pSegment = pSegColl.Segment(lngSegID)
                pPoint1 = pSegment.FromPoint
                pPoint2 = pSegment.ToPoint
                dblTriangleArea = SphericalTriangleArea2(pPoint1, pPoint2, pCentroid, dblEquatorialRadius, dblPolarRadius, Order)
                dblArea = dblArea + dblTriangleArea
            Next lngSegID
        Next lngCompID

        SphericalPolygonArea2 = dblArea

    End Function

    ''' <summary>
    ''' Points are longitude X and latitude Y in degrees, and the result is in the square of the
    ''' radius units. dblMult only holds the sign internally; whatever is passed is overwritten.
    ''' With A = (0,0), B = (0,1) due north and C = (1,0) due east, the bearing to C exceeds the
    ''' bearing to B by π/2, so the sign is +1.
    ''' </summary>
    Public Function SphericalTriangleArea2(ByVal pPointA As IPoint, ByVal pPointB As IPoint, ByVal pPointC As IPoint, ByVal dblEquatorialRadius As Double, ByVal dblPolarRadius As Double, Optional ByVal dblMult As Double = 0) As Double

        'This function computes an effective radius from the equatorial and polar radii, then
        'computes the arc radians between the 3 applied vertices of one of the polygon's
        'triangle segments. From these central angles the spherical excess is computed
        'following L'Huilier's theorem and applied to the radius squared, yielding the area.
        'The result is negative when the triangle is traversed in the opposite direction.

        Dim dLat As Double
        Dim sideAB As Double
        Dim bearingAB As Double
        Dim sideBC As Double
        Dim bearingAC As Double
        Dim sideCA As Double
        Dim sphericalExcess As Double

        Dim X1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double

        Dim m As Double
        Dim ma As Double
        Dim mb As Double
        Dim Radius As Double

        'get the cube root of the squared equatorial radius times the polar radius
        Radius = (dblEquatorialRadius * dblEquatorialRadius * dblPolarRadius) ^ (1 / 3)

        'convert the coordinates to radians
        y1 = ToRad((pPointA.Y))
        y2 = ToRad((pPointB.Y))
        ' sideAB is the haversine central angle between A and B, and bearingAB is the initial
        ' bearing from A towards B, clockwise from north.
        dLat = y1 - y2
        X1 = ToRad((pPointA.X - pPointB.X))
        x2 = -X1
        'haversine: a = sin^2(dLat/2) + cos(lat p1) cos(lat p2) sin^2(dLon/2)
        m = System.Math.Sin(dLat / 2) ^ 2 + System.Math.Cos(y1) * System.Math.Cos(y2) * System.Math.Sin(X1 / 2) ^ 2
        ma = 2 * ATan2(System.Math.Sqrt(m), System.Math.Sqrt(1 - m))
        mb = ATan2(System.Math.Sin(-1 * X1) * System.Math.Cos(y2), System.Math.Cos(y1) * System.Math.Sin(y2) - System.Math.Sin(y1) * System.Math.Cos(y2) * System.Math.Cos(-1 * X1))
        sideAB = ma
        bearingAB = mb

        ' Side BC needs only its length; no bearing is taken from B.
        y1 = ToRad(pPointB.Y)
        y2 = ToRad(pPointC.Y)
        dLat = y1 - y2
        X1 = ToRad((pPointB.X - pPointC.X))
        m = System.Math.Sin(dLat / 2) ^ 2 + System.Math.Cos(y1) * System.Math.Cos(y2) * System.Math.Sin(X1 / 2) ^ 2
        ma = 2 * ATan2(System.Math.Sqrt(m), System.Math.Sqrt(1 - m))
        sideBC = ma

        ' With C first, the same formula yields side CA. Because y1 and y2 swap roles, it also
        ' yields the initial bearing from A towards C.
        y1 = ToRad((pPointC.Y))
        y2 = ToRad((pPointA.Y))
        dLat = y1 - y2
        X1 = ToRad((pPointC.X - pPointA.X))
        m = System.Math.Sin(dLat / 2) ^ 2 + System.Math.Cos(y1) * System.Math.Cos(y2) * System.Math.Sin(X1 / 2) ^ 2
        ma = 2 * ATan2(System.Math.Sqrt(m), System.Math.Sqrt(1 - m))
        sideCA = ma
        bearingAC = ATan2(System.Math.Sin(X1) * System.Math.Cos(y1), System.Math.Cos(y2) * System.Math.Sin(y1) - System.Math.Sin(y2) * System.Math.Cos(y1) * System.Math.Cos(X1))

        'limit -Pi to Pi => 0 to 2Pi
        If bearingAB < 0 Then bearingAB = bearingAB + (2 * Pi)
        If bearingAC < 0 Then bearingAC = bearingAC + (2 * Pi)

        'obtain the orientation from the azimuth difference (azimuth one minus azimuth two)

        Dim bearingDiff As Double
        ' A difference in (0, π], or one below −π, means C lies clockwise of B as seen from A and
        ' gives +1; any other difference gives −1. For bearings of 350° to B and 10° to C, the
        ' difference is −340°, whose magnitude exceeds 180°, so the sign is +1.
        bearingDiff = bearingAC - bearingAB
        If bearingDiff > 0 Then
            If bearingDiff > Pi Then
                dblMult = -1
            Else
                dblMult = 1
            End If
        Else
            If (System.Math.Abs(bearingDiff) > Pi) Then
                dblMult = 1
            Else
                dblMult = -1
            End If
        End If


        'Apply L'Huilier's formula for the area of a spherical triangle
        Dim semiPerimeter As Double
        Dim tanQuarterExcess As Double
        ' For an octant triangle with three 90° sides, s = 3π/4, and the tangent product
        ' tan(3π/8)·tan(π/8)³ ≈ 0.1716. Its root is 0.4142 = tan(π/8), so the excess is π/2 and
        ' the area is one eighth of 4πR².
        semiPerimeter = (sideAB + sideBC + sideCA) / 2
        tanQuarterExcess = System.Math.Sqrt(System.Math.Tan(semiPerimeter / 2) * System.Math.Tan((semiPerimeter - sideAB) / 2) * System.Math.Tan((semiPerimeter - sideBC) / 2) * System.Math.Tan((semiPerimeter - sideCA) / 2))

        sphericalExcess = System.Math.Atan(tanQuarterExcess) * 4

        SphericalTriangleArea2 = ((Radius ^ 2) * sphericalExcess * dblMult)

    End Function

    ''' <summary>
    ''' Sums GetGeodeticDistKm over every segment's end points, giving kilometres when the radii are
    ''' metres. Vertices are read as longitude X and latitude Y in degrees. Two consecutive
    ''' identical vertices make GetGeodeticDistKm show its coincident-points message and add 0.
    ''' </summary>
    Public Function SpheroidalPolylineLength2(ByVal pPolyline As IPolyline, ByVal dblEquatorialRadius As Double, ByVal dblPolarRadius As Double) As Double

        Dim dblStep As Double
        Dim dblTotalLength As Double
        Dim lngSegment As Long
        Dim pPoint1 As IPoint
        Dim pPoint2 As IPoint
        Dim pSegment As ISegment
        Dim pSegments As ISegmentCollection

        pSegments = pPolyline
        For lngSegment = 0 To pSegments.SegmentCount - 1
            pSegment = pSegments.Segment(lngSegment)
            pPoint1 = pSegment.FromPoint
            pPoint2 = pSegment.ToPoint
            dblStep = GetGeodeticDistKm(pPoint1.Y, pPoint1.X, pPoint2.Y, pPoint2.X, dblEquatorialRadius, dblPolarRadius)
            dblTotalLength = dblTotalLength + dblStep
        Next lngSegment

        SpheroidalPolylineLength2 = dblTotalLength

    End Function

    ''' <summary>
    ''' If the current tool has the name tested below while the mode is 8, g_CraterHMode2 becomes 6,
    ''' replacing an 8 left by mode 10. The current tool is then executed again.
    ''' </summary>
    Public Sub ReClickTool()

        If g_App.CurrentTool.Name = "VELVATECCraterHelperTools_By6PtEllipse" Then
            If g_CraterHMode = 8 Then
                g_CraterHMode2 = 6
            End If
        End If

        g_App.CurrentTool.Execute()

    End Sub

    Public Function ATan2(ByVal y As Double, ByVal x As Double) As Double
        'ATan2 returns a value in the closed range [-Pi to Pi] radians, corresponding to the angle of rotation between the positive X axis and the line running from coordinate {0,0) to pair {x,y)
        If x > 0 Then
            ' When x > 0, Atan is used directly. When x < 0, the result is measured back from π
            ' and signed by y, with y = 0 giving π. When x = 0, the result is ±π/2, or 0 when y is
            ' also 0. For y = 1 and x = −1, the result is 1·(π − π/4) = 3π/4.
            ATan2 = Math.Atan(y / x)
        ElseIf x < 0 Then
            If y = 0 Then
                ATan2 = Pi - Math.Atan(Math.Abs(y / x))
            Else
                ATan2 = Math.Sign(y) * (Pi - Math.Atan(Math.Abs(y / x)))
            End If
        ElseIf y = 0 Then
            ATan2 = 0
        Else
            ATan2 = Math.Sign(y) * Pi / 2
        End If
    End Function

    ''' <summary>
    ''' ToDeg(Pi) returns 180.
    ''' </summary>
    Public Function ToDeg(ByVal Value As Double) As Double
        ToDeg = Value * 180 / Pi
    End Function

    ''' <summary>
    ''' ToRad(180) returns Pi and ToRad(90) returns Pi/2.
    ''' </summary>
    Public Function ToRad(ByVal Value As Double) As Double
        ToRad = Value * Pi / 180
    End Function

    ''' <summary>
    ''' On success, also offers the INTERIOR_M, EJECTA_M and PRESERV fields through
    ''' A_FindMissingFields, and returns True whether or not the user adds them. On failure, shows a
    ''' message and switches tools before returning False.
    ''' </summary>
    Public Function A_CheckEditLayer(ByVal pFLayer As IFeatureLayer) As Boolean
        'Checks that the edit target is a point feature layer

        If pFLayer Is Nothing Then
            MsgBox("From the Editor toolbar: " & vbNewLine & vbNewLine & _
                        "No edit session or 'Target' layer missing.", MsgBoxStyle.Exclamation, "No Edit Session")
            SetSelectElementTool()
            A_CheckEditLayer = False
            Exit Function
        End If

        If pFLayer.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
            MsgBox("From the Editor toolbar: " & vbNewLine & vbNewLine & _
                        "Make sure the 'Target' layer is a point layer.", MsgBoxStyle.Exclamation, "Wrong Feature Type")
            SetSelectElementTool()
            A_CheckEditLayer = False
            Exit Function
        End If

        A_FindMissingFields(pFLayer)
        A_CheckEditLayer = True

    End Function

    ''' <summary>
    ''' The omitted length argument reaches AddField as 0, which is assigned to the string and
    ''' integer fields it creates.
    ''' </summary>
    Public Sub A_FindMissingFields(ByVal pFLayer As IFeatureLayer)

        AddField(pFLayer, g_fIntMorph, esriFieldType.esriFieldTypeString)
        AddField(pFLayer, g_fEjectMorph, esriFieldType.esriFieldTypeString)
        AddField(pFLayer, g_fPreserv, esriFieldType.esriFieldTypeInteger)

    End Sub

    ''' <summary>
    ''' Refreshes the layer's open attribute table window, which FindViaLayer looks up through a new
    ''' TableWindow object. With no window open, it returns without effect. When the window shows
    ''' only selected records and the layer has a selection, the window's selection is updated
    ''' before the refresh.
    ''' </summary>
    Public Sub UpdateAttWin(ByVal pFLayer As IFeatureLayer)

        If pFLayer Is Nothing Then
            Exit Sub
        End If

        'Update and refresh Attribute table to visible attribute table window
        Dim pFSelect As IFeatureSelection
        Dim pTWin2 As ITableWindow2
        pTWin2 = New TableWindowClass
        Dim pTWin As ITableWindow

        pTWin = pTWin2.FindViaLayer(pFLayer)
        If pTWin Is Nothing Then
            pTWin2 = Nothing
            Exit Sub
        End If

        pTWin2 = pTWin
        pFSelect = pFLayer

        'If "Show Selected Records" is on and features are selected, update the selection
        If pTWin2.ShowSelected = True And pFSelect.SelectionSet.Count <> 0 Then
            pTWin2.UpdateSelection(pFSelect.SelectionSet)
        End If
        pTWin2.Refresh()

    End Sub

    ''' <summary>
    ''' Does nothing outside an edit session. During one, it raises SelectionChanged on the map's
    ''' ISelectionEvents so that selection listeners re-read the edited values.
    ''' </summary>
    Public Sub UpdateEditAttWin()
        Dim pEditor As IEditor
        Dim pSelectionEvents As ISelectionEvents

        pEditor = g_App.FindExtensionByName("ESRI Object Editor")
        If pEditor.EditState = esriEditState.esriStateNotEditing Then
            Exit Sub
        End If

        'Update and refresh Attribute table to visible attribute table window
        pSelectionEvents = pEditor.Map
        If pSelectionEvents IsNot Nothing Then
            pSelectionEvents.SelectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Called at the end of RunMode. WaitForPendingFinalizers blocks until the finalizers queued by
    ''' the collection have run.
    ''' </summary>
    Private Sub CollectGarbage()
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
    End Sub

End Module
