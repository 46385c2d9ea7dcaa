Imports System.IO
Imports OBLETRA
Imports Xunit

Namespace OBLETRATests

    ''' <summary>The 24-7 licence check stays in force: no licence file, or any file, is refused.</summary>
    Public Class LicensingTests

        Private Shared ReadOnly LicenseFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia", "247", "license.dat")

        <Fact>
        Public Sub MissingOrAnyLicenceFileIsRefused()
            Permission.Deactivate()
            Assert.False(File.Exists(LicenseFile))
            Assert.False(Permission.IsValid())
            Assert.Throws(Of InvalidLicenseKeyException)(Sub() Permission.Validate())

            Permission.Activate(New Byte() {1, 2, 3, 4})
            Try
                Assert.Equal(New Byte() {1, 2, 3, 4}, File.ReadAllBytes(LicenseFile))
                Assert.False(Permission.IsValid())
                Assert.Throws(Of InvalidLicenseKeyException)(Sub() Permission.Validate())
            Finally
                Permission.Deactivate()
            End Try
            Assert.False(File.Exists(LicenseFile))
        End Sub

        ''' <summary>The machine code is built from 002's WMI wrappers, whose lookups Mono does not implement.</summary>
        <Fact>
        Public Sub MachineCodeComesFromWmiLookups()
            Assert.Throws(Of NotImplementedException)(Function() Permission.CurrentMachineCode)
        End Sub

    End Class

End Namespace
