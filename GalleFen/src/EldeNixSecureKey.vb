''' <summary>
''' Returns a fixed 24-byte key and 8-byte IV, sized for TripleDES, as a new array on each call.
''' </summary>
Public Class EldeNixSecureKey
    Public Shared Function SmartTripleDesKey() As Byte()
        Return {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC, &HD, &HE, &HF, &H10, &H11, &H12, &H13, &H14, &H15, &H16, &H17, &H18}
    End Function
    Public Shared Function SmartTripleDesIV() As Byte()
        Return {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
    End Function
End Class
