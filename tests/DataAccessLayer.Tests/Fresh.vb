' Codes that no earlier run of the tests has used, so each test makes its own rows.
Public Module Fresh
    Private nextCode As Integer = New Random().Next(1000000, 2000000000)

    Public Function Code() As Integer
        Return Threading.Interlocked.Increment(nextCode)
    End Function

    Public Function Text(prefix As String) As String
        Return prefix & Code().ToString()
    End Function
End Module
