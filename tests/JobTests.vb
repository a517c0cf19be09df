Imports ArcMap
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>Each job of JOBS.md, run through the host as the user runs it.</summary>
Public Class JobTests

    <Fact>
    Public Sub LoadsTheToolbarWithItsItemsInOrder()
        Dim s As Session = Open(CraterFolder(), False)
        Try
            Dim bar As ToolStrip = s.Toolbars.Single()
            Assert.Equal("Crater Helper", bar.Text)
            Dim names As String() = bar.Items.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "|", If(TypeOf i Is ToolStripControlHost, "Mode", i.Text))).ToArray()
            Assert.Equal({"Mode", "Enable Extent Computations", "|", "By Point", "By Line", "By Circle", "By Polygon", "By 3Pt Circle",
                          "By 6Pt Ellipse", "By MultiPoint Line", "|", "Delete All Graphics", "|", "Set Attributes/Link Features"}, names)
            Dim t As Type = GetType(CraterHelperClassLibrary.ByLineTool)
            Assert.Contains(t.GUID, MxCommands.ClassIds)
            Assert.Contains(GetType(CraterHelperClassLibrary.CraterHelperToolbar).GUID, MxCommandBars.ClassIds)
            Assert.Contains(GetType(CraterHelperClassLibrary.AttributesDWindow).GUID, MxDockableWindows.ClassIds)
            CraterHelperClassLibrary.ByLineTool.UnregisterFunction(t)
            Assert.DoesNotContain(t.GUID, MxCommands.ClassIds)
            CraterHelperClassLibrary.ByLineTool.RegisterFunction(t)
        Finally
            s.Close()
        End Try
    End Sub

    ''' <summary>Mode 2: RIM_DIA is the geodesic distance between the press and the release.</summary>
    <Fact>
    Public Sub ByLineWritesTheRimDiameter()
        Dim s As Session = Open(CraterFolder(flag:=True))
        Try
            ChooseMode(s, 2)
            SelectAt(s, Pixel(s, 137.2, -5.1))
            Using d As New Dialogs(DialogResult.Yes, DialogResult.Yes)
                ClickButton(s, "By Line")
                Assert.Equal({"Missing Field", "Stop Editing Session"}, d.Captions)
            End Using
            ClickButton(s, "By Line")
            Dim a As Drawing.Point = Pixel(s, 137.1, -5.2), b As Drawing.Point = Pixel(s, 137.3, -5.0)
            Drag(s, a, b)
            Dim pa = MapPoint(s, a), pb = MapPoint(s, b)
            Assert.Equal(GeodesicKm(pa.X, pa.Y, pb.X, pb.Y), CDbl(Value(s, "Craters", 0, "RIM_DIA")), 5)
            Assert.Equal(1, CInt(Value(s, "Craters", 0, "FLAG")))
        Finally
            s.Close()
        End Try
    End Sub
End Class
