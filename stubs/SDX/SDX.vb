''' <summary>
''' Stand-in for the API of the SDX card device, which cannot be had here: the three calls that
''' readSDXData makes. No card is ever found, so SDX_Find returns 0 and the others fail with -1.
''' </summary>
Public Class SDX
    Public Shared Function SDX_Find() As Integer
        Return 0
    End Function

    Public Shared Function SDX_Open(ByVal iMode As Integer, ByVal iCardID As Integer, ByRef iLastPos As Integer) As Integer
        Return -1
    End Function

    Public Shared Function SDX_Read(ByVal iHandle As Integer, ByVal iBlock As Short, ByRef sData As String) As Integer
        Return -1
    End Function
End Class
