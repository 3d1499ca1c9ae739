' Part of the stand-in for the steel CAD host: one id counter for both of its object databases (the
' model's and the drawing's), so that an id number never names two objects.
Friend Module StandInIds
    Private s_LastId As Long = 0

    Friend Function NextId() As Long
        s_LastId += 1
        Return s_LastId
    End Function
End Module
