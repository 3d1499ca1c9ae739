Imports Xunit
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.Geometry

Public Class PathTests

    ''' <summary>Job 2 in an inch drawing: the vertices come back scaled by 25.4 into millimetres.</summary>
    <Fact>
    Public Sub PathFromPolylineGivesItsVerticesAsInputsAndErasesItWhenAsked()
        Dim drawing = OpenDrawing("INSUNITS 1", "3DPOLY 0,0,0 10,0,0 10,1.5,20", "LINE 0,0,0 0,5,0")
        Dim rule As WallRail = Nothing
        Dim joint = NewJoint(rule)
        OnConsole("Polyline" & vbLf & "1" & vbLf & "Yes" & vbLf, Sub() rule.Query(Nothing))
        Assert.Equal({"(0,0,0)", "(254,0,0)", "(254,38.1,508)"}, InputPoints(joint))
        Assert.Equal({"2 LINE (0,0,0) (0,5,0)"}, ModelSpace(drawing))
    End Sub

    ''' <summary>Job 1 in an inch drawing: the picked line and two more (one rising, one drawn backwards, given out of
    ''' order) join into a new 3DPOLY; the vertices come back in millimetres.</summary>
    <Theory>
    <InlineData("No", "2 LINE (10,0,0) (10,0,5)|3 LINE (20,0,5) (10,0,5)|4 3DPOLY (0,0,0) (10,0,0) (10,0,5) (20,0,5)")>
    <InlineData("Yes", "")>
    Public Sub PathFromLinesJoinsThemEndToEndAndErasesThePickedLine(deleteAnswer As String, expectedModel As String)
        Dim drawing = OpenDrawing("INSUNITS 1", "LINE 0,0,0 10,0,0", "LINE 10,0,0 10,0,5", "LINE 20,0,5 10,0,5")
        Dim rule As WallRail = Nothing
        Dim joint = NewJoint(rule)
        OnConsole("Lines" & vbLf & "1" & vbLf & "3 2" & vbLf & deleteAnswer & vbLf, Sub() rule.Query(Nothing))
        Assert.Equal({"(0,0,0)", "(254,0,0)", "(254,0,127)", "(508,0,127)"}, InputPoints(joint))
        Assert.Equal(expectedModel, String.Join("|", ModelSpace(drawing)))
    End Sub

    ''' <summary>Job 3: a diagonal between diagonals and cancelled picks are refused with 190023; no inputs are set.</summary>
    <Fact>
    Public Sub RefusedPathsThrowWithTheRefusalText()
        Dim drawing = OpenDrawing("INSUNITS 4", "3DPOLY 0,0,0 1000,0,500 1000,1000,1000 2000,1000,1500")
        Dim refusal As String = AstCrtlDb.Instance.readGUI_PRP(190023)
        Dim sloped As String = AstCrtlDb.Instance.readGUI_PRP(190027)
        For Each answers In {"Polyline" & vbLf & "1" & vbLf & "No" & vbLf, "Lines" & vbLf, "Polyline" & vbLf}
            Dim rule As WallRail = Nothing
            Dim joint = NewJoint(rule)
            Dim thrown As Exception = Nothing
            Dim said = OnConsole(answers, Sub() thrown = Record.Exception(Sub() rule.Query(Nothing)))
            Assert.IsType(Of InvalidOperationException)(thrown)
            Assert.Equal(refusal, thrown.Message)
            If answers.EndsWith("No" & vbLf) Then Assert.Contains(sloped, said) Else Assert.DoesNotContain(sloped, said)
            Assert.Empty(InputPoints(joint))
        Next
        Assert.Single(ModelSpace(drawing))
    End Sub

    ''' <summary>Job 3: a diagonal running in plan along its level neighbour prints 190026 and the path is accepted.</summary>
    <Fact>
    Public Sub DiagonalInLineWithLevelNeighbourIsAcceptedWithANote()
        OpenDrawing("INSUNITS 4", "3DPOLY 0,0,0 1000,0,0 2000,0,500")
        Dim rule As WallRail = Nothing
        Dim joint = NewJoint(rule)
        Dim said = OnConsole("Polyline" & vbLf & "1" & vbLf & "No" & vbLf, Sub() rule.Query(Nothing))
        Assert.Contains(AstCrtlDb.Instance.readGUI_PRP(190026), said)
        Assert.DoesNotContain(AstCrtlDb.Instance.readGUI_PRP(190027), said)
        Assert.Equal({"(0,0,0)", "(1000,0,0)", "(2000,0,500)"}, InputPoints(joint))
    End Sub

    ''' <summary>The constructability rule on its own: lone diagonal, diagonal between level and vertical, two diagonals, a failing diagonal before a passing one, diagonal in line with a level one after it or on both sides.</summary>
    <Theory>
    <InlineData("0,0,0 1000,0,500", True, 0)>
    <InlineData("0,0,0 1000,0,0 2000,1000,500 2000,1000,1500", True, 0)>
    <InlineData("0,0,0 1000,0,500 1000,1000,1000", False, 190027)>
    <InlineData("0,0,0 1000,0,500 1000,1000,1000 2000,1000,1000 2000,2000,1500", False, 190027)>
    <InlineData("0,0,0 1000,0,500 2000,0,500", True, 190026)>
    <InlineData("0,0,0 1000,0,0 2000,0,500 3000,0,500", True, 190026)>
    Public Sub ConstructabilityRuleChecksTheNeighboursOfDiagonals(points As String, expected As Boolean, messageId As Integer)
        OpenDrawing("INSUNITS 4")
        Dim path = points.Split(" "c).Select(Function(p) p.Split(","c).Select(Function(n) Double.Parse(n, CultureInfo.InvariantCulture)).ToArray()).
            Select(Function(c) New Point3d(c(0), c(1), c(2))).ToList()
        Dim result As Boolean
        Dim said = OnConsole("", Sub() result = Common.TestSegDataForConstructability(Common.GetSegmentData(path), AstCrtlDb.Instance))
        Assert.Equal(expected, result)
        If messageId = 0 Then Assert.Equal("", said) Else Assert.StartsWith(AstCrtlDb.Instance.readGUI_PRP(messageId) & vbCrLf, said)
    End Sub

End Class
