Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>
''' This module holds command-line output, path selection that returns points in millimetres, debug
''' drawing and block helpers, all acting on the active document.
''' </summary>
Module DebugUtilities

    ' For debug purposes
    ' Prior to deployment, set InDebugMode = False to forcefully disallow ALL debug features
    Public Const InDebugMode As Boolean = False
    Private keyWord As String

    ''' <summary>
    ''' Routine to add text messages on the command line
    ''' </summary>
    ''' <param name="MessageNote">Message to display</param>
    ''' <param name="AddCarrageReturn">Default False, will insert carrage return in message is necessary</param>
    Public Sub PrintMessage(MessageNote As String, Optional AddCarrageReturn As Boolean = False)
        Dim AcDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        AcDocument.Editor.WriteMessage(MessageNote + If(AddCarrageReturn, vbCrLf, ""))
    End Sub

    ''' <summary>
    ''' Interactive routine to prompt the selection of two points
    ''' </summary>
    ''' <param name="DBData">Database access object</param>
    ''' <returns>List of Points</returns>
    Public Function GetSelectionPrompt(DBData As AstCrtlDb) As List(Of Autodesk.AdvanceSteel.Geometry.Point3d)
        GetSelectionPrompt = New List(Of Autodesk.AdvanceSteel.Geometry.Point3d)

        ' Tie in to AutoCAD objects
        Dim AcDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = AcDocument.Editor

        Dim pKeyOpt As PromptKeywordOptions = New PromptKeywordOptions("")
        ' Prompt text and keywords come from DBData.readGUI_PRP. The Case values below must use
        ' the same ids as the keywords added here.
        pKeyOpt.Message = vbLf & DBData.readGUI_PRP(190010)
        pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190011))
        pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190012))
        pKeyOpt.AllowNone = False

        Dim pKeyRes As PromptResult = ed.GetKeywords(pKeyOpt)
        ' If the result matches neither keyword, for example when the prompt is cancelled, the
        ' empty list created above is returned.
        Select Case pKeyRes.StringResult
            Case DBData.readGUI_PRP(190011)     ' lines
                GetSelectionPrompt = GetLines(ed, DBData)
            Case DBData.readGUI_PRP(190012)     ' Polyline
                GetSelectionPrompt = Get3DPolyLine(ed, DBData)
        End Select
    End Function

    ''' <summary>
    ''' This routine has the user pick one line as the start of the path and then select more lines
    ''' to join onto a 3D polyline. It returns the polyline's vertices in millimetres, or an empty
    ''' list if the first pick is cancelled.
    ''' </summary>
    Private Function GetLines(Ed As Editor, DBData As AstCrtlDb) As List(Of Autodesk.AdvanceSteel.Geometry.Point3d)
        GetLines = New List(Of Autodesk.AdvanceSteel.Geometry.Point3d)

        Dim AcDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim AcDb As Database = AcDoc.Database

        ' Selection filter for lines
        Dim acTypValAr(0) As TypedValue
        acTypValAr(0) = New TypedValue(DxfCode.Start, "LINE")
        Dim acSelFtr As SelectionFilter
        acSelFtr = New SelectionFilter(acTypValAr)

        Dim res As PromptSelectionResult
        Dim pEntityRes As PromptEntityResult

        Dim pEntityOpt As New PromptEntityOptions(vbLf & DBData.readGUI_PRP(190013))
        pEntityOpt.SetRejectMessage(vbLf & DBData.readGUI_PRP(190014))
        pEntityOpt.AddAllowedClass(GetType(Line), False)
        Dim SelectedLine As Line
        Dim LineList As List(Of Line) = New List(Of Line)
        Dim CenterLine As Line = Nothing

        Dim DeleteOriginalLines As Boolean

        ' Only with this transaction manager we can add the polyline
        Using acTrans As Transaction = AcDb.TransactionManager.StartTransaction()
            ' Open the Block table for read
            Dim acBlkTbl As BlockTable = acTrans.GetObject(AcDb.BlockTableId, OpenMode.ForRead)

            ' Open the Block table record Model space for write
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                                       OpenMode.ForWrite)

            pEntityRes = Ed.GetEntity(pEntityOpt)

            ' Leaving here disposes the transaction without committing it, so the drawing is
            ' unchanged and the empty list from the start of the function is returned.
            If pEntityRes.Status <> PromptStatus.OK Then Exit Function

            CenterLine = TryCast(acTrans.GetObject(pEntityRes.ObjectId, OpenMode.ForRead), Line)
            ' The picked line is highlighted so it stays visible while the remaining lines are
            ' selected.
            CenterLine.Highlight()

            ' Draw 3D polyline in between lines
            Dim CenterLineVertexes As Point3dCollection = New Point3dCollection()
            CenterLineVertexes.Add(CenterLine.StartPoint)
            CenterLineVertexes.Add(CenterLine.EndPoint)

            ' The new 3D polyline starts as a copy of the picked line and is the base that the
            ' other lines are joined onto.
            Dim centerLine3D As New Polyline3d(Poly3dType.SimplePoly, CenterLineVertexes, False)
            centerLine3D.ColorIndex = 6     ' Magenta
            acBlkTblRec.AppendEntity(centerLine3D)
            acTrans.AddNewlyCreatedDBObject(centerLine3D, True)

            ' Ask to select multiple lines
            res = Ed.GetSelection(acSelFtr)
            If res.Status = PromptStatus.OK Then
                For Each oID As ObjectId In res.Value.GetObjectIds
                    SelectedLine = TryCast(acTrans.GetObject(oID, OpenMode.ForRead), Line)
                    If SelectedLine Is Nothing Then Continue For

                    ' Handles are compared so that the picked centre line is left out of the join
                    ' set if the user selects it again.
                    If SelectedLine.Handle.ToString <> CenterLine.Handle.ToString Then LineList.Add(SelectedLine)
                Next

                centerLine3D.JoinEntities(LineList.ToArray)
            End If
            ' The picked line was opened for read and must be upgraded before it can be erased. It
            ' is erased whatever the user answers next, since the polyline now holds its geometry.
            CenterLine.UpgradeOpen()
            CenterLine.Erase()

            ' By default keep the original lines
            DeleteOriginalLines = False

            ' Ask if the original lines should be deleted
            Dim pKeyOpt As PromptKeywordOptions = New PromptKeywordOptions("")
            pKeyOpt.Message = vbLf & DBData.readGUI_PRP(190015)
            pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190016))
            pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190017))
            pKeyOpt.AllowNone = False

            Dim pKeyRes As PromptResult = Ed.GetKeywords(pKeyOpt)
            Select Case pKeyRes.StringResult
                Case DBData.readGUI_PRP(190016)     ' Delete input lines (yes)
                    DeleteOriginalLines = True
                Case DBData.readGUI_PRP(190017)     ' Keep input lines (no)
                    DeleteOriginalLines = False
            End Select

            ' This factor converts drawing units to millimetres. For an inch drawing it is 25.4,
            ' so a vertex at (1, 2, 0) is returned as (25.4, 50.8, 0).
            Dim dScaleFactor As Double = UnitsConverter.GetConversionFactor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.Insunits, UnitsValue.Millimeters)

            ' Get all Vertexes
            For Each PolyID As ObjectId In centerLine3D
                Dim Vertex As PolylineVertex3d = TryCast(acTrans.GetObject(PolyID, OpenMode.ForRead), PolylineVertex3d)
                GetLines.Add(New Autodesk.AdvanceSteel.Geometry.Point3d(Vertex.Position(0),
                                                                        Vertex.Position(1),
                                                                        Vertex.Position(2)).ScaleBy(dScaleFactor))
            Next
            ' The vertices have already been copied, so the returned list is still complete after
            ' the polyline and lines are erased.
            If DeleteOriginalLines Then
                ' Erase the joined polyline
                centerLine3D.Erase(True)

                ' Erase lines is true, then erase all selected lines
                For Each Line As Line In LineList
                    Line.UpgradeOpen()
                    Line.Erase()
                Next
            End If

            acTrans.Commit()
        End Using
    End Function

    ''' <summary>
    ''' This routine has the user pick a 3D polyline and returns its vertices in millimetres. If the
    ''' pick is cancelled it returns the empty list.
    ''' </summary>
    Private Function Get3DPolyLine(Ed As Editor, DBData As AstCrtlDb) As List(Of Autodesk.AdvanceSteel.Geometry.Point3d)
        Get3DPolyLine = New List(Of Autodesk.AdvanceSteel.Geometry.Point3d)

        Dim DeleteOriginalPolyLine As Boolean = False

        Dim pEntityOpt As New PromptEntityOptions(vbLf & DBData.readGUI_PRP(190018))
        ' Polylines on locked layers can be picked as well.
        pEntityOpt.AllowObjectOnLockedLayer = True
        pEntityOpt.SetRejectMessage(vbLf & DBData.readGUI_PRP(190019))
        pEntityOpt.AddAllowedClass(GetType(Polyline3d), False)

        Dim pEntityRes As PromptEntityResult = Ed.GetEntity(pEntityOpt)

        If pEntityRes.Status <> PromptStatus.OK Then Exit Function

        Dim pKeyOpt As PromptKeywordOptions = New PromptKeywordOptions("")
        pKeyOpt.Message = vbLf & DBData.readGUI_PRP(190020)
        pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190021))
        pKeyOpt.Keywords.Add(DBData.readGUI_PRP(190022))
        pKeyOpt.AllowNone = False

        Dim pKeyRes As PromptResult = Ed.GetKeywords(pKeyOpt)
        Select Case pKeyRes.StringResult
            Case DBData.readGUI_PRP(190021)     ' Delete input lines (yes)
                DeleteOriginalPolyLine = True
            Case DBData.readGUI_PRP(190022)     ' Keep input lines (no)
                DeleteOriginalPolyLine = False
        End Select

        Using acTrans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            ' The entity is opened for write, also on a locked layer, so it can be erased later
            ' without an upgrade.
            Dim acEnt As DBObject = acTrans.GetObject(pEntityRes.ObjectId, OpenMode.ForWrite, False, True)
            Dim dScaleFactor As Double = UnitsConverter.GetConversionFactor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.Insunits, UnitsValue.Millimeters)
            Dim acPolyLn As Polyline3d = TryCast(acEnt, Polyline3d)
            If acPolyLn IsNot Nothing Then
                ' Get all Vertexes
                For Each PolyID As ObjectId In acPolyLn
                    Dim Vertex As PolylineVertex3d = TryCast(acTrans.GetObject(PolyID, OpenMode.ForRead), PolylineVertex3d)

                    Get3DPolyLine.Add(New Autodesk.AdvanceSteel.Geometry.Point3d(Vertex.Position(0),
                                                                                 Vertex.Position(1),
                                                                                 Vertex.Position(2)).ScaleBy(dScaleFactor))
                Next
                If DeleteOriginalPolyLine Then
                    ' Erase this line
                    acPolyLn.Erase(True)
                End If
            End If
            acTrans.Commit()
        End Using
    End Function


    ''' <summary>
    ''' Generalized line drawer for use in debugging
    ''' </summary>
    ''' <param name="pt1">Start point of line</param>
    ''' <param name="pt2">End point of line</param>
    ''' <param name="OverrideDebugStatus">Default false, Set to true to override global variable</param>
    ''' <returns>False if InDebugMode = False or a new line entity cannot be created.  True if a new line entity is created</returns>
    Public Function AddLine(pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d, Optional OverrideDebugStatus As Boolean = False) As Boolean
        ' Only OverrideDebugStatus decides whether the line is drawn here.
        If Not OverrideDebugStatus Then Return False

        ' Tie in to AutoCAD objects
        Dim AcDb As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using tm As Transaction = AcDb.TransactionManager.StartTransaction

            ' Open the Block table for read
            Dim modelSpc As BlockTableRecord = CType(AcDb.BlockTableId.GetObject(OpenMode.ForRead), BlockTable).Item(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

            Dim ln1 As Line = Nothing
            AddLine = False
            Try
                ln1 = New Line(pt1, pt2)
                modelSpc.AppendEntity(ln1)
                tm.AddNewlyCreatedDBObject(ln1, True)
                ' If AppendEntity or AddNewlyCreatedDBObject throws, Commit is skipped and
                ' disposing the transaction discards the line.
                tm.Commit()
                AddLine = True
            Catch ex As System.Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error in AddLine")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Generalized Circle drawer for use in debugging
    ''' </summary>
    ''' <param name="pt1">Center of Circle</param>
    ''' <param name="Radius">Circle Radius</param>
    ''' <param name="OverrideDebugStatus">Default false, Set to true to override global variable</param>
    ''' <returns>False if InDebugMode = False or a new line entity cannot be created.  True if a new line entity is created</returns>
    Public Function AddCircle(pt1 As Point3d, Radius As Double, Optional OverrideDebugStatus As Boolean = False) As Boolean
        If Not OverrideDebugStatus Then Return False

        ' Tie in to AutoCAD objects
        Dim AcDb As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using tm As Transaction = AcDb.TransactionManager.StartTransaction

            ' Open the Block table for read
            Dim modelSpc As BlockTableRecord = CType(AcDb.BlockTableId.GetObject(OpenMode.ForRead), BlockTable).Item(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

            Dim NewCircle As Circle = Nothing
            AddCircle = False
            Try
                ' The normal is the world Z axis, so the circle lies in a plane parallel to XY
                ' through pt1.
                NewCircle = New Circle(pt1, New Vector3d(0, 0, 1), Radius)
                modelSpc.AppendEntity(NewCircle)
                tm.AddNewlyCreatedDBObject(NewCircle, True)
                tm.Commit()
                AddCircle = True
            Catch ex As System.Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error in Circle")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Check if there is a block name exist in the drawing
    ''' </summary>
    ''' <param name="Blockname">Block Name to check</param>
    ''' <param name="BlockID">Block object ID to create the block reference</param>
    ''' <param name="Units">Insert Units of the block</param>
    ''' <returns>True if the block exists</returns>
    Public Function IsBlockNameExist(BlockName As String, ByRef BlockID As ObjectId, ByRef Units As Integer) As Boolean
        Dim mdiActiveDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = mdiActiveDocument.Database
        Dim ed As Editor = mdiActiveDocument.Editor

        Dim acBlkTbl As BlockTable = Nothing
        IsBlockNameExist = False
        Try
            ' The table is opened with Open rather than inside a transaction, so the Finally block
            ' must close it on every path.
            acBlkTbl = CType(acCurDb.BlockTableId.Open(OpenMode.ForRead), BlockTable)
            If acBlkTbl <> Nothing Then
                IsBlockNameExist = acBlkTbl.Has(BlockName)
                If IsBlockNameExist Then
                    BlockID = acBlkTbl.Item(BlockName)
                    ' Units receives the block's own units, read from its record.
                    Dim acBlkTblRec As BlockTableRecord = BlockID.Open(OpenMode.ForRead)
                    Units = acBlkTblRec.Units
                    acBlkTblRec.Close()
                End If
            End If

        Catch ex As System.Exception
            ' Any exception ends up here, and the function then returns False with BlockID and
            ' Units unchanged.
            ed.WriteMessage(vbLf & "Invalid block name.")
        Finally
            If acBlkTbl <> Nothing Then
                acBlkTbl.Close()
                acBlkTbl.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get the Current CAD Insert Units
    ''' </summary>
    ''' <returns>Insert Units</returns>
    Public Function GetCurrentInsertUnits() As Integer
        Dim mdiActiveDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = mdiActiveDocument.Database
        Dim ed As Editor = mdiActiveDocument.Editor
        Return acCurDb.Insunits
    End Function

    ''' <summary>
    ''' Insert External Block
    ''' </summary>
    ''' <param name="fileName">Block File</param>
    ''' <param name="Units">Insert Units of the Block</param>
    ''' <returns>Object ID of the block</returns>
    Public Function InsertDwgAsBlock2(ByVal fileName As String, ByRef Units As Integer) As ObjectId
        Dim acCurDb As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        InsertDwgAsBlock2 = ObjectId.Null

        ' Create a Database from the DWG
        Using acSrcDb As New Database(False, True)
            acSrcDb.ReadDwgFile(fileName, System.IO.FileShare.Read, True, "")
            ' CloseInput(True) reads the whole file into memory and releases it before Insert
            ' runs.
            acSrcDb.CloseInput(True)

            Units = acSrcDb.Insunits
            ' The block is named after the file without its extension, for example
            ' "C:\parts\Bracket.dwg" gives "Bracket". Insert returns the new block table record's
            ' id.
            InsertDwgAsBlock2 = acCurDb.Insert(System.IO.Path.GetFileNameWithoutExtension(fileName), acSrcDb, True)
        End Using
    End Function

    ''' <summary>
    ''' Get the insert unit of external block
    ''' </summary>
    ''' <param name="fileName">External Block File</param>
    ''' <param name="Units">Insert Unit</param>
    Public Sub ExternalBlockScale(ByVal fileName As String, ByRef Units As Integer)
        Dim acCurDb As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        Using acSrcDb As New Database(False, True)
            acSrcDb.ReadDwgFile(fileName, System.IO.FileShare.Read, True, "")
            acSrcDb.CloseInput(True)

            Units = acSrcDb.Insunits
        End Using
    End Sub

    ''' <summary>
    ''' This function create a block from argument supplied and return object ID of the block
    ''' </summary>
    ''' <param name="BlockName">Block Name</param>
    ''' <param name="Point">Insert Point</param>
    ''' <param name="ListObjectID">Object ID to be part of the block</param>
    ''' <returns>New block object ID</returns>
    Public Function CreateBlock(BlockName As String, Point As Point3d, ListObjectID As List(Of ObjectId)) As ObjectId
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        CreateBlock = ObjectId.Null
        Dim acBlkTbl As BlockTable = Nothing

        Try
            acBlkTbl = db.BlockTableId.Open(OpenMode.ForRead)

            Dim acBlkTblRec As New BlockTableRecord
            Try
                acBlkTblRec.Name = BlockName
                ' Set a few block-specific properties
                acBlkTblRec.Units = UnitsValue.Millimeters
                ' Uniform scaling forces references of this block to use the same X, Y and Z
                ' scale.
                acBlkTblRec.BlockScaling = BlockScaling.Uniform

                ' Add the block table record to the block table
                acBlkTbl.UpgradeOpen()
                ' The record has to be added to the block table before it can take ownership of
                ' entities.
                CreateBlock = acBlkTbl.Add(acBlkTblRec)

                ' Count the objects to add to the block
                Dim ListCount As Integer = ListObjectID.Count
                Dim objIds As New ObjectIdCollection()

                ' Add each objectID to the object Collecion
                For Each objID As ObjectId In ListObjectID
                    ' Null ids are skipped so AssumeOwnershipOf receives only real objects.
                    If objID <> ObjectId.Null Then objIds.Add(objID)
                Next

                ' Ownership moves from the current owner, such as model space, into the block
                ' definition, so the entities stop being separate objects in that space.
                acBlkTblRec.AssumeOwnershipOf(objIds)
                ed.WriteMessage(vbLf & _
                    "Created block named ""{0}"" containing {1} entities.", _
                    BlockName, ListCount)
            Catch ex As System.Exception
                ed.WriteMessage(vbLf & ex.Message)
            Finally
                ' Both records were opened with Open, so each one is closed and disposed here even
                ' if an error occurs.
                If acBlkTblRec <> Nothing Then
                    acBlkTblRec.Close()
                    acBlkTblRec.Dispose()
                End If
            End Try
        Catch ex As System.Exception

        Finally
            If acBlkTbl <> Nothing Then
                acBlkTbl.Close()
                acBlkTbl.Dispose()
            End If
        End Try
    End Function

    Public Sub RemoveDuplicate(ByVal pts As Autodesk.AutoCAD.Geometry.Point3dCollection)
        ' This overload uses the global AutoCAD tolerance for both the X cut-off and the point
        ' equality test.
        RemoveDuplicate(pts, Autodesk.AutoCAD.Geometry.Tolerance.Global)
    End Sub

    Public Sub RemoveDuplicate(ByRef pts As Autodesk.AutoCAD.Geometry.Point3dCollection, ByVal tol As Autodesk.AutoCAD.Geometry.Tolerance)
        Dim pt3dList As New List(Of Autodesk.AutoCAD.Geometry.Point3d)
        For i As Integer = 0 To pts.Count - 1
            pt3dList.Add(pts(i))
        Next

        ' The copy is sorted by X so the inner scan can stop at the first point whose X lies
        ' beyond the tolerance. Only points in that narrow X band are compared in full, so the
        ' full comparison is not run on every pair. The order of pts itself is not changed.
        pt3dList.Sort(Function(p1, p2) p1.X.CompareTo(p2.X))

        ' Search and remove duplicates
        For i As Integer = 0 To pt3dList.Count - 2
            Dim j As Integer = i + 1
            While j < pt3dList.Count
                ' If X is not within equalPoint, stop. The list is sorted by X
                If (pt3dList(j).X - pt3dList(i).X) > tol.EqualPoint Then Exit While

                ' When a match is removed, j is left as it is, because the next point shifts down
                ' into slot j. Only a point that does not match moves j forward.
                If pt3dList(i).IsEqualTo(pt3dList(j), tol) Then
                    ' The point is a duplicate, remove it from the point collection
                    pts.Remove(pt3dList(j))
                    pt3dList.RemoveAt(j)
                Else
                    j += 1
                End If
            End While
        Next
    End Sub

End Module
