' Stand-in for the steel CAD host's geometry library (points, vectors, planes, matrices, lines,
' polylines). The host program can't run here; this does the vector and plane math for real.
' Point3d and Vector3d are classes: Normalize, Negate, RotateBy, Add, Set and ScaleBy change the
' object itself and return it.
Namespace Autodesk.AdvanceSteel.Geometry

    Public Class Tol
        Friend ReadOnly EqualPoint As Double
        Friend ReadOnly EqualVector As Double

        Public Sub New(equalPoint As Double, equalVector As Double)
            Me.EqualPoint = equalPoint
            Me.EqualVector = equalVector
        End Sub

        Friend Shared ReadOnly Property Standard As Tol
            Get
                Return New Tol(0.000000001, 0.000000001)
            End Get
        End Property
    End Class

    Public Class Point3d
        Public Property x As Double
        Public Property y As Double
        Public Property z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            [Set](x, y, z)
        End Sub

        Public Sub New(other As Point3d)
            [Set](other.x, other.y, other.z)
        End Sub

        Public Function [Set](x As Double, y As Double, z As Double) As Point3d
            Me.x = x
            Me.y = y
            Me.z = z
            Return Me
        End Function

        Public Function Add(v As Vector3d) As Point3d
            Return [Set](x + v.x, y + v.y, z + v.z)
        End Function

        Public Function Subtract(p As Point3d) As Vector3d
            Return New Vector3d(x - p.x, y - p.y, z - p.z)
        End Function

        Public Function DistanceTo(p As Point3d) As Double
            Return Subtract(p).GetLength()
        End Function

        ''' <summary>The foot of the perpendicular from this point to the plane.</summary>
        Public Function OrthoProject(pl As Plane) As Point3d
            Dim d As Double = Subtract(pl.Origin).DotProduct(pl.Normal)
            Return New Point3d(x - d * pl.Normal.x, y - d * pl.Normal.y, z - d * pl.Normal.z)
        End Function

        Public Function IsEqualTo(p As Point3d, tolerance As Tol) As Boolean
            Return DistanceTo(p) <= tolerance.EqualPoint
        End Function

        ''' <summary>Scales the point about the origin.</summary>
        Public Function ScaleBy(factor As Double) As Point3d
            Return [Set](x * factor, y * factor, z * factor)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.x + v.x, p.y + v.y, p.z + v.z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.x = b.x AndAlso a.y = b.y AndAlso a.z = b.z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & Num(x) & "," & Num(y) & "," & Num(z) & ")"
        End Function

        ''' <summary>A number as the reports print it: invariant, at most three decimals, no -0.</summary>
        Friend Shared Function Num(value As Double) As String
            Return (Math.Round(value, 3) + 0.0).ToString("0.###", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class Vector3d
        Public Property x As Double
        Public Property y As Double
        Public Property z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x
            Me.y = y
            Me.z = z
        End Sub

        Public Sub New(other As Vector3d)
            Me.New(other.x, other.y, other.z)
        End Sub

        Public Shared ReadOnly Property kXAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property kYAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property kZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        ''' <summary>Makes this vector one long; a zero vector stays zero.</summary>
        Public Function Normalize() As Vector3d
            Dim length As Double = GetLength()
            If length > 0 Then
                x /= length
                y /= length
                z /= length
            End If
            Return Me
        End Function

        Public Function Negate() As Vector3d
            x = -x
            y = -y
            z = -z
            Return Me
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(y * v.z - z * v.y, z * v.x - x * v.z, x * v.y - y * v.x)
        End Function

        Friend Function DotProduct(v As Vector3d) As Double
            Return x * v.x + y * v.y + z * v.z
        End Function

        ''' <summary>The angle between the two vectors, 0 to pi.</summary>
        Public Function GetAngleTo(v As Vector3d) As Double
            Dim lengths As Double = GetLength() * v.GetLength()
            If lengths = 0 Then Return 0
            Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, DotProduct(v) / lengths)))
        End Function

        ''' <summary>The angle between this vector and the plane: 0 in the plane, pi/2 along its normal.</summary>
        Public Function GetAngleTo(pl As Plane) As Double
            Dim length As Double = GetLength()
            If length = 0 Then Return 0
            Return Math.Asin(Math.Min(1.0, Math.Abs(DotProduct(pl.Normal)) / length))
        End Function

        ''' <summary>True when the vectors run the same way or opposite ways; never for a zero vector.</summary>
        Public Function IsParallelTo(v As Vector3d, Optional tolerance As Tol = Nothing) As Boolean
            Return IsCodirectionalTo(v, tolerance) OrElse IsCodirectionalTo(New Vector3d(v).Negate(), tolerance)
        End Function

        Public Function IsCodirectionalTo(v As Vector3d, tolerance As Tol) As Boolean
            If tolerance Is Nothing Then tolerance = Tol.Standard
            If GetLength() = 0 OrElse v.GetLength() = 0 Then Return False
            Dim difference As Vector3d = New Vector3d(Me).Normalize().Subtract(New Vector3d(v).Normalize())
            Return difference.GetLength() <= tolerance.EqualVector
        End Function

        Friend Function Subtract(v As Vector3d) As Vector3d
            Return New Vector3d(x - v.x, y - v.y, z - v.z)
        End Function

        ''' <summary>Rotates this vector by the angle (radians, right hand) about the axis.</summary>
        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Dim k As Vector3d = New Vector3d(axis).Normalize()
            Dim cosA As Double = Math.Cos(angle)
            Dim sinA As Double = Math.Sin(angle)
            Dim kCrossV As Vector3d = k.CrossProduct(Me)
            Dim along As Double = k.DotProduct(Me) * (1 - cosA)
            x = x * cosA + kCrossV.x * sinA + k.x * along
            y = y * cosA + kCrossV.y * sinA + k.y * along
            z = z * cosA + kCrossV.z * sinA + k.z * along
            Return Me
        End Function

        Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(v.x * factor, v.y * factor, v.z * factor)
        End Operator

        Public Shared Operator *(factor As Double, v As Vector3d) As Vector3d
            Return v * factor
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & Point3d.Num(x) & "," & Point3d.Num(y) & "," & Point3d.Num(z) & ")"
        End Function
    End Class

    Public Class Plane
        Friend ReadOnly Origin As Point3d
        Friend ReadOnly Normal As Vector3d

        Public Sub New(origin As Point3d, normal As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.Normal = New Vector3d(normal).Normalize()
        End Sub

        ''' <summary>The point common to this plane and the two others; False when they share none.</summary>
        Public Function IntersectWith(second As Plane, third As Plane, ByRef result As Point3d) As Boolean
            Dim n1 As Vector3d = Normal, n2 As Vector3d = second.Normal, n3 As Vector3d = third.Normal
            Dim n2xn3 As Vector3d = n2.CrossProduct(n3)
            Dim det As Double = n1.DotProduct(n2xn3)
            If Math.Abs(det) < 0.000000001 Then Return False
            Dim d1 As Double = PlaneOffset(Me), d2 As Double = PlaneOffset(second), d3 As Double = PlaneOffset(third)
            Dim n3xn1 As Vector3d = n3.CrossProduct(n1)
            Dim n1xn2 As Vector3d = n1.CrossProduct(n2)
            result = New Point3d((d1 * n2xn3.x + d2 * n3xn1.x + d3 * n1xn2.x) / det,
                                 (d1 * n2xn3.y + d2 * n3xn1.y + d3 * n1xn2.y) / det,
                                 (d1 * n2xn3.z + d2 * n3xn1.z + d3 * n1xn2.z) / det)
            Return True
        End Function

        Private Shared Function PlaneOffset(pl As Plane) As Double
            Return pl.Normal.DotProduct(New Vector3d(pl.Origin.x, pl.Origin.y, pl.Origin.z))
        End Function
    End Class

    Public Class Matrix3d
        Private m_Origin As New Point3d(0, 0, 0)
        Private m_X As Vector3d = Vector3d.kXAxis, m_Y As Vector3d = Vector3d.kYAxis, m_Z As Vector3d = Vector3d.kZAxis

        Public Sub SetCoordSystem(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            m_Origin = New Point3d(origin)
            m_X = New Vector3d(xAxis)
            m_Y = New Vector3d(yAxis)
            m_Z = New Vector3d(zAxis)
        End Sub

        Public Sub GetCoordSystem(ByRef origin As Point3d, ByRef xAxis As Vector3d, ByRef yAxis As Vector3d, ByRef zAxis As Vector3d)
            origin = New Point3d(m_Origin)
            xAxis = New Vector3d(m_X)
            yAxis = New Vector3d(m_Y)
            zAxis = New Vector3d(m_Z)
        End Sub
    End Class

    ''' <summary>The bounded line between two points.</summary>
    Public Class Line3d
        Friend StartPoint As New Point3d, EndPoint As New Point3d

        Public Sub [Set](startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = New Point3d(startPoint)
            Me.EndPoint = New Point3d(endPoint)
        End Sub
    End Class

    Public Class LineSeg3d
        Private ReadOnly m_Start As Point3d, m_End As Point3d

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            m_Start = New Point3d(startPoint)
            m_End = New Point3d(endPoint)
        End Sub

        ''' <summary>
        ''' The crossing of the two segments: the closest points of the two, when they lie on both
        ''' segments and no further apart than the tolerance. Parallel segments give none.
        ''' </summary>
        Public Function IntersectWith(other As LineSeg3d, ByRef points As Point3d(), tolerance As Tol) As Boolean
            points = New Point3d() {}
            Dim d1 As Vector3d = m_End.Subtract(m_Start), d2 As Vector3d = other.m_End.Subtract(other.m_Start)
            Dim r As Vector3d = m_Start.Subtract(other.m_Start)
            Dim a As Double = d1.DotProduct(d1), b As Double = d1.DotProduct(d2), e As Double = d2.DotProduct(d2)
            Dim c As Double = d1.DotProduct(r), f As Double = d2.DotProduct(r)
            Dim denominator As Double = a * e - b * b
            If a = 0 OrElse e = 0 OrElse denominator <= 0.000000001 * a * e Then Return False
            Dim s As Double = (b * f - c * e) / denominator
            Dim t As Double = (a * f - b * c) / denominator
            Dim slackS As Double = tolerance.EqualPoint / Math.Sqrt(a), slackT As Double = tolerance.EqualPoint / Math.Sqrt(e)
            If s < -slackS OrElse s > 1 + slackS OrElse t < -slackT OrElse t > 1 + slackT Then Return False
            Dim onThis As Point3d = m_Start + d1 * s
            If onThis.DistanceTo(other.m_Start + d2 * t) > tolerance.EqualPoint Then Return False
            points = New Point3d() {onThis}
            Return True
        End Function
    End Class

    ''' <summary>Arc data of a polyline vertex; a radius of 0 means no arc.</summary>
    Public Class VertexInfo
        Friend ReadOnly Radius As Double

        Public Sub New()
        End Sub

        Public Sub New(radius As Double, center As Point3d, normal As Vector3d)
            Me.Radius = radius
            Me.Center = New Point3d(center)
            Me.Normal = New Vector3d(normal)
        End Sub

        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Normal As Vector3d
    End Class

    Public Class Polyline3d
        Friend ReadOnly Points As Point3d()
        Friend ReadOnly Vertices As VertexInfo()

        ''' <summary>
        ''' This stub ignores closed and withArcs, so nothing here records whether the polyline is
        ''' closed or has arcs. The host's Polyline3d keeps whether it is closed.
        ''' </summary>
        Public Sub New(points As Point3d(), vertices As VertexInfo(), closed As Boolean, withArcs As Boolean)
            Me.Points = points.Select(Function(p) New Point3d(p)).ToArray()
            Me.Vertices = vertices.ToArray()
        End Sub
    End Class

    ''' <summary>Item(i) on the point arrays that the intersections hand back, as the callers index them.</summary>
    Public Module PointArrays
        <System.Runtime.CompilerServices.Extension>
        Public Function Item(points As Point3d(), index As Integer) As Point3d
            Return points(index)
        End Function
    End Module

    Public Class Extents
        Private ReadOnly m_Min As Point3d, m_Max As Point3d

        Friend Sub New(points As IEnumerable(Of Point3d))
            m_Min = New Point3d(points.Min(Function(p) p.x), points.Min(Function(p) p.y), points.Min(Function(p) p.z))
            m_Max = New Point3d(points.Max(Function(p) p.x), points.Max(Function(p) p.y), points.Max(Function(p) p.z))
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return New Point3d(m_Min)
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return New Point3d(m_Max)
            End Get
        End Property
    End Class

End Namespace
