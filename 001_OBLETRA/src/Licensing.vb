Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Management
Imports System.Collections.Generic
Imports ElvaRia.Components.WMI

Public Class Permission

#Region " Licensing "

    ''' <summary>
    ''' Read CPU unique number
    ''' </summary>
    Private Shared ReadOnly Property CPU_ID As String
        Get
            ' WMI is WAY slow and only available on Windows 2000/XP/2003/Vista
            ' Since .Net 2.0/3.5 would require Vista as the minimum requirement for the client anyway, I use WMI
            ' for the machine code.
            Dim cpu As Win32_Processor = Win32_Processor.GetFirstProcessor
            Dim id As String = cpu.UniqueId
            If String.IsNullOrEmpty(id) Then
                id = cpu.ProcessorId
                If String.IsNullOrEmpty(id) Then
                    id = cpu.Name
                    If String.IsNullOrEmpty(id) Then
                        id = cpu.Manufacturer
                    End If
                    id &= cpu.MaxClockSpeed
                End If

            End If
            Return id
        End Get
    End Property

    Private Shared ReadOnly Property BIOS_ID As String
        Get
            Dim bios As Win32_BIOS = Win32_BIOS.CreateInstance
            Dim s As String = bios.Manufacturer & bios.SMBIOSBIOSVersion & bios.IdentificationCode & bios.SerialNumber & bios.Version
            Return s
        End Get
    End Property

    Private Shared ReadOnly Property Disk_ID As String
        Get
            Dim dd As Win32_DiskDrive = Win32_DiskDrive.CreateInstance
            Dim d As String = ""
            Try
                d = dd.Model & dd.Manufacturer & dd.Signature & dd.TotalHeads
            Catch ex As Exception
                d = dd.Model & dd.Manufacturer & dd.TotalHeads
            End Try

            Return d
        End Get
    End Property

    Private Shared ReadOnly Property Baseboard_ID As String
        Get
            Dim bb As Win32_BaseBoard = Win32_BaseBoard.CreateInstance

            Dim b As String = bb.Model & bb.Manufacturer & bb.Name & bb.Product & bb.SerialNumber

            Return b
        End Get
    End Property


    Private Shared ReadOnly Property VideoController_ID As String
        Get
            Dim vc As Win32_VideoController = Win32_VideoController.CreateInstance
            Dim v As String = vc.Name & vc.PNPDeviceID & vc.VideoProcessor

            Return v
        End Get
    End Property

    Private Shared ReadOnly Property NIC_ID As String
        Get

            Dim adapters As New List(Of String)()
            Dim deviceNames As New List(Of String)(Win32_NetworkAdapterConfiguration.GetIpEnabledDeviceNames(True))

            For Each adapter As String In deviceNames
                Dim nic As Win32_NetworkAdapterConfiguration = Win32_NetworkAdapterConfiguration.CreateInstanceBy(adapter)
                If Not String.IsNullOrEmpty(nic.MACAddress) Then
                    adapters.Add(nic.MACAddress)
                End If

            Next

            adapters.Sort()
            Return String.Join("", adapters.ToArray)
        End Get
    End Property


    Public Shared ReadOnly Property CurrentMachineCode() As Byte()
        Get
            Dim s As String = CPU_ID & BIOS_ID & Disk_ID

            'make into unicode byte array
            Dim b As Byte() = Encoding.Unicode.GetBytes(s)

            'hash and OK
            Dim sha As New SHA1CryptoServiceProvider
            Return sha.ComputeHash(b)
        End Get
    End Property

    ''' <summary>
    ''' Create public & private keys for client application
    ''' </summary>
    Public Shared Function CreateKeys() As String()
        Dim DSA As DSACryptoServiceProvider = New DSACryptoServiceProvider
        Return New String() {DSA.ToXmlString(False), DSA.ToXmlString(True)}
    End Function

    ''' <summary>
    ''' Create a license key.
    ''' </summary>
    ''' <param name="machineCode">Machine code</param>
    ''' <param name="privateKey">private key</param>
    Public Shared Function CreateLicenseKey(ByVal machineCode As Byte(), ByVal privateKey As String) As Byte()
        Dim DSA As DSACryptoServiceProvider = New DSACryptoServiceProvider
        DSA.FromXmlString(privateKey)

        Dim DSAFormatter As DSASignatureFormatter = New DSASignatureFormatter(DSA)
        DSAFormatter.SetHashAlgorithm("SHA1")
        Return DSAFormatter.CreateSignature(machineCode)
    End Function

    ''' <summary>
    ''' If invalid, an exception is thrown
    ''' Should be on the start-up of your program.
    ''' </summary>
    Public Shared Sub Validate()
        If Not IsValid() Then
            Throw New InvalidLicenseKeyException()
        End If
    End Sub

    ''' <summary>
    ''' Check if license key is valid
    ''' </summary>
    Public Shared Function IsValid() As Boolean
        Dim isValidLicense As Boolean = False
        Try
            If File.Exists(LicenseFilePath) Then
                Dim license() As Byte = File.ReadAllBytes(LicenseFilePath)

                'here is the trick. We only store the signature in the file and *embed* the machine hash!
                Dim DSA As DSACryptoServiceProvider = New DSACryptoServiceProvider
                DSA.FromXmlString(My.Resources.PublicKey)            'get the public key
                Dim formatter As DSASignatureDeformatter = New DSASignatureDeformatter(DSA)
                formatter.SetHashAlgorithm("SHA1")

                isValidLicense = formatter.VerifySignature(CurrentMachineCode, license)
            End If
            Return isValidLicense
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Save license key to a file
    ''' </summary>
    ''' <param name="license"></param>
    Public Shared Sub Activate(ByVal license() As Byte)

        Dim directoryPath As String = System.IO.Path.GetDirectoryName(LicenseFilePath)
        If Not System.IO.Directory.Exists(directoryPath) Then
            System.IO.Directory.CreateDirectory(directoryPath)
        End If

        If File.Exists(LicenseFilePath) Then
            File.SetAttributes(LicenseFilePath, FileAttributes.Normal)
        End If
        ' write license back to file
        File.WriteAllBytes(LicenseFilePath, license)

        ' Set attribute to hidden
        File.SetAttributes(LicenseFilePath, FileAttributes.Hidden Or FileAttributes.System)

    End Sub
    Public Shared Sub Deactivate()

        ' reset attributes
        If File.Exists(LicenseFilePath) Then
            File.SetAttributes(LicenseFilePath, FileAttributes.Normal)
            File.Delete(LicenseFilePath)
        End If
    End Sub

    Private Shared Function LicenseFilePath() As String
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ElvaRia\247\license.dat"
    End Function

#End Region



End Class

<Serializable()> Public Class InvalidLicenseKeyException
    Inherits Exception

    Public Sub New()
        MyBase.New("Invalid license key detected. Please use ElvaRia 24-7 Activator to activate this service.")
    End Sub

End Class
