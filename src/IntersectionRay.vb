' Casts a line segment through an Advance Steel beam's modeler body and keeps the points where the
' segment crosses it, sorted along the segment. A constructor or the IntersectionBody setter
' supplies the beam and clears cached hits. SetTolerance and BodyResolution set the segment's
' reach and the body's detail level. IntersectWith then fills both the hit array and a private
' list of points paired with their distance, and the indexer and Get properties read those cached
' results, so they rely on IntersectWith having run first.
Imports System.Collections.Generic
Imports System.Linq

Imports DotNetARX
Imports DotNetSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DatabaseServices
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Modelling
Imports ASS = Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Profiles


Public Class IntersectionRay

#Region "Class Variables"
    Private m_IntersectionObject As Beam
    ''' <summary>
    ''' Detail level passed to GetModeler; it stays kNormal unless a constructor sets another.
    ''' </summary>
    Private m_eResolution As BodyContext.eBodyContext = BodyContext.eBodyContext.kNormal

    ''' <summary>
    ''' Hits paired with their distance from the segment start; MyPoint here is the nested private
    ''' class, not the public class of the same name.
    ''' </summary>
    Private m_LstPoints As New List(Of MyPoint)

    Private m_HitPoints() As Point3d
    ''' <summary>
    ''' Reach behind and ahead of the ray point, in multiples of RayDirection's length.
    ''' </summary>
    Private m_Min As Double = 100.0
    Private m_Max As Double = 100.0

#End Region

#Region "Constructors"
    Public Sub New(ByVal IntBody As Beam, ByVal MinVectorDistance As Double, ByVal MaxVectorDistance As Double)
        IntersectionBody = IntBody
        SetTolerance(MinVectorDistance, MaxVectorDistance)
    End Sub
    Public Sub New(ByVal IntBody As Beam, ByVal Res As BodyContext.eBodyContext)
        IntersectionBody = IntBody
        BodyResolution = Res
    End Sub
    Public Sub New(ByVal IntBody As Beam, ByVal Res As BodyContext.eBodyContext, ByVal MinVectorDistance As Double, ByVal MaxVectorDistance As Double)
        IntersectionBody = IntBody
        BodyResolution = Res
        IntersectionBody = IntBody
        SetTolerance(MinVectorDistance, MaxVectorDistance)
    End Sub

#End Region

#Region "Properties"
    WriteOnly Property IntersectionBody As Beam
        Set(ByVal Value As Beam)
            ' Changing the beam drops earlier hits so results from a previous body cannot be read
            ' back.
            m_IntersectionObject = Value
            m_HitPoints = Nothing
            m_LstPoints.Clear()
        End Set
    End Property

    WriteOnly Property BodyResolution As BodyContext.eBodyContext
        Set(ByVal Value As BodyContext.eBodyContext)
            m_eResolution = Value
        End Set
    End Property

#End Region

#Region "Methods"
    Public Sub SetTolerance(ByVal MinVectorDistance As Double, ByVal MaxVectorDistance As Double)
        m_Min = MinVectorDistance
        m_Max = MaxVectorDistance
    End Sub

    ''' <summary>
    ''' Builds the segment, asks the modeler for crossings, then sorts them by distance from the
    ''' segment start, so index 0 is the hit nearest the back end. Example: RayPoint (0,0,0),
    ''' direction (0,0,1) and the default 100 and 100 give a segment from (0,0,-100) to (0,0,100);
    ''' hits at z 20 and z -30 lie 120 and 70 from the start, so the z -30 hit comes first.
    ''' </summary>
    Public Function IntersectWith(ByVal RayPoint As Point3d, ByVal RayDirection As Vector3d, Optional ByRef HitPointCount As Integer = 0) As Boolean
        Intersectwith = False
        Dim StartPoint As New Point3d(RayPoint)
        Dim EndPoint As New Point3d(RayPoint)
        Dim ShortVector As New Vector3d(RayDirection)
        Dim longvector As New Vector3d(RayDirection)
        ' Negated so the start lies m_Min behind the ray point; the direction is not normalised,
        ' so a direction of length 2 doubles both reaches.
        ShortVector *= -m_Min
        longvector *= m_Max
        StartPoint.Add(ShortVector)
        EndPoint.Add(longvector)
        Dim csLine As New Line3d()
        csLine.Set(StartPoint, EndPoint)

        Intersectwith = m_IntersectionObject.GetModeler(m_eResolution).IntersectWith(csLine, m_HitPoints)
        ' Cleared before refilling so the list never mixes hits from two calls.
        m_LstPoints.Clear()
        If Intersectwith Then
            For Each pta In m_HitPoints
                m_LstPoints.Add(New MyPoint(pta, pta.DistanceTo(StartPoint)))
            Next
            m_LstPoints = m_LstPoints.OrderBy(Function(pta) pta.Distance).ToList
            ' Rewrites the array in sorted order so GetHitPoint, GetFirst and GetLast follow the
            ' same order as the list.
            m_HitPoints = m_LstPoints.Select(Function(ptz) ptz.Point).ToArray
        End If
        ' HitPointCount is ByRef, so a caller passing a variable receives the count.
        HitPointCount = m_HitPoints.Count
    End Function

    ''' <summary>
    ''' An index past the last hit returns Nothing instead of throwing.
    ''' </summary>
    ReadOnly Default Property GetHitPoint(ByVal PointIndex As Integer) As Point3d
        Get
            If m_HitPoints.Count <= PointIndex Then
                GetHitPoint = Nothing
            Else
                GetHitPoint = m_HitPoints(PointIndex)
            End If
        End Get
    End Property

    ReadOnly Property GetHitPointArray As Point3d()
        Get
            GetHitPointArray = m_HitPoints
        End Get
    End Property

    ReadOnly Property GetHighestZPoint As Point3d
        Get
            Dim Lst As List(Of MyPoint) = m_LstPoints
            ' Descending Z order puts the highest hit first; after a call with no intersection the
            ' list is empty and First throws.
            Return Lst.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.First.Point
        End Get
    End Property

    ReadOnly Property GetLowestZPoint As Point3d
        Get
            Dim Lst As List(Of MyPoint) = m_LstPoints
            ' Same descending order as GetHighestZPoint, so Last gives the lowest hit.
            Return Lst.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.Last.Point
        End Get
    End Property

    ReadOnly Property GetFirst As Point3d
        Get
            Return GetHitPoint(0)
        End Get
    End Property

    ReadOnly Property GetLast As Point3d
        Get
            ' Last entry of the sorted array, the hit farthest from the segment start.
            Return GetHitPoint(m_HitPoints.Count - 1)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Pairs a hit with its distance from the segment start so IntersectWith can sort by it; Z is
    ''' kept for the highest and lowest lookups.
    ''' </summary>
    Private Class MyPoint

        Private m_Point As Point3d
        Private m_Distance As Double
        Private m_ZValue As Double

        Sub New(ByVal ThePoint As Point3d, ByVal Distance As Double)
            m_Point = ThePoint
            m_Distance = Distance
            m_ZValue = ThePoint.z
        End Sub

        ReadOnly Property Point As Point3d
            Get
                Return m_Point
            End Get
        End Property

        ReadOnly Property Distance As Double
            Get
                Return m_Distance
            End Get
        End Property

        ReadOnly Property ZValue As Double
            Get
                Return m_ZValue
            End Get
        End Property

    End Class

End Class
