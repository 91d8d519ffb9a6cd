' Stand-in for xxHashSharp's XxHash (not served by the package registry): the 32-bit xxHash of a
' byte range, computed by the K4os.Hash.xxHash package.
Public NotInheritable Class XxHash

    ''' <summary>
    ''' The 32-bit xxHash of the first len bytes of input (all of them when len is -1) with the
    ''' given seed.
    ''' </summary>
    Public Shared Function calculateHash(input As Byte(), len As Integer, seed As UInteger) As UInteger
        If len < 0 Then len = input.Length
        Dim hasher As New K4os.Hash.xxHash.XXH32(seed)
        hasher.Update(input, 0, len)
        Return hasher.Digest()
    End Function

End Class
