' Stand-in for the drawing editor's geometry types (points, vectors, point collections, tolerance)
' of the CAD host, which can't run here.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Tolerance
        Friend Sub New(equalPoint As Double)
            Me.EqualPoint = equalPoint
        End Sub

        Public Shared ReadOnly Property [Global] As Tolerance
            Get
                Return New Tolerance(0.0000000001)
            End Get
        End Property

        Public ReadOnly Property EqualPoint As Double
    End Structure

    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        ''' <summary>The coordinate 0 (X), 1 (Y) or 2 (Z).</summary>
        Default Public ReadOnly Property Item(index As Integer) As Double
            Get
                Return {X, Y, Z}(index)
            End Get
        End Property

        Public Function IsEqualTo(other As Point3d, tol As Tolerance) As Boolean
            Return Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2 + (Z - other.Z) ^ 2) <= tol.EqualPoint
        End Function

        Public Overrides Function ToString() As String
            ' This stub prints each coordinate rounded to at most three decimals in the invariant
            ' culture, by way of the steel library's Point3d. AutoCAD's own Point3d.ToString does
            ' not round the coordinates this way.
            Return New Autodesk.AdvanceSteel.Geometry.Point3d(X, Y, Z).ToString()
        End Function
    End Structure

    Public Structure Vector3d
        Friend ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Class Point3dCollection
        Private ReadOnly m_Points As New List(Of Point3d)

        Public Sub Add(point As Point3d)
            m_Points.Add(point)
        End Sub

        ''' <summary>Removes the first point equal to this one.</summary>
        Public Sub Remove(point As Point3d)
            m_Points.Remove(point)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Points.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Point3d
            Get
                Return m_Points(index)
            End Get
        End Property
    End Class

End Namespace
