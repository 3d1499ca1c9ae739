Imports System.IO
Imports System.Text.RegularExpressions
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcadPoint = Autodesk.AutoCAD.Geometry.Point3d
Imports Xunit

Public Class BuildTests

    ''' <summary>RodConnectionHeight 0: the rod runs from the rail's wall side to the plate, for both offset signs.</summary>
    <Theory>
    <InlineData(200.0, "(300,-178.8,0) (300,-10,0)", "Plane=(300,-10,200) Normal=(0,1,0)")>
    <InlineData(-200.0, "(300,178.8,0) (300,10,0)", "Plane=(300,10,200) Normal=(0,-1,0)")>
    Public Sub RodWithOffsetOnlyRunsFromTheRailSideNearestTheWall(offset As Double, rod As String, plate As String)
        Dim model = Build("0,0,0 2000,0,0", "RodConnectionHeight", 0.0, "OffsetFromWall", offset)
        Assert.Contains("Points=" & rod & " Arcs=", Made(model, "Typical_Lacing").First())
        Assert.Contains(plate, Made(model, "Plate").First())
    End Sub

    ''' <summary>
    ''' Job 7, AsPolyBeam 0. Radius 200: legs between the tangent points 200 from the offset corner (2200,-200), the
    ''' bent piece through the arc's middle, a weld at each of its ends. Radius 0: two members meeting at the corner,
    ''' cut there on the mitre plane, welded to the one before. One support 300 from each leg's start (the end offsets
    ''' leave no room for a second): its rod is welded to the member of its own leg. Each transfer id is given once:
    ''' the supports' welds follow the rail's, each plate's fillets follow its plate.
    ''' </summary>
    <Theory>
    <InlineData(200.0, "grabrail#1: StraightBeam Profile=CHS 42.4x2.0 Points=(0,-200,0) (2000,-200,0)|" &
        "grabrail#2: StraightBeam Profile=CHS 42.4x2.0 Points=(2200,0,0) (2200,2000,0)|" &
        "grabrail#3: BentBeam Profile=CHS 42.4x2.0 Points=(2200,0,0) (2141.421,-141.421,0) (2000,-200,0)|" &
        "Weld#0: WeldPoint Type=3 Thickness=3 Point=(2000,-200,0) Connects=grabrail#1 grabrail#3|" &
        "Weld#1: WeldPoint Type=3 Thickness=3 Point=(2200,0,0) Connects=grabrail#2 grabrail#3")>
    <InlineData(0.0, "grabrail#1: StraightBeam Profile=CHS 42.4x2.0 Points=(0,-200,0) (2200,-200,0)|" &
        "Feature#0: BeamShortening End=kEnd Point=(2200,-200,0) Normal=(0.707,0.707,0)|" &
        "grabrail#2: StraightBeam Profile=CHS 42.4x2.0 Points=(2200,-200,0) (2200,2000,0)|" &
        "Feature#1: BeamShortening End=kStart Point=(2200,-200,0) Normal=(-0.707,-0.707,0)|" &
        "Weld#0: WeldPoint Type=3 Thickness=3 Point=(2200,-200,0) Connects=grabrail#1 grabrail#2")>
    Public Sub RailPerSegmentIsBentOrMitredAtTheCorner(radius As Double, expected As String)
        Dim model = Named(Build("0,0,0 2000,0,0 2000,2000,0", "AsPolyBeam", 0, "StandardBendRadius", radius,
                                "Seg_0_EndOffset", 5000.0, "Seg_1_EndOffset", 5000.0, "CornerPrep", 0))
        Assert.Equal(expected.Split("|"c), model.Where(Function(line) Not Regex.IsMatch(line, "Typical_Lacing|Plate|Anchor")))
        Dim ids = model.Select(Function(line) line.Split(":"c)(0)).ToList()
        Assert.Equal(ids.Distinct(), ids)
        Assert.Equal({"(300,-200,-21.2) Connects=grabrail#1 Typical_Lacing#0", "(2200,100,-21.2) Connects=grabrail#2 Typical_Lacing#6"},
                     model.Where(Function(line) Regex.IsMatch(line, "Connects=grabrail#\d+ Typical_Lacing")).Select(Function(line) line.Substring(line.IndexOf("Point=") + 6)))
    End Sub

    ''' <summary>Job 8, a right turn: the rail 200 off the wall on the inside of the corner, offset corner (2800,-200),
    ''' tangent points 200 either side of it, the arc's centre (2600,-400).</summary>
    <Fact>
    Public Sub RailAsOnePolyBeamRunsThroughTheOffsetCornersWithAnArc()
        Dim model = Build("0,0,0 3000,0,0 3000,-1500,0", "Seg_0_StartOffset", 5000.0, "Seg_1_StartOffset", 5000.0)
        Assert.Equal({"grabrail#1: PolyBeam Profile=CHS 42.4x2.0 Points=(0,-200,0) (2600,-200,0) (2800,-400,0) (2800,-1500,0) Arcs=R200(2600,-400,0)"},
                     Named(model))
    End Sub

    ''' <summary>
    ''' Job 9. Segment 0 (offset run 3000): room 3000 - 100 - 200 = 2700, 2700 \ 1000 + 2 = 4 rods 900 apart from 100.
    ''' Segment 1 is vertical: none. Segment 2 (start values, run 2000): room 1400 under 1800, rods at 300 and 1700 on it.
    ''' The rail-rod weld sits at the rod's first point, the plate-rod weld at its last.
    ''' </summary>
    <Fact>
    Public Sub SupportsStandAtTheSegmentsOffsetsAndSpacingButNotOnAVerticalSegment()
        Dim model = Named(Build("0,0,0 3000,0,0 3000,0,1000 5000,0,1000",
                                "Seg_0_MaxSpacing", 1000.0, "Seg_0_StartOffset", 100.0, "Seg_0_EndOffset", 200.0))
        Assert.Equal({"100", "1000", "1900", "2800", "3300", "4700"},
                     Made(model, "Typical_Lacing").Select(Function(rod) Regex.Match(rod, "Points=\(([^,]+)").Groups(1).Value))
        Assert.Equal({"Typical_Lacing#0: PolyBeam Profile=RMS10 Points=(100,-200,-21.2) (100,-200,-110) (100,-160,-150) (100,-10,-150) Arcs=R40(100,-160,-110)",
                      "Plate#1: Plate Thickness=10 Plane=(100,-10,50) Normal=(0,1,0) Points=(155,-10,-75) (45,-10,-75) (45,-10,-225) (155,-10,-225)",
                      "Weld#0: WeldPoint Type=3 Thickness=3 Point=(100,-200,-21.2) Connects=grabrail#1 Typical_Lacing#0",
                      "Weld#1: WeldPoint Type=3 Thickness=3 Point=(100,-10,-150) Connects=Plate#1 Typical_Lacing#0"}, model.Skip(1).Take(4))
    End Sub

    ''' <summary>
    ''' Job 9, the rod's shapes (WallRail.GetRodPoints) on a level rail and on a 3:4 slope (cos 0.8), with the plate at
    ''' the rod's end. Height only: from the rail's surface (21.2 below the axis, 21.2 / 0.8 = 26.5 on the slope, or
    ''' 21.2 square to the rail with ConPerpToRail 1) down 150 less that and the plate's 10. Both: down 150 from the
    ''' axis, then 190 towards the wall, bent at R40; ConPerpToRail 1 drops square to the sloped rail.
    ''' </summary>
    <Theory>
    <InlineData("500,0,0", 0.0, 150.0, 0, "(300,0,-21.2) (300,0,-140) Arcs=", "Plane=(300,0,-140) Normal=(0,0,-1)")>
    <InlineData("500,0,0", 0.0, -150.0, 0, "(300,0,21.2) (300,0,140) Arcs=", "Plane=(300,0,140) Normal=(0,0,1)")>
    <InlineData("4000,0,3000", 0.0, 150.0, 0, "(240,0,153.5) (240,0,40) Arcs=", "Plane=(240,0,40) Normal=(0,0,-1)")>
    <InlineData("4000,0,3000", 0.0, 150.0, 1, "(252.72,0,163.04) (324,0,68) Arcs=", "Plane=(324,0,68) Normal=(0.6,0,-0.8)")>
    <InlineData("500,0,0", -200.0, 150.0, 0, "(300,200,-21.2) (300,200,-110) (300,160,-150) (300,10,-150) Arcs=R40(300,160,-110)", "Plane=(300,10,50) Normal=(0,-1,0)")>
    <InlineData("4000,0,3000", 200.0, 150.0, 0, "(240,-200,153.5) (240,-200,70) (240,-160,30) (240,-10,30) Arcs=R40(240,-160,70)", "Plane=(120,-10,190) Normal=(0,1,0)")>
    <InlineData("4000,0,3000", 200.0, 150.0, 1, "(252.72,-200,163.04) (306,-200,92) (330,-160,60) (330,-10,60) Arcs=R40(306,-160,92)", "Plane=(210,-10,220) Normal=(0,1,0)")>
    Public Sub RodTakesItsShapeFromOffsetHeightAndSlope(runTo As String, offset As Double, height As Double, perpendicular As Integer, rod As String, plate As String)
        Dim model = Build("0,0,0 " & runTo, "OffsetFromWall", offset, "RodConnectionHeight", height, "ConPerpToRail", perpendicular)
        Assert.EndsWith("Points=" & rod, Made(model, "Typical_Lacing").First())
        Assert.Contains(plate & " Points=", Made(model, "Plate").First())
    End Sub

    ''' <summary>
    ''' Plates 110 along the rail by 150 about the rod's end (300,-10,-150): a rectangle (type 0), a 110 square rounded
    ''' to a circle by four fillets of 55 whatever the CornerPrep (type 1), a triangle on a 110 base (type 2);
    ''' CornerPrep 0 to 2 put that fillet type of CornerPrepValue 15 on every corner (3, none, is the supports test's plate),
    ''' numbered on from the plate's Plate#1.
    ''' </summary>
    <Theory>
    <InlineData(0, 0, "(355,-10,-75) (245,-10,-75) (245,-10,-225) (355,-10,-225)", 4, 15, 0)>
    <InlineData(1, 2, "(355,-10,-95) (245,-10,-95) (245,-10,-205) (355,-10,-205)", 4, 55, 0)>
    <InlineData(2, 1, "(355,-10,-225) (245,-10,-225) (300,-10,-75)", 3, 15, 1)>
    Public Sub PlateTakesItsShapeAndCornerFillets(plateType As Integer, cornerPrep As Integer, corners As String, fillets As Integer, radius As Integer, filletType As Integer)
        Dim model = Named(Build("0,0,0 500,0,0", "WallPlateType", plateType, "CornerPrep", cornerPrep, "CornerPrepValue", 15.0))
        Assert.EndsWith("Normal=(0,1,0) Points=" & corners, Made(model, "Plate").Single())
        Assert.Equal(Enumerable.Range(0, fillets).Select(Function(v) $"Feature#{v + 2}: PlateFeatVertFillet Vertex={v} Radius={radius} FilletType={filletType}"),
                     Made(model, "Feature"))
    End Sub

    ''' <summary>
    ''' Anchors on the plate about its centre (300,-10,-150), DX 70, DY 100, NX 3, NY 2: pattern 0 one NX by NY pattern;
    ''' 1 NX single anchors 120 degrees apart on a circle of radius 35; 2 a pair 100 below the single one; 3 and 4 the
    ''' two diagonal pairs.
    ''' </summary>
    <Theory>
    <InlineData(0, "Nx=3 Ny=2", "(300,-10,-150)")>
    <InlineData(1, "Nx=1 Ny=1", "(265,-10,-150) (317.5,-10,-180.311) (317.5,-10,-119.689)")>
    <InlineData(2, "Nx=1 Ny=1", "(335,-10,-200) (265,-10,-200) (300,-10,-100)")>
    <InlineData(3, "Nx=1 Ny=1", "(335,-10,-100) (265,-10,-200)")>
    <InlineData(4, "Nx=1 Ny=1", "(265,-10,-100) (335,-10,-200)")>
    Public Sub HolePatternPlacesTheAnchorsOnThePlate(pattern As Integer, counts As String, origins As String)
        Dim anchors = Made(Named(Build("0,0,0 500,0,0", "HolePattern", pattern, "HolePatternNX", 3, "HolePatternNY", 2)), "Anchor_Bolt")
        Assert.Equal(origins.Split(" "c), anchors.Select(Function(a) Regex.Match(a, "Origin=(\S+)").Groups(1).Value))
        Assert.All(anchors, Sub(a) Assert.Matches(counts & " Dx=70 Dy=100 .* On=Plate#1$", a))
    End Sub

    ''' <summary>Job 10, type 100: the rod stops the bracket's BlockThickness 8 short of the wall, where the bracket sits.</summary>
    <Fact>
    Public Sub BracketAndRodPutsTheSymbolAtTheRodsEnd()
        Assert.Equal({"grabrail#1: PolyBeam Profile=CHS 42.4x2.0 Points=(0,-200,0) (500,-200,0) Arcs=",
                      "Typical_Lacing#0: PolyBeam Profile=RMS10 Points=(300,-200,-21.2) (300,-200,-110) (300,-160,-150) (300,-8,-150) Arcs=R40(300,-160,-110)",
                      "Support#1: SpecialPart Block=HR_RodBracket Scale=1 Origin=(300,-8,-150) X=(1,0,0) Y=(0,-1,0)",
                      "Weld#0: WeldPoint Type=3 Thickness=3 Point=(300,-200,-21.2) Connects=grabrail#1 Typical_Lacing#0",
                      "Weld#1: WeldPoint Type=3 Thickness=3 Point=(300,-8,-150) Connects=Support#1 Typical_Lacing#0",
                      "Anchor_Bolt#0: AnchorPattern Standard=Chemical anchor Grade=5.8 Assembly=Nut and washer Diameter=12 Length=110 Nx=2 Ny=2 Dx=70 Dy=100 Origin=(300,-8,-150) X=(-1,0,0) Y=(0,0,-1) On=Support#1"},
                     Named(Build("0,0,0 500,0,0", "WallPlateType", 100)))
    End Sub

    ''' <summary>The symbol becomes a block of the drawing at the first build; a rebuild finds and keeps it (inserting
    ''' the symbol again would redefine the block and drop the line added to it).</summary>
    <Fact>
    Public Sub BracketSymbolIsInsertedOnceThenReused()
        Dim rule As WallRail = Nothing
        Dim joint = Place("0,0,0 2000,0,0", rule)
        rule.m_iWallPlateType = 100
        OnConsole("", Sub() rule.CreateObjects())
        Dim block As ObjectId
        Assert.True(DebugUtilities.IsBlockNameExist("HR_RodBracket", block, 0))
        CType(block.GetObject(OpenMode.ForWrite), BlockTableRecord).AppendEntity(New Line(New AcadPoint(0, 0, 0), New AcadPoint(1, 0, 0)))
        OnConsole("", Sub() rule.CreateObjects())
        Assert.Single(CType(block.GetObject(OpenMode.ForRead), BlockTableRecord))
        Assert.Equal(2, Made(Model(joint), "Support").Where(Function(s) s.Contains("Block=HR_RodBracket ")).Count())
    End Sub

    ''' <summary>A data root without Shared/Support/Symbols: each support reports its missing symbol; rods, no parts.</summary>
    <Fact>
    Public Sub MissingSymbolIsReportedAndNoSpecialPartIsBuilt()
        Dim rule As WallRail = Nothing
        Dim joint = Place("0,0,0 2000,0,0", rule)
        rule.m_iWallPlateType = 100
        Dim root As String = Directory.CreateTempSubdirectory().FullName, said As String
        Try
            File.Copy(Path.Combine(DataRoot, "AstorRules.xml"), Path.Combine(root, "AstorRules.xml"))
            File.Copy(Path.Combine(DataRoot, "AstCrtlDb.xml"), Path.Combine(root, "AstCrtlDb.xml"))
            Environment.SetEnvironmentVariable("DataPath", root)
            said = OnConsole("", Sub() rule.CreateObjects())
        Finally
            Environment.SetEnvironmentVariable("DataPath", DataRoot)
            Directory.Delete(root, True)
        End Try
        Dim failed As String = "Special Part Creation(" & Path.Combine(root, "Shared", "Support", "Symbols", "HR_RodBracket.dwg") & "): Support#"
        Assert.Contains(failed & "1 Failed!", said)
        Assert.Contains(failed & "2 Failed!", said)
        Assert.Equal({"grabrail", "Typical_Lacing", "Typical_Lacing"}, Model(joint).Select(Function(line) line.Split("#"c)(0)))
    End Sub

    ''' <summary>
    ''' Job 11: no rod; one connector on the rail, welded to it at the support; the rail stands the table's 85 off the
    ''' wall on the user's side; anchors 30 along, 20 down and 85 across at the wall; type 501 hangs 21.2 lower.
    ''' </summary>
    <Theory>
    <InlineData(500, 200.0, "-85", "HR_WallConnector Scale=1 Origin=(300,-85,0) X=(1,0,0) Y=(0,1,0)", "(330,0,-20) X=(1,0,0)")>
    <InlineData(500, -200.0, "85", "HR_WallConnector Scale=1 Origin=(300,85,0) X=(-1,0,0) Y=(0,-1,0)", "(270,0,-20) X=(-1,0,0)")>
    <InlineData(501, 200.0, "-85", "HR_UnderConnector Scale=1 Origin=(300,-85,-21.2) X=(1,0,0) Y=(0,1,0)", "(330,0,-41.2) X=(1,0,0)")>
    Public Sub WallConnectorIsWeldedStraightToTheRail(plateType As Integer, offset As Double, railY As String, connector As String, anchor As String)
        Assert.Equal({$"grabrail#1: PolyBeam Profile=CHS 42.4x2.0 Points=(0,{railY},0) (500,{railY},0) Arcs=",
                      "WallConnector#0: SpecialPart Block=" & connector,
                      $"Weld#0: WeldPoint Type=3 Thickness=3 Point=(300,{railY},0) Connects=grabrail#1 WallConnector#0",
                      "Anchor_Bolt#0: AnchorPattern Standard=Chemical anchor Grade=5.8 Assembly=Nut and washer Diameter=12 Length=110 Nx=2 Ny=2 Dx=70 Dy=100 Origin=" &
                      anchor & " Y=(0,0,1) On=WallConnector#0"},
                     Named(Build("0,0,0 500,0,0", "WallPlateType", plateType, "OffsetFromWall", offset)))
    End Sub

    ''' <summary>The spacing rule: MaxSpacing 0 gives the two end brackets, the room between the offsets apart (the
    ''' other branches are taken by the build tests: one bracket on a short run, none past the run, room \ MaxSpacing + 2).</summary>
    <Fact>
    Public Sub WallPlateSpacingCountFitsTheBracketsBetweenTheOffsets()
        Dim actualSpacing As Double, count As Integer
        ' Along a 3:4 slope, so the run is the distance between the points.
        Common.GetWallPlateSpacingCount(New Point3d(100, 0, 0), New Point3d(1300, 0, 1600), 300.0, 300.0, 0.0, actualSpacing, count)
        Assert.Equal((2, 1400.0), (count, Math.Round(actualSpacing, 6)))
    End Sub

    ''' <summary>The model with object ids named by transfer id and the role left out, e.g.
    ''' "Weld#0: WeldPoint #14 Role=Weld ... Connects=#11 #13" reads "Weld#0: WeldPoint ... Connects=grabrail#1 grabrail#3".</summary>
    Private Shared Function Named(model As List(Of String)) As List(Of String)
        Dim names = model.Select(Function(line) Regex.Match(line, "^(\S+): \w+ (#\d+) ")).ToDictionary(Function(m) m.Groups(2).Value, Function(m) m.Groups(1).Value)
        Return model.Select(Function(line) Regex.Replace(Regex.Replace(line, "^(\S+: \w+) #\d+ Role=\S+", "$1"), "(?<=[ =])#\d+", Function(m) names(m.Value))).ToList()
    End Function

End Class
