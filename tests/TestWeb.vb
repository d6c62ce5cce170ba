' Shared by the tests: where a call on the real classes stops.
Public Module TestWeb
    ' The id of the hidden string at which a call stopped, or -1 when it ran through.
    Public Function HiddenStop(ByVal work As Action) As Integer
        Try
            work()
        Catch ex As Exception
            Do While ex IsNot Nothing
                Dim m = System.Text.RegularExpressions.Regex.Match(ex.Message, "hidden string (\d+)")
                If m.Success Then Return CInt(m.Groups(1).Value)
                ex = ex.InnerException
            Loop
            Throw
        End Try
        Return -1
    End Function
End Module
