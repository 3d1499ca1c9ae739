' Stand-in for the steel CAD host's model objects (beams, plates, special parts, welds, anchors,
' features, user points) and their bodies. The host can't run here, so nothing is drawn: each object
' keeps its geometry and reports itself (ToString) with its type, id, role, profile or thickness and
' its points, and a beam's body is the box around its system line.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Profiles

Namespace Autodesk.AdvanceSteel.Modeler

    Public Class BodyContext
        Public Enum eBodyContext
            kNormal
            kDetailed
        End Enum
    End Class

    ''' <summary>The stand-in's plain body of a beam: the box around its system line, profile width by height.</summary>
    Public Class Body
        Private ReadOnly m_Origin As Point3d
        Private ReadOnly m_Axes As Vector3d()
        Private ReadOnly m_Low As Double(), m_High As Double()

        Friend Sub New(cs As Matrix3d, length As Double, width As Double, height As Double)
            Dim origin As Point3d = Nothing, xAxis As Vector3d = Nothing, yAxis As Vector3d = Nothing, zAxis As Vector3d = Nothing
            cs.GetCoordSystem(origin, xAxis, yAxis, zAxis)
            m_Origin = origin
            m_Axes = {xAxis, yAxis, zAxis}
            m_Low = {0, -width / 2, -height / 2}
            m_High = {length, width / 2, height / 2}
        End Sub

        Friend Function Corners() As IEnumerable(Of Point3d)
            Return From i In {0, 1} From j In {0, 1} From k In {0, 1}
                   Select m_Origin + m_Axes(0) * If(i = 0, m_Low(0), m_High(0)) + m_Axes(1) * If(j = 0, m_Low(1), m_High(1)) + m_Axes(2) * If(k = 0, m_Low(2), m_High(2))
        End Function

        ''' <summary>The points where the bounded line crosses the body's surface.</summary>
        Public Function IntersectWith(line As Line3d, ByRef points As Point3d()) As Boolean
            points = New Point3d() {}
            Dim direction As Vector3d = line.EndPoint.Subtract(line.StartPoint)
            Dim offset As Vector3d = line.StartPoint.Subtract(m_Origin)
            Dim enter As Double = 0, leave As Double = 1
            For i = 0 To 2
                Dim position As Double = offset.DotProduct(m_Axes(i)), speed As Double = direction.DotProduct(m_Axes(i))
                If Math.Abs(speed) < 0.000000000001 Then
                    If position < m_Low(i) OrElse position > m_High(i) Then Return False
                Else
                    Dim t1 As Double = (m_Low(i) - position) / speed, t2 As Double = (m_High(i) - position) / speed
                    enter = Math.Max(enter, Math.Min(t1, t2))
                    leave = Math.Min(leave, Math.Max(t1, t2))
                End If
            Next
            If enter > leave Then Return False
            Dim hits As New List(Of Point3d)
            If enter > 0 Then hits.Add(line.StartPoint + direction * enter)
            If leave < 1 AndAlso leave > enter Then hits.Add(line.StartPoint + direction * leave)
            points = hits.ToArray()
            Return points.Length > 0
        End Function
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Modelling

    Public MustInherit Class AtomicElement
        Inherits FilerObject

        Public Enum eAssemblyLocation
            kAssemblyLocationRelToParts = 1
            kAssemblyLocationInShop = 2
        End Enum
    End Class

    Public MustInherit Class Beam
        Inherits AtomicElement

        Public Enum eRefAxis
            kContourCenter
        End Enum

        Public Enum eEnd
            kStart
            kEnd
        End Enum

        Private ReadOnly m_Profile As ProfileName
        Private ReadOnly m_Start As Point3d, m_End As Point3d, m_VecZ As Vector3d
        Private ReadOnly m_Features As New List(Of BeamShortening)

        Protected Sub New(profile As String, startPoint As Point3d, endPoint As Point3d, vecZ As Vector3d)
            m_Profile = New ProfileName(profile)
            m_Start = New Point3d(startPoint)
            m_End = New Point3d(endPoint)
            m_VecZ = New Vector3d(vecZ)
        End Sub

        Public Property RefAxis As eRefAxis
        Public Property ReprMode As Integer

        ''' <summary>Origin at the start, X along the axis, Z from the beam's Z vector, Y = Z x X.</summary>
        Public ReadOnly Property CS As Matrix3d
            Get
                Dim xAxis As Vector3d = m_End.Subtract(m_Start).Normalize()
                Dim zAxis As Vector3d = m_VecZ.Subtract(xAxis * m_VecZ.DotProduct(xAxis))
                If zAxis.GetLength() < 0.000000001 Then zAxis = xAxis.CrossProduct(If(Math.Abs(xAxis.y) < 0.9, Vector3d.kYAxis, Vector3d.kXAxis))
                zAxis.Normalize()
                Dim matrix As New Matrix3d
                matrix.SetCoordSystem(m_Start, xAxis, zAxis.CrossProduct(xAxis), zAxis)
                Return matrix
            End Get
        End Property

        Public ReadOnly Property CenterPoint As Point3d
            Get
                Return m_Start + m_End.Subtract(m_Start) * 0.5
            End Get
        End Property

        Public Function GetPointAtStart() As Point3d
            Return New Point3d(m_Start)
        End Function

        Public Function GetPointAtEnd() As Point3d
            Return New Point3d(m_End)
        End Function

        Public ReadOnly Property GeomExtents As Extents
            Get
                Return New Extents(GetModeler(BodyContext.eBodyContext.kNormal).Corners())
            End Get
        End Property

        ''' <summary>
        ''' The context argument is ignored here, and the body is always the straight box from start
        ''' to end. So a bent or poly beam's arc and any added shortening leave it unchanged, unlike
        ''' the host, whose body follows the beam's real shape and its features.
        ''' </summary>
        Public Function GetModeler(context As BodyContext.eBodyContext) As Body
            Dim profile As ProfileType = ProfilesManager.GetProfileType(m_Profile)
            Return New Body(CS, m_End.DistanceTo(m_Start), profile.Width, profile.GetDSTVValues().H1)
        End Function

        Public Sub AddFeature(feature As BeamShortening)
            m_Features.Add(feature)
        End Sub

        Protected Function ProfileReport(points As String) As String
            Return Report("Profile=" & m_Profile.SectionName & " Points=" & points)
        End Function
    End Class

    Public Class StraightBeam
        Inherits Beam

        Public Sub New(profile As String, startPoint As Point3d, endPoint As Point3d, vecZ As Vector3d)
            MyBase.New(profile, startPoint, endPoint, vecZ)
        End Sub

        Public Overrides Function ToString() As String
            Return ProfileReport(GetPointAtStart().ToString() & " " & GetPointAtEnd().ToString())
        End Function
    End Class

    ''' <summary>A beam bent on the arc through its start, a point on the arc and its end.</summary>
    Public Class BentBeam
        Inherits Beam

        Private ReadOnly m_PointOnArc As Point3d

        Public Sub New(profile As String, normal As Vector3d, startPoint As Point3d, pointOnArc As Point3d, endPoint As Point3d)
            MyBase.New(profile, startPoint, endPoint, normal)
            m_PointOnArc = New Point3d(pointOnArc)
        End Sub

        Public Overrides Function ToString() As String
            Return ProfileReport(GetPointAtStart().ToString() & " " & m_PointOnArc.ToString() & " " & GetPointAtEnd().ToString())
        End Function
    End Class

    ''' <summary>A beam along a polyline; a vertex with a radius starts an arc.</summary>
    Public Class PolyBeam
        Inherits Beam

        Private ReadOnly m_Path As Polyline3d

        Public Sub New(profile As String, path As Polyline3d, vecZ As Vector3d)
            MyBase.New(profile, path.Points.First(), path.Points.Last(), vecZ)
            m_Path = path
        End Sub

        Public Overrides Function ToString() As String
            Dim arcs = From v In m_Path.Vertices Where v.Radius > 0 Select "R" & Point3d.Num(v.Radius) & v.Center.ToString()
            Return ProfileReport(String.Join(" ", m_Path.Points.Select(Function(p) p.ToString())) & " Arcs=" & String.Join(" ", arcs))
        End Function
    End Class

    ''' <summary>Cuts a beam end on the plane through the point with the given normal.</summary>
    Public Class BeamShortening
        Inherits FilerObject

        Private m_Point As Point3d, m_Normal As Vector3d, m_End As Beam.eEnd

        Public Sub [Set](point As Point3d, normal As Vector3d, beamEnd As Beam.eEnd)
            m_Point = New Point3d(point)
            m_Normal = New Vector3d(normal)
            m_End = beamEnd
        End Sub

        Public Overrides Function ToString() As String
            Return Report("End=" & m_End.ToString() & " Point=" & m_Point.ToString() & " Normal=" & m_Normal.ToString())
        End Function
    End Class

    Public Class Plate
        Inherits AtomicElement

        Private ReadOnly m_Plane As Plane, m_Points As Point3d(), m_Thickness As Double
        Private ReadOnly m_Features As New List(Of PlateFeatVertFillet)

        Public Sub New(platePlane As Plane, points As Point3d(), thickness As Double)
            m_Plane = platePlane
            m_Points = points.Select(Function(p) New Point3d(p)).ToArray()
            m_Thickness = thickness
        End Sub

        Public Property Portioning As Integer
        Public Property ReprMode As Integer

        Public Sub AddFeature(feature As PlateFeatVertFillet)
            m_Features.Add(feature)
        End Sub

        Public Overrides Function ToString() As String
            Return Report("Thickness=" & Point3d.Num(m_Thickness) & " Plane=" & m_Plane.Origin.ToString() & " Normal=" & m_Plane.Normal.ToString() &
                          " Points=" & String.Join(" ", m_Points.Select(Function(p) p.ToString())))
        End Function
    End Class

    ''' <summary>Rounds or cuts one corner (vertex) of a plate's contour.</summary>
    Public Class PlateFeatVertFillet
        Inherits FilerObject

        Private ReadOnly m_Vertex As Integer, m_Radius As Double

        ''' <summary>
        ''' The contour argument is ignored here; the host uses it to pick which contour of the
        ''' plate the vertex belongs to.
        ''' </summary>
        Public Sub New(contour As Integer, vertex As Integer, radius As Double)
            m_Vertex = vertex
            m_Radius = radius
        End Sub

        Public Property FilletType As Integer

        Public Overrides Function ToString() As String
            Return Report("Vertex=" & m_Vertex.ToString() & " Radius=" & Point3d.Num(m_Radius) & " FilletType=" & FilletType.ToString())
        End Function
    End Class

    ''' <summary>A block of the drawing placed in the model by a coordinate system.</summary>
    Public Class SpecialPart
        Inherits AtomicElement

        Private ReadOnly m_Placement As Matrix3d
        Private m_Block As ObjectId, m_Scale As Double

        Public Sub New(placement As Matrix3d)
            m_Placement = placement
        End Sub

        Public Sub SetBlock(block As ObjectId, scale As Double)
            m_Block = block
            m_Scale = scale
        End Sub

        Public Overrides Function ToString() As String
            Dim origin As Point3d = Nothing, xAxis As Vector3d = Nothing, yAxis As Vector3d = Nothing, zAxis As Vector3d = Nothing
            m_Placement.GetCoordSystem(origin, xAxis, yAxis, zAxis)
            Dim record = TryCast(New Autodesk.AutoCAD.DatabaseServices.ObjectId(m_Block.AsOldId).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead),
                                 Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
            Return Report("Block=" & record.Name & " Scale=" & Point3d.Num(m_Scale) & " Origin=" & origin.ToString() & " X=" & xAxis.ToString() & " Y=" & yAxis.ToString())
        End Function
    End Class

    Public MustInherit Class ScrewBoltPattern
        Inherits FilerObject

        Public Property Standard As String
        Public Property Grade As String
        Public Property BoltAssembly As String
        Public Property ScrewDiameter As Double
        Public Property ScrewLength As Double
    End Class

    ''' <summary>Anchors in Nx by Ny rows, Dx and Dy apart, from the origin along its X and Y directions.</summary>
    Public Class AnchorPattern
        Inherits ScrewBoltPattern

        Public Enum eBoundedSide
            kNoBoundedSide
        End Enum

        Private ReadOnly m_Origin As Point3d, m_XDir As Vector3d, m_YDir As Vector3d
        Private m_Connected As FilerObject() = {}

        Public Sub New(origin As Point3d, xDir As Vector3d, yDir As Vector3d)
            m_Origin = New Point3d(origin)
            m_XDir = New Vector3d(xDir).Normalize()
            m_YDir = New Vector3d(yDir).Normalize()
        End Sub

        Public Property BoundedSide As eBoundedSide
        Public Property Nx As Integer
        Public Property Ny As Integer
        Public Property Dx As Double
        Public Property Dy As Double
        Public Property Radius As Double

        ''' <summary>
        ''' The assembly location is ignored here; only the connected objects are kept, and a later
        ''' call replaces them rather than adding to them.
        ''' </summary>
        Public Sub Connect(objects As FilerObject(), location As AtomicElement.eAssemblyLocation)
            m_Connected = objects
        End Sub

        Public Overrides Function ToString() As String
            Return Report("Standard=" & Standard & " Grade=" & Grade & " Assembly=" & BoltAssembly & " Diameter=" & Point3d.Num(ScrewDiameter) &
                          " Length=" & Point3d.Num(ScrewLength) & " Nx=" & Nx.ToString() & " Ny=" & Ny.ToString() & " Dx=" & Point3d.Num(Dx) &
                          " Dy=" & Point3d.Num(Dy) & " Origin=" & m_Origin.ToString() & " X=" & m_XDir.ToString() & " Y=" & m_YDir.ToString() &
                          " On=" & String.Join(" ", m_Connected.Select(Function(o) "#" & o.Id.ToString())))
        End Function
    End Class

    Public MustInherit Class WeldPattern
        Inherits FilerObject

        Public Enum eSeamPosition
            kUpperSeam
        End Enum
    End Class

    Public Class WeldPoint
        Inherits WeldPattern

        Private ReadOnly m_Point As Point3d
        Private m_WeldType As Integer
        Private m_Connected As FilerObject() = {}

        ''' <summary>
        ''' The X and Y directions are ignored here and only the point is kept, unlike the host,
        ''' which orients the weld point by them.
        ''' </summary>
        Public Sub New(point As Point3d, xDir As Vector3d, yDir As Vector3d)
            m_Point = New Point3d(point)
        End Sub

        Public Property Thickness As Double

        ''' <summary>
        ''' The seam position is ignored here; only the weld type is kept.
        ''' </summary>
        Public Sub SetWeldType(seam As eSeamPosition, weldType As Integer)
            m_WeldType = weldType
        End Sub

        ''' <summary>
        ''' As with anchors, the assembly location is dropped and each call replaces the connected
        ''' objects.
        ''' </summary>
        Public Sub Connect(objects As FilerObject(), location As AtomicElement.eAssemblyLocation)
            m_Connected = objects
        End Sub

        Public Overrides Function ToString() As String
            Return Report("Type=" & m_WeldType.ToString() & " Thickness=" & Point3d.Num(Thickness) & " Point=" & m_Point.ToString() &
                          " Connects=" & String.Join(" ", m_Connected.Select(Function(o) "#" & o.Id.ToString())))
        End Function
    End Class

    Public Class UserDefinedPoint
        Inherits FilerObject

        Private ReadOnly m_Point As Point3d

        Public Sub New(point As Point3d)
            m_Point = New Point3d(point)
        End Sub

        Public ReadOnly Property Point As Point3d
            Get
                Return New Point3d(m_Point)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Report("Point=" & m_Point.ToString())
        End Function
    End Class

    Public Class ConnectionHolePlate
        Inherits FilerObject
    End Class

End Namespace
