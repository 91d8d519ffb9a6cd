Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Friend NotInheritable Class StringCipher
    ''' <summary>
    ''' Cache for GetMachineKey; an empty value means the key has not been computed yet.
    ''' </summary>
    Private Shared _machineKey As String = String.Empty

    ' Key derived from the machine name
    Private Shared Function GetMachineKey() As String
        Dim result As String
        If _machineKey <> String.Empty Then
            result = _machineKey
        Else
            ' Computed once per process: the machine name with a resource string removed, followed
            ' by the shared key, cut to 16 characters. Substring throws if the combined text is
            ' shorter than 16 characters.
            _machineKey = (Environment.MachineName.Replace(ResourceStrings.GetString(-96003370), String.Empty) & _
             ResourceStrings.GetString(-95976812)).Substring(0, 16)
            result = _machineKey
        End If
        Return result
    End Function

    Friend Shared Function EncryptString(ByVal text As String, ByVal urlSafe As Boolean, ByVal useMachineKey As Boolean) As String
        Dim result As String = String.Empty
        Dim key As String = String.Empty
        ' urlSafe takes precedence and always uses the shared key, ignoring useMachineKey.
        ' DecryptString applies the same precedence, so both calls must pass the same flags.
        If urlSafe Then
            key = ResourceStrings.GetString(-95976812)
            text = PadToBlockSize(text, 128)
        ElseIf useMachineKey Then
            key = GetMachineKey()
        Else
            key = ResourceStrings.GetString(-95976812)
        End If
        Dim encoded As String = Convert.ToBase64String(Encrypt(text, key, ResourceStrings.GetString(-95976821)))
        If urlSafe Then
            result = WebUtility.UrlEncode(encoded)
        Else
            result = encoded
        End If
        Return result
    End Function

    Friend Shared Function PadToBlockSize(ByVal text As String, ByVal blockSize As Integer) As String
        Dim result As String = text
        ' This loops until the length divides evenly. A 256-character string with blockSize 128
        ' comes back unchanged, and so does an empty string, since 0 Mod 128 is 0.
        Do While result.Length Mod blockSize <> 0
            result &= ResourceStrings.GetString(-96003370)
        Loop
        Return result
    End Function

    Friend Shared Function DecryptString(ByVal text As String, ByVal urlSafe As Boolean, ByVal useMachineKey As Boolean) As String
        Dim decoded As String = String.Empty
        Dim key As String = String.Empty
        If urlSafe Then
            decoded = WebUtility.UrlDecode(text)
            key = ResourceStrings.GetString(-95976812)
        Else
            decoded = text
            If useMachineKey Then
                key = GetMachineKey()
            Else
                key = ResourceStrings.GetString(-95976812)
            End If
        End If
        Return Decrypt(Convert.FromBase64String(decoded), key, ResourceStrings.GetString(-95976821))
    End Function

    Private Shared Function Encrypt(ByVal text As String, ByVal key As String, ByVal ivHex As String) As Byte()
        Dim rijndael As New RijndaelManaged()
        ' With zero padding, the last 16-byte block is filled with zero bytes, and the decryptor
        ' returns them instead of removing them.
        rijndael.Padding = PaddingMode.Zeros
        rijndael.Mode = CipherMode.CBC
        rijndael.BlockSize = 128
        ' The key size is the key's UTF-8 byte count, so a 16-character ASCII key gives 16 bytes,
        ' which is a 128-bit key.
        rijndael.Key = Encoding.UTF8.GetBytes(key)
        rijndael.IV = HexToBytes(ivHex)
        rijndael.Padding = PaddingMode.Zeros
        Dim stream As MemoryStream
        Dim cryptoStream As CryptoStream
        Dim result As Byte()
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor(rijndael.Key, rijndael.IV)
        stream = New MemoryStream()
        cryptoStream = New CryptoStream(stream, encryptor, CryptoStreamMode.Write)
        Dim writer As New StreamWriter(cryptoStream)
        writer.Write(text)
        writer.Flush()
        ' Flush pushes the text through the writer, and FlushFinalBlock pads and writes the last
        ' block; without it the final partial block would be missing.
        cryptoStream.FlushFinalBlock()
        ' VB array bounds are upper indexes, so this array's length equals the stream length.
        result = New Byte(CInt(stream.Length - 1)) {}
        stream.Position = 0
        stream.Read(result, 0, CInt(stream.Length))
        Return result
    End Function

    Private Shared Function Decrypt(ByVal data As Byte(), ByVal key As String, ByVal ivHex As String) As String
        Dim rijndael As New RijndaelManaged()
        rijndael.Padding = PaddingMode.Zeros
        rijndael.Mode = CipherMode.CBC
        rijndael.BlockSize = 128
        rijndael.Key = Encoding.UTF8.GetBytes(key)
        rijndael.IV = HexToBytes(ivHex)
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor(rijndael.Key, rijndael.IV)
        Dim stream As New MemoryStream(data)
        Dim cryptoStream As New CryptoStream(stream, decryptor, CryptoStreamMode.Read)
        ' The buffer is one byte longer than the ciphertext; count, not the buffer size, bounds
        ' the decoded text.
        Dim buffer As Byte() = New Byte(CInt(stream.Length)) {}
        stream.Flush()
        stream.Position = 0
        Dim count As Integer = cryptoStream.Read(buffer, 0, CInt(stream.Length))
        stream.Close()
        cryptoStream.Close()
        Return Encoding.UTF8.GetString(buffer, 0, count).Replace(ResourceStrings.GetString(-96009337), String.Empty)
    End Function

    Private Shared Function HexToBytes(ByVal hex As String) As Byte()
        Dim length As Integer = hex.Length
        ' For example, "0a1b" has length 4, giving indexes 0 to 1: "0a" becomes 10 at index 0 and
        ' "1b" becomes 27 at index 1. An odd length makes the last Substring throw.
        Dim bytes As Byte() = New Byte(CInt(length / 2 - 1)) {}
        For i As Integer = 0 To length - 1 Step 2
            Dim pair As String = hex.Substring(i, 2)
            bytes(CInt(i / 2)) = Convert.ToByte(pair, 16)
        Next
        Return bytes
    End Function

    Public Shared Function BytesToHex(ByVal bytes As Byte()) As String
        Dim builder As New StringBuilder(bytes.Length * 2)
        For i As Integer = 0 To bytes.Length - 1
            builder.AppendFormat(ResourceStrings.GetString(-95969966), bytes(i))
        Next
        Return builder.ToString()
    End Function

    Public Shared Function CreateRandomHash() As Object
        ' The text of a new GUID is hashed with SHA-512. BitConverter turns the hash into
        ' separated hex pairs, a resource string is removed from that text, and the result is
        ' lowercased.
        Dim text As String = Guid.NewGuid().ToString()
        Return BitConverter.ToString(New SHA512CryptoServiceProvider().ComputeHash(Encoding.Default.GetBytes(text))). _
         Replace(ResourceStrings.GetString(-95969953), String.Empty).ToLower()
    End Function

End Class
