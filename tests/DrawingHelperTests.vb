Imports System.IO
Imports Xunit
Imports Autodesk.AutoCAD.DatabaseServices
Imports AG = Autodesk.AutoCAD.Geometry
Imports SG = Autodesk.AdvanceSteel.Geometry
Imports ASM = Autodesk.AdvanceSteel.Modelling

Public Class DrawingHelperTests

    Private Const RailProfile As String = "AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0"

    ''' <summary>
    ''' Job 12: a CHS 42.4 rail from (100,50,30) along +X, offset from web 5, gauge 10: seven planes are
    ''' appended after the one already listed. Each is read by projecting the origin onto it: web y=50,
    ''' +gauge y=40 (the perpendicular is -Y), -gauge y=60, hits y=71.2 and y=28.8 moved 5 toward the web,
    ''' highest flange hit z=51.2, lowest z=8.8.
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

    ''' <summary>Job 13: AddLine and AddCircle draw nothing without the override; with it the new entity is in model space.</summary>
    <Fact>
    Public Sub AddLineAndAddCircleDrawOnlyWithTheOverride()
        Dim drawing = OpenDrawing("INSUNITS 4", "LINE 0,0,0 10,0,0")
        Dim a As New AG.Point3d(1, 2, 3), b As New AG.Point3d(4, 5, 6)
        Assert.False(AddLine(a, b))
        Assert.False(AddCircle(a, 7.5))
        Assert.Equal({"1 LINE (0,0,0) (10,0,0)"}, ModelSpace(drawing))
        Assert.True(AddLine(a, b, True))
        Assert.True(AddCircle(b, 7.5, True))
        Assert.Equal({"1 LINE (0,0,0) (10,0,0)", "2 LINE (1,2,3) (4,5,6)", "3 CIRCLE (4,5,6) R7.5"}, ModelSpace(drawing))
    End Sub

    ''' <summary>
    ''' Job 13: a symbol file (metres) is inserted into a centimetre drawing as a block named after the
    ''' file; its units come from the file, while IsBlockNameExist reports the drawing's units (as its
    ''' comment says). A bad name is caught and reported.
    ''' </summary>
    <Fact>
    Public Sub InsertDwgAsBlock2DefinesABlockNamedAfterTheSymbolFile()
        Dim drawing = OpenDrawing("INSUNITS 5")
        Dim folder = Path.Combine(Path.GetTempPath(), "wallrail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim symbol = Path.Combine(folder, "HR_Test.dwg")
        File.WriteAllLines(symbol, {"INSUNITS 6", "LINE 0,0,0 0,0,85"})
        Try
            Dim found As ObjectId = ObjectId.Null, units As Integer = -1, fileUnits As Integer = 0
            Assert.False(IsBlockNameExist("HR_Test", found, units))
            Assert.Equal(-1, units)
            Assert.Equal(5, GetCurrentInsertUnits())
            Dim block As ObjectId = InsertDwgAsBlock2(symbol, fileUnits)
            Assert.Equal(6, fileUnits)
            fileUnits = 0
            ExternalBlockScale(symbol, fileUnits)
            Assert.Equal(6, fileUnits)
            Assert.True(IsBlockNameExist("HR_Test", found, units))
            Assert.True(found = block)
            Assert.Equal(5, units)
            Assert.Equal({"LINE (0,0,0) (0,0,85)"}, Reports(Held(drawing, "HR_Test")))
            Assert.Empty(ModelSpace(drawing))
            Dim said = OnConsole("", Sub() Assert.False(IsBlockNameExist(Nothing, found, units)))
            Assert.Equal(vbLf & "Invalid block name.", said)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Job 13: CreateBlock moves the given lines out of model space into a new block and says so; a
    ''' second block of the same name (any case) fails quietly: Null, nothing moved, nothing printed.
    ''' </summary>
    <Fact>
    Public Sub CreateBlockMovesTheGivenEntitiesIntoANewBlock()
        Dim drawing = OpenDrawing("INSUNITS 4", "LINE 0,0,0 10,0,0", "LINE 10,0,0 10,10,0", "LINE 0,5,0 0,9,0")
        Dim lines = Held(drawing, BlockTableRecord.ModelSpace)
        Dim block As ObjectId = ObjectId.Null
        Dim said = OnConsole("", Sub() block = CreateBlock("Rails", New AG.Point3d(0, 0, 0), lines.Take(2).ToList()))
        Assert.Equal(vbLf & "Created block named ""Rails"" containing 2 entities.", said)
        Assert.Equal({"3 LINE (0,5,0) (0,9,0)"}, ModelSpace(drawing))
        Assert.Equal({"LINE (0,0,0) (10,0,0)", "LINE (10,0,0) (10,10,0)"}, Reports(Held(drawing, "Rails")))
        Dim found As ObjectId, units As Integer
        Assert.True(IsBlockNameExist("Rails", found, units) AndAlso found = block)

        said = OnConsole("", Sub() block = CreateBlock("RAILS", New AG.Point3d(0, 0, 0), lines.Skip(2).ToList()))
        Assert.Equal("", said)
        Assert.True(block = ObjectId.Null)
        Assert.Equal({"3 LINE (0,5,0) (0,9,0)"}, ModelSpace(drawing))
    End Sub

    ''' <summary>
    ''' Job 13: with a zero tolerance only the exact copy of (1,0,0) goes; the one-argument overload (global
    ''' tolerance) also drops the point 5e-11 away. The survivors keep their order.
    ''' </summary>
    <Fact>
    Public Sub RemoveDuplicateDropsPointsEqualWithinTheTolerance()
        OpenDrawing("INSUNITS 4")
        Dim near As New AG.Point3d(1 + 0.00000000005, 0, 0)
        Dim given = {New AG.Point3d(2, 0, 0), New AG.Point3d(1, 0, 0), near, New AG.Point3d(1, 3, 0), New AG.Point3d(1, 0, 0)}
        Dim exact = Collect(given)
        RemoveDuplicate(exact, New AG.Tolerance())
        Assert.Equal({given(0), near, given(3), given(4)}, Points(exact))
        Dim loose = Collect(given)
        RemoveDuplicate(loose)
        Assert.Equal({given(0), given(3), given(4)}, Points(loose))
    End Sub

    Private Shared Function Held(drawing As Database, name As String) As List(Of ObjectId)
        Using reading As Transaction = drawing.TransactionManager.StartTransaction()
            Dim table = CType(reading.GetObject(drawing.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(reading.GetObject(table(name), OpenMode.ForRead), BlockTableRecord).ToList()
        End Using
    End Function

    Private Shared Function Reports(ids As List(Of ObjectId)) As String()
        Return ids.Select(Function(i) i.GetObject(OpenMode.ForRead).ToString()).ToArray()
    End Function

    Private Shared Function Collect(points As AG.Point3d()) As AG.Point3dCollection
        Dim made As New AG.Point3dCollection()
        Array.ForEach(points, AddressOf made.Add)
        Return made
    End Function

    Private Shared Function Points(pts As AG.Point3dCollection) As AG.Point3d()
        Return Enumerable.Range(0, pts.Count).Select(Function(i) pts(i)).ToArray()
    End Function

End Class
