Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Text

Namespace Licensing
Partial Friend Class FloatingLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Reads the licence key stored for the licensed type and checks it against the key expected
    ''' for this machine (ValidateLicense). Nothing means refused. This must never throw:
    ''' GetLicense would leave _licenseBusy set and every later check would pass.
    ''' </summary>
    Friend Function CheckLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean,
                                 ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal text1 As String, ByVal text2 As String,
                                 ByVal state As Object, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean) As License
        Try
            Dim request As New LicenseCheckRequest()
            request.LicenseKey = ReadLicenseFromFolder(ResolveAssemblyDirectory(context), type.FullName)
            Dim s1, mac, s3, disk, s0, s5 As Boolean
            If request.LicenseKey.Length >= 29 AndAlso ValidateLicense(request.AllowedMismatches, request, s1, mac, s3, disk, s0, s5) Then
                CurrentStatus = request
                Return New ProvidedLicense(Me, request.LicenseKey)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The folder that holds the licence files: the folder of this assembly.
    ''' </summary>
    Friend Shared Function GetLicenseDirectory(ByVal designMode As Boolean) As String
        Return ResolveAssemblyDirectory(Nothing)
    End Function

    ''' <summary>
    ''' The licence text stored for name in folder, or "" when there is none.
    ''' </summary>
    Friend Shared Function ReadLicenseFromFolder(ByVal folder As String, ByVal name As String) As String
        Try
            Return ReadStreamText(Path.Combine(folder, name), name)
        Catch
            Return ""
        End Try
    End Function

    Friend Shared Sub WriteLicenseToFolder(ByVal folder As String, ByVal name As String, ByVal text As String)
        Try
            WriteStreamBytes(text, Path.Combine(folder, name), name)
        Catch
        End Try
    End Sub

    Friend Shared Sub ShowMessage(ByVal message As String)
        Console.Error.WriteLine(message)
    End Sub

    Friend Shared Function GetCurrentProcessHandle() As IntPtr
        Return GetCurrentProcess()
    End Function

    ''' <summary>
    ''' The key a licence must match: six 4-character segments built from this machine's
    ''' identifiers. The layout is not part of this build, so the keys are empty and
    ''' ValidateLicense refuses at its length check.
    ''' </summary>
    Friend Shared Function BuildExpectedKey(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return String.Empty
    End Function

    Friend Shared Function BuildExpectedKeyV3(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return String.Empty
    End Function

    Friend Shared Function BuildExpectedKeyV2(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' The table string that ValidateLicense never accepts as a key.
    ''' </summary>
    Friend Shared Function GetFallbackKey() As String
        Return StringResources.StringTable.GetString(74002)
    End Function

    Friend Shared Function GetHardwareId(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return BuildExpectedKey(s1, mac, s3, disk, s0, s5, current)
    End Function

    Friend Shared Function GetCustomerHardwareId(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return BuildExpectedKeyV3(s1, mac, s3, disk, s0, s5, current)
    End Function

    Friend Shared Function GetCompanyHardwareId(ByVal s1 As Boolean, ByVal mac As Boolean, ByVal s3 As Boolean, ByVal disk As Boolean, ByVal s0 As Boolean, ByVal s5 As Boolean, ByVal current As Boolean) As String
        Return BuildExpectedKeyV2(s1, mac, s3, disk, s0, s5, current)
    End Function

    Friend Shared Function GetHardwareIdOverride() As String
        Return GetFallbackKey()
    End Function

    Friend Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

    Friend Class ProvidedLicense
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
    ''' A stored licence record, kept encrypted: identity, encoded path, revision and last use.
    ''' </summary>
    Friend Class LicenseData
        Friend Identity As String = ""
        Friend EncodedPath As String = ""
        Friend Revision As Integer
        Friend LastUsedTime As Date

        Friend Function LoadFromEncrypted(ByVal text As String, ByVal key As Byte(), ByVal iv As Byte()) As Boolean
            Dim algorithm As SymmetricAlgorithm = StringResources.StringTable.CreateSymmetricAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Dim data As Byte() = Convert.FromBase64String(text)
            Dim parts As String() = Encoding.Unicode.GetString(algorithm.CreateDecryptor(key, iv).TransformFinalBlock(data, 0, data.Length)).Split("|"c)
            If parts.Length <> 4 Then Return False
            Identity = parts(0)
            EncodedPath = parts(1)
            Revision = Convert.ToInt32(parts(2))
            LastUsedTime = New Date(Convert.ToInt64(parts(3)))
            Return True
        End Function

        Friend Function ToEncryptedString(ByVal key As Byte(), ByVal iv As Byte()) As String
            Dim algorithm As SymmetricAlgorithm = StringResources.StringTable.CreateSymmetricAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Dim data As Byte() = Encoding.Unicode.GetBytes(String.Join("|", Identity, EncodedPath, Revision, LastUsedTime.Ticks))
            Return Convert.ToBase64String(algorithm.CreateEncryptor(key, iv).TransformFinalBlock(data, 0, data.Length))
        End Function
    End Class

    ''' <summary>
    ''' The options of a licence check. ParseLicense fills the numbered fields from a signed
    ''' licence; the named ones are what the checks read.
    ''' </summary>
    Partial Friend Class LicenseCheckRequest
        Friend LicenseKey As String = ""
        Friend AllowedMismatches As Integer
        Friend CheckSegment0, CheckSegment1, CheckSegment3, CheckSegment5, CheckMacAddress, CheckDiskId As Boolean
        Friend ShowServerErrorMessage, ShowUserExceededMessage, ShowServerTimeoutMessage, ShowExpirationMessage, ShowTrialExpiredMessage As Boolean
        Friend ServerErrorMessage, UserExceededMessage, ServerTimeoutMessage, ExpirationMessage, TrialExpiredMessage As String
        Friend TerminateOnError, CloseApplication, UseUsageLimit, IsFullVersion As Boolean
        Friend ServiceUrl As String = ""
        Friend FloatingServiceUrl As String = ""
        Friend ExpirationDate As Date

        Friend Dictionary As New ArrayList
        Friend Routing As New Hashtable
        Friend Flag0, Flag1, Flag4, Flag5, Flag6, Flag7, Flag8, Flag9, Flag10, Flag11, Flag12, Flag13, Flag14, Flag16, Flag17, Flag18, Flag19, Flag21 As Boolean
        Friend Flag26, Flag27, Flag29, Flag31, Flag33, Flag35, Flag37, Flag39, Flag40, Flag41, Flag42, Flag43, Flag44, Flag45, Flag46, Flag47 As Boolean
        Friend Flag48, Flag49, Flag50, Flag51, Flag52, Flag53, Flag54, Flag55, Flag67 As Boolean
        Friend Text2, Text3, Text15, Text20, Text23, Text56, Text57, Text58, Text59, Text60, Text61, Text62, Text63, Text64, Text65, Text66, Text69, Text70 As String
        Friend Number22, Number24, Number25, Number28, Number32, Number34, Number36, Number38, Number68 As Integer
        Friend Date30 As Date

        Friend Shared Function VerifySignature(ByVal data As Byte()) As Boolean
            Return VerifyLicenseData(data)
        End Function

        Friend Shared Function VerifyServiceSignature(ByVal data As Byte()) As Boolean
            Return VerifyLicenseData(data)
        End Function

        ''' <summary>
        ''' The block at position: a length byte and that many bytes. position moves past both.
        ''' </summary>
        Friend Shared Function ReadByteArrayValue(ByRef position As Integer, ByVal data As Byte()) As Byte()
            Dim value(data(position) - 1) As Byte
            Array.Copy(data, position + 1, value, 0, value.Length)
            position += 1 + value.Length
            Return value
        End Function
    End Class

    ''' <summary>
    ''' An RSA key given by its parts; OmMMVK0H7Y checks a SHA-1 signature with it.
    ''' </summary>
    Friend Class RsaKeyParams
        Friend Modulus, Exponent, D, P, Q, DP, DQ, InverseQ As BigIntegerValue

        Public Sub New(ByVal keySize As Integer)
        End Sub

        Friend Function OmMMVK0H7Y(ByVal data As Byte(), ByVal signature As Byte()) As Boolean
            Using rsa As New RSACryptoServiceProvider()
                rsa.ImportParameters(New RSAParameters With {.Modulus = Modulus.Bytes, .Exponent = Exponent.Bytes})
                Return rsa.VerifyData(data, "SHA1", signature)
            End Using
        End Function
    End Class

    Friend Class BigIntegerValue
        Friend ReadOnly Bytes As Byte()

        Public Sub New(ByVal value As Byte())
            Bytes = value
        End Sub
    End Class

    ''' <summary>
    ''' The start of IP_ADAPTER_INFO, up to the adapter's address: RsUMxXlHZS is its length and
    ''' AsIMk9ZxMx its bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Friend Structure AddressBlock
        Public [Next] As IntPtr
        Public ComboIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
        Public Description As String
        Public RsUMxXlHZS As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public AsIMk9ZxMx As Byte()
    End Structure

    ''' <summary>
    ''' The floating-licence server's contract.
    ''' </summary>
    <ServiceContract()>
    Friend Interface ILicenseService
        <OperationContract()>
        Function RequestLicense(ByVal request As Byte()) As Byte()
        <OperationContract()>
        Function SendRequest(ByVal request As Byte()) As Byte()
    End Interface

End Class
End Namespace

Namespace Licensing
Partial Friend Class FloatingLicenseProvider

    Partial Friend Class FloatingLicenseClient
        ''' <summary>
        ''' Tells the server that every client is released (or only checks in), then stops the
        ''' renewal timers and closes the channels.
        ''' </summary>
        Friend Shared Sub ReleaseAll(ByVal release As Boolean)
            ValidateAll(release)
            StopAllTimers()
            CloseAll()
        End Sub
    End Class

End Class
End Namespace
