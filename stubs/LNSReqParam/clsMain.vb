' Stand-in for the LNSReqParam library, which can't be had here. It holds no decoder: every call
' is refused, and RunPatch's own fallback then reads connection.dat as plain text.
Public Class clsMain
    Public Function DecryptParams(value As String, key As String) As String
        Throw New NotSupportedException("LNSReqParam stand-in: no decryption available")
    End Function
End Class
