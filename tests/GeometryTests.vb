Imports Xunit
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Public Class GeometryTests

    Private Const RailProfile As String = "AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0"

    Private Shared Function P(x As Double, y As Double, z As Double) As Point3d
        Return New Point3d(x, y, z)
    End Function

    Private Shared Function V(x As Double, y As Double, z As Double) As Vector3d
        Return New Vector3d(x, y, z)
    End Function

    ''' <summary>"x,y,z x,y,z ..." as points.</summary>
    Private Shared Function Pts(text As String) As List(Of Point3d)
        ' Splits on single spaces, then on commas. Parsing uses the invariant culture, so decimal
        ' points read the same on any machine locale. Every point needs at least three numbers,
        ' because fewer makes c(2) throw. A doubled space gives an empty token that Double.Parse
        ' rejects.
        Return text.Split(" "c).Select(Function(t) t.Split(","c).Select(Function(n) Double.Parse(n, CultureInfo.InvariantCulture)).ToArray()).Select(Function(c) P(c(0), c(1), c(2))).ToList()
    End Function

    <Fact>
    Public Sub SegmentDataGivesAlignmentVectorsAndTheFlatPlaneShiftedSideways()
        ' A level segment along +X is horizontal, and its plan vector keeps the full unnormalised
        ' length, (1000,0,0).
        Dim flat As New SegementData(P(0, 0, 0), P(1000, 0, 0))
        Assert.Equal(Common.WallRail_SegementData.HR_Seg_Align_Horizontal, flat.Alignment)
        Assert.Equal("(1000,0,0)", flat.FlatWorldVector.ToString())
        ' The plane holds the segment and faces (0,-1,0); the offset moves it to y = -50.
        Assert.Equal("(300,0,20)", P(300, 7, 20).OrthoProject(flat.FlatWorldPlane()).ToString())
        ' The projection changes only y and leaves the probe's x and z alone. That shows the plane
        ' is vertical and contains the segment's line, and that the argument moves it along its
        ' normal (0,-1,0): 0 becomes -50.
        Assert.Equal("(300,-50,20)", P(300, 7, 20).OrthoProject(flat.FlatWorldPlane(50)).ToString())

        ' Vertical within 0.0001; an exactly vertical one leaves the plan vector and the perpendicular unset.
        Assert.Equal(Common.WallRail_SegementData.HR_Seg_Align_Vertical, New SegementData(P(0, 0, 0), P(0.00001, 0, 500)).Alignment)
        ' Start above end still counts as vertical, so the direction of travel does not affect the
        ' vertical test.
        Dim upright As New SegementData(P(0, 0, 500), P(0, 0, 0))
        Assert.Equal(Common.WallRail_SegementData.HR_Seg_Align_Vertical, upright.Alignment)
        Assert.Null(upright.FlatWorldVector)
        Assert.Null(upright.PerpToSegVec)

        ' The horizontal test is exact: 1 mm of rise over 1000 is a diagonal.
        Assert.Equal(Common.WallRail_SegementData.HR_Seg_Align_Diagonal, New SegementData(P(0, 0, 0), P(1000, 0, 1)).Alignment)

        ' A rising diagonal: the perpendicular lies in the vertical plane and points down.
        Dim rising As New SegementData(P(0, 0, 0), P(300, 0, 400))
        Assert.Equal(Common.WallRail_SegementData.HR_Seg_Align_Diagonal, rising.Alignment)
        Assert.Equal("(0,0,-1)", rising.TrueToGround.ToString())
        ' The expected value equals the down vector minus its part along the unit direction
        ' (0.6,0,0.8). Along-part is -0.8, so x is 0-(-0.8)(0.6)=0.48 and z is
        ' -1-(-0.8)(0.8)=-0.36. Its length is 0.6, so this vector is not normalised.
        Assert.Equal("(0.48,0,-0.36)", rising.PerpToSegVec.ToString())
        ' The plan vector drops only the rise and keeps the 300 mm run unnormalised.
        Assert.Equal("(300,0,0)", rising.FlatWorldVector.ToString())
    End Sub

    ''' <summary>OffSet moves the corners sideways (right of the travel) and puts each inner corner on the crossing of the offset lines.</summary>
    <Theory>
    <InlineData("0,0,0 0,0,500", "(0,100,0) (0,100,500)")>
    <InlineData("0,0,0 1000,0,0 1000,0,500 2000,0,500", "(0,-100,0) (1000,-100,0) (1000,-100,500) (2000,-100,500)")>
    <InlineData("0,0,0 1000,0,0 1000,0,500 1000,1000,500", "(0,-100,0) (1100,-100,0) (1100,-100,500) (1100,1000,500)")>
    <InlineData("0,0,0 0,0,500 1000,0,500", "(0,-100,0) (0,-100,500) (1000,-100,500)")>
    <InlineData("0,0,0 1000,0,0 1000,0,500", "(0,-100,0) (1000,-100,0) (1000,-100,500)")>
    Public Sub OffsetCornerPointsFollowTheSegmentsAndTheirCrossings(corners As String, offset As String)
        OpenDrawing("INSUNITS 4")
        Dim rail As New PolyBeamByCorners(RailProfile)
        Dim points = Pts(corners)
        ' The first point goes through AddNextPoint and the rest through AddPoints. PointsOffset
        ' is read right after OffSet is set, with no InitialiseGeometry, so the setter alone fills
        ' it.
        rail.AddNextPoint = points(0)
        rail.AddPoints = points.Skip(1).ToList()
        ' The empty output asserted below shows that setting the offset prints nothing for any of
        ' these paths.
        Dim said = OnConsole("", Sub() rail.OffSet = 100)
        ' The vertical-only path moves to +Y, while paths that start along +X move to -Y. In the
        ' third case the +X leg's line y=-100 and the +Y leg's line x=1100 cross at (1100,-100).
        ' That crossing becomes the shared corner of the rising leg.
        Assert.Equal(offset, String.Join(" ", rail.PointsOffset))
        Assert.Equal("", said)
    End Sub

    <Fact>
    Public Sub BendRadiusGivesTangentPointsAndArcCentreInThePolyBeam()
        ' A 60 degree turn: the legs meet at 120 degrees, so the tangent distance is 200 / tan(60) = 115.47.
        Dim rail As New PolyBeamByCorners(RailProfile)
        ' The second leg has length 1000 and unit direction (0.5,0.866), which gives the 60 degree
        ' turn.
        rail.AddPoints = Pts("0,0,0 1000,0,0 1500,866.0254037844386,0")
        rail.OffSet = 0
        rail.BendRadius = 200
        ' Create runs after InitialiseGeometry. With fewer than two points, Create returns False,
        ' as the lone rail below shows.
        rail.InitialiseGeometry()
        Dim made As New List(Of CreatedObjectInformation)
        Dim beam As PolyBeam = Nothing
        Assert.True(rail.Create(made, beam, "grabrail", 1))
        ' First tangent at 1000 - 115.47; second at 115.47 along (0.5,0.866); the centre 200 inside, over the first.
        Assert.EndsWith("Role=grabrail Profile=CHS 42.4x2.0 Points=(0,0,0) (884.53,0,0) (1057.735,100,0) (1500,866.025,0) Arcs=R200(884.53,200,0)", beam.ToString())
        ' The transfer id joins the role and the number passed to Create with '#'.
        Assert.Equal("grabrail#1", made.Single().JointTransferId)

        ' Nothing to initialise from one point: no beam.
        Dim lone As New PolyBeamByCorners(RailProfile)
        lone.AddNextPoint = P(0, 0, 0)
        lone.InitialiseGeometry()
        ' Resetting beam makes the Null check prove that Create left it unset, rather than keeping
        ' the earlier beam.
        beam = Nothing
        Assert.False(lone.Create(made, beam, "grabrail", 3))
        Assert.Null(beam)
    End Sub

    <Fact>
    Public Sub PointAndVectorHelpersWorkInPlanAndIgnoreLengths()
        OpenDrawing("INSUNITS 4")
        ' The result is 10 along +Z, not 50, so the direction is normalised before it is scaled.
        Assert.Equal("(1,2,13)", Common.GetPointInDirection(P(1, 2, 3), V(0, 0, 5), 10).ToString())
        Assert.Equal("(2,1,-1)", Common.GetMidPointBetween(P(0, 0, 0), P(4, 2, -2)).ToString())

        ' A right-angle corner in plan at (1000,0,0), coming from (0,0,0), going to (1000,1000,0).
        Assert.Equal("(0.707,0.707,0)", Common.GetBisectingPerpendicularVector(P(1000, 0, 0), P(0, 0, 0), P(1000, 1000, 0)).ToString())
        Dim bisecting As Vector3d = Nothing
        ' This takes the legs as vectors leaving the corner, (-1,0,0) and (0,1,0), whose unit sum
        ' over √2 is (-0.707,0.707). The perpendicular result above is at right angles to it.
        ' OnConsole only keeps anything the call prints off the test output.
        OnConsole("", Sub() bisecting = Common.GetBiSectingVector(V(-1000, 0, 0), V(0, 1000, 0), P(1000, 0, 0)))
        Assert.Equal("(-0.707,0.707,0)", bisecting.ToString())

        Dim original = V(1, -2, 3)
        Assert.Equal("(-1,2,-3)", Common.GetVectorInverse(original).ToString())
        ' GetVectorInverse returns a new vector and leaves its argument unchanged.
        Assert.Equal("(1,-2,3)", original.ToString())
        ' With True, the inverse is also normalised: length 5 becomes 1.
        Assert.Equal("(0,0,-1)", Common.GetVectorInverse(V(0, 0, 5), True).ToString())

        ' With True only upward counts, so -Z fails. Without it, either sense along Z passes.
        Assert.True(Common.IsVectorVertical(V(0, 0, 5), True))
        Assert.False(Common.IsVectorVertical(V(0, 0, -5), True))
        Assert.True(Common.IsVectorVertical(V(0, 0, -5)))
        ' A looser Tol lets a tilt of 0.01 over 1 count as vertical.
        Assert.True(Common.IsVectorVertical(V(0.01, 0, 1), False, New Tol(0.1, 0.1)))
    End Sub

    <Fact>
    Public Sub MatrixPartsGiveBeamPlanesAndBeamsAlignByTheirAxes()
        Dim cs As New Matrix3d
        cs.SetCoordSystem(P(1, 2, 3), V(0, 1, 0), V(-1, 0, 0), V(0, 0, 1))
        Assert.Equal("(0,1,0)", Common.GetMatrixComponent(cs, Common.norvalin_eMatrixVectors.norvalin_XVector).ToString())
        Assert.Equal("(-1,0,0)", Common.GetMatrixComponent(cs, Common.norvalin_eMatrixVectors.norvalin_YVector).ToString())
        Assert.Equal("(0,0,1)", Common.GetMatrixComponent(cs, Common.norvalin_eMatrixVectors.norvalin_ZVector).ToString())
        ' A value outside the three axes gives Nothing rather than throwing.
        Assert.Null(Common.GetMatrixComponent(cs, CType(4, Common.norvalin_eMatrixVectors)))

        ' A beam along +Y at height 300: web plane x = 100 (normal -X), flange plane z = 300.
        Dim beam As New StraightBeam(RailProfile, P(100, 200, 300), P(100, 1200, 300), Vector3d.kZAxis)
        Dim web = Common.GetPlaneFromBeam(beam, Common.norvalin_eBeamPlanes.norvalin_BeamWeb)
        Dim flange = Common.GetPlaneFromBeam(beam, Common.norvalin_eBeamPlanes.norvalin_BeamFlange)
        Assert.Equal("(100,700,40)", P(500, 700, 40).OrthoProject(web).ToString())
        Assert.Equal("(500,700,300)", P(500, 700, 40).OrthoProject(flange).ToString())
        ' An unknown plane kind likewise gives Nothing.
        Assert.Null(Common.GetPlaneFromBeam(beam, CType(3, Common.norvalin_eBeamPlanes)))

        Dim along As New StraightBeam(RailProfile, P(500, 0, 0), P(500, 3000, 0), Vector3d.kZAxis)
        Dim askew As New StraightBeam(RailProfile, P(0, 0, 0), P(10, 1000, 0), Vector3d.kZAxis)
        ' Only the axis direction matters. "along" lies 400 mm away in x and starts elsewhere, yet
        ' it passes. "askew" leans 10 over 1000 and fails.
        Assert.True(Common.CheckBeamAlignByAxis(beam, along))
        Assert.False(Common.CheckBeamAlignByAxis(beam, askew))
    End Sub

    <Fact>
    Public Sub PointFarFromOrClosestToAPlaneMustBeatTheSeed()
        Dim ground As New Plane(P(0, 0, 10), Vector3d.kZAxis)
        Dim points = Pts("0,0,15 1,0,2 2,0,18 3,0,12 4,0,8")
        Dim far As Double = 0
        ' The distances from z=10 are 5, 8, 8, 2 and 2. The first 8 wins because a later equal one
        ' does not replace it, and the ByRef seed is raised to 8.
        Assert.Equal("(1,0,2)", Common.GetPointFarFromPlane(points, ground, far).ToString())
        Assert.Equal(8.0, far, 9)
        Dim close As Double = 100
        Assert.Equal("(3,0,12)", Common.GetPointClosestFromPlane(points, ground, close).ToString())
        Assert.Equal(2.0, close, 9)

        ' No point beats the seed: Nothing, and the seed stays.
        far = 8
        ' Seeded with the best distance, no point is strictly farther, so Nothing is returned and
        ' the seed stays at 8.
        Assert.Null(Common.GetPointFarFromPlane(points, ground, far))
        Assert.Equal(8.0, far)
        close = 2
        Assert.Null(Common.GetPointClosestFromPlane(points, ground, close))
        Assert.Equal(2.0, close)
    End Sub

    <Fact>
    Public Sub LinesChainEndToStartAndPointsMatchWithinTheTolerance()
        Dim first As New MyLines(P(0, 0, 0), P(1000, 0, 0))
        Dim touching As New MyLines(P(1000.00005, 0, 0), P(1000, 1000, 0))
        Dim apart As New MyLines(P(1000.001, 0, 0), P(1000, 1000, 0))
        ' CompareTo gives -1 when this line's end meets the other's start within a tolerance. A
        ' gap of 0.00005 passes and 0.001 fails. The test is one-way, so the reverse call gives 0.
        Assert.Equal(-1, first.CompareTo(touching))
        Assert.Equal(0, touching.CompareTo(first))
        Assert.Equal(0, first.CompareTo(apart))

        first.SwapEnd()
        Assert.Equal("(1000,0,0)", first.StartPoint.ToString())
        Assert.Equal("(0,0,0)", first.EndPoint.ToString())
        ' After SwapEnd the end is (0,0,0), so it no longer meets touching's start.
        Assert.Equal(0, first.CompareTo(touching))
        ' The gap here is 0.00005 in z, which also falls within the tolerance.
        Assert.Equal(-1, New MyLines(P(5, 5, 0), P(1000, 0, 0.00005)).CompareTo(first))

        Dim a As New MyPoint(P(1, 2, 3)), near As New MyPoint(P(1.00005, 2, 3)), off As New MyPoint(P(1.001, 2, 3))
        ' MyPoint follows the same rule: -1 within tolerance and 0 otherwise. Equals agrees with
        ' it.
        Assert.Equal(-1, a.CompareTo(near))
        Assert.Equal(0, a.CompareTo(off))
        Assert.True(a.Equals(a, near))
        Assert.False(a.Equals(a, off))
    End Sub

End Class
