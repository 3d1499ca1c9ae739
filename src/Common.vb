' Shared helpers for the wall rail joint: vector and point arithmetic on Advance Steel geometry,
' planes built around a beam, bracket spacing along a run, lookups in rule tables through
' AstorRules, and registration of created objects into a CreatedObjectInformation list. The
' geometry helpers build on each other, with GetPointInDirection and GetMidPointBetween feeding
' the bisector and plane routines. Creation code builds an object and then passes it to a
' FinalizeObjectAsCreatedObjectInformaiton overload, together with a shared list and a ByRef role
' counter. That overload assigns the role, transfer id and attribute list in one step. Segment
' helpers split a point path into SegementData pieces and check where diagonal pieces may sit.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.Units

Public Module Common

#Region "Constants"

    Public Const c_IRULETABLENAME As String = "RULE_WallRail"
    Public Const c_MachineEnvironment As String = "HKEY_LOCAL_MACHINE\\Environment"
    ''' <summary>
    ''' Joint name; the same text is written literally in the filter of
    ''' GetJointsGUIAllowedShapeRestriction, so both must change together.
    ''' </summary>
    Public Const c_JOINTNAME As String = "WallRail"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Plain scale by pi/180; for example 90 gives about 1.5708.
    ''' </summary>
    Public Function DegreesToRadians(ByVal Deg As Double) As Double
        Return Deg * Math.PI / 180
    End Function

    ''' <summary>
    ''' Inverse of DegreesToRadians; for example pi gives 180.
    ''' </summary>
    Public Function RadiansToDegrees(ByVal RadValue As Double) As Double
        Return RadValue * 180 / Math.PI
    End Function

    ''' <summary>
    ''' Returns OriginPoint moved Distance model units along Direction. Direction is normalized
    ''' first, so its length has no effect: direction (0,0,5) with distance 100 from the origin
    ''' gives (0,0,100). A negative Distance moves backwards.
    ''' </summary>
    Public Function GetPointInDirection(OriginPoint As Point3d, Direction As Vector3d, Distance As Double) As Point3d
        Dim ToPoint As New Point3d
        ToPoint.Set(OriginPoint.x, OriginPoint.y, OriginPoint.z)

        Dim WorkVector As Vector3d = Direction
        WorkVector.Normalize()

        Return (ToPoint + WorkVector * Distance)
    End Function

    ''' <summary>
    ''' Finds the point with the largest perpendicular distance to TestPlane. MaxDistance is both
    ''' threshold and output: only points strictly farther than its incoming value can win, so
    ''' callers seed it, for example with 0. If no point beats it, the result stays Nothing and
    ''' MaxDistance is unchanged. On ties the earlier point wins because the comparison is strict.
    ''' </summary>
    Public Function GetPointFarFromPlane(TestPoints As List(Of Point3d), TestPlane As Plane, ByRef MaxDistance As Double) As Point3d
        GetPointFarFromPlane = Nothing
        For Each MyPoint In TestPoints
            ' Distance to the plane is measured from each point to its own orthogonal projection
            ' onto that plane.
            Dim testPointOnFace As Point3d = MyPoint.OrthoProject(TestPlane)
            If IsNothing(testPointOnFace) = False Then
                Dim currdist As Double = MyPoint.DistanceTo(testPointOnFace)
                If currdist > MaxDistance Then
                    MaxDistance = currdist
                    GetPointFarFromPlane = New Point3d(MyPoint)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Mirror of GetPointFarFromPlane for the nearest point. MinDistance must be seeded with a
    ''' value larger than any expected distance, such as Double.MaxValue, or nothing is found and
    ''' Nothing is returned. Only strictly smaller distances replace the current best, so the first
    ''' of equally near points is kept.
    ''' </summary>
    Public Function GetPointClosestFromPlane(TestPoints As List(Of Point3d), TestPlane As Plane, ByRef MinDistance As Double) As Point3d
        GetPointClosestFromPlane = Nothing
        For Each MyPoint In TestPoints
            Dim testPointOnFace As Point3d = MyPoint.OrthoProject(TestPlane)
            If IsNothing(testPointOnFace) = False Then
                Dim currdist As Double = MyPoint.DistanceTo(testPointOnFace)
                If currdist < MinDistance Then
                    MinDistance = currdist
                    GetPointClosestFromPlane = New Point3d(MyPoint)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Walks half the distance from OriginPoint toward SecondPoint along the unit direction between
    ''' them; for example (0,0,0) and (10,4,0) give (5,2,0).
    ''' </summary>
    Public Function GetMidPointBetween(OriginPoint As Point3d, SecondPoint As Point3d) As Point3d
        GetMidPointBetween = Nothing

        Dim MidPoint As New Point3d

        Dim WorkVector As Vector3d = SecondPoint.Subtract(OriginPoint)
        WorkVector.Normalize()

        MidPoint = (OriginPoint + OriginPoint.DistanceTo(SecondPoint) / 2 * WorkVector)

        Return MidPoint

    End Function

    ''' <summary>
    ''' Selects an axis for GetMatrixComponent; the values start at 1, not 0.
    ''' </summary>
    Enum norvalin_eMatrixVectors
        norvalin_XVector = 1
        norvalin_YVector = 2
        norvalin_ZVector = 3
    End Enum

    ' Vector retrieval function
    Public Function GetMatrixComponent(passedMatrix As Matrix3d, WhichComponent As norvalin_eMatrixVectors) As Autodesk.AdvanceSteel.Geometry.Vector3d
        ' GetCoordSystem fills the origin and the three axes of the matrix. Only the requested
        ' axis is returned, and a value outside the enum gives Nothing.
        GetMatrixComponent = Nothing

        Dim WorkPoint As New Point3d
        Dim xvec As New Vector3d
        Dim yvec As New Vector3d
        Dim zvec As New Vector3d
        Dim returnVec As Vector3d

        passedMatrix.GetCoordSystem(WorkPoint, xvec, yvec, zvec)

        Select Case WhichComponent
            Case norvalin_eMatrixVectors.norvalin_XVector
                returnVec = xvec
            Case norvalin_eMatrixVectors.norvalin_YVector
                returnVec = yvec
            Case norvalin_eMatrixVectors.norvalin_ZVector
                returnVec = zvec
            Case Else
                returnVec = Nothing
        End Select

        Return returnVec

    End Function

    ''' <summary>
    ''' Same decomposition as GetMatrixComponent, but the origin of the coordinate system is
    ''' returned instead of an axis.
    ''' </summary>
    Public Function GetMatrixOrigin(passedMatrix As Matrix3d) As Point3d
        GetMatrixOrigin = Nothing

        Dim WorkPoint As New Point3d
        Dim xvec As New Vector3d
        Dim yvec As New Vector3d
        Dim zvec As New Vector3d

        passedMatrix.GetCoordSystem(WorkPoint, xvec, yvec, zvec)

        Return WorkPoint

    End Function

    ''' <summary>
    ''' Compares the start-to-end axis vectors of the two beams. IsParallelTo accepts opposite
    ''' directions too, so a beam drawn end to start still counts as aligned. Only direction is
    ''' tested, not whether the axes are collinear.
    ''' </summary>
    Public Function CheckBeamAlignByAxis(PassedBeam As Beam, SecondBeam As Beam) As Boolean
        CheckBeamAlignByAxis = False

        Dim testvector As Vector3d
        testvector = PassedBeam.GetPointAtEnd.Subtract(PassedBeam.GetPointAtStart)
        Dim secondvec As Vector3d
        secondvec = SecondBeam.GetPointAtEnd.Subtract(SecondBeam.GetPointAtStart)

        If testvector.IsParallelTo(secondvec) Then
            CheckBeamAlignByAxis = True
        End If

    End Function

    Public Function GetVectorInverse(RefVector As Vector3d, _
                                     Optional Normalise As Boolean = False) As Vector3d
        ' Works on a new vector built from RefVector and then negated. With Normalise set, the
        ' result is also scaled to unit length: (0,3,0) becomes (0,-1,0).
        GetVectorInverse = New Vector3d(RefVector).Negate

        If Normalise = True Then GetVectorInverse.Normalize()


    End Function

    ''' <summary>
    ''' Gives the vector from SP to EP; for example (1,1,0) to (4,5,0) yields (3,4,0). When either
    ''' point compares equal to Nothing, the subtraction is skipped and ReturnVector is returned
    ''' without being set.
    ''' </summary>
    Public Function GetVectorBetweenPoints(SP As Point3d, EP As Point3d) As Vector3d
        GetVectorBetweenPoints = Nothing

        Dim ReturnVector As Vector3d

        Dim ValidPoints As Boolean = True

        If SP = Nothing Then ValidPoints = False
        If EP = Nothing Then ValidPoints = False

        If ValidPoints = True Then ReturnVector = EP.Subtract(SP)

        Return ReturnVector

    End Function

    ''' <summary>
    ''' Both planes pass through the origin of the beam's coordinate system. The web plane takes the
    ''' local Y axis as its normal and the flange plane takes the local Z axis. A WhichPlane outside
    ''' the two enum values leaves ReturnPlane unset.
    ''' </summary>
    Public Function GetPlaneFromBeam(passedBeam As Beam, WhichPlane As norvalin_eBeamPlanes) As Plane
        GetPlaneFromBeam = Nothing

        Dim ReturnPlane As Plane

        Select Case WhichPlane
            Case norvalin_eBeamPlanes.norvalin_BeamWeb

                ReturnPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_YVector))

            Case norvalin_eBeamPlanes.norvalin_BeamFlange

                ReturnPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_ZVector))

        End Select

        Return ReturnPlane

    End Function
    Public Enum norvalin_eBeamPlanes
        norvalin_BeamWeb = 1
        norvalin_BeamFlange = 2
    End Enum

    ''' <summary>
    ''' Places two points 10 units from IntersectingPoint along each leg, forming an isosceles
    ''' triangle with it. The vector from the midpoint of the base toward the second point runs
    ''' along that base, which is perpendicular to the bisector of the angle. Example: legs along X
    ''' and Y give far points (10,0,0) and (0,10,0), midpoint (5,5,0), and the unit result
    ''' (-0.707,0.707,0).
    ''' </summary>
    Public Function GetBisectingPerpendicularVector(IntersectingPoint As Point3d, PointOnCurrentObject As Point3d, PointOnNextObject As Point3d) As Vector3d
        GetBisectingPerpendicularVector = Nothing

        'Create bisecting vector
        Dim vec1 = PointOnCurrentObject.Subtract(IntersectingPoint)
        Dim vec2 = PointOnNextObject.Subtract(IntersectingPoint)

        Dim FarPoint1 As Point3d = GetPointInDirection(IntersectingPoint, vec1, 10)
        Dim FarPoint2 As Point3d = GetPointInDirection(IntersectingPoint, vec2, 10)

        ' Equal leg lengths put this midpoint on the angle bisector. The value 10 only sets scale,
        ' since the result is normalized.
        Dim BisectPoint As Point3d = GetMidPointBetween(FarPoint1, FarPoint2)

        Dim PointVector As Vector3d = FarPoint2.Subtract(BisectPoint).Normalize
        Return PointVector

    End Function

    ''' <summary>
    ''' Splits the combined profile string on the separator and returns the first part.
    ''' </summary>
    Public Function GetProfileClass(ProfileString As String) As String
        Const ProfileStringSeperator = "#@§@#"

        Dim ProfileParts() As String
        ProfileParts = ProfileString.Split(ProfileStringSeperator)

        Return ProfileParts(0)

    End Function

    ''' <summary>
    ''' Returns the second element of the same split. A string without the separator yields one
    ''' element, so indexing 1 throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetProfileName(ProfileString As String) As String

        Const ProfileStringSeperator = "#@§@#"

        Dim ProfileParts() As String
        ProfileParts = ProfileString.Split(ProfileStringSeperator)

        Return ProfileParts(1)

    End Function

    ''' <summary>
    ''' Rebuilds the point coordinate by coordinate as the AutoCAD geometry type; no transformation
    ''' is applied.
    ''' </summary>
    Public Function GetAcadPointFromASPoint(passedPoint As Point3d) As Autodesk.AutoCAD.Geometry.Point3d
        Return New Autodesk.AutoCAD.Geometry.Point3d(passedPoint.x, passedPoint.y, passedPoint.z)
    End Function

    ''' <summary>
    ''' Reverse of GetAcadPointFromASPoint, again copying x, y and z unchanged.
    ''' </summary>
    Public Function GetASPointFromAcadPoint(passedPoint As Autodesk.AutoCAD.Geometry.Point3d) As Point3d
        Return New Point3d(passedPoint.X, passedPoint.Y, passedPoint.Z)
    End Function

#Region "   ----------------     Get record "

    ''' <summary>
    ''' Each overload gets the representation id of the Advance Steel object from DatabaseManager
    ''' and wraps its AsOldId value as an AutoCAD ObjectId, so the object can be used with the
    ''' AutoCAD database API.
    ''' </summary>
    Public Function GetAutoCADOID(ByVal PassedHole As ConnectionHolePlate) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim OurOID As New Autodesk.AdvanceSteel.CADLink.Database.ObjectId
        OurOID = DatabaseManager.GetReprId(PassedHole)
        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(OurOID.AsOldId)
    End Function

    Public Function GetAutoCADOID(ByVal PassedBeam As StraightBeam) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim OurOID As New Autodesk.AdvanceSteel.CADLink.Database.ObjectId
        OurOID = DatabaseManager.GetReprId(PassedBeam)
        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(OurOID.AsOldId)
    End Function

    Public Function GetAutoCADOID(ByVal PassedBeam As PolyBeam) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim OurOID As New Autodesk.AdvanceSteel.CADLink.Database.ObjectId
        OurOID = DatabaseManager.GetReprId(PassedBeam)
        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(OurOID.AsOldId)
    End Function

    Public Function GetAutoCADOID(ByVal PassedPlate As Plate) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim OurOID As New Autodesk.AdvanceSteel.CADLink.Database.ObjectId
        OurOID = DatabaseManager.GetReprId(PassedPlate)
        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(OurOID.AsOldId)
    End Function

