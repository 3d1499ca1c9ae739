' Holds a line by its two end points and lets it be reversed or compared end to start. CompareTo
' returns -1 when this line's end point matches the other line's start point within a 0.0001
' tolerance, and 0 in every other case.
Imports Autodesk.AdvanceSteel.Geometry

Public Class MyLines
    Implements IComparable(Of MyLines)

#Region "Class Variables"
    Private m_StartPoint As Point3d
    Private m_EndPoint As Point3d

#End Region

#Region "Constructors"
    Public Sub New(ByVal StartPoint As Point3d, ByVal EndPoint As Point3d)
        m_StartPoint = StartPoint
        m_EndPoint = EndPoint
    End Sub

#End Region

#Region "Properties"
    ReadOnly Property StartPoint As Point3d
        Get
            Return m_StartPoint
        End Get
    End Property

    ReadOnly Property EndPoint As Point3d
        Get
            Return m_EndPoint
        End Get
    End Property

#End Region

#Region "Methods"
    Public Sub SwapEnd()
        ' A copy of the old start is taken first because m_StartPoint is overwritten on the next
        ' line.
        Dim OldStart As New Point3d(m_StartPoint)
        m_StartPoint = New Point3d(m_EndPoint)
        m_EndPoint = New Point3d(OldStart)
    End Sub

    Public Function CompareTo(other As MyLines) As Integer Implements IComparable(Of MyLines).CompareTo
        If EndPoint.IsEqualTo(other.StartPoint, New Tol(0.0001, 0.0001)) Then
            Return -1
        End If
        Return 0
    End Function

#End Region

End Class
