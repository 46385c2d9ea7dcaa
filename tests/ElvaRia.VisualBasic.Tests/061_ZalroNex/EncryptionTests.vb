Imports System.IO
Imports Xunit
Imports ZalroNex

Namespace ZalroNexTests

    Public Class EncryptionTests

        <Fact>
        Public Sub EncryptFileScramblesFirst64KbInPlaceAndDecryptFileRestoresIt()
            Dim path = System.IO.Path.GetTempFileName()
            Try
                Dim plain(70000) As Byte
                For i = 0 To plain.Length - 1
                    plain(i) = CByte(i Mod 251)
                Next
                File.WriteAllBytes(path, plain)

                Dim crypto As New Encryption()
                crypto.EncryptFile(path)
                Dim encrypted = File.ReadAllBytes(path)
                Assert.Equal(plain.Length, encrypted.Length)
                Assert.NotEqual(plain.Take(65536), encrypted.Take(65536))
                Assert.Equal(plain.Skip(65536), encrypted.Skip(65536))
                Assert.Equal(plain.Take(65536), crypto.DecryptData(encrypted.Take(65536).ToArray()))

                crypto.DecryptFile(path)
                Assert.Equal(plain, File.ReadAllBytes(path))

                File.WriteAllBytes(path, {1, 2, 3})
                crypto.EncryptFile(path)
                Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(path))
            Finally
                File.Delete(path)
            End Try
        End Sub

        <Fact>
        Public Sub MD5EncryptGivesHexDigest()
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Encryption.MD5Encrypt("abc"))
        End Sub

    End Class

End Namespace
