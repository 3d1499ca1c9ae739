Imports Xunit

Public Class BuildTests

    ''' <summary>RodConnectionHeight 0: the rod runs from the rail's wall side to the plate, for both offset signs.</summary>
    <Theory>
    <InlineData(200.0, "(300,-178.8,0) (300,-10,0)", "Plane=(300,-10,200) Normal=(0,1,0)")>
    <InlineData(-200.0, "(300,178.8,0) (300,10,0)", "Plane=(300,10,200) Normal=(0,-1,0)")>
    Public Sub RodWithOffsetOnlyRunsFromTheRailSideNearestTheWall(offset As Double, rod As String, plate As String)
        Dim model = Build("0,0,0 2000,0,0", "RodConnectionHeight", 0.0, "OffsetFromWall", offset)
        Assert.Contains("Points=" & rod & " Arcs=", Made(model, "Typical_Lacing").First())
        Assert.Contains(plate, Made(model, "Plate").First())
    End Sub

End Class
