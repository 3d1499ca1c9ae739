Imports Xunit

Public Class PathTests

    <Fact>
    Public Sub PathFromPolylineGivesItsVerticesAsInputsAndErasesItWhenAsked()
        Dim drawing = OpenDrawing("INSUNITS 4", "3DPOLY 0,0,0 1000,0,0 1000,0,500", "LINE 0,0,0 0,500,0")
        Dim rule As WallRail = Nothing
        Dim joint = NewJoint(rule)
        OnConsole("Polyline" & vbLf & "1" & vbLf & "Yes" & vbLf, Sub() rule.Query(Nothing))
        Assert.Equal({"(0,0,0)", "(1000,0,0)", "(1000,0,500)"}, InputPoints(joint))
        Assert.Equal({"2 LINE (0,0,0) (0,500,0)"}, ModelSpace(drawing))
    End Sub

End Class