#End Region

    ''' <summary>
    ''' Projects TestPoint onto MyPlaneY, then onto MyPlaneZ. For two perpendicular planes, such as
    ''' the web and flange planes from GetPlaneFromBeam, the second move runs along a normal that
    ''' lies in the first plane. The result therefore lies on their line of intersection.
    ''' </summary>
    Public Function GetPointOnCentreOfplaneIntersection(TestPoint As Point3d, MyPlaneY As Plane, MyPlaneZ As Plane) As Point3d
        Return TestPoint.OrthoProject(MyPlaneY).OrthoProject(MyPlaneZ)
    End Function

    ''' <summary>
    ''' Computes how many brackets fit between StartPoint and EndPoint and how far apart they are.
    ''' SpaceLength is the run length less both offsets, and the first and last brackets sit at the
    ''' offsets, so the count is whole MaxSpacing spans plus two. Example: a 5000 run with offsets
    ''' 100 and 100 and MaxSpacing 1000 gives SpaceLength 4800 and 4800 \ 1000 = 4. That makes 6
    ''' brackets spaced 4800 / 5 = 960.
    ''' </summary>
    Public Sub GetWallPlateSpacingCount(StartPoint As Point3d, EndPoint As Point3d, StartOffSet As Double, EndOffset As Double, MaxSpacing As Double, ByRef ActualSPacing As Double, ByRef NoOfBrackets As Integer)
        Dim VectorBracket As Vector3d
        VectorBracket = EndPoint.Subtract(StartPoint)
        Dim ExtentsLength As Double = VectorBracket.GetLength
        Dim SpaceLength As Double = VectorBracket.GetLength - StartOffSet - EndOffset

        If MaxSpacing > 0 Then

            ' When the offsets use up the whole run, one bracket is placed if the start offset
            ' still lies on the run, otherwise none. ActualSPacing reports StartOffSet in both
            ' cases.
            If SpaceLength <= 0 And StartOffSet <= ExtentsLength Then
                NoOfBrackets = 1
                ActualSPacing = StartOffSet
            ElseIf SpaceLength <= 0 And StartOffSet > ExtentsLength Then
                NoOfBrackets = 0
                ActualSPacing = StartOffSet
            Else
                ' Both values are rounded before integer division. Adding two brackets makes one
                ' more span than whole MaxSpacing lengths, so for whole-number inputs the spacing
                ' comes out below MaxSpacing.
                NoOfBrackets = (Math.Round(SpaceLength) \ Math.Round(MaxSpacing)) + 2
                ActualSPacing = SpaceLength / (NoOfBrackets - 1)
            End If

        ElseIf MaxSpacing = 0 Then
            ' A zero MaxSpacing means two brackets, one at each offset, spaced by the whole
            ' remaining length. A negative MaxSpacing matches no branch, leaving both ByRef
            ' outputs as passed in.
            NoOfBrackets = 2
            ActualSPacing = SpaceLength
        End If

    End Sub

    ''' <summary>
    ''' Reads the allowed profile names for one control of this joint from the
    ''' JointsGUIAllowedSections rule table. DefaultList is used when the table is missing or when
    ''' no row matches JointName 'WallRail' and the given JointControl. The result is therefore
    ''' empty only if DefaultList is.
    ''' </summary>
    Public Function GetJointsGUIAllowedShapeRestriction(JointControlName As String, DefaultList As List(Of String)) As String()
        Dim ProfileNameList As New List(Of String)

        If AstorRules.Instance.TableExist("JointsGUIAllowedSections") Then

            Dim DBRows As DataRow()
            DBRows = AstorRules.Instance.ReadTable("JointsGUIAllowedSections").Select("JointName = 'WallRail' AND " & "JointControl = '" & JointControlName & "'")

            If DBRows.Length > 0 Then
                For Each DBRow As DataRow In DBRows
                    ' Each matching row contributes the value of its AllowedSection column.
                    ProfileNameList.Add(DBRow("AllowedSection"))
                Next
            End If
        End If

        If ProfileNameList.Count = 0 Then
            ProfileNameList.AddRange(DefaultList)
        End If

        Return ProfileNameList.ToArray


    End Function

    ''' <summary>
    ''' On success PlaneList gains seven planes, appended in this order: the web plane at the
    ''' start point, then the web plane shifted +BeamGaugeOffset and -BeamGaugeOffset. Next come
    ''' planes OffsetFromWeb beyond the first and last web-ray hits. Last are planes through the
    ''' highest and lowest Z hits of the flange ray. The list is not cleared first.
    ''' </summary>
    Public Function GetPlanes(PassedObject As Beam, ByRef PlaneList As List(Of Plane), OffsetFromWeb As Double, BeamGaugeOffset As Double) As Boolean

        Dim BeamCenterPoint As Point3d
        BeamCenterPoint = PassedObject.CenterPoint

        Dim BeamStartPoint As Point3d
        BeamStartPoint = PassedObject.GetPointAtStart

        Dim BeamEndPoint As Point3d
        BeamEndPoint = PassedObject.GetPointAtEnd

        Dim BeamExtents As Extents
        BeamExtents = PassedObject.GeomExtents

        Dim VisualCenterPoint As Point3d
        ' The rays below start at the centre of the geometric bounding box, found as the midpoint
        ' of its min and max corners.
        VisualCenterPoint = Common.GetMidPointBetween(BeamExtents.MinPoint, BeamExtents.MaxPoint)

        Dim MyIntersector As IntersectionRay


        Dim HitCount As Integer
        Dim FoundIntersection As Boolean = False

        Dim WorldUpVec As New Vector3d(0, 0, 1)
        Dim WorldPerpendicular As New Vector3d


        Dim BeamVector As Vector3d
        BeamVector = BeamEndPoint.Subtract(BeamStartPoint)

        ' Two cross products build a frame from the beam direction: the first gives a horizontal
        ' vector across the beam, the second a vector perpendicular to both. For a beam along +X,
        ' WorldPerpendicular is (0,-1,0) and WorldUpVec becomes (0,0,-1). A beam parallel to world
        ' Z makes the first product zero, so the beam must not be vertical.
        WorldPerpendicular = BeamVector.CrossProduct(WorldUpVec)
        WorldUpVec = BeamVector.CrossProduct(WorldPerpendicular)


        ' The web ray uses the detailed body and the flange ray below uses the normal body.
        ' SetTolerance is applied to this web ray only.
        MyIntersector = New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kDetailed)
        MyIntersector.SetTolerance(1000, 1000)

        Dim Hits As Integer = 0

        ' Casts a ray from the box centre across the beam, and its first and last hits anchor the
        ' offset planes. If it misses, nothing is appended and False is returned.
        If MyIntersector.IntersectWith(VisualCenterPoint, WorldPerpendicular, Hits) = True Then
            ' Distance 0 places this plane through the start point, and its normal is
            ' perpendicular to the beam, so the plane contains the beam axis.
            PlaneList.Add(New Plane(Common.GetPointInDirection(BeamStartPoint, WorldPerpendicular, 0), WorldPerpendicular))  'Original web plane.
            PlaneList.Add(New Plane(Common.GetPointInDirection(BeamStartPoint, WorldPerpendicular, BeamGaugeOffset), WorldPerpendicular))
            PlaneList.Add(New Plane(Common.GetPointInDirection(BeamStartPoint, WorldPerpendicular.Negate, BeamGaugeOffset), WorldPerpendicular.Negate))

            ' OffsetFromWeb moves the first hit along WorldPerpendicular and the last hit against
            ' it, so the two planes sit beyond the hits on opposite sides.
            PlaneList.Add(New Plane(Common.GetPointInDirection(MyIntersector.GetFirst, WorldPerpendicular, OffsetFromWeb), WorldPerpendicular))
            PlaneList.Add(New Plane(Common.GetPointInDirection(MyIntersector.GetLast, WorldPerpendicular.Negate, OffsetFromWeb), WorldPerpendicular.Negate))

            Dim IntersectFlange As IntersectionRay
            IntersectFlange = New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal)

            ' A missed flange ray leaves the five planes added above in PlaneList while the
            ' function returns False. Callers must check the result before relying on the list
            ' length.
            If IntersectFlange.IntersectWith(VisualCenterPoint, WorldUpVec, Hits) = True Then

                ' These planes use WorldUpVec, which for a beam along +X points down, as traced
                ' above.
                PlaneList.Add(New Plane(IntersectFlange.GetHighestZPoint, WorldUpVec))
                PlaneList.Add(New Plane(IntersectFlange.GetLowestZPoint, WorldUpVec))

                FoundIntersection = True
            End If

        End If

        Return FoundIntersection

    End Function

