Imports System.Security.Cryptography
Imports System.Text
Imports System.IO


''' <summary>
''' Simple encryption/decryption utility class. 
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class RijndaelHelper

    ''' <summary>
    ''' The key is the UTF-8 bytes of aeskey, so that byte count must be a Rijndael key size of 16,
    ''' 24 or 32. The IV comes from hex and must match the 16-byte default block, for example 32 hex
    ''' digits. Sizes that do not fit throw CryptographicException.
    ''' </summary>
    Public Shared Function EncryptText(ByVal plainText As String, ByVal aeskey As String, ByVal aeskeyIv As String) As Byte()

        Dim bycipherText As Byte() = Nothing
        Using rijAlg As Rijndael = Security.Cryptography.Rijndael.Create()
            rijAlg.Key = Encoding.UTF8.GetBytes(aeskey)
            rijAlg.IV = HexStringToHex(aeskeyIv)
            bycipherText = EncryptToBytes(plainText, rijAlg.Key, rijAlg.IV)
        End Using

        Return bycipherText

    End Function

    ''' <summary>
    ''' Convert a string of hex digits (ex: E4CAB3) to a byte array.
    ''' </summary>
    ''' <param name="hexString">The string containing the hex digits.</param>
    ''' <returns>Returns an array of bytes.</returns>
    Private Shared Function HexStringToHex(ByVal hexString As String) As Byte()

        ' Each pair of hex digits becomes one byte. For example, "E4CAB3" gives 3 bytes: &HE4,
        ' &HCA, &HB3.
        Dim bytes() As Byte = New Byte((hexString.Length / 2) - 1) {}
        For i As Integer = 0 To hexString.Length - 1 Step 2
            bytes(i / 2) = Convert.ToByte(hexString.Substring(i, 2), 16)
        Next

        Return bytes
    End Function

    ''' <summary>
    ''' This uses the Rijndael defaults of CBC mode and PKCS7 padding, with the text written as
    ''' UTF-8. The output is a whole number of 16-byte blocks, so 5 bytes of text give 16 bytes and
    ''' 16 bytes of text give 32. Empty text is rejected.
    ''' </summary>
    Public Shared Function EncryptToBytes(ByVal plainText As String, _
                                          ByVal Key As Byte(), _
                                          ByVal IV As Byte()) As Byte()

        ' Check arguments.
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        Dim encrypted As Byte()
        ' Create a Rijndael object
        ' with the specified key and IV.
        Using rijAlg As Rijndael = Security.Cryptography.Rijndael.Create()
            rijAlg.Key = Key
            rijAlg.IV = IV

            ' Create a encrytor to perform the stream transform.
            Dim encryptor As ICryptoTransform = rijAlg.CreateEncryptor(rijAlg.Key, rijAlg.IV)

            ' Create the streams used for encryption.
            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)

                        'Write all data to the stream.
                        swEncrypt.Write(plainText)
                    End Using
                    ' ToArray is read only after the StreamWriter is disposed. Disposing it closes
                    ' the CryptoStream, which writes the final padded block; reading before that
                    ' would miss the last block.
                    encrypted = msEncrypt.ToArray()
                End Using
            End Using
        End Using


        ' Return the encrypted bytes from the memory stream.
        Return encrypted

    End Function


    ''' <summary>
    ''' Key, IV, mode and padding must match those used to encrypt. A mismatch normally throws
    ''' CryptographicException when the final block is read. The text is decoded as UTF-8.
    ''' </summary>
    Public Shared Function DecryptToString(ByVal cipherText As Byte(), _
        ByVal Key As Byte(), _
        ByVal IV As Byte()) As String

        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        ' Declare the string used to hold
        ' the decrypted text.
        Dim plaintext As String = Nothing

        ' Create an Rijndael object
        ' with the specified key and IV.
        Using rijAlg As Rijndael = Security.Cryptography.Rijndael.Create()
            rijAlg.Key = Key
            rijAlg.IV = IV

            ' Create a decrytor to perform the stream transform.
            Dim decryptor As ICryptoTransform = rijAlg.CreateDecryptor(rijAlg.Key, rijAlg.IV)

            ' Create the streams used for encryption.
            Using msDecrypt As New MemoryStream(cipherText)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' and place them in a string.
                        plaintext = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using

        Return plaintext

    End Function


End Class
