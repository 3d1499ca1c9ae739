Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.DotNetRoots.Extension
Imports Autodesk.AdvanceSteel.DotNetRoots.Utility
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports WallRail.Common
Imports System.Linq

''' <summary>
''' Builds a rail from corner points. Calls must come in this order: add points, set OffSet, set
''' BendRadius and CornerShortening, call InitialiseGeometry, then call one of the Create overloads.
''' </summary>
Public Class PolyBeamByCorners

#Region "Privates"
    Private m_lstOffsetCornerPoints As New List(Of Point3d)
    Private m_sProfileName As String
    Private m_sClassName As String
    Private m_sSectionName As String
    Private m_dBendRadius As Double
    Private m_dOffSet As Double
    Private m_dCornerShortening As Double
    Private m_bFoundPoints As Boolean = False
    Dim m_arrMyPoints() As Point3d
    Dim m_arrMyVerts() As VertexInfo
    Private m_FeatureCount As Integer
    Private m_SegementData As New List(Of SegementData)

#End Region

#Region "Methods"

    Sub New(ProfileHHashName As String)
        m_sProfileName = ProfileHHashName
        m_sClassName = GetProfileClass(m_sProfileName)
        m_sSectionName = GetProfileName(m_sProfileName)
    End Sub


    'set only
    Public WriteOnly Property AddNextPoint() As Point3d
        Set(value As Point3d)
            m_lstOffsetCornerPoints.Add(value)
        End Set
    End Property

    Public WriteOnly Property AddPoints() As List(Of Point3d)
        Set(value As List(Of Point3d))
            m_lstOffsetCornerPoints.AddRange(value)
        End Set
    End Property

    Public ReadOnly Property PointCount() As Integer
        Get
            Return m_lstOffsetCornerPoints.Count
        End Get
    End Property

    ''' <summary>
    ''' Sets the main corner radius for the polybeam
    ''' </summary>
    Public WriteOnly Property BendRadius() As Double
        Set(value As Double)
            m_dBendRadius = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the corner shortening for the polybeam
    ''' </summary>
    Public WriteOnly Property CornerShortening() As Double
        Set(value As Double)
            m_dCornerShortening = value
        End Set
    End Property

    ''' <summary>
    ''' the offset setter will add the offset and recalculate the fields for use later.
    ''' </summary>
    Public WriteOnly Property OffSet() As Double
        Set(value As Double)
            ' Setting this uses the corner points added so far and moves them in place. Points
            ' added afterwards stay unshifted, and setting it a second time offsets the already
            ' shifted points again.
            m_dOffSet = value

            m_SegementData.Clear()
            m_SegementData = GetSegmentData(m_lstOffsetCornerPoints)

            For SegementCount = 0 To m_SegementData.Count - 1
                Dim mSegementData = m_SegementData.Item(SegementCount)

                Dim RationalWorldDirection As Autodesk.AdvanceSteel.Geometry.Vector3d = Nothing
                Select Case mSegementData.Alignment
                    Case WallRail_SegementData.HR_Seg_Align_Horizontal
                        'perpendicular
                        RationalWorldDirection = mSegementData.Direction.CrossProduct(Vector3d.kZAxis)
                    Case WallRail_SegementData.HR_Seg_Align_Diagonal
                        'perpendicular
                        RationalWorldDirection = mSegementData.Direction.CrossProduct(Vector3d.kZAxis)
                    ' A vertical direction crossed with Z gives a zero vector, so the offset
                    ' direction for a vertical segment comes from its neighbours.
                    Case WallRail_SegementData.HR_Seg_Align_Vertical
                        'perpendicular
                        Select Case SegementCount
                            Case 0 'first segment
                                ' A lone vertical segment has no neighbour to borrow from, so X is
                                ' used instead.
                                If m_SegementData.Count = 1 Then
                                    RationalWorldDirection = mSegementData.Direction.CrossProduct(Vector3d.kXAxis)
                                ElseIf m_SegementData.Count > 1 Then
                                    RationalWorldDirection = m_SegementData.Item(SegementCount + 1).Direction.CrossProduct(Vector3d.kZAxis)
                                    'Next Segement select
                                End If
                            Case m_SegementData.Count - 1 'last segment
                                If m_SegementData.Count > 1 Then
                                    ' This borrows the RationalVector set for the previous segment
                                    ' earlier in this loop, so the loop has to run in ascending
                                    ' order.
                                    RationalWorldDirection = m_SegementData.Item(SegementCount - 1).RationalVector
                                    'previous segment
                                Else
                                    'No segements available, make a default one
                                    RationalWorldDirection = mSegementData.Direction.CrossProduct(Vector3d.kXAxis)
                                End If
                            Case Else
                                'prev and next
                                Dim PreviousSegement = m_SegementData.Item(SegementCount - 1)
                                Dim NextSegement = m_SegementData.Item(SegementCount + 1)
                                ' When both neighbours run the same way in plan, the previous
                                ' segment's direction is reused.
                                If PreviousSegement.FlatWorldVector.IsParallelTo(NextSegement.FlatWorldVector, New Tol(0.001, 0.001)) Then
                                    'vertical stepbacks
                                    RationalWorldDirection = PreviousSegement.RationalVector
                                    'This case needs to be double checked...
                                Else
                                    'will maybe need to dissect a corner with different offsets with the assistance fo planes and intersections
                                    Dim plMid = New Plane(mSegementData.StartPoint, Vector3d.kZAxis)
                                    Dim PtInt As Point3d = Nothing
                                    ' The horizontal plane at the segment start meets the two
                                    ' neighbours' offset planes in one point. The distance to that
                                    ' point replaces the plain offset for this segment only, so
                                    ' the vertical piece lines up with both offset neighbours.
                                    If plMid.IntersectWith(PreviousSegement.FlatWorldPlane(m_dOffSet), NextSegement.FlatWorldPlane(m_dOffSet), PtInt) Then
                                        mSegementData.OffsetOverride = mSegementData.StartPoint.DistanceTo(PtInt)
                                        RationalWorldDirection = GetVectorBetweenPoints(mSegementData.StartPoint, PtInt)
                                    Else
                                        DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190028), True)
                                    End If
                                End If

                        End Select

                    Case WallRail_SegementData.HR_Seg_Align_None
                        'not handle
                End Select
                mSegementData.RationalVector = RationalWorldDirection

            Next

            Dim SegmentLines As New List(Of LineSeg3d)
            'the new milestone which is to determine the points at 0 and bullnose vertical 
            'for segekent in points -2 
            'find next segement.
            For PointsCount As Integer = 0 To m_lstOffsetCornerPoints.Count - 2
                Dim CurrentPoint = m_lstOffsetCornerPoints.Item(PointsCount)
                Dim GoingToPoint = m_lstOffsetCornerPoints.Item(PointsCount + 1)

                Dim mSegementData = m_SegementData.Item(PointsCount)

                Dim FlatWorldVector = GoingToPoint.Subtract(CurrentPoint)

                Dim RationalWorldDirection = mSegementData.RationalVector
                'going to want to get a line perpendicular to the direction chosen for the crosspoint
                Dim dOverride As Double = m_dOffSet
                If mSegementData.OffsetOverride <> 0 Then
                    dOverride = mSegementData.OffsetOverride
                End If

                ' Each offset line is built from corners that have not been shifted yet and is
                ' stretched by 1000 at both ends, so neighbouring lines still cross after the
                ' offset pushes the corner outward. A corner that moves further than that finds no
                ' crossing.
                Dim PointCrossPoint1 = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(PointsCount), RationalWorldDirection, dOverride), FlatWorldVector, -1000)
                Dim PointCrossPoint2 = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(PointsCount + 1), RationalWorldDirection, dOverride), FlatWorldVector, 1000)

                'so the line seg is stretched from its point, perpendicular to the offset point plane, and stretched by one segement
                'it is not necessarily perpendicular to all segements and these will vary at 90 degrees
                'the question will be, how does AS deal with this issue if it wants to insert a point where it clashed geometry
                SegmentLines.Add(New LineSeg3d(PointCrossPoint1, PointCrossPoint2))

                'also the corners will need to be set back or they will be a little beyond the extent
                'points required before the cross product is required (first and last point)

                Select Case PointsCount
                    Case 0

                        ' The first corner has no previous line to cross, so it is moved straight
                        ' along the rational direction. With only two corners, Case 0 matches
                        ' before the last-segment case, so the end point is moved here too.
                        Dim CrossPoint = GetPointInDirection(m_lstOffsetCornerPoints.Item(PointsCount), RationalWorldDirection, dOverride)
                        m_lstOffsetCornerPoints.Item(PointsCount) = CrossPoint

                        If PointsCount = m_lstOffsetCornerPoints.Count - 2 Then
                            m_lstOffsetCornerPoints.Item(PointsCount + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(PointsCount + 1), RationalWorldDirection, dOverride)
                        End If

                    Case m_lstOffsetCornerPoints.Count - 2
                        'Last Point
                        Dim IntersectionPoints() As Point3d = Nothing
                        If SegmentLines.Item(SegmentLines.Count - 2).IntersectWith(SegmentLines.Item(SegmentLines.Count - 1), IntersectionPoints, New Tol(0.1, 0.1)) Then
                            If IntersectionPoints.Count = 1 Then
                                m_lstOffsetCornerPoints.Item(PointsCount) = IntersectionPoints.Item(0)
                                'set the last point in direction the same as the previous segement which calculation...
                            End If
                        End If
                        ' The end corner has no next line to cross, so it is moved directly, like
                        ' the first corner.
                        m_lstOffsetCornerPoints.Item(PointsCount + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(PointsCount + 1), RationalWorldDirection, dOverride)
                    Case Else

                        Dim IntersectionPoints() As Point3d = Nothing
                        If SegmentLines.Item(SegmentLines.Count - 2).IntersectWith(SegmentLines.Item(SegmentLines.Count - 1), IntersectionPoints, New Tol(0.1, 0.1)) Then
                            If IntersectionPoints.Count = 1 Then
                                ' The shared corner becomes the crossing of this offset line and
                                ' the previous one. A corner is replaced only after both lines
                                ' that use it exist. If the lines do not meet within 0.1, or meet
                                ' in more than one point, the corner keeps its position.
                                m_lstOffsetCornerPoints.Item(PointsCount) = IntersectionPoints.Item(0)
                            End If
                        End If
                End Select

            Next


        End Set
    End Property

    Public ReadOnly Property PointsOffset() As List(Of Point3d)
        Get
            ' This returns the live list, so changes made by the caller alter the points used
            ' later.
            Return m_lstOffsetCornerPoints
        End Get

    End Property

    Default Public ReadOnly Property GetSegementData(Index As Integer) As SegementData
        Get
            ' An index outside the segment list throws.
            Return m_SegementData.Item(Index)
        End Get

    End Property

    ''' <summary>
    ''' Initialises the geometric nature of the corner and offset points required for the polybeam
    ''' </summary>
    ''' <remarks>requires to be called before create</remarks>
    Public Sub InitialiseGeometry()

        Dim MyCount As Integer = 0
        Dim PointCount As Integer = 0
        Dim ArrayCount As Integer = m_lstOffsetCornerPoints.Count
        ' Two corners give a single straight run with no arcs.
        If ArrayCount = 2 Then
            'no bend
            m_arrMyPoints = Enumerable.Repeat(New Point3d(), m_lstOffsetCornerPoints.Count).ToArray()
            m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), m_lstOffsetCornerPoints.Count).ToArray()
            For Each Point In m_lstOffsetCornerPoints
                m_arrMyPoints(MyCount) = Point
                MyCount += 1
            Next
        ElseIf ArrayCount < 2 Then
            ' no points.
            m_bFoundPoints = False
        Else
            'absolutely 3 points or more
            'point[1]Direction = direction P1 to P2
            'point[2]Directioin = Direction P1 to P3
            Dim ArraySizeX As Integer = (m_lstOffsetCornerPoints.Count - 2) * 2 + 2
            Dim PreviousPoint As Point3d = Nothing
            Dim OffSetVector1 As Vector3d = Nothing
            Dim OffSetVector2 As Vector3d = Nothing

            If m_dBendRadius > 0 Then
                m_arrMyPoints = Enumerable.Repeat(New Point3d(), ArraySizeX).ToArray()
                m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), ArraySizeX).ToArray()

                For Each Point In m_lstOffsetCornerPoints
                    Select Case PointCount
                        Case 0
                            'add first point
                            m_arrMyPoints(MyCount) = Point
                            MyCount += 1
                        Case m_lstOffsetCornerPoints.Count - 1
                            'add Last Point
                            m_arrMyPoints(MyCount) = Point
                            MyCount += 1
                        Case Else
                            'adding mid points (2 at a time for vertex points)
                            PreviousPoint = m_lstOffsetCornerPoints.Item(PointCount - 1)
                            Dim NextPoint = m_lstOffsetCornerPoints.Item(PointCount + 1)

                            OffSetVector1 = PreviousPoint.Subtract(Point)
                            OffSetVector2 = NextPoint.Subtract(Point)

                            Dim VertexNormal As Vector3d = OffSetVector2.CrossProduct(OffSetVector1)

                            Dim XOffSetVector2 As Vector3d = OffSetVector2.CrossProduct(VertexNormal)
                            Dim dAngle As Double = OffSetVector1.GetAngleTo(OffSetVector2)

                            Dim TangentOffset As Double = m_dBendRadius / Math.Tan(dAngle / 2)

                            ' A non-zero corner shortening replaces this distance, but the arc
                            ' still keeps m_dBendRadius.
                            If Not m_dCornerShortening = 0 Then
                                TangentOffset = m_dCornerShortening
                            End If

                            'add point
                            m_arrMyPoints(MyCount) = GetPointInDirection(Point, OffSetVector1, TangentOffset)
                            MyCount += 1
                            m_arrMyPoints(MyCount) = GetPointInDirection(Point, OffSetVector2, TangentOffset)

                            ' The arc centre lies the bend radius away from the second tangent
                            ' point, perpendicular to the outgoing leg and on the inside of the
                            ' corner.
                            Dim NewVertex = GetPointInDirection(m_arrMyPoints(MyCount), XOffSetVector2.Negate, m_dBendRadius)

                            ' The arc data is stored at the first tangent point of the corner,
                            ' where the arc starts.
                            m_arrMyVerts(MyCount - 1) = New VertexInfo(m_dBendRadius, NewVertex, VertexNormal)

                            MyCount += 1

                    End Select
                    PointCount += 1
                Next
            Else
                ' no bend radius based on vertexs
                m_arrMyPoints = Enumerable.Repeat(New Point3d(), m_lstOffsetCornerPoints.Count).ToArray()
                m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), m_lstOffsetCornerPoints.Count).ToArray()

                For Each Point In m_lstOffsetCornerPoints
                    m_arrMyPoints(MyCount) = Point
                    MyCount += 1
                Next


            End If
        End If

        If MyCount > 0 Then
            m_bFoundPoints = True
        End If

    End Sub

    ''' <summary>
    ''' Creates the actual rail a single polybeam
    ''' </summary>
    ''' <returns></returns>
    Function Create(ByRef arrCOI As Generic.List(Of ConstructionTypes.CreatedObjectInformation), ByRef CreatedPolyBeam As PolyBeam, Role As String, ByRef RoleNo As Integer) As Boolean

        Create = False

        ' This needs InitialiseGeometry to have found points; without that, nothing is made and
        ' False is returned.
        If m_bFoundPoints Then
            Dim MyPoints As New Geometry.Polyline3d(m_arrMyPoints, m_arrMyVerts, False, True)

            CreatedPolyBeam = New PolyBeam(m_sProfileName, MyPoints, Vector3d.kZAxis)

            If Not IsNothing(CreatedPolyBeam) Then
                CreatedPolyBeam.Role = Role
                CreatedPolyBeam.RefAxis = Beam.eRefAxis.kContourCenter
                Create = FinalizeObjectAsCreatedObjectInformaiton(CreatedPolyBeam, arrCOI, Role, RoleNo)
            End If

        End If

    End Function


    ''' <summary>
    ''' Creates the actual rail from multiple straight beams
    ''' </summary>
    ''' <returns></returns>
    Function Create(ByRef arrCOI As Generic.List(Of ConstructionTypes.CreatedObjectInformation), ByRef CreatedElements As List(Of FilerObject), Role As String, ByRef RoleNo As Integer,
                    WeldType As Integer, WeldSize As Double, ByRef WeldNo As Integer) As Boolean

        'the hypotenuse can never be shorter than any side.
        Dim CreatedLine As New List(Of CADAccess.FilerObject)
        Create = False

        ' This is the number of bent pieces expected, half the points less one. For example, 6
        ' points give 2.
        Dim iTotalRequired As Integer = CInt((m_arrMyPoints.Count / 2) - 1)

        If m_dBendRadius > 0 Then

            ' InitialiseGeometry lays the points out in pairs, and each pair is one straight leg
            ' between tangent points. For this reason BendRadius must not change between
            ' InitialiseGeometry and this call.
            For RCount = 0 To m_arrMyPoints.Count - 1 Step 2

                Dim NewBeam = New StraightBeam(m_sProfileName, m_arrMyPoints(RCount), m_arrMyPoints(RCount + 1), Vector3d.kZAxis)
                NewBeam.RefAxis = Beam.eRefAxis.kContourCenter

                If FinalizeObjectAsCreatedObjectInformaiton(NewBeam, arrCOI, Role, RoleNo) Then
                    CreatedElements.Add(NewBeam)

                    ' A bent piece is made only without corner shortening, because only then do
                    ' the tangent points sit on the arc.
                    If RCount > 0 AndAlso m_dCornerShortening = 0 Then
                        'have created both an element and a line (thus we can do stuff with it)

                        Dim MidPoint = GetMidPointBetween(m_arrMyPoints(RCount - 1), m_arrMyPoints(RCount))

                        Dim VectorToPoint = MidPoint.Subtract(m_arrMyVerts(RCount - 1).Center)
                        ' Pushing the chord midpoint out to the radius from the centre gives the
                        ' middle of the arc, which is the third point for the bent piece.
                        Dim BendPoint = GetPointInDirection(m_arrMyVerts(RCount - 1).Center, VectorToPoint, m_dBendRadius)

                        Dim NewBentBeam = New BentBeam(m_sProfileName, m_arrMyVerts(RCount - 1).Normal, m_arrMyPoints(RCount), BendPoint, m_arrMyPoints(RCount - 1))

                        NewBentBeam.RefAxis = Beam.eRefAxis.kContourCenter
                        If FinalizeObjectAsCreatedObjectInformaiton(NewBentBeam, arrCOI, Role, RoleNo) Then
                            CreatedLine.Add(NewBeam)


                            ' Bent pieces are never added to CreatedElements, so Count - 2 and
                            ' Count - 1 are the previous and the new straight leg.
                            CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 2), NewBentBeam, m_arrMyPoints((RCount - 1)), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)
                            CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 1), NewBentBeam, m_arrMyPoints((RCount)), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)

                            ' From here on, the expected count becomes the number of bent pieces
                            ' actually made so far.
                            iTotalRequired = CreatedLine.Count

                        End If

                    End If
                End If
            Next

        Else
            iTotalRequired = 0
            For RCount = 0 To m_arrMyPoints.Count - 2

                Dim NewBeam = New StraightBeam(m_sProfileName, m_arrMyPoints(RCount), m_arrMyPoints(RCount + 1), Vector3d.kZAxis)
                NewBeam.Role = Role
                NewBeam.RefAxis = Beam.eRefAxis.kContourCenter

                If FinalizeObjectAsCreatedObjectInformaiton(NewBeam, arrCOI, Role, RoleNo) Then

                    Select Case True

                        ' With more than two points, inner ends are cut on the plane given by
                        ' GetBisectingPerpendicularVector so that adjacent members meet at the
                        ' corner. The first member is cut only at its end and the last only at its
                        ' start.
                        Case (m_arrMyPoints.Count - 2) > 0

                            'short both end if more than 2 sections
                            'shorten startpoint
                            'shorten endpoint
                            'so long as it's the first..
                            Select Case RCount
                                Case 0
                                    Dim ShorteningFeat = New BeamShortening
                                    NewBeam.AddFeature(ShorteningFeat)
                                    ShorteningFeat.Set(m_arrMyPoints(RCount + 1),
                                                       GetBisectingPerpendicularVector(m_arrMyPoints(RCount + 1), m_arrMyPoints(RCount), m_arrMyPoints(RCount + 2)),
                                                       Beam.eEnd.kEnd)
                                    FinalizeObjectAsCreatedObjectInformaiton(ShorteningFeat, arrCOI, "Feature", m_FeatureCount)
                                    'the self right one is the end of the previous 1.. it shouldn't be shortening itself as it's the next one....
                                Case (m_arrMyPoints.Count - 2)
                                    'shorten startpoint
                                    Dim ShorteningFeat = New BeamShortening
                                    NewBeam.AddFeature(ShorteningFeat)
                                    ShorteningFeat.Set(m_arrMyPoints(RCount),
                                                       GetBisectingPerpendicularVector(m_arrMyPoints(RCount), m_arrMyPoints(RCount + 1), m_arrMyPoints(RCount - 1)),
                                                       Beam.eEnd.kStart)
                                    FinalizeObjectAsCreatedObjectInformaiton(ShorteningFeat, arrCOI, "Feature", m_FeatureCount)

                                Case Else
                                    'shorten startpoint
                                    'shorten endpoint
                                    Dim ShorteningFeatL = New BeamShortening
                                    NewBeam.AddFeature(ShorteningFeatL)
                                    ShorteningFeatL.Set(m_arrMyPoints(RCount),
                                                       GetBisectingPerpendicularVector(m_arrMyPoints(RCount), m_arrMyPoints(RCount + 1), m_arrMyPoints(RCount - 1)),
                                                       Beam.eEnd.kStart)
                                    FinalizeObjectAsCreatedObjectInformaiton(ShorteningFeatL, arrCOI, "Feature", m_FeatureCount)

                                    'shorten endpoint
                                    Dim ShorteningFeatR = New BeamShortening
                                    NewBeam.AddFeature(ShorteningFeatR)
                                    ShorteningFeatR.Set(m_arrMyPoints(RCount + 1),
                                                       GetBisectingPerpendicularVector(m_arrMyPoints(RCount + 1), m_arrMyPoints(RCount), m_arrMyPoints(RCount + 2)),
                                                       Beam.eEnd.kEnd)
                                    FinalizeObjectAsCreatedObjectInformaiton(ShorteningFeatR, arrCOI, "Feature", m_FeatureCount)
                            End Select


                        Case Else


                    End Select

                    NewBeam.ReprMode = 1

                    CreatedElements.Add(NewBeam)
                End If

                If RCount > 0 Then
                    ' Each member is welded to the one before it at their shared corner.
                    CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 2), NewBeam, m_arrMyPoints((RCount)), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)
                End If


            Next

        End If

        ' Success means one member for each gap between points. With bends, 6 points give 3 legs +
        ' 2 bent pieces = 5. With corner shortening no bends are made, and the expected bend count
        ' set at the start fills the total. Anything CreatedElements held on entry is counted too.
        Create = CreatedElements.Count + iTotalRequired = m_arrMyPoints.Count - 1

    End Function

    Private Function GetDets(Index As Integer, PointVector As Vector3d, MyPoints As List(Of Point3d), RationalWorldDirection As Vector3d, ByRef Offset As Double) As Vector3d

        GetDets = Nothing

        If MyPoints.Count > 2 Then
            'As this is an internal point, access to the next point and previous point is available
            'need to check that the index +1 is available as the next point
            'second part resolving the diagonal sizing (vertical)
            If Index + 2 < MyPoints.Count Then
                Dim FirstPoint = MyPoints.Item(Index + 1)
                Dim SecondPoint = MyPoints.Item(Index + 2)
                SecondPoint.z = FirstPoint.z

                Dim SecondVector = SecondPoint.Subtract(FirstPoint)
                If SecondVector.IsParallelTo(RationalWorldDirection, New Tol(0.001, 0.001)) Then
                    'when parallel but negative when return for some reason...
                    GetDets = PointVector.CrossProduct(SecondVector)
                Else
                    If Index >= 2 Then '3 index passed
                        'firstpoint (between both)
                        'second point (between both)
                        'therefore average

                        'the variable offset doesn't matter apparently
                        Dim fOffset As Double = 0
                        GetDets = Common.GetBiSectingVector(GetVectorBetweenPoints(MyPoints.Item(Index), MyPoints.Item(Index - 1)), SecondVector, MyPoints.Item(Index), fOffset)

                    Else 'less than 2 index passed
                        MsgBox("help")
                    End If

                End If

            ElseIf Index - 1 >= 0 Then
                'this will be the last point which is perpendicular to the first
                'previous point must be defined...
                Dim FirstPoint = MyPoints.Item(Index)
                Dim SecondPoint = MyPoints.Item(Index - 1)
                SecondPoint.z = FirstPoint.z

                Dim SecondVector = SecondPoint.Subtract(FirstPoint)

                If SecondVector.IsParallelTo(RationalWorldDirection, New Tol(0.001, 0.001)) Then
                    GetDets = PointVector.CrossProduct(SecondVector)
                Else
                    GetDets = Common.GetBiSectingVector(PointVector, SecondVector, MyPoints.Item(Index), 0)
                End If

            Else
                'one point only
                'Randomly assign a vector based on the point 
                If Index = 1 Then
                    GetDets = GetVectorBetweenPoints(MyPoints.Item(Index), MyPoints.Item(Index - 1))
                Else
                    GetDets = PointVector.CrossProduct(Vector3d.kXAxis)
                End If


            End If

        End If
    End Function

#End Region

End Class
