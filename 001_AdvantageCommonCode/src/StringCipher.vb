Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Class of crypto functions
''' </summary>
Friend NotInheritable Class StringCipher

#Region "Declarations"

    ''' <summary>
    ''' Cached value used to signify a unique encryption context. Derived from Environment.MachineName
    ''' </summary>
    Private Shared _machineKey As String = String.Empty

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Encrypts specified plaintext using Rijndael symmetric key algorithm and returns a base64-encoded result.
    ''' </summary>
    ''' <param name="plainText">Plaintext value to be encrypted.</param>
    ''' <param name="forUrl">Optional value used to encrypt ids in a url querystring.</param>
    ''' <param name="useMachineKey">If true, a unique key will be generated based on the machine name. When decrypting, the same value must be used</param>
    ''' <returns>Encrypted value formatted as a base64-encoded string.</returns>
    Friend Shared Function EncryptString(ByVal plainText As String, ByVal forUrl As Boolean, ByVal useMachineKey As Boolean) As String
        Dim result As String = String.Empty
        Dim key As String = String.Empty

        If forUrl Then
            key = "KEY_PLACEHOLDER_"

            plainText = PadToBlockSize(plainText, 128)

        ElseIf useMachineKey Then
            key = GetMachineKey()
        Else
            key = "KEY_PLACEHOLDER_"

        End If

        Dim encoded As String = Convert.ToBase64String(EncryptToBytes(plainText, key, "IV_PLACEHOLDER_HEX_32_CHARACTERS"))
        If forUrl Then
            result = WebUtility.UrlEncode(encoded)
        Else
            result = encoded

        End If

        Return result
    End Function

    ''' <summary>
    ''' Pads the specified str value until its length is a multiple of the specified number value.
    ''' </summary>
    ''' <param name="text">String to pad.</param>
    ''' <param name="blockSize">Number the padded length must be a multiple of.</param>
    ''' <returns>String padded so its length is a multiple of the specified number value.</returns>
    Friend Shared Function PadToBlockSize(ByVal text As String, ByVal blockSize As Integer) As String
        Dim padded As String = text
        Do While padded.Length Mod blockSize <> 0
            padded &= " "
        Loop

        Return padded
    End Function

    ''' <summary>
    ''' Decrypts specified ciphertext using Rijndael symmetric key algorithm.
    ''' </summary>
    ''' <param name="cipherText">Base64-formatted ciphertext value.</param>
    ''' <param name="forUrl">Optional value used to encrypt ids in a url querystring.</param>
    ''' <param name="useMachineKey">If true, a unique key will be generated based on the machine name. When decrypting, the same value must be used</param>
    ''' <returns>Decrypted string value.</returns>
    Friend Shared Function DecryptString(ByVal cipherText As String, ByVal forUrl As Boolean, ByVal useMachineKey As Boolean) As String

        Dim encoded As String = String.Empty
        Dim key As String = String.Empty

        If forUrl Then
            encoded = WebUtility.UrlDecode(cipherText)
            key = "KEY_PLACEHOLDER_"
        Else
            encoded = cipherText

            If useMachineKey Then
                key = GetMachineKey()
            Else
                key = "KEY_PLACEHOLDER_"
            End If

        End If

        Return DecryptFromBytes(Convert.FromBase64String(encoded), key, "IV_PLACEHOLDER_HEX_32_CHARACTERS")
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the machine-specific key, building and caching it on first use.
    ''' </summary>
    ''' <returns>A 16 character key derived from the machine name.</returns>
    Private Shared Function GetMachineKey() As String
        Dim key As String
        If _machineKey <> String.Empty Then
            key = _machineKey
        Else
            _machineKey = (Environment.MachineName.Replace(" ", String.Empty) & "KEY_PLACEHOLDER_").Substring(0, 16)
            key = _machineKey
        End If

        Return key
    End Function

    ''' <summary>
    ''' Encrypts specified plaintext using Rijndael symmetric key algorithm.
    ''' </summary>
    ''' <param name="plainText">string to be encrypted</param>
    ''' <param name="key">secret key to be used when encrypting string</param>
    ''' <param name="iv">initialization vector to used when encrypting string</param>
    ''' <returns></returns>
    Private Shared Function EncryptToBytes(ByVal plainText As String, ByVal key As String, ByVal iv As String) As Byte()
        ' Set up the encryption objects
        Dim cipher As RijndaelManaged = New RijndaelManaged()
        cipher.Padding = PaddingMode.Zeros

        cipher.Mode = CipherMode.CBC
        cipher.BlockSize = 128
        cipher.Key = System.Text.Encoding.UTF8.GetBytes(key)
        cipher.IV = HexToBytes(iv)


        ' This pads the final block with zero bytes
        cipher.Padding = PaddingMode.Zeros

        Dim encryptor As ICryptoTransform = cipher.CreateEncryptor(cipher.Key, cipher.IV)
        Dim memory As MemoryStream = New MemoryStream()
        Dim cryptoStream As CryptoStream = New CryptoStream(memory, encryptor, CryptoStreamMode.Write)
        Dim writer As StreamWriter = New StreamWriter(cryptoStream)

        writer.Write(plainText) ' Write all data to the stream.
        writer.Flush()
        cryptoStream.FlushFinalBlock()

        Dim output As Byte() = New Byte(memory.Length - 1) {}
        memory.Position = 0
        memory.Read(output, 0, memory.Length)
        Return output
    End Function

    ''' <summary>
    ''' Decrypts specified ciphertext using Rijndael symmetric key algorithm.
    ''' </summary>
    ''' <param name="cipherBytes">encrypted bytes to be decrypted</param>
    ''' <param name="key">secret key to be used when decrypting string</param>
    ''' <param name="iv">initialization vector to used when decrypting string</param>
    ''' <returns></returns>
    Private Shared Function DecryptFromBytes(ByVal cipherBytes As Byte(), ByVal key As String, ByVal iv As String) As String
        Dim cipher As RijndaelManaged = New RijndaelManaged()

        cipher.Padding = PaddingMode.Zeros

        cipher.Mode = CipherMode.CBC
        cipher.BlockSize = 128

        cipher.Key = System.Text.Encoding.UTF8.GetBytes(key)
        cipher.IV = HexToBytes(iv)

        Dim decryptor As ICryptoTransform = cipher.CreateDecryptor(cipher.Key, cipher.IV)
        Dim memory As MemoryStream = New MemoryStream(cipherBytes)
        Dim cryptoStream As CryptoStream = New CryptoStream(memory, decryptor, CryptoStreamMode.Read)
        Dim output As Byte() = New Byte(memory.Length) {}

        memory.Flush()
        memory.Position = 0

        Dim count As Integer = 0
        Dim read As Integer
        Do
            read = cryptoStream.Read(output, count, output.Length - count)
            count += read
        Loop While read > 0

        memory.Close()
        cryptoStream.Close()

        Return System.Text.Encoding.UTF8.GetString(output, 0, count).TrimEnd(ChrW(0), " "c)

    End Function

    ''' <summary>
    ''' Converts a hexadecimal-formatted representation of specified string value to its byte equivalent.
    ''' </summary>
    ''' <param name="hex">Hexadecimal-formatted value to be converted to a byte array.</param>
    ''' <returns>Byte representation of the specified string value.</returns>
    Private Shared Function HexToBytes(ByVal hex As String) As Byte()
        Dim length As Integer = hex.Length
        Dim output(hex.Length / 2 - 1) As Byte

        For index = 0 To length - 1 Step 2
            Dim pair As String = hex.Substring(index, 2)
            output(index / 2) = Convert.ToByte(pair, 16)
        Next

        Return output
    End Function

    ''' <summary>
    ''' Converts the specified byte array to a string, one character per byte.
    ''' </summary>
    ''' <param name="bytes"> Array to be converted to a string.</param>
    ''' <returns>String with one character for each byte.</returns>
    Private Shared Function BytesToString(ByVal bytes As Byte()) As String
        Dim text As String = String.Empty
        For index As Integer = 0 To bytes.Length - 1

            text += Convert.ToChar(bytes(index))

        Next

        Return text
    End Function

#End Region

    ''' <summary>
    ''' Returns a hexadecimal string representation of the specified byte array.
    ''' </summary>
    ''' <param name="bytes">Array to be converted to a string.</param>
    ''' <returns>Hexadecimal representation of the specified bytes.</returns>
    Public Shared Function BytesToHex(ByVal bytes() As Byte) As String

        Dim builder As New StringBuilder(bytes.Length * 2)

        For index = 0 To bytes.Length - 1
            builder.AppendFormat("{0:x2}", bytes(index))
        Next

        Return builder.ToString()

    End Function

    Public Shared Function GenerateHashId() As Object

        Dim seed As String = Guid.NewGuid.ToString

        Dim hasher = New SHA512CryptoServiceProvider()

        Return BitConverter.ToString(hasher.ComputeHash(Encoding.Default.GetBytes(seed))).Replace("-", String.Empty).ToLower

    End Function

End Class
