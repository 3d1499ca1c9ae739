' Stand-in for the steel CAD host's data access: the profile library, the host settings and anchor
' table (the host's data, kept in HostData/ beside this assembly), the joint's rule tables and strings
' (read from the data root that the environment variable DataPath names), units and the settings
' handler.
Imports System.IO

Namespace Autodesk.AdvanceSteel.ASSettings

    Public Class ASSettingsHandler
        Public Shared ReadOnly Property Instance As New ASSettingsHandler

        ''' <summary>The key HKEY_LOCAL_MACHINE\\Environment holds the environment variables.</summary>
        Public Function GetValue(key As String, name As String, defaultValue As String) As String
            Dim value As String = Nothing
            If key = "HKEY_LOCAL_MACHINE\\Environment" Then value = Environment.GetEnvironmentVariable(name)
            Return If(value, defaultValue)
        End Function
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots.Units

    Public Class Unit
        Public Enum eUnitType
            kDistance
            kAngle
        End Enum
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

    ''' <summary>Reads the DataSet files (XML with their schema) of the host and of the data root.</summary>
    Friend Module DataFiles
        Private ReadOnly s_Loaded As New Dictionary(Of String, Tuple(Of DateTime, DataSet))

        ''' <summary>The file's DataSet, read again when the file changes; an empty one when it is missing.</summary>
        Friend Function Load(path As String) As DataSet
            If Not File.Exists(path) Then Return New DataSet()
            Dim written As DateTime = File.GetLastWriteTimeUtc(path)
            Dim known As Tuple(Of DateTime, DataSet) = Nothing
            If Not s_Loaded.TryGetValue(path, known) OrElse known.Item1 <> written Then
                Dim data As New DataSet()
                data.ReadXml(path)
                known = Tuple.Create(written, data)
                s_Loaded(path) = known
            End If
            Return known.Item2
        End Function

        Friend Function FromDataRoot(fileName As String) As DataSet
            Return Load(Path.Combine(ASSettings.ASSettingsHandler.Instance.GetValue("HKEY_LOCAL_MACHINE\\Environment", "DataPath", ""), fileName))
        End Function

        Friend Function FromHost(fileName As String) As DataSet
            Return Load(Path.Combine(Path.GetDirectoryName(GetType(DataFiles).Assembly.Location), "HostData", fileName))
        End Function

        Friend Function Rows(data As DataSet, tableName As String, fits As Func(Of DataRow, Boolean)) As DataRow()
            If Not data.Tables.Contains(tableName) Then Return New DataRow() {}
            Return data.Tables(tableName).Rows.Cast(Of DataRow)().Where(fits).ToArray()
        End Function
    End Module

    ''' <summary>The joint's strings by id, from AstCrtlDb.xml in the data root; "" for an unknown id.</summary>
    Public Class AstCrtlDb
        Public Shared ReadOnly Property Instance As New AstCrtlDb

        Public Function readGUI_PRP(id As Integer) As String
            Return Text("GUI_PRP", id)
        End Function

        Public Function readUPS_PRP(id As Integer) As String
            Return Text("UPS_PRP", id)
        End Function

        Private Shared Function Text(tableName As String, id As Integer) As String
            Dim found As DataRow() = DataFiles.Rows(DataFiles.FromDataRoot("AstCrtlDb.xml"), tableName, Function(r) CInt(r("Id")) = id)
            Return If(found.Length > 0, CStr(found(0)("Text")), "")
        End Function
    End Class

    ''' <summary>The joint's rule tables, from AstorRules.xml in the data root.</summary>
    Public Class AstorRules
        Public Shared ReadOnly Property Instance As New AstorRules

        Public Function TableExist(name As String) As Boolean
            Return DataFiles.FromDataRoot("AstorRules.xml").Tables.Contains(name)
        End Function

        ''' <summary>A copy of the table, so that a caller's changes stay its own.</summary>
        Public Function ReadTable(name As String) As DataTable
            Return DataFiles.FromDataRoot("AstorRules.xml").Tables(name).Copy()
        End Function
    End Class

    ''' <summary>The host's settings and anchor table, from HostData/Settings.xml.</summary>
    Public Class AstorSettings
        Public Shared ReadOnly Property Instance As New AstorSettings

        ''' <summary>The setting's value, 0 when it is not set.</summary>
        Public Function GetDefaultInt(name As String) As Integer
            Dim found As DataRow() = DataFiles.Rows(DataFiles.FromHost("Settings.xml"), "Settings", Function(r) CStr(r("Name")) = name)
            Return If(found.Length > 0, CInt(found(0)("Value")), 0)
        End Function

        ''' <summary>Fills the five values from the anchor row with this key; leaves them for an unknown key.</summary>
        Public Sub GetAnchorDefaults(key As Integer, ByRef anchorType As String, ByRef assembly As String, ByRef grade As String,
                                     ByRef diameter As Double, ByRef length As Double)
            Dim found As DataRow() = DataFiles.Rows(DataFiles.FromHost("Settings.xml"), "Anchors", Function(r) CInt(r("Key")) = key)
            If found.Length = 0 Then Return
            anchorType = CStr(found(0)("Standard"))
            assembly = CStr(found(0)("Assembly"))
            grade = CStr(found(0)("Grade"))
            diameter = CDbl(found(0)("Diameter"))
            length = CDbl(found(0)("Length"))
        End Sub
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Profiles

    ''' <summary>A profile's text "class#@§@#section".</summary>
    Public Class ProfileName
        Friend ReadOnly ClassName As String = "", SectionName As String = ""

        Public Sub New(name As String)
            Dim parts As String() = If(name, "").Split("#@§@#")
            ClassName = parts(0)
            If parts.Length > 1 Then SectionName = parts(1)
        End Sub
    End Class

    Public Class DSTVValues
        Friend Sub New(h1 As Double)
            Me.H1 = h1
        End Sub

        Public ReadOnly Property H1 As Double
    End Class

    ''' <summary>A profile of the library; a profile the library lacks has an empty RunName and no size.</summary>
    Public Class ProfileType
        Private ReadOnly m_H1 As Double
        Friend ReadOnly Width As Double

        Friend Sub New(runName As String, h1 As Double, width As Double)
            Me.RunName = runName
            m_H1 = h1
            Me.Width = width
        End Sub

        Public ReadOnly Property RunName As String

        Public Function GetDSTVValues() As DSTVValues
            Return New DSTVValues(m_H1)
        End Function
    End Class

    ''' <summary>Looks profiles up in the host's library, HostData/Profiles.xml.</summary>
    Public NotInheritable Class ProfilesManager
        Public Shared Function GetProfileType(name As ProfileName) As ProfileType
            Dim found As DataRow() = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.DataFiles.Rows(
                Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.DataFiles.FromHost("Profiles.xml"), "Profiles",
                Function(r) CStr(r("Class")) = name.ClassName AndAlso CStr(r("Section")) = name.SectionName)
            If found.Length = 0 Then Return New ProfileType("", 0, 0)
            Return New ProfileType(CStr(found(0)("RunName")), CDbl(found(0)("H1")), CDbl(found(0)("Width")))
        End Function
    End Class

End Namespace
