' Does the host's part for the tests, as the start in example/ does: opens a drawing, places the
' joint with answers on the console, edits its settings through the filer and rebuilds it.
Imports System.IO
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Host

    ''' <summary>The joint's data root, src/Data, as copied beside the tests.</summary>
    Friend ReadOnly DataRoot As String = Path.Combine(AppContext.BaseDirectory, "Data")

    ''' <summary>Opens a drawing of these lines (the stand-in's text format) as the active document.</summary>
    Friend Function OpenDrawing(ParamArray lines As String()) As Database
        Environment.SetEnvironmentVariable("DataPath", DataRoot)
        Dim drawingFile As String = Path.Combine(Path.GetTempPath(), "wallrail-test.dwg")
        File.WriteAllLines(drawingFile, lines)
        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(drawingFile).Database
    End Function

    ''' <summary>Runs the action with the answers as the console's input; returns what it printed.</summary>
    Friend Function OnConsole(answers As String, action As Action) As String
        Dim saidBefore As TextWriter = Console.Out, typedBefore As TextReader = Console.In
        Dim said As New StringWriter()
        Console.SetOut(said)
        Console.SetIn(New StringReader(answers))
        Try
            action()
        Finally
            Console.SetOut(saidBefore)
            Console.SetIn(typedBefore)
        End Try
        Return said.ToString()
    End Function

    ''' <summary>A joint in the model and its rule, as the host creates them.</summary>
    Friend Function NewJoint(ByRef rule As WallRail) As HostJoint
        Dim joint As New HostJoint()
        joint.WriteToDb()
        rule = New WallRail With {.JointId = DatabaseManager.GetReprId(joint)}
        Return joint
    End Function

    ''' <summary>
    ''' Places the joint on a 3D polyline through the points ("x,y,z" in mm): Query with the answers, the
    ''' start values from the data root (src/Data, or dataRoot when given). Said is what Query printed.
    ''' </summary>
    Friend Function Place(points As String, ByRef rule As WallRail, Optional ByRef said As String = Nothing,
                          Optional dataRoot As String = Nothing) As HostJoint
        OpenDrawing("INSUNITS 4", "3DPOLY " & points)
        If dataRoot IsNot Nothing Then Environment.SetEnvironmentVariable("DataPath", dataRoot)
        Dim placing As WallRail = Nothing
        Dim joint As HostJoint = NewJoint(placing)
        said = OnConsole("Polyline" & vbLf & "1" & vbLf & "No" & vbLf, Sub() placing.Query(Nothing))
        rule = placing
        Return joint
    End Function

    ''' <summary>What the joint received: "JointTransferId: report" lines.</summary>
    Friend Function Model(joint As HostJoint) As List(Of String)
        Return joint.CreatedObjects.Select(Function(c) c.JointTransferId & ": " & c.CreatedObject.ToString()).ToList()
    End Function

    ''' <summary>
    ''' Places the joint with the start values, then edits (name, value pairs) through the filer and
    ''' rebuilds. Gives the model.
    ''' </summary>
    Friend Function Build(points As String, ParamArray edits As Object()) As List(Of String)
        Dim rule As WallRail = Nothing
        Dim joint As HostJoint = Place(points, rule)
        Dim filer As New HostFiler()
        rule.Save(filer)
        For i = 0 To edits.Length - 2 Step 2
            filer.WriteItem(edits(i + 1), CStr(edits(i)))
        Next
        rule.Load(filer)
        OnConsole("", Sub() rule.CreateObjects())
        Return Model(joint)
    End Function

    ''' <summary>What model space holds: "handle report" for each entity left.</summary>
    Friend Function ModelSpace(drawing As Database) As List(Of String)
        Dim held As New List(Of String)
        Using reading As Transaction = drawing.TransactionManager.StartTransaction()
            Dim table = CType(reading.GetObject(drawing.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each id As ObjectId In CType(reading.GetObject(table(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim item = CType(reading.GetObject(id, OpenMode.ForRead), Entity)
                held.Add(item.Handle.ToString() & " " & item.ToString())
            Next
        End Using
        Return held
    End Function

    ''' <summary>The points of the joint's inputs, as "(x,y,z)".</summary>
    Friend Function InputPoints(joint As HostJoint) As String()
        Return joint.InputObjects.Select(Function(p) DirectCast(p, Autodesk.AdvanceSteel.Modelling.UserDefinedPoint).Point.ToString()).ToArray()
    End Function

    ''' <summary>The reports of the objects whose transfer id starts with the role.</summary>
    Friend Function Made(model As List(Of String), role As String) As List(Of String)
        Return model.Where(Function(line) line.StartsWith(role & "#")).ToList()
    End Function

End Module
