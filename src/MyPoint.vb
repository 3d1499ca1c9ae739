' Wraps a Point3d so points can be matched within a 0.0001 tolerance instead of by exact
' coordinates. CompareTo gives -1 for points within that tolerance and 0 for all others, and
' Equals applies the same tolerance test, so the class can serve as both a comparable item and an
' equality comparer.
Imports Autodesk.AdvanceSteel.Geometry
Imports System.Collections.Generic

Public Class MyPoint
    Implements IComparable(Of MyPoint)
    Implements IEqualityComparer(Of MyPoint)

#Region "Class Variables"
    Private m_ActualPoint As Point3d

#End Region

#Region "Constructors"
    Public Sub New(ByVal StartPoint As Point3d)
        m_ActualPoint = StartPoint
    End Sub

#End Region

#Region "Properties"
    ReadOnly Property StartPoint As Point3d
        Get
            Return m_ActualPoint
        End Get
    End Property

#End Region

#Region "Methods"
    Public Function CompareTo(other As MyPoint) As Integer Implements IComparable(Of MyPoint).CompareTo
        If StartPoint.IsEqualTo(other.StartPoint, New Tol(0.0001, 0.0001)) Then
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Compares the two arguments, not this instance, as IEqualityComparer expects.
    ''' </summary>
    Public Overloads Function Equals(x As MyPoint, y As MyPoint) As Boolean Implements IEqualityComparer(Of MyPoint).Equals
        Return x.StartPoint.IsEqualTo(y.StartPoint, New Tol(0.0001, 0.0001))
    End Function

    Public Overloads Function GetHashCode(obj As MyPoint) As Integer Implements IEqualityComparer(Of MyPoint).GetHashCode
        Return StartPoint.GetHashCode
    End Function

#End Region

End Class
