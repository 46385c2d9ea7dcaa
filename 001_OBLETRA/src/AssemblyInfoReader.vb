Imports System.Reflection
Imports System.IO

Public Class AssemblyInfoReader
    Implements IAssemblyInfo
    ''' <summary>
    ''' Filename of the PE to be load info
    ''' </summary>
    Private _binaryFilePath As String

    ''' <summary>
    ''' Hold a reference of the assembly of the PE to be load info
    ''' </summary>
    Private _assembly As Assembly

    ''' <summary>
    ''' Get the full path of the assembly
    ''' </summary>
    Public ReadOnly Property AssemblyLocation() As String Implements IAssemblyInfo.AssemblyLocation
        Get
            Return GetAssemblyLocation()
        End Get
    End Property

    Public ReadOnly Property AssemblyTitle() As String Implements IAssemblyInfo.AssemblyTitle
        Get
            Return GetAssemblyTitle()
        End Get
    End Property

    Public ReadOnly Property AssemblyDescription() As String Implements IAssemblyInfo.AssemblyDescription
        Get
            Return GetAssemblyDescription()
        End Get
    End Property

    Public ReadOnly Property AssemblyCompany() As String Implements IAssemblyInfo.AssemblyCompany
        Get
            Return GetAssemblyCompany()
        End Get
    End Property

    Public ReadOnly Property AssemblyProduct() As String Implements IAssemblyInfo.AssemblyProduct
        Get
            Return GetAssemblyProduct()
        End Get
    End Property

    Public ReadOnly Property AssemblyCopyright() As String Implements IAssemblyInfo.AssemblyCopyright
        Get
            Return GetAssemblyCopyRight()
        End Get
    End Property

    Public ReadOnly Property AssemblyTrademark() As String Implements IAssemblyInfo.AssemblyTrademark
        Get
            Return GetAssemblyTradeMark()
        End Get
    End Property

    Public ReadOnly Property AssemblyConfiguration() As String Implements IAssemblyInfo.AssemblyConfiguration
        Get
            Return GetAssemblyConfiguration()
        End Get
    End Property

    Public ReadOnly Property AssemblyVersion() As String Implements IAssemblyInfo.AssemblyVersion
        Get
            Return GetAssemblyVersion()
        End Get
    End Property

    Public ReadOnly Property AssemblyInfo() As String Implements IAssemblyInfo.AssemblyInfo
        Get
            If Not File.Exists(_binaryFilePath) Then
                Return ""
            End If

            Dim sb As New System.Text.StringBuilder
            sb.Append("AssemblyConfiguration:".PadRight(30) & AssemblyConfiguration & vbCrLf)
            sb.Append("Location:".PadRight(30) & AssemblyLocation & vbCrLf)
            sb.Append("Title:".PadRight(30) & AssemblyTitle & vbCrLf)
            sb.Append("Description:".PadRight(30) & AssemblyDescription & vbCrLf)
            sb.Append("Company:".PadRight(30) & AssemblyCompany & vbCrLf)
            sb.Append("Product:".PadRight(30) & AssemblyProduct & vbCrLf)
            sb.Append("Copyright:".PadRight(30) & AssemblyCopyright & vbCrLf)
            sb.Append("AssemblyTrademark:".PadRight(30) & AssemblyTrademark & vbCrLf)
            sb.Append("AssemblyVersion:".PadRight(30) & AssemblyVersion)
            Return sb.ToString()
        End Get
    End Property

    Public Sub New(ByVal binaryFilePath As String)
        _binaryFilePath = binaryFilePath
        LoadAssembly()
    End Sub

    Private Sub LoadAssembly()
        If Not File.Exists(_binaryFilePath) Then
            Return
        End If
        _assembly = Assembly.LoadFrom(_binaryFilePath)
    End Sub

    Private Function GetAssemblyLocation() As String
        Try
            Return _assembly.Location
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyTitle() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyTitleAttribute).Title
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyDescription() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyDescriptionAttribute).Description
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyCompany() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyCompanyAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyCompanyAttribute).Company
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyProduct() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyProductAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyProductAttribute).Product
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyCopyRight() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyCopyrightAttribute).Copyright
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyTradeMark() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyTrademarkAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyTrademarkAttribute).Trademark
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyConfiguration() As String
        Try
            Dim attributes() As Object = _assembly.GetCustomAttributes(GetType(AssemblyConfigurationAttribute), False)
            If IsNothing(attributes) OrElse attributes.Length = 0 Then
                Return ""
            Else
                Return CType(attributes(0), AssemblyConfigurationAttribute).Configuration
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAssemblyVersion() As String
        Try
            Return _assembly.GetName.Version.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
