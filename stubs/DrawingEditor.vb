' Stand-in for the drawing editor of the CAD host, which can't run here: the open documents, and an
' editor that asks its questions on the console. It writes each prompt to standard output and reads
' the user's answer, a line, from standard input; the end of input cancels the question.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Friend Sub New(drawing As Database)
            Database = drawing
            Editor = New EditorInput.Editor(drawing)
        End Sub

        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As Document

        ''' <summary>Reads the drawing file (the stand-in's text format) and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            Dim drawing As New Database(False, True)
            drawing.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            _MdiActiveDocument = New Document(drawing)
            Return MdiActiveDocument
        End Function
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' Only three statuses exist here; AutoCAD's PromptStatus also has Error, Keyword and others,
    ''' which these prompts never return.
    ''' </summary>
    Public Enum PromptStatus
        OK
        Cancel
        None
    End Enum

    Public Class KeywordCollection
        Friend ReadOnly Items As New List(Of String)

        Public Sub Add(keyword As String)
            Items.Add(keyword)
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property AllowNone As Boolean
    End Class

    Public Class PromptEntityOptions
        Friend ReadOnly Message As String
        Friend RejectMessage As String = ""
        Private ReadOnly m_Allowed As New List(Of Tuple(Of Type, Boolean))

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        ''' <summary>
        ''' Not read anywhere: the stub drawing has no layers, whereas AutoCAD rejects objects on
        ''' locked layers unless this is True.
        ''' </summary>
        Public Property AllowObjectOnLockedLayer As Boolean

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        ''' <summary>
        ''' No check that SetRejectMessage was called first, which AutoCAD requires before
        ''' AddAllowedClass.
        ''' </summary>
        Public Sub AddAllowedClass(entityType As Type, exactMatch As Boolean)
            m_Allowed.Add(Tuple.Create(entityType, exactMatch))
        End Sub

        Friend Function Allows(picked As Entity) As Boolean
            Return m_Allowed.Count = 0 OrElse m_Allowed.Any(Function(a) If(a.Item2, picked.GetType() Is a.Item1, a.Item1.IsInstanceOfType(picked)))
        End Function
    End Class

    Public Class PromptResult
        Friend Sub New(status As PromptStatus, text As String)
            Me.Status = status
            StringResult = text
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, id As ObjectId)
            MyBase.New(status, "")
            ObjectId = id
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Private ReadOnly m_Ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            m_Ids = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return m_Ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status, "")
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As SelectionSet
    End Class

    ''' <summary>Keeps the entities whose type fits every DxfCode.Start value.</summary>
    Public Class SelectionFilter
        Private ReadOnly m_Values As TypedValue()

        Public Sub New(values As TypedValue())
            m_Values = values
        End Sub

        Friend Function Fits(candidate As Entity) As Boolean
            ' Only DxfCode.Start values are tested, and with none every entity fits; AutoCAD
            ' filters also test other codes and take grouping operators.
            Return m_Values.Where(Function(v) v.TypeCode = DxfCode.Start).All(Function(v) String.Equals(CStr(v.Value), candidate.DxfName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Editor
        Private ReadOnly m_Database As Database

        Friend Sub New(drawing As Database)
            m_Database = drawing
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        Public Sub WriteMessage(format As String, ParamArray args As Object())
            Console.Write(String.Format(CultureInfo.InvariantCulture, format, args))
        End Sub

        ''' <summary>Asks until one of the keywords is typed (any case); an empty answer is None where allowed.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Do
                Dim answer As String = Ask(options.Message & " [" & String.Join("/", options.Keywords.Items) & "]: ")
                If answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
                If answer = "" AndAlso options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                ' Only a whole keyword matches here, in any case; AutoCAD also accepts a keyword's
                ' capitalised shortcut letters.
                Dim keyword As String = options.Keywords.Items.FirstOrDefault(Function(k) String.Equals(k, answer, StringComparison.OrdinalIgnoreCase))
                If keyword IsNot Nothing Then Return New PromptResult(PromptStatus.OK, keyword)
            Loop
        End Function

        ''' <summary>Asks for an entity's handle until one of an allowed class is given.</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim answer As String = Ask(options.Message & ": ")
                If answer Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
                Dim picked As Entity = m_Database.FindByHandle(answer)
                If picked Is Nothing Then
                    WriteMessage(vbLf & "No object has the handle " & answer & ".")
                ElseIf options.Allows(picked) Then
                    Return New PromptEntityResult(PromptStatus.OK, picked.ObjectId)
                Else
                    WriteMessage(options.RejectMessage)
                End If
            Loop
        End Function

        ''' <summary>Reads handles on one line and keeps the entities that fit the filter.</summary>
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Dim answer As String = Ask(vbLf & "Select objects (handles): ")
            If answer Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim ids As ObjectId() = answer.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(h) m_Database.FindByHandle(h)).
                Where(Function(e) e IsNot Nothing AndAlso filter.Fits(e)).
                Select(Function(e) e.ObjectId).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.None, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Private Shared Function Ask(question As String) As String
            Console.Write(question)
            Return Console.ReadLine()?.Trim()
        End Function
    End Class

End Namespace
