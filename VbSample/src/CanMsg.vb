''' <summary>
''' Holds an integer Id, a byte dlc and a byte buffer, all zeroed on construction.
''' </summary>
Public Class CanMsg
    Public Id As Integer
    Public dlc As Byte
    Public data As Byte()

    Public Sub New()
        ' Upper bound 8 gives nine bytes, indices 0 through 8.
        data = New Byte(8) {}
        Id = 0
        dlc = 0
        Dim a As Integer
        For a = 0 To 7
            data(a) = 0
        Next
    End Sub
End Class
