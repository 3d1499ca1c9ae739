' Models one straight segment between two 3D points and derives the vectors that later geometry
' needs. SetDirection, which the two-point constructor also calls, does the main work. It stores
' the points and sets the normalized Direction, whose setter classifies Alignment. It then derives
' a perpendicular whose z is never positive, and the segment's horizontal projection.
' GetFlatWorldPlane depends on that projection, so SetDirection must run before FlatWorldPlane is
' used. RationalVector is assigned from outside and combined with Direction in CrossVector.
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.Connection
Imports Autodesk.AdvanceSteel.CADAccess

Public Class SegementData
    Private m_PreviousSegment As SegementData

    Private m_Direction As Vector3d

    Private m_Alignment As Common.WallRail_SegementData

    Private m_StartPoint As Point3d

    Private m_EndPoint As Point3d

    Private m_PreviousAlignment As Common.WallRail_SegementData

    Private m_RelationalVec As Vector3d

    Private m_FlatWorldDirectionVec As Vector3d

    Private m_TrueToGround As Vector3d

    Private m_PerpToSegVec As Vector3d

    Private m_OffsetOverride As Double = 0

    Public Sub New()

    End Sub

    Public Sub New(SP As Point3d, EP As Point3d)
        SetDirection(SP, EP)
    End Sub

    Public Property Alignment As Common.WallRail_SegementData
        Get
            Return m_Alignment
        End Get
        Set(value As Common.WallRail_SegementData)
            m_Alignment = value
        End Set
    End Property

    Public Property Direction() As Vector3d
        Get
            Return m_Direction
        End Get
        Set(value As Vector3d)
            ' Normalizing first means the tolerance test compares unit vectors; e.g. (3,0,4)
            ' becomes (0.6,0,0.8), whose z is nonzero and which is not parallel to Z, so Alignment
            ' becomes Diagonal.
            m_Direction = value.Normalize

            ' An exact zero z is classed as horizontal without any tolerance, so only directions
            ' with some z component reach the parallel test.
            If m_Direction.z = 0.0 Then
                m_Alignment = Common.WallRail_SegementData.HR_Seg_Align_Horizontal
                Return
            End If

            Select Case Direction.IsParallelTo(Vector3d.kZAxis, New Tol(0.0001, 0.0001))
                Case True
                    m_Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical


                Case False
                    m_Alignment = Common.WallRail_SegementData.HR_Seg_Align_Diagonal

            End Select

        End Set
    End Property

    ''' <summary>
    ''' Returns a zero vector until RationalVector has been assigned, since the backing field starts
    ''' at its default.
    ''' </summary>
    Public ReadOnly Property CrossVector() As Vector3d
        Get
            Return Direction.CrossProduct(RationalVector)
        End Get
    End Property

    Public ReadOnly Property FlatWorldVector() As Vector3d
        Get
            Return m_FlatWorldDirectionVec
        End Get
    End Property

    Public WriteOnly Property PreviousSegment() As SegementData
        Set(ByVal Value As SegementData)
            m_PreviousSegment = Value
        End Set
    End Property

    Public Property RationalVector() As Vector3d
        Get
            Return m_RelationalVec
        End Get
        Set(ByVal Value As Vector3d)
            m_RelationalVec = Value
        End Set
    End Property

    Public Property StartPoint As Point3d
        Get
            Return m_StartPoint
        End Get
        Set(value As Point3d)
            m_StartPoint = value
        End Set
    End Property

    Public Property EndPoint As Point3d
        Get
            Return m_EndPoint
        End Get
        Set(value As Point3d)
            m_EndPoint = value
        End Set
    End Property


    Public Property PreviousAlignment() As Common.WallRail_SegementData
        Get
            Return m_PreviousAlignment
        End Get
        Set(ByVal Value As Common.WallRail_SegementData)
            m_PreviousAlignment = Value
        End Set
    End Property


    Public Sub SetDirection(SP As Point3d, EP As Point3d)

        StartPoint = SP
        EndPoint = EP


        Direction = Common.GetVectorBetweenPoints(SP, EP)

        TrueToGround = Common.GetVectorInverse(Vector3d.kZAxis, False)


        ' A segment running along TrueToGround would give a degenerate cross product, so in that
        ' case PerpToSegVec keeps whatever value it already had.
        Select Case Direction.IsParallelTo(TrueToGround, New Tol(0.001, 0.001))

            Case True

            Case False
                Dim crossVec = Direction.CrossProduct(TrueToGround)
                ' Crossing twice gives a vector perpendicular to Direction that lies in the plane
                ' spanned by Direction and TrueToGround.
                PerpToSegVec = Direction.CrossProduct(crossVec)
        End Select

        ' A segment with no x or y component has no horizontal projection, so the flat vector is
        ' left as it was.
        If Not Direction.x = 0 Or Not Direction.y = 0 Then
            ' Dropping EP to SP's height projects the segment onto the horizontal plane through
            ' the start point; e.g. (0,0,0) to (3,0,4) uses the vector from (0,0,0) to (3,0,0).
            m_FlatWorldDirectionVec = Common.GetVectorBetweenPoints(SP, New Point3d(EP.x, EP.y, SP.z))
        End If

        Exit Sub
    End Sub

    Public Property PerpToSegVec() As Vector3d
        Get
            Return m_PerpToSegVec
        End Get
        Set(ByVal Value As Vector3d)
            ' Any value with positive z is first passed through Common.GetVectorInverse, so the
            ' stored perpendicular never has positive z.
            If Value.z > 0.0 Then Value = Common.GetVectorInverse(Value, False)

            m_PerpToSegVec = Value
        End Set
    End Property


    Public Property TrueToGround() As Vector3d
        Get
            Return m_TrueToGround
        End Get
        Set(ByVal Value As Vector3d)
            m_TrueToGround = Value
        End Set
    End Property


    Public Property OffsetOverride As Double
        Get
            Return m_OffsetOverride
        End Get
        Set(value As Double)
            m_OffsetOverride = value
        End Set
    End Property
    Public Function FlatWorldPlane() As Plane
        Return GetFlatWorldPlane()

    End Function

    Public Function FlatWorldPlane(ByVal Offset As Double) As Plane
        Return GetFlatWorldPlane(Offset)
    End Function

    Private Function GetFlatWorldPlane(Optional ByVal Offset As Double = 0) As Plane
        ' XDir is horizontal and perpendicular to the flat direction, so a plane with this normal
        ' is vertical and contains the segment's plan line; a flat direction along +X gives XDir
        ' along -Y.
        Dim XDir As Vector3d = FlatWorldVector.CrossProduct(Vector3d.kZAxis)
        Dim StartPoint As Point3d = m_StartPoint

        ' A nonzero offset moves the origin along XDir, the plane's own normal, giving a parallel
        ' plane; zero keeps the start point.
        If Not Offset = 0.0 Then
            StartPoint = Common.GetPointInDirection(StartPoint, XDir, Offset)
        End If

        Dim result As Plane = New Plane(StartPoint, XDir)
        Return result
    End Function

End Class
