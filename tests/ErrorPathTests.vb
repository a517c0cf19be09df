Imports ArcMap
Imports CraterHelperClassLibrary
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry

''' <summary>The checks and error paths that the jobs rest on.</summary>
Public Class ErrorPathTests

    ''' <summary>No mode, a target of the wrong type, missing link layer or field.</summary>
    <Fact>
    Public Sub CaptureToolsRefuseAndReturnToTheSelectTool()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="LAT LON"))
        Try
            ' Mode 0 is chosen first, so clearing the selection on the next line leaves the combo
            ' with no mode at all (SelectedIndex -1).
            ChooseMode(s, 0)
            Using d As New Dialogs()
                ModeCombo(s).SelectedIndex = -1
                ClickButton(s, "By Line")
                ChooseMode(s, 0)
                ' With the polyline layer Ejecta as the edit target, By Line is expected to be
                ' refused as the wrong feature type.
                s.Editor.SetCurrentLayer(Layer(s, "Ejecta"), 0)
                ClickButton(s, "By Line")
                s.Editor.SetCurrentLayer(Layer(s, "Craters"), 0)
                ChooseMode(s, 5)
                ClickButton(s, "By Polygon")
                ChooseMode(s, 6)
                ClickButton(s, "By Polygon")
                ' Linking is turned on with Ejecta as the target layer but no target field picked.
                Dim w As Control = OpenWindow(s)
                Find(Of CheckBox)(w, "chkLinkFeatures").Checked = True
                Pick(w, "cmbTLayer", "Ejecta")
                ClickButton(s, "By Polygon")
                ' Dialogs records captions in the order they appeared, so this checks which
                ' refusals occurred and also their sequence.
                Assert.Equal({"Mode Doesn't Exist", "Wrong Feature Type", "Wrong Feature Type", "No Target Layer", "No Target Layer Field"}, d.Captions)
            End Using
            ' After the refusals the current tool is the first item, the one SelectAt makes
            ' current to select features.
            Assert.Same(s.Items(0), s.App.CurrentTool)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>RIM_DIA needs exactly one selected crater; FLAG goes to every selected one.</summary>
    <Fact>
    Public Sub MeasuringNeedsExactlyOneSelectedFeature()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            ClickButton(s, "By Line")
            Using d As New Dialogs()
                ' Nothing is selected yet, so this first measuring drag gives No Feature Selected.
                Drag(s, Pixel(s, 137.1, -5.2), Pixel(s, 137.3, -5.0))
                SelectAt(s, Pixel(s, 137.2, -5.1))
                ' Shift state 1 adds crater 1 (137.45, -4.85) to crater 0, so two features are
                ' selected for the second drag.
                SelectAt(s, Pixel(s, 137.45, -4.85), 1)
                ClickButton(s, "By Line")
                Drag(s, Pixel(s, 137.1, -5.2), Pixel(s, 137.3, -5.0))
                Assert.Equal({"No Feature Selected", "More than 1 Feature Selected"}, d.Captions)
            End Using
            ' Neither refused measurement wrote RIM_DIA, yet FLAG, written empty by CraterFolder,
            ' is 1 on both selected craters.
            Assert.Equal({DBNull.Value, DBNull.Value}, {Value(s, "Craters", 0, "RIM_DIA"), Value(s, "Craters", 1, "RIM_DIA")})
            Assert.Equal({1, 1}, {CInt(Value(s, "Craters", 0, "FLAG")), CInt(Value(s, "Craters", 1, "FLAG"))})
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>A click without a drag, and too few points for each sketching tool, measure nothing.</summary>
    <Fact>
    Public Sub TooLittleInputMeasuresNothing()
        Dim s As Session = Open(CraterFolder(flag:=True, doubles:="RIM_DIA"))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            Dim p As Drawing.Point = Pixel(s, 137.3, -5.0)
            Using d As New Dialogs()
                For Each tool As String In {"By Line", "By Circle"}
                    ClickButton(s, tool)
                    ' Down and up on the same pixel with no move between them make a click without
                    ' a drag.
                    s.View.MouseDownAt(1, 0, p.X, p.Y)
                    s.View.MouseUpAt(1, 0, p.X, p.Y)
                Next
                ' Each count is one point short of what the tool needs: three for a polygon and
                ' for a 3-point circle, six for the ellipse and two for a line.
                For Each t As Tuple(Of String, Integer) In {Tuple.Create("By Polygon", 2), Tuple.Create("By 3Pt Circle", 2), Tuple.Create("By 6Pt Ellipse", 5), Tuple.Create("By MultiPoint Line", 1)}
                    ClickButton(s, t.Item1)
                    ' Points step 40 px right and alternate 25 px down, so two points are p and
                    ' (p.X + 40, p.Y + 25), and no pixel repeats.
                    Sketch(s, Enumerable.Range(0, t.Item2).Select(Function(i) New Drawing.Point(p.X + 40 * i, p.Y + 25 * (i Mod 2))).ToArray())
                Next
                Assert.Empty(d.Captions)
            End Using
            Assert.Equal(DBNull.Value, Value(s, "Craters", 0, "RIM_DIA"))
            ' No graphic element or active rubber-band feedback may remain on the view after the
            ' abandoned inputs.
            Assert.Empty(s.View.Elements)
            Assert.Empty(ESRI.ArcGIS.Display.FeedbackBase.Active)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Answered No, the field stays missing, nothing is written to it and the session goes on.</summary>
    <Fact>
    Public Sub AFieldDeclinedStaysMissing()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ' Both prompts are answered No; any further dialog would get OK.
            Using d As New Dialogs(DialogResult.No, DialogResult.No)
                ClickButton(s, "By Line")
                Drag(s, Pixel(s, 137.1, -5.2), Pixel(s, 137.3, -5.0))
                Assert.Equal({"Missing Field", "Missing Field"}, d.Captions)
            End Using
            ' FindField gives -1, so declining left the Craters schema unchanged.
            Assert.Equal(-1, Layer(s, "Craters").FeatureClass.FindField("RIM_DIA"))
            Assert.Equal(1, CInt(Value(s, "Craters", 0, "FLAG")))
            ' By Line stays the current tool, so the user can measure again without picking it
            ' again.
            Assert.Same(s.Item("By Line"), s.App.CurrentTool)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>The window's buttons need an edit session, and Flag a selection.</summary>
    <Fact>
    Public Sub WindowNeedsAnEditSessionAndASelection()
        ' The session is opened without editing, so the first three actions below meet No Edit
        ' Session.
        Dim s As Session = Open(CraterFolder(flag:=True), False)
        Try
            Dim w As Control = OpenWindow(s)
            Using d As New Dialogs()
                Press(w, "btnIntMorphSet")
                Press(w, "btnFlagTrue")
                ' Checking Link Features without an edit session is refused too, and the check box
                ' is turned back off, as asserted below.
                Find(Of CheckBox)(w, "chkLinkFeatures").Checked = True
                s.Editor.StartEditing(s.Workspace)
                ' Editing has started but nothing is selected, so Flag fails with Unable to Flag
                ' Feature(s).
                Press(w, "btnFlagFalse")
                Assert.Equal({"No Edit Session", "No Edit Session", "No Edit Session", "Unable to Flag Feature(s)"}, d.Captions)
            End Using
            Assert.False(Find(Of CheckBox)(w, "chkLinkFeatures").Checked)
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub PreservationMustBeNumeric()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            Dim w As Control = OpenWindow(s)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            ' The preservation value must parse as a number; a word is refused before any field is
            ' created, so PRESERV is still absent afterwards.
            Find(Of ComboBox)(w, "cmbPreservation").Text = "high"
            Using d As New Dialogs()
                Press(w, "btnPreservationSet")
                Assert.Equal({"Invalid Value"}, d.Captions)
            End Using
            Assert.Equal(-1, Layer(s, "Craters").FeatureClass.FindField("PRESERV"))
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>A source point whose link value is null links nothing.</summary>
    <Fact>
    Public Sub ANullLinkValueIsRefused()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            Dim w As Control = OpenWindow(s)
            ' Craters are the source with FLAG as link field, and FLAG is empty on every crater in
            ' this folder.
            ChooseLink(w, "Ejecta", "CRATER_ID", "Craters", "FLAG")
            SelectAt(s, Pixel(s, 137.45, -4.85))
            ' Crater 1 and the second ejecta line, which has a vertex at (137.52, -4.8), are
            ' selected together as the pair to link.
            SelectAt(s, Pixel(s, 137.52, -4.8), 1)
            Using d As New Dialogs()
                Press(w, "btnLink")
                Assert.Equal({"Link Error"}, d.Captions)
            End Using
            ' The ejecta keeps the CRATER_ID it was written with: 101 + 1 = 102.
            Assert.Equal(102, CInt(Value(s, "Ejecta", 1, "CRATER_ID")))
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>On a projected map the point moves in map units and LAT, LON are geographic.</summary>
    <Fact>
    Public Sub AProjectedMapWritesGeographicCoordinates()
        Dim s As Session = Open(CraterFolder(MarsTMPrj, flag:=True, doubles:="LAT LON"))
        Try
            Dim c As ESRI.ArcGIS.Geometry.IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(0).Shape, ESRI.ArcGIS.Geometry.IPoint)
            ' Pixel takes map coordinates, which are TM metres here, so the crater's pixel is
            ' found from its stored shape instead.
            Dim f As Drawing.PointF = s.View.FromMapPoint(c)
            SelectAt(s, New Drawing.Point(CInt(f.X), CInt(f.Y)))
            ClickButton(s, "By Point")
            ' The By Point tool is released 60 px right of and 30 px below the crater, which moves
            ' the crater there.
            Dim p As New Drawing.Point(CInt(f.X) + 60, CInt(f.Y) + 30)
            s.View.MouseUpAt(1, 0, p.X, p.Y)
            Dim mp As IPoint = MapPoint(s, p)
            Dim moved As IPoint = CType(Layer(s, "Craters").FeatureClass.GetFeature(0).Shape, IPoint)
            Assert.Equal(mp.X, moved.X, 3)
            Assert.Equal(mp.Y, moved.Y, 3)
            ' The expected LAT and LON invert ToTM: 1 / MarsInvF is the flattening, 137.3 the
            ' central meridian, and the northing of latitude -5 on that meridian is added back
            ' before reversing.
            Dim tm As New GeographicLib.Projections.TransverseMercator(MarsA, 1 / MarsInvF, 1)
            Dim ll = tm.Reverse(137.3, mp.X, mp.Y + tm.Forward(137.3, -5.0, 137.3).Item2)
            ' Reverse returns latitude first, then longitude.
            Assert.Equal(ll.Item1, CDbl(Value(s, "Craters", 0, "LAT")), 7)
            Assert.Equal(ll.Item2, CDbl(Value(s, "Craters", 0, "LON")), 7)
        Finally
            s.Close()
        End Try
    End Sub
End Class
