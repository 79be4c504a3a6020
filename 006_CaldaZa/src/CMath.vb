''' <summary>
''' Conversions between signed and unsigned 32-bit values that keep the bits: an ARGB colour is an
''' Integer for System.Drawing (Color.ToArgb/FromArgb) and a UInteger for the GP image library.
''' </summary>
Public Class CMath

    Public Shared Function Int2Uint(n As Integer) As UInteger
        Return BitConverter.ToUInt32(BitConverter.GetBytes(n), 0)
    End Function

    Public Shared Function Uint2Int(n As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(n), 0)
    End Function

End Class