#End Region

#Region "Convenient Asosociations"

    ''' <summary>
    ''' The overloads share one pattern: set Role, write to the database where this overload does
    ''' so, and wrap the object in a CreatedObjectInformation whose JointTransferId is Role, '#' and
    ''' the current RoleIndex. A type-specific attribute list is attached, the entry is appended to
    ''' arrCOI, and RoleIndex is advanced. Example: Role "Weld" with RoleIndex 3 gives "Weld#3" and
    ''' leaves RoleIndex at 4. A Nothing object adds nothing, keeps RoleIndex and returns False.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As BeamShortening, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            ' Transfer ids stay distinct for objects of one role only while the caller passes the
            ' same counter variable on every call.
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {63}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    Enum eWallMountType
        eWallMount_Rectangular = 0
        eWallMount_Circular = 1
        eWallMount_Triangular = 2
        eWallMount_SpecialPartPlusRod = 100
        eWallMount_SpecialPart = 500

    End Enum

    ''' <summary>
    ''' The StraightBeam, BentBeam and PolyBeam overloads carry identical attribute lists; keep them
    ''' in step when editing one.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As StraightBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {14, 17, 81, 16, 80, 402, 400, 15, 10, 717,
                                                         716, 82, 18, 989, 987, 988, 600, 601, 603, 602,
                                                         606, 607, 604, 605, 351, 352, 353, 354, 355, 356,
                                                         357, 358, 359, 360, 708, 980, 982, 981, 983, 984,
                                                         985, 986, 401, 628, 631, 634, 630, 633, 632, 629}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As BentBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {14, 17, 81, 16, 80, 402, 400, 15, 10, 717,
                                                         716, 82, 18, 989, 987, 988, 600, 601, 603, 602,
                                                         606, 607, 604, 605, 351, 352, 353, 354, 355, 356,
                                                         357, 358, 359, 360, 708, 980, 982, 981, 983, 984,
                                                         985, 986, 401, 628, 631, 634, 630, 633, 632, 629}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As PolyBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {14, 17, 81, 16, 80, 402, 400, 15, 10, 717,
                                                         716, 82, 18, 989, 987, 988, 600, 601, 603, 602,
                                                         606, 607, 604, 605, 351, 352, 353, 354, 355, 356,
                                                         357, 358, 359, 360, 708, 980, 982, 981, 983, 984,
                                                         985, 986, 401, 628, 631, 634, 630, 633, 632, 629}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    ''' <summary>
    ''' For a SpecialPart the role is set and the object is registered without a WriteToDb call in
    ''' this overload.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As SpecialPart, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {400, 15, 402, 401, 17, 81, 14, 606, 607, 604,
                                                         605, 412, 16, 80, 602, 603, 600, 601, 608, 410,
                                                         351, 352, 353, 354, 355, 356, 357, 358, 359, 360,
                                                         708, 980, 982, 981, 983, 984, 985, 986}


            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    ''' <summary>
    ''' The weld overload adds a Connect step after WriteToDb, linking the weld to every object in
    ''' MyFilerList with the assembly location cast in the call, before the weld is registered.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As WeldPoint, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer, MyFilerList() As FilerObject) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()

            FinalObject.Connect(MyFilerList, CType(2, AtomicElement.eAssemblyLocation))

            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {208, 207, 380, 381, 382, 383, 200, 206, 202, 247,
                                                         249, 245, 210, 252, 253, 243, 241, 250, 204, 205,
                                                         246, 248, 244, 242}
            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As AnchorPattern, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()

            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {851, 15, 351, 352, 353, 354, 355, 356, 357, 358,
                                                         359, 360, 708, 980, 982, 981, 983, 984, 985, 986,
                                                         10, 402, 401, 16, 80, 603, 600, 601, 602}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    ''' <summary>
    ''' Registers a PlateFeatVertFillet with its own two-entry attribute list.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As PlateFeatVertFillet, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {1, 2}

            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

    ''' <summary>
    ''' Plate overload of the same pattern, with the longest attribute list in this module.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Plate, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        FinalizeObjectAsCreatedObjectInformaiton = False
        If Not IsNothing(FinalObject) Then

            FinalObject.Role = Role
            FinalObject.WriteToDb()
            Dim NewCOI As New CreatedObjectInformation
            NewCOI.CreatedObject = FinalObject
            NewCOI.JointTransferId = Role & "#" & RoleIndex.ToString
            NewCOI.Attributes = New eObjectsAttribute() {324, 320, 400, 717, 15, 10, 323, 402, 17, 81,
                                                         14, 606, 607, 604, 605, 700, 401, 19, 82, 720,
                                                         16, 80, 602, 603, 600, 601, 28, 8, 322, 351,
                                                         352, 353, 354, 355, 356, 357, 358, 359, 360, 708,
                                                         980, 982, 981, 983, 984, 985, 986}
            arrCOI.Add(NewCOI)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True
        End If
    End Function

#End Region

#Region "Weld Related"

    ''' <summary>
    ''' Creates one weld at WeldPoint oriented by the two vectors, applies WeldType to the upper
    ''' seam and WeldSize as thickness, then registers it under role "Weld", connected to both
    ''' objects. WeldNo advances through the finalize call, so a counter starting at 0 gives Weld#0,
    ''' Weld#1 and so on across calls.
    ''' </summary>
    Public Sub CreateWeldAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
                                   WeldType As Integer,
                                   WeldSize As Double,
                                   WeldObjectOne As FilerObject, WeldObjectTwo As FilerObject,
                                   WeldPoint As Point3d, WeldXVector As Vector3d, WeldYVector As Vector3d,
                                   ByRef WeldNo As Integer)


        Dim NewWeld As New WeldPoint(WeldPoint, WeldXVector, WeldYVector)
        NewWeld.Role = "Weld"

        NewWeld.SetWeldType(WeldPattern.eSeamPosition.kUpperSeam, WeldType)
        NewWeld.Thickness = WeldSize

        ' A two-slot array, upper bound 1, holds both welded objects for Connect.
        Dim MyObjectList(1) As FilerObject
        MyObjectList(0) = WeldObjectOne
        MyObjectList(1) = WeldObjectTwo

        FinalizeObjectAsCreatedObjectInformaiton(NewWeld, CreatedEntityCollection, "Weld", WeldNo, MyObjectList)

    End Sub

    ''' <summary>
    ''' Returns Nothing when the rule table does not exist, so callers must test the result before
    ''' use.
    ''' </summary>
    Public Function GetTableData(TableName As String) As DataTable
        GetTableData = Nothing


        Dim DBTable As DataTable = Nothing
        If (AstorRules.Instance.TableExist(TableName)) Then
            DBTable = AstorRules.Instance.ReadTable(TableName)
        End If

        Return DBTable

    End Function

    ''' <summary>
    ''' Builds a DataTable filter with the value in single quotes for text columns. It returns
    ''' Nothing when the table is missing and an empty array when no row matches.
    ''' </summary>
    Public Function GetTableDataFilteredByColumn(TableName As String, ColumnName As String, Value As String) As DataRow()
        GetTableDataFilteredByColumn = Nothing

        Dim DBTable As DataTable
        DBTable = GetTableData(TableName)

        Dim DBResultsRows() As DataRow = Nothing
        If IsNothing(DBTable) = False Then

            DBResultsRows = DBTable.Select(ColumnName & " = '" & Value & "'")

        End If

        Return DBResultsRows
    End Function

    ''' <summary>
    ''' The integer overload writes the value without quotes for numeric columns, producing a filter
    ''' such as "Id = 5".
    ''' </summary>
    Public Function GetTableDataFilteredByColumn(TableName As String, ColumnName As String, Value As Integer) As DataRow()
        GetTableDataFilteredByColumn = Nothing

        Dim DBTable As DataTable
        DBTable = GetTableData(TableName)

        Dim DBResultsRows() As DataRow = Nothing
        If IsNothing(DBTable) = False Then

            DBResultsRows = DBTable.Select(ColumnName & " = " & Value.ToString)

        End If

        Return DBResultsRows
    End Function

#End Region


    ''' <summary>
    ''' Segment alignment: None is -1 and the remaining members follow implicitly as 0, 1 and 2.
    ''' </summary>
    Public Enum WallRail_SegementData
        HR_Seg_Align_None = -1
        HR_Seg_Align_Horizontal
        HR_Seg_Align_Diagonal
        HR_Seg_Align_Vertical
    End Enum


    ''' <summary>
    ''' With TrueVertical, the vector must point up along +Z (codirectional); otherwise pointing up
    ''' or down both count. A missing tolerance defaults to 0.001 for both values of Tol.
    ''' </summary>
    Public Function IsVectorVertical(PassedVector As Vector3d, Optional TrueVertical As Boolean = False, Optional CheckingTolerance As Tol = Nothing) As Boolean
        IsVectorVertical = False

        If IsNothing(CheckingTolerance) Then
            CheckingTolerance = New Tol(0.001, 0.001)
        End If

        Select Case TrueVertical
            Case True
                IsVectorVertical = PassedVector.IsCodirectionalTo(Vector3d.kZAxis, CheckingTolerance)
            Case False
                IsVectorVertical = PassedVector.IsParallelTo(Vector3d.kZAxis, CheckingTolerance)
        End Select

    End Function


    ''' <summary>
    ''' Works in the horizontal plane through OrginPoint. Each vector is sampled 100 units out,
    ''' projected flat, then re-extended to 500 units along its flattened direction so both legs
    ''' have equal length. The midpoint of the two ends then gives the horizontal bisector. Example:
    ''' vectors along +X and +Y give (500,0) and (0,500) from the origin, midpoint (250,250), and a
    ''' result of about (0.707,0.707,0). Vertical components play no part.
    ''' </summary>
    Public Function GetBiSectingVector(PassedVector As Vector3d, SecondVector As Vector3d, OrginPoint As Point3d, Optional IncludedAngle As Double = 0) As Vector3d
        GetBiSectingVector = Nothing

        Dim FlattenPlane As New Plane(OrginPoint, Vector3d.kZAxis)

        Dim MyPointX As Point3d
        MyPointX = GetPointInDirection(OrginPoint, PassedVector, 100)
        MyPointX = MyPointX.OrthoProject(FlattenPlane)
        MyPointX = GetPointInDirection(OrginPoint, GetVectorBetweenPoints(OrginPoint, MyPointX), 500)


        Dim MyPointY As Point3d
        MyPointY = GetPointInDirection(OrginPoint, SecondVector, 100)
        MyPointY = MyPointY.OrthoProject(FlattenPlane)
        MyPointY = GetPointInDirection(OrginPoint, GetVectorBetweenPoints(OrginPoint, MyPointY), 500)

        IncludedAngle = PassedVector.GetAngleTo(SecondVector)
        Console.WriteLine(DegreesToRadians(IncludedAngle).ToString)

        Dim MidPoint As Point3d
        MidPoint = GetMidPointBetween(MyPointX, MyPointY)

        Return GetVectorBetweenPoints(OrginPoint, MidPoint).Normalize

    End Function


    ''' <summary>
    ''' N points give N-1 consecutive segments, each from one point to the next; fewer than two
    ''' points give an empty list.
    ''' </summary>
    Public Function GetSegmentData(Points As List(Of Point3d)) As List(Of SegementData)
        GetSegmentData = New List(Of SegementData)

        GetSegmentData.Clear()

        For Index = 0 To Points.Count - 2
            GetSegmentData.Add(New SegementData(Points(Index), Points(Index + 1)))
        Next

    End Function

    ''' <summary>
    ''' Checks only diagonal segments. A diagonal passes when each neighbour it has is horizontal or
    ''' vertical, and a path whose single segment is diagonal passes. Every segment is visited, so
    ''' each failing diagonal prints its message, and the result is False if any fails. A horizontal
    ''' neighbour whose flattened direction is parallel to the diagonal's prints a separate notice
    ''' without failing.
    ''' </summary>
    Public Function TestSegDataForConstructability(SegData As List(Of SegementData), DBData As AstCrtlDb) As Boolean
        TestSegDataForConstructability = True

        For Index = 0 To SegData.Count - 1
            Dim MySeg As SegementData
            MySeg = SegData(Index)

            Select Case MySeg.Alignment
                Case WallRail_SegementData.HR_Seg_Align_Diagonal
                    ' The diagonal is the only segment, so there are no neighbours to check.
                    If Index = 0 AndAlso (Index = SegData.Count - 1) Then
                        TestSegDataForConstructability = True
                    ElseIf Index <> 0 AndAlso (Index = SegData.Count - 1) Then
                        If (SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal Or SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Vertical) Then
                            If (SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal AndAlso SegData(Index - 1).FlatWorldVector.IsParallelTo(MySeg.FlatWorldVector, New Tol(0.001, 0.001))) Then
                                DebugUtilities.PrintMessage(DBData.readGUI_PRP(190026), True)
                            End If
                        Else
                            TestSegDataForConstructability = False
                            DebugUtilities.PrintMessage(DBData.readGUI_PRP(190027), True)
                        End If
                    ElseIf Index = 0 AndAlso (Index < (SegData.Count - 1)) Then
                        If (SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal Or SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Vertical) Then
                            If (SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal AndAlso SegData(Index + 1).FlatWorldVector.IsParallelTo(MySeg.FlatWorldVector, New Tol(0.001, 0.001))) Then
                                DebugUtilities.PrintMessage(DBData.readGUI_PRP(190026), True)
                            End If
                        Else
                            TestSegDataForConstructability = False
                            DebugUtilities.PrintMessage(DBData.readGUI_PRP(190027), True)
                        End If
                    Else
                        ' Interior diagonal: both neighbours must be horizontal or vertical, and
                        ' each horizontal neighbour is then tested for the parallel notice.
                        If (SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal Or SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Vertical) AndAlso (SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal Or SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Vertical) Then
                            If (SegData(Index + 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal AndAlso SegData(Index + 1).FlatWorldVector.IsParallelTo(MySeg.FlatWorldVector, New Tol(0.001, 0.001))) Then
                                DebugUtilities.PrintMessage(DBData.readGUI_PRP(190026), True)
                            End If

                            If (SegData(Index - 1).Alignment = WallRail_SegementData.HR_Seg_Align_Horizontal AndAlso SegData(Index - 1).FlatWorldVector.IsParallelTo(MySeg.FlatWorldVector, New Tol(0.001, 0.001))) Then
                                DebugUtilities.PrintMessage(DBData.readGUI_PRP(190026), True)
                            End If

                        Else
                            TestSegDataForConstructability = False
                            DebugUtilities.PrintMessage(DBData.readGUI_PRP(190027), True)
                        End If
                    End If
                Case Else
            End Select

        Next


    End Function

End Module
