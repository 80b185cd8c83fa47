Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Reads the licence file of the licensed type beside its assembly, checks its signature with
    ''' the key from the string table and then reads its options. Nothing means refused, and
    ''' LicenseManager.Validate then throws a LicenseException. This must never throw: GetLicense
    ''' would leave _isChecking set and every later check would pass.
    ''' </summary>
    Friend Function ValidateLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean,
                                    ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal text1 As String, ByVal text2 As String,
                                    ByVal state As Object, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean) As License
        Try
            Dim fileName As String = Path.Combine(GetLicenseDirectory(context), type.Assembly.GetName().Name)
            Dim stored As String = ReadLicenseFileSafe(fileName, type.FullName)
            If stored.Length > 0 Then
                Dim signed As Byte() = Convert.FromBase64String(stored)
                Dim input As New KeyValidationInput()
                If input.VerifySignedData(signed) AndAlso input.Validate(signed) Then
                    CurrentLicense = input
                    IsActivated = True
                    _isLicensed = True
                    Return New RuntimeLicense(Me, stored)
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The folder of the licensed assembly: from the designer's type resolution service when the
    ''' context has one, otherwise from the assembly's location.
    ''' </summary>
    Friend Shared Function GetLicenseDirectory(ByVal context As LicenseContext) As String
        Dim licensed As Reflection.Assembly = GetType(ActivationLicenseProvider).Assembly
        If context IsNot Nothing Then
            Dim resolver As ITypeResolutionService = TryCast(context.GetService(GetType(ITypeResolutionService)), ITypeResolutionService)
            If resolver IsNot Nothing AndAlso resolver.GetPathOfAssembly(licensed.GetName()) IsNot Nothing Then
                Return Path.GetDirectoryName(resolver.GetPathOfAssembly(licensed.GetName()))
            End If
        End If
        Return Path.GetDirectoryName(licensed.Location)
    End Function

    ''' <summary>
    ''' Upper-case hex of the hash of the text's UTF-16 bytes.
    ''' </summary>
    Friend Shared Function TransformKey(ByVal text As String) As String
        Return BitConverter.ToString(ResourceStrings.StringTable.TransformBytes(System.Text.Encoding.Unicode.GetBytes(text))).Replace("-", "")
    End Function

    ''' <summary>
    ''' Withdraws the licence; Terminate also stops the refresh timer.
    ''' </summary>
    Friend Shared Sub ShutDown(ByVal Terminate As Boolean)
        _isLicensed = False
        IsActivated = False
        CurrentLicense = Nothing
        If Terminate AndAlso _refreshTimer IsNot Nothing Then _refreshTimer.Stop()
    End Sub

    Friend Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

    Friend Class RuntimeLicense
        Inherits License

        Private ReadOnly m_Key As String

        Public Sub New(ByVal provider As LicenseProvider, ByVal key As String)
            m_Key = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return m_Key
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' An RSA public key read from its XML form, for checking SHA-1 signatures.
    ''' </summary>
    Friend Class LicenseMode
        Private ReadOnly m_Rsa As RSACryptoServiceProvider

        Public Sub New(ByVal keySize As Integer)
            m_Rsa = New RSACryptoServiceProvider(keySize)
        End Sub

        Public Sub FromXmlString(ByVal xml As String)
            m_Rsa.FromXmlString(xml)
        End Sub

        Public Function VerifySignature(ByVal data As Byte(), ByVal signature As Byte()) As Boolean
            Return m_Rsa.VerifyData(data, "SHA1", signature)
        End Function
    End Class

    ''' <summary>
    ''' The start of IP_ADAPTER_INFO, up to the adapter's address.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Friend Structure AdapterBuffer
        Public [Next] As IntPtr
        Public ComboIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
        Public Description As String
        Public AddressLength As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public Address As Byte()
    End Structure

End Class
End Namespace
