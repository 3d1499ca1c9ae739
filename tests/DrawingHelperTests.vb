Imports System.IO
Imports Xunit
Imports Autodesk.AutoCAD.DatabaseServices
Imports SG = Autodesk.AdvanceSteel.Geometry
Imports ASM = Autodesk.AdvanceSteel.Modelling

Public Class DrawingHelperTests

    Private Const RailProfile As String = "AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0"

    ''' <summary>
    ''' Job 12: a CHS 42.4 rail from (100,50,30) along +X, offset from web 5, gauge 10: seven planes are
    ''' appended after the one already listed. Each is read by projecting the origin onto it: web y=50,
    ''' +gauge y=40 (the perpendicular is -Y), -gauge y=60, hits y=71.2 and y=28.8 moved 5 toward the web,
    ''' highest flange hit z=51.2, lowest z=8.8. A second ray of one IntersectionRay gives its own hits alone.
    ''' </summary>
    <Fact>
    Public Sub GetPlanesAppendsTheSevenPlanesOfARailInOrder()
        OpenDrawing("INSUNITS 4")
        Dim planes As New List(Of SG.Plane) From {New SG.Plane(New SG.Point3d(0, 0, 7), SG.Vector3d.kZAxis)}
        Dim rail As New ASM.StraightBeam(RailProfile, New SG.Point3d(100, 50, 30), New SG.Point3d(1100, 50, 30), SG.Vector3d.kZAxis)
        Assert.True(Common.GetPlanes(rail, planes, 5, 10))
        Dim probe As New SG.Point3d(0, 0, 0)
        Assert.Equal({"(0,0,7)", "(0,50,0)", "(0,40,0)", "(0,60,0)", "(0,66.2,0)", "(0,33.8,0)", "(0,0,51.2)", "(0,0,8.8)"},
                     planes.Select(Function(p) probe.OrthoProject(p).ToString()))

        Dim ray As New IntersectionRay(rail, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal), hits As Integer
        ray.IntersectWith(New SG.Point3d(600, 50, 30), SG.Vector3d.kYAxis)
        Assert.True(ray.IntersectWith(New SG.Point3d(600, 50, 30), SG.Vector3d.kZAxis, hits))
        Assert.Equal({"(600,50,8.8)", "(600,50,51.2)"}, ray.GetHitPointArray.Select(Function(p) p.ToString()))
        Assert.Equal(("(600,50,51.2)", 2), (ray.GetHighestZPoint.ToString(), hits))
    End Sub

    ''' <summary>Job 12: a beam along Z has a zero web direction, so the ray misses: False, the list keeps its one plane.</summary>
    <Fact>
    Public Sub GetPlanesIsFalseAndAddsNothingWhenTheWebRayMisses()
        OpenDrawing("INSUNITS 4")
        Dim planes As New List(Of SG.Plane) From {New SG.Plane(New SG.Point3d(0, 0, 7), SG.Vector3d.kZAxis)}
        Dim post As New ASM.StraightBeam(RailProfile, New SG.Point3d(0, 0, 0), New SG.Point3d(0, 0, 1000), SG.Vector3d.kXAxis)
        Assert.False(Common.GetPlanes(post, planes, 5, 10))
        Assert.Single(planes)
    End Sub

    ''' <summary>Job 13: PrintMessage writes the text to the editor, with CR LF only when asked.</summary>
    <Fact>
    Public Sub PrintMessageWritesTheTextWithTheCarriageReturnOnlyWhenAsked()
        OpenDrawing("INSUNITS 4")
        Dim said = OnConsole("", Sub()
                                     PrintMessage("Rail", True)
                                     PrintMessage("Rod")
                                 End Sub)
        Assert.Equal("Rail" & vbCrLf & "Rod", said)
    End Sub

    ''' <summary>
    ''' Job 13: before the symbol file (metres) is inserted into a centimetre drawing, IsBlockNameExist finds no
    ''' block named after the file and leaves the units; after it, the block and the block's own units (metres).
    ''' A bad name is caught and reported.
    ''' </summary>
    <Fact>
    Public Sub InsertDwgAsBlock2DefinesABlockNamedAfterTheSymbolFile()
        OpenDrawing("INSUNITS 5")
        Dim folder = Path.Combine(Path.GetTempPath(), "wallrail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim symbol = Path.Combine(folder, "HR_Test.dwg")
        File.WriteAllLines(symbol, {"INSUNITS 6", "LINE 0,0,0 0,0,85"})
        Try
            Dim found As ObjectId = ObjectId.Null, units As Integer = -1
            Assert.False(IsBlockNameExist("HR_Test", found, units))
            Assert.Equal(-1, units)
            Dim block As ObjectId = InsertDwgAsBlock2(symbol, 0)
            Assert.True(IsBlockNameExist("HR_Test", found, units))
            Assert.True(found = block)
            Assert.Equal(6, units)
            Dim said = OnConsole("", Sub() Assert.False(IsBlockNameExist(Nothing, found, units)))
            Assert.Equal(vbLf & "Invalid block name.", said)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
