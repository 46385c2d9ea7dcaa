Imports System.IO
Imports System.Security.Cryptography

Public Class Encryption


    Private Const encryptLength As Integer = 65536

    ' private key
    Private key() As Byte = New Byte(15) _
                   {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, _
                    11, 12, 13, 14, 15, 16}
    ' iv
    Private iv() As Byte = New Byte(15) _
                   {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, _
                    11, 12, 13, 14, 15, 16}

    ' rijndael
    Private crypto As New RijndaelManaged

    ' plain text file stream 
    Private fileStream As FileStream


    Private Function OpenFile(ByVal fileName As String) _
                   As System.IO.FileStream


        Return New FileStream(fileName, _
                FileMode.Open, FileAccess.ReadWrite)
    End Function


    Private Function ReadDataFromFile(ByVal fileStream As FileStream) _
                   As Byte()

        Dim reader As New BinaryReader(fileStream)

        Dim data() As Byte = reader.ReadBytes(encryptLength)

        If data.Length < encryptLength Then
            Return Nothing
        End If

        Return data
    End Function

    Private Function WriteDataToFile(ByVal fileStream As FileStream, _
                   ByRef data() As Byte) As Boolean

        Dim writer As New BinaryWriter(fileStream)

        writer.BaseStream.Seek(0, SeekOrigin.Begin)
        writer.Write(data, 0, encryptLength)

        If Not IsNothing(writer) Then writer.Close()

        Return True
    End Function
    Public Function EncryptData(ByVal data() As Byte) As Byte()


        Dim memoryStream As New MemoryStream
        crypto.Padding = PaddingMode.None

        Dim cryptoStream As New CryptoStream(memoryStream, _
               crypto.CreateEncryptor(key, iv), _
               CryptoStreamMode.Write)

        Dim writer As New BinaryWriter(cryptoStream)

        writer.Write(data)

        If Not IsNothing(writer) Then writer.Close()

        If Not IsNothing(memoryStream) Then memoryStream.Close()

        data = memoryStream.ToArray

        Return data
    End Function

    Public Function DecryptData(ByVal data() As Byte) As Byte()


        Dim memoryStream As New MemoryStream(data)
        crypto.Padding = PaddingMode.None

        Dim cryptoStream As New CryptoStream(memoryStream, _
               crypto.CreateDecryptor(key, iv), _
               CryptoStreamMode.Read)

        Dim reader As New BinaryReader(cryptoStream)


        data = reader.ReadBytes(data.Length)

        If Not IsNothing(memoryStream) Then memoryStream.Close()

        If Not IsNothing(cryptoStream) Then cryptoStream.Close()

        Return data
    End Function

    Public Function EncryptString(ByVal data() As Byte) As Byte()
        Dim memoryStream As New MemoryStream
        Dim des As New DESCryptoServiceProvider
        des.Padding = PaddingMode.None
        Dim desKey() As Byte = New Byte(7) {1, 2, 3, 4, 5, 6, 7, 8}
        Dim desIV() As Byte = New Byte(7) {1, 2, 3, 4, 5, 6, 7, 8}

        des.Padding = PaddingMode.Zeros
        Dim cryptoStream As New CryptoStream(memoryStream, _
               des.CreateEncryptor(desKey, desIV), _
               CryptoStreamMode.Write)

        Dim writer As New BinaryWriter(cryptoStream)

        writer.Write(data)

        writer.Close()
        memoryStream.Close()


        data = memoryStream.ToArray

        Return data

    End Function

    Public Function DecryptString(ByVal data() As Byte) As Byte()
        Dim memoryStream As New MemoryStream(data)
        Dim des As New DESCryptoServiceProvider
        des.Padding = PaddingMode.None
        Dim key() As Byte = New Byte(7) {1, 2, 3, 4, 5, 6, 7, 8}
        Dim iv() As Byte = New Byte(7) {1, 2, 3, 4, 5, 6, 7, 8}

        des.Padding = PaddingMode.Zeros
        Dim cryptoStream As New CryptoStream(memoryStream, _
              des.CreateDecryptor(key, iv), _
              CryptoStreamMode.Read)

        Dim reader As New BinaryReader(cryptoStream)

        data = reader.ReadBytes(data.Length)

        memoryStream.Close()
        cryptoStream.Close()

        Return data
    End Function

    Public Shared Function SimpleDecrypt(ByVal str As Byte()) As String
        Dim e As New Encryption
        Dim arrDecryptedBytes() As Byte = e.DecryptString(str)
        Dim strDecryptedText As String = ""

        Dim charArr() As Char = System.Text.Encoding.ASCII.GetString(arrDecryptedBytes).ToCharArray
        For i As Integer = 0 To charArr.Length - 1
            If charArr(i) <> Chr(0) Then
                strDecryptedText &= charArr(i).ToString
            End If
        Next

        Return strDecryptedText
    End Function


    ''' <summary>
    ''' Encrypts the first 64 KB of the file in place; a shorter file is left as it is.
    ''' </summary>
    Public Sub EncryptFile(ByVal fileName As String)
        fileStream = OpenFile(fileName)
        Try
            Dim data() As Byte = ReadDataFromFile(fileStream)
            If Not IsNothing(data) Then WriteDataToFile(fileStream, EncryptData(data))
        Finally
            fileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reverses EncryptFile in place.
    ''' </summary>
    Public Sub DecryptFile(ByVal fileName As String)
        fileStream = OpenFile(fileName)
        Try
            Dim data() As Byte = ReadDataFromFile(fileStream)
            If Not IsNothing(data) Then WriteDataToFile(fileStream, DecryptData(data))
        Finally
            fileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lower-case hex MD5 of the UTF-8 text.
    ''' </summary>
    Public Shared Function MD5Encrypt(ByVal text As String) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Shared Function SimpleEncrypt(ByVal str As String) As Byte()
        Dim e As New Encryption
        Dim arrDecryptedBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(str)

        arrDecryptedBytes = e.EncryptString(arrDecryptedBytes)

        Return arrDecryptedBytes
    End Function
End Class
