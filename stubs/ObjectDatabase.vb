' Stand-in for the steel CAD host's object database: object ids, the model objects' base class, the
' database manager that keeps them, and the filer that keeps a joint's settings.
Imports Autodesk.AdvanceSteel.CADLink.Database

Namespace Autodesk.AdvanceSteel.CADLink.Database

    Public Class ObjectId
        Private ReadOnly m_Id As Long

        Public Sub New()
        End Sub

        Public Sub New(id As Long)
            m_Id = id
        End Sub

        Public ReadOnly Property AsOldId As Long
            Get
                Return m_Id
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.CADAccess

    ''' <summary>The base of every model object. Its report (ToString) starts with its type, id and role.</summary>
    Public MustInherit Class FilerObject
        Friend Id As Long

        Public Property Role As String = ""

        ''' <summary>Gives the object an id in the model's object database (once).</summary>
        Public Sub WriteToDb()
            DatabaseManager.Keep(Me)
        End Sub

        Protected Function Report(details As String) As String
            Return Me.GetType().Name & " #" & Id.ToString() & " Role=" & Role & " " & details
        End Function
    End Class

    Public NotInheritable Class DatabaseManager
        Private Shared ReadOnly s_Objects As New Dictionary(Of Long, FilerObject)

        Friend Shared Sub Keep(item As FilerObject)
            If item.Id = 0 Then item.Id = StandInIds.NextId()
            s_Objects(item.Id) = item
        End Sub

        Friend Shared Sub Drop(item As FilerObject)
            s_Objects.Remove(item.Id)
        End Sub

        ''' <summary>The object with this id, or Nothing.</summary>
        Public Shared Function Open(id As ObjectId) As FilerObject
            Dim found As FilerObject = Nothing
            If id IsNot Nothing Then s_Objects.TryGetValue(id.AsOldId, found)
            Return found
        End Function

        Public Shared Function GetReprId(item As FilerObject) As ObjectId
            Return New ObjectId(item.Id)
        End Function
    End Class

    Public Interface IFiler
        Sub WriteVersion(version As Integer)
        Function ReadVersion() As Integer
        Sub WriteItem(value As Object, name As String)
        Function ReadItem(name As String) As Object
    End Interface

    ''' <summary>The host's filer: keeps a version and the items by name.</summary>
    Public Class HostFiler
        Implements IFiler

        Private m_Version As Integer
        Private ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Sub WriteVersion(version As Integer) Implements IFiler.WriteVersion
            m_Version = version
        End Sub

        Public Function ReadVersion() As Integer Implements IFiler.ReadVersion
            Return m_Version
        End Function

        Public Sub WriteItem(value As Object, name As String) Implements IFiler.WriteItem
            m_Values(name) = value
        End Sub

        ''' <summary>The item written under the name, or Nothing for a name never written.</summary>
        Public Function ReadItem(name As String) As Object Implements IFiler.ReadItem
            Dim value As Object = Nothing
            m_Values.TryGetValue(name, value)
            Return value
        End Function
    End Class

End Namespace
