' The start: does the host's part for the wall rail joint, on the stand-in host in stubs/. It opens
' the drawing named by the first argument, places the joint (Query asks on the console), shows the
' dialog pages with the current values, the selectors' shapes and tables, takes edits (Name=value,
' one a line, until an empty line), rebuilds the joint and lists what it created.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AutoCAD.DatabaseServices

Module Program

    Function Main(args As String()) As Integer
        Dim drawing As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(args(0)).Database
        Console.WriteLine("Drawing " & args(0) & ":")
        Using reading As Transaction = drawing.TransactionManager.StartTransaction()
            Dim table = CType(reading.GetObject(drawing.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each id As ObjectId In CType(reading.GetObject(table(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim item = CType(reading.GetObject(id, OpenMode.ForRead), Entity)
                Console.WriteLine("  " & item.Handle.ToString() & "  " & item.ToString())
            Next
        End Using

        Dim joint As New HostJoint()
        joint.WriteToDb()
        Dim rule As New WallRail.WallRail With {.JointId = DatabaseManager.GetReprId(joint)}
        Try
            rule.Query(Nothing)
        Catch refused As InvalidOperationException
            Console.WriteLine()
            Console.WriteLine(refused.Message)
            Return 1
        End Try

        Dim filer As New HostFiler()
        rule.Save(filer)
        Dim builder As New HostRuleUIBuilder()
        rule.GetRulePages(builder)
        Console.WriteLine()
        Console.WriteLine("== " & AstCrtlDb.Instance.readUPS_PRP(builder.SheetPromptId) & " (" & rule.GetTableName() & ") ==")
        For Each page In builder.Pages
            Console.WriteLine("[" & AstCrtlDb.Instance.readUPS_PRP(page.TitleId) & "]")
            For Each control In page.Controls
                Console.WriteLine("  " & control.Label & ": " & control.Name & " = " & Shown(filer.ReadItem(control.Name)) &
                                  If(control.Options Is Nothing OrElse control.Options.Length = 0, "", "  (shapes " & String.Join(", ", control.Options) & ")") &
                                  If(control.Table Is Nothing, "", "  (table " & control.Table & ")"))
            Next
        Next

        Console.WriteLine("Edits (Name=value, an empty line ends them):")
        Dim edit As String = Console.ReadLine()
        While Not String.IsNullOrWhiteSpace(edit)
            Dim parts As String() = edit.Split("="c, 2)
            Dim saved As Object = filer.ReadItem(parts(0).Trim())
            If saved Is Nothing OrElse parts.Length < 2 Then
                Console.WriteLine("No dialog item " & edit)
            ElseIf TypeOf saved Is [Enum] Then
                filer.WriteItem([Enum].ToObject(saved.GetType(), Integer.Parse(parts(1), CultureInfo.InvariantCulture)), parts(0).Trim())
            Else
                filer.WriteItem(Convert.ChangeType(parts(1).Trim(), saved.GetType(), CultureInfo.InvariantCulture), parts(0).Trim())
            End If
            edit = Console.ReadLine()
        End While
        rule.Load(filer)

        rule.CreateObjects()
        Console.WriteLine("Model:")
        For Each created In joint.CreatedObjects
            Console.WriteLine("  " & created.JointTransferId & "  " & created.CreatedObject.ToString())
        Next
        Return 0
    End Function

    ''' <summary>A dialog value as typed: numbers invariant, a choice by its number.</summary>
    Private Function Shown(value As Object) As String
        If TypeOf value Is [Enum] Then Return Convert.ToInt32(value).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

End Module
