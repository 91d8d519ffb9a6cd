''' <summary>
''' Holds a set of conversion switches and a symmetric string cipher. ConversionOptions is a plain
''' holder of nine Boolean flags and three ReportOptions2 values, each reached through a Get/Set
''' pair, and only the first flag is True after construction. CipherHelper encrypts strings with
''' RijndaelManaged in CBC mode with zero padding and returns Base64 text. It picks either a fixed
''' key or one built from the machine name. DecryptString must be given the same two flags that
''' EncryptString was given, so that the same key and the same URL decoding are used. The
''' machine-name key is built once and then kept in a shared field.
''' </summary>
Public NotInheritable Class ConversionOptions
    ''' <summary>
    ''' Nine independent switches with no checks or links between them. After the constructor runs,
    ''' only _flag1 is True.
    ''' </summary>
    Private _flag1 As Boolean
    Private _flag2 As Boolean
    Private _flag3 As Boolean
    Private _flag4 As Boolean
    Private _flag5 As Boolean
    Private _flag6 As Boolean
    Private _flag7 As Boolean
    Private _flag8 As Boolean
    Private _flag9 As Boolean
    ''' <summary>
    ''' Three optional values that stay Nothing until a setter is called, so any reader has to allow
    ''' for Nothing.
    ''' </summary>
    Private _option1 As ReportOptions2
    Private _option2 As ReportOptions2
    Private _option3 As ReportOptions2

    Public Sub New()
        SetFlag1(True)
        SetFlag2(False)
        SetFlag3(False)
        SetFlag4(False)
        SetFlag5(False)
        SetFlag6(False)
        SetFlag7(False)
        SetFlag8(False)
        SetFlag9(False)
        SetOption1(Nothing)
        SetOption2(Nothing)
        SetOption3(Nothing)
    End Sub

    Public Function GetFlag1() As Boolean
        Return _flag1
    End Function

    Public Sub SetFlag1(ByVal value As Boolean)
        _flag1 = value
    End Sub


    Public Function GetFlag2() As Boolean
        Return _flag2
    End Function

    Public Sub SetFlag2(ByVal value As Boolean)
        _flag2 = value
    End Sub


    Public Function GetFlag3() As Boolean
        Return _flag3
    End Function

    Public Sub SetFlag3(ByVal value As Boolean)
        _flag3 = value
    End Sub


    Public Function GetFlag4() As Boolean
        Return _flag4
    End Function

    Public Sub SetFlag4(ByVal value As Boolean)
        _flag4 = value
    End Sub


    Public Function GetFlag5() As Boolean
        Return _flag5
    End Function

    Public Sub SetFlag5(ByVal value As Boolean)
        _flag5 = value
    End Sub


    Public Function GetFlag6() As Boolean
        Return _flag6
    End Function

    Public Sub SetFlag6(ByVal value As Boolean)
        _flag6 = value
    End Sub


    Public Function GetFlag7() As Boolean
        Return _flag7
    End Function

    Public Sub SetFlag7(ByVal value As Boolean)
        _flag7 = value
    End Sub


    Public Function GetFlag8() As Boolean
        Return _flag8
    End Function

    Public Sub SetFlag8(ByVal value As Boolean)
        _flag8 = value
    End Sub


    Public Function GetFlag9() As Boolean
        Return _flag9
    End Function

    Public Sub SetFlag9(ByVal value As Boolean)
        _flag9 = value
    End Sub

    Public Function GetOption1() As ReportOptions2
        Return _option1
    End Function

    Public Sub SetOption1(ByVal value As ReportOptions2)
        _option1 = value
    End Sub

    Public Function GetOption2() As ReportOptions2
        Return _option2
    End Function

    Public Sub SetOption2(ByVal value As ReportOptions2)
        _option2 = value
    End Sub

    Public Function GetOption3() As ReportOptions2
        Return _option3
    End Function

    Public Sub SetOption3(ByVal value As ReportOptions2)
        _option3 = value
    End Sub
End Class

Friend NotInheritable Class CipherHelper
    ''' <summary>
    ''' Cache for getMachineName. An empty value means the key has not been built yet, so the first
    ''' call fills it and later calls reuse it.
    ''' </summary>
    Private Shared _machineName As String = String.Empty

    ''' <summary>
    ''' Appends spaces until the length is a multiple of padLength. For example, "abc" with 8
    ''' becomes "abc" plus five spaces, which is 8 characters. An empty string is returned unchanged
    ''' because 0 Mod n is 0, and a padLength of 0 throws a DivideByZeroException from Mod.
    ''' </summary>
    Friend Shared Function PadToBlockSize(ByVal str1 As String, ByVal padLength As Integer) As String
        Dim paddedString As String = str1

        While paddedString.Length Mod padLength <> 0
            paddedString = paddedString & " "
        End While

        Return paddedString
    End Function

    ''' <summary>
    ''' Removes spaces from the machine name, appends a fixed suffix and keeps the first 16
    ''' characters. For example, "MY PC" gives "MYPC" followed by the first 12 characters of the
    ''' suffix. The key therefore stays the same only while the machine name stays the same.
    ''' </summary>
    Private Shared Function getMachineName() As String
        Dim returnValue As String

        If _machineName <> String.Empty Then
            returnValue = _machineName
        Else
            _machineName = (System.Environment.MachineName.Replace(" ", String.Empty) & "advantagedataIntegrationService").Substring(0, 16)
            returnValue = _machineName
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' When urlEncodeOutput is True, the fixed key is always used and useMachineNameAsKey is
    ''' ignored. The input is also padded with spaces to a multiple of 128 characters, and the
    ''' Base64 result is URL-encoded. Otherwise the key is chosen by useMachineNameAsKey and the
    ''' Base64 text is returned as it is.
    ''' </summary>
    Friend Shared Function EncryptString(ByVal input As String, ByVal urlEncodeOutput As Boolean, ByVal useMachineNameAsKey As Boolean) As String
        Dim returnValue As String = String.Empty
        Dim key As String = String.Empty

        If urlEncodeOutput Then
            key = "advantagedataIntegrationService"
            input = PadToBlockSize(input, 128)
        Else
            If useMachineNameAsKey Then
                key = getMachineName()
            Else
                key = "advantagedataIntegrationService"
            End If

        End If

        ' The same fixed initialization vector string is passed on every call, so equal inputs
        ' under the same key always give equal output.
        Dim result As String = Convert.ToBase64String(EncryptStringRijndaelManaged(input, key, "intializationVector"))

        If urlEncodeOutput Then
            returnValue = System.Net.WebUtility.UrlEncode(result)
        Else
            returnValue = result
        End If


        Return returnValue
    End Function

    ''' <summary>
    ''' Mirrors EncryptString's key choice and undoes the URL encoding only when urlEncodeOutput is
    ''' True. Trailing spaces added by PadToBlockSize during encryption are not removed here, so
    ''' they come back in the result.
    ''' </summary>
    Friend Shared Function DecryptString(ByVal input As String, ByVal urlEncodeOutput As Boolean, ByVal useMachineNameAsKey As Boolean) As String
        Dim returnValue As String = String.Empty
        Dim urlDecoded As String = String.Empty
        Dim key As String = String.Empty

        If urlEncodeOutput Then
            urlDecoded = System.Net.WebUtility.UrlDecode(input)
            key = "advantagedataIntegrationService"
        Else
            urlDecoded = input
            If useMachineNameAsKey Then
                key = getMachineName()
            Else
                key = "advantagedataIntegrationService"
            End If

        End If

        returnValue = DecryptStringRijndaelManaged(Convert.FromBase64String(urlDecoded), key, "intializationVector")

        Return returnValue
    End Function

    ''' <summary>
    ''' The key is the UTF-8 bytes of the key string. The initialization vector is parsed as
    ''' hexadecimal by ConvertHexStringToByteArray.
    ''' </summary>
    Private Shared Function EncryptStringRijndaelManaged(ByVal toEncrypt As String, ByVal key As String, ByVal initializationVector As String) As Byte()
        Dim rm As New System.Security.Cryptography.RijndaelManaged()

        rm.Padding = System.Security.Cryptography.PaddingMode.Zeros
        rm.Mode = System.Security.Cryptography.CipherMode.CBC
        rm.BlockSize = 128

        rm.Key = System.Text.Encoding.UTF8.GetBytes(key)
        rm.IV = ConvertHexStringToByteArray(initializationVector)
        rm.Padding = System.Security.Cryptography.PaddingMode.Zeros

        Dim encryptor As System.Security.Cryptography.ICryptoTransform = rm.CreateEncryptor(rm.Key, rm.IV)

        Dim encryptedToByte As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(encryptedToByte, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        Dim streamWriter As New System.IO.StreamWriter(cryptoStream)

        streamWriter.Write(toEncrypt)
        ' Flushing the writer first pushes its buffered characters into the CryptoStream.
        ' FlushFinalBlock then writes the last block padded with zeros; without it, the final
        ' partial block would be missing from the output.
        streamWriter.Flush()
        cryptoStream.FlushFinalBlock()

        Dim returnValue As Byte()
        ' VB array bounds are inclusive, so Length - 1 gives exactly one byte per byte of
        ' ciphertext.
        ReDim returnValue(encryptedToByte.Length - 1)

        encryptedToByte.Position = 0
        encryptedToByte.Read(returnValue, 0, encryptedToByte.Length)

        Return returnValue
    End Function

    ''' <summary>
    ''' Zero padding is not stripped by the CryptoStream, so the plaintext comes out as long as the
    ''' ciphertext. Any trailing zero bytes are removed after the bytes are decoded to text.
    ''' </summary>
    Private Shared Function DecryptStringRijndaelManaged(ByVal toDecrypt As Byte(), ByVal key As String, ByVal initializationVector As String) As String

        Dim rm As New System.Security.Cryptography.RijndaelManaged()

        rm.Padding = System.Security.Cryptography.PaddingMode.Zeros
        rm.Mode = System.Security.Cryptography.CipherMode.CBC
        rm.BlockSize = 128

        rm.Key = System.Text.Encoding.UTF8.GetBytes(key)
        rm.IV = ConvertHexStringToByteArray(initializationVector)

        Dim decrypter As System.Security.Cryptography.ICryptoTransform = rm.CreateDecryptor(rm.Key, rm.IV)
        Dim msDecrypt As System.IO.MemoryStream = New System.IO.MemoryStream(toDecrypt)
        Dim csDecrypt As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(msDecrypt, decrypter, System.Security.Cryptography.CryptoStreamMode.Read)

        ' The declared upper bound is msDecrypt.Length, so the buffer is one byte longer than the
        ' ciphertext. Only decryptedByteCount bytes are decoded afterwards.
        Dim decryptedData As Byte() = New Byte(msDecrypt.Length) {}

        msDecrypt.Flush()
        msDecrypt.Position = 0

        Dim decryptedByteCount As Integer = csDecrypt.Read(decryptedData, 0, msDecrypt.Length)

        msDecrypt.Close()
        csDecrypt.Close()

        ' Removes every null character, both the zero padding and any nulls that were in the
        ' original text.
        Dim returnValue As String = System.Text.Encoding.UTF8.GetString(decryptedData, 0, decryptedByteCount).Replace(vbNullChar, String.Empty)

        Return returnValue
    End Function

    ''' <summary>
    ''' Reads two characters at a time as a base-16 byte, so "0aff" becomes {10, 255}. A non-hex
    ''' pair makes Convert.ToByte throw a FormatException.
    ''' </summary>
    Private Shared Function ConvertHexStringToByteArray(ByVal hexString As String) As Byte()
        Dim length As Integer = hexString.Length
        Dim HexAsBytes() As Byte = New Byte((length / 2) - 1) {}
        Dim index As Integer

        For index = 0 To length - 1 Step 2
            Dim byteValue As String = hexString.Substring(index, 2)
            HexAsBytes(CInt(index / 2)) = Convert.ToByte(byteValue, 16)
        Next

        Return HexAsBytes
    End Function

    ''' <summary>
    ''' Despite its name, this maps each byte to the character with that code, one character per
    ''' byte. For example, {72, 105} gives "Hi".
    ''' </summary>
    Private Shared Function ConvertByteArrayToHexString(ByVal data() As Byte) As String
        Dim returnValue As String = String.Empty
        Dim index As Integer

        For index = 0 To data.Length - 1
            returnValue = returnValue & Convert.ToChar(data(index))
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Writes two lowercase hex digits per byte. For example, {10, 255} gives "0aff", and an empty
    ''' array gives an empty string.
    ''' </summary>
    Public Shared Function BytesToHex(ByVal bytes As Byte()) As String
        Dim value As New Text.StringBuilder(bytes.Length * 2)
        Dim x As Integer

        For x = 0 To bytes.Length - 1
            value.AppendFormat("{0:x2}", bytes(x))
        Next

        Return value.ToString()
    End Function

    ''' <summary>
    ''' Hashes the text of a new GUID with SHA-512 and returns 128 lowercase hex characters with the
    ''' dashes removed. The value is a String even though the declared type is Object.
    ''' </summary>
    Public Shared Function CreateRandomHash() As Object
        Dim temp As String = Guid.NewGuid().ToString()

        Return BitConverter.ToString(New System.Security.Cryptography.SHA512CryptoServiceProvider().ComputeHash(System.Text.Encoding.Default.GetBytes(temp))).Replace("-", String.Empty).ToLower
    End Function
End Class
