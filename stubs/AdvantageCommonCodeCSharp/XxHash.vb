' Stand-in for the xxHashSharp.XxHash class of the maker's C# library: hands the hashing on to
' the K4os.Hash.xxHash package (xxHash32).
Namespace xxHashSharp

    Public NotInheritable Class XxHash

        ''' <summary>xxHash32 of the first len bytes of buf (len -1 = all bytes).</summary>
        Public Shared Function calculateHash(buf As Byte(), len As Integer, seed As UInteger) As UInteger
            If len < 0 Then len = buf.Length
            Dim hasher As New K4os.Hash.xxHash.XXH32(seed)
            hasher.Update(buf, 0, len)
            Return hasher.Digest()
        End Function

    End Class

End Namespace
