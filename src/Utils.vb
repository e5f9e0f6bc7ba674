Public Class Utils
    ''' <summary>
    ''' Returns the packet's hex text: two uppercase hex digits per byte, separated by single
    ''' spaces.
    ''' </summary>
    Public Shared Function GetDataString(ByVal data() As Byte) As String
        Return BitConverter.ToString(data).Replace("-"c, " "c)
    End Function
End Class
