' Reads a signed license blob into the typed fields of a license-check request, and sends license
' bytes to a remote SOAP Activate operation to get reply bytes. ParseLicense splits the blob into
' a length-prefixed signature and a UTF-16 payload of pipe-separated key/value pairs. It then
' routes each value through ParseBoolean, ParseInteger, DecodeText or ParseDate according to its
' key. LicenseEncryptor wraps ActivationSoapClient, whose blocking, Begin/End and event-based
' forms all call the same "Activate" operation. A timer-driven scheduler refreshes license state
' at most once under a lock and then disposes its timer, and FloatingSession holds per-session
' license fields.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports StringResources

Namespace Licensing
Partial Friend Class FloatingLicenseProvider
    Inherits LicenseProvider

Partial Friend Class LicenseCheckRequest

    ''' <summary>
    ''' Returns False if any step throws, such as a short buffer, bad Base64, a non-numeric number
    ''' or a bad date, and True otherwise. Fields assigned before a failure keep their new values,
    ''' and Dictionary and Routing may already be cleared. The signature bytes are read but not
    ''' checked in this method.
    ''' </summary>
    Friend Function ParseLicense(ByVal data As Byte()) As Boolean
        Dim stream As MemoryStream
        Dim reader As BinaryReader
        Dim signature, payload As Byte()
        Dim text As String
        Dim parts As String()
        Dim routingText As String
        Dim routingParts As String()

        Try
            stream = New MemoryStream(data)
            reader = New BinaryReader(stream)
            stream.Position = 0
            ' Layout is a 4-byte Int32 length N, then N signature bytes, then the payload as
            ' everything left. For a 100-byte buffer with N = 20, the signature is bytes 4 to 23
            ' and the payload length is 100 - 4 - 20 = 76.
            signature = reader.ReadBytes(reader.ReadInt32())
            payload = reader.ReadBytes(CInt(stream.Length - 4L - signature.Length))
            reader.Close()
            text = Encoding.Unicode.GetString(payload, 0, payload.Length)
            ' Both collections are emptied before the loop so entries from an earlier parse do not
            ' survive; nothing in this method adds to Dictionary afterwards.
            Dictionary.Clear()
            Routing.Clear()
            ' Parts alternate key, value, so "k1|v1|k2|v2" gives four parts and two loop passes.
            ' With an odd count, the last key is dropped by the integer division (5 \ 2 = 2). Keys
            ' matching no Case are skipped, and a repeated key leaves its last value.
            parts = text.Split(CChar("|"))
            For index As Integer = 0 To parts.Length \ 2 - 1
                Select Case parts(index * 2)
                    Case StringTable.GetString(80408)
                        Flag0 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80452)
                        Flag1 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80486)
                        ' Text values arrive as Base64, whose alphabet has no pipe character, so
                        ' encoded text cannot break the outer split.
                        Text2 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(80528)
                        Text3 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(80556)
                        Flag4 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80576)
                        Flag5 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80598)
                        Flag6 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80620)
                        Flag7 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80646)
                        Flag8 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80674)
                        Flag9 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80684)
                        Flag10 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80694)
                        Flag11 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80706)
                        Flag12 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80714)
                        Flag13 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80738)
                        Flag14 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80764)
                        Text15 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(80790)
                        Flag16 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80800)
                        Flag17 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80822)
                        Flag18 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80850)
                        Flag19 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80870)
                        Text20 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(80900)
                        Flag21 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(80934)
                        ' Number fields go through Convert.ToInt32, so an empty or non-numeric
                        ' value throws and makes the whole parse return False.
                        Number22 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(80968)
                        Text23 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(80992)
                        Number24 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81036)
                        Number25 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81068)
                        Flag26 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81106)
                        Flag27 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81138)
                        Number28 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81182)
                        Flag29 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81214)
                        ' The date value must hold at least eight characters in year, month, day
                        ' order; see ParseDate.
                        Date30 = ParseDate(parts(index * 2 + 1))
                    Case StringTable.GetString(81258)
                        Flag31 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81282)
                        Number32 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81318)
                        Flag33 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81336)
                        Number34 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81366)
                        Flag35 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81390)
                        Number36 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81426)
                        Flag37 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81448)
                        Number38 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(81482)
                        Flag39 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81498)
                        Flag40 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81546)
                        Flag41 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81600)
                        Flag42 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81626)
                        Flag43 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81660)
                        Flag44 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81708)
                        Flag45 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81734)
                        Flag46 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81760)
                        Flag47 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81798)
                        Flag48 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81844)
                        Flag49 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81880)
                        Flag50 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81910)
                        Flag51 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81934)
                        Flag52 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(81974)
                        Flag53 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(82014)
                        Flag54 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(82058)
                        Flag55 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(82090)
                        Text56 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82128)
                        Text57 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82166)
                        Text58 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82216)
                        Text59 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82274)
                        Text60 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82322)
                        Text61 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82364)
                        Text62 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82400)
                        Text63 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82452)
                        Text64 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82508)
                        Text65 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82560)
                        Text66 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82604)
                        Flag67 = ParseBoolean(parts(index * 2 + 1))
                    Case StringTable.GetString(82634)
                        Number68 = ParseInteger(parts(index * 2 + 1))
                    Case StringTable.GetString(82678)
                        Text69 = DecodeText(parts(index * 2 + 1))
                    Case StringTable.GetString(82722)
                        Text70 = DecodeText(parts(index * 2 + 1))
                    ' The routing value is itself Base64 text that decodes to another
                    ' pipe-separated key/value list. It is split the same way, and one StringTable
                    ' string is replaced by another in each key and value before the pair is
                    ' added.
                    Case StringTable.GetString(82748)
                        routingText = DecodeText(parts(index * 2 + 1))
                        routingParts = routingText.Split(CChar("|"))
                        For item As Integer = 0 To routingParts.Length \ 2 - 1
                            Routing.Add(routingParts(item * 2).Replace(StringTable.GetString(82778), StringTable.GetString(77784)), routingParts(item * 2 + 1).Replace(StringTable.GetString(82778), StringTable.GetString(77784)))
                        Next
                End Select
            Next
            ' Runs after every pair is read, so setting any of these six flags forces Flag39 False
            ' no matter where its key appeared in the payload.
            If Flag27 Or Flag29 Or Flag31 Or Flag33 Or Flag35 Or Flag37 Then
                Flag39 = False
            End If
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only a value equal to one StringTable string yields True; any other text, including an empty
    ''' string, yields False and never throws.
    ''' </summary>
    Friend Function ParseBoolean(ByVal value As String) As Boolean
        If value = StringTable.GetString(74062) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Convert.ToInt32 throws FormatException for empty or non-numeric text and OverflowException
    ''' outside the Int32 range; ParseLicense's Catch turns either into False.
    ''' </summary>
    Friend Function ParseInteger(ByVal value As String) As Integer
        Return Convert.ToInt32(value)
    End Function

    ''' <summary>
    ''' Empty input returns an empty string without decoding. Otherwise the Base64 is turned into
    ''' bytes, read as UTF-16, and leading and trailing white space is trimmed. Malformed Base64
    ''' throws FormatException.
    ''' </summary>
    Friend Function DecodeText(ByVal value As String) As String
        Dim bytes As Byte()

        If value.Length = 0 Then Return ""

        bytes = Convert.FromBase64String(value)
        Return Encoding.Unicode.GetString(bytes, 0, bytes.Length).Trim()
    End Function

    ''' <summary>
    ''' Reads four year digits, then two month digits and two day digits, and ignores any characters
    ''' after the eighth. Input shorter than eight characters makes Substring throw
    ''' ArgumentOutOfRangeException, and an impossible month or day makes the Date constructor
    ''' throw.
    ''' </summary>
    Friend Function ParseDate(ByVal value As String) As Date
        Dim yearText, monthText, dayText As String

        yearText = value.Substring(0, 4)
        monthText = value.Substring(4, 2)
        dayText = value.Substring(6, 2)

        Return New Date(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText))
    End Function

    ''' <summary>
    ''' Shared and stateless; returns the constant True.
    ''' </summary>
    Friend Shared Function AlwaysValid() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Shared and stateless; returns the constant False.
    ''' </summary>
    Friend Shared Function NeverValid() As Boolean
        Return False
    End Function

End Class

''' <summary>
''' Forwards license bytes to the SOAP client's blocking Activate call and returns its reply
''' unchanged. The client is stored as Object and cast back on every call.
''' </summary>
Friend Class LicenseEncryptor

    Private _wrappedClient As Object

    ''' <summary>
    ''' Each instance builds its own client, so instances share no connection state.
    ''' </summary>
    Public Sub New(ByVal url As String)
        _wrappedClient = New ActivationSoapClient(url)
    End Sub

    ''' <summary>
    ''' Blocks until the reply arrives; transport or SOAP faults surface to the caller as exceptions
    ''' from Invoke.
    ''' </summary>
    Public Function ActivateLicense(ByVal license As Byte()) As Byte()
        Return DirectCast(_wrappedClient, ActivationSoapClient).Activate(license)
    End Function

End Class

''' <summary>
''' Proxy for the ActivationServiceSoap binding; byte arrays travel as base64Binary elements in both
''' directions.
''' </summary>
<GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
<DebuggerStepThroughAttribute()> _
<WebServiceBindingAttribute(Name:="ActivationServiceSoap", [Namespace]:="http://tempuri.org/")> _
<DesignerCategoryAttribute("code")> _
Friend Class ActivationSoapClient : Inherits SoapHttpClientProtocol

    ''' <summary>
    ''' Created on the first ActivateAsync call and reused for every later one.
    ''' </summary>
    Private _activateOperationCompleted As SendOrPostCallback

    Public Sub New(ByVal url As String)

        MyBase.New()
        Url = url

    End Sub

    Public Event ActivateCompleted As ActivateCompletedEventHandler

    ''' <summary>
    ''' Wrapped document/literal style, so the request element is named Activate with a license
    ''' child. Invoke returns the response parts, and the first part is the returned byte array.
    ''' </summary>
    <SoapDocumentMethodAttribute("http://tempuri.org/Activate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Activate(<XmlElementAttribute(DataType:="base64Binary")> ByVal license As Byte()) As <XmlElementAttribute(DataType:="base64Binary")> Byte()
        Dim results As Object() = Invoke("Activate", New Object() {license})
        Return DirectCast(results(0), Byte())
    End Function

    ''' <summary>
    ''' Starts the call without blocking; the IAsyncResult must later go to EndActivate to get the
    ''' bytes or the failure.
    ''' </summary>
    Public Function BeginActivate(ByVal license As Byte(), ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
        Return BeginInvoke("Activate", New Object() {license}, callback, asyncState)
    End Function

    ''' <summary>
    ''' Waits for the call begun by BeginActivate if it is still running, and rethrows any failure
    ''' from it.
    ''' </summary>
    Public Function EndActivate(ByVal asyncResult As IAsyncResult) As Byte()
        Dim results() As Object = EndInvoke(asyncResult)
        Return DirectCast(results(0), Byte())
    End Function

    ''' <summary>
    ''' Event-based form with no caller state, so the call cannot be told apart in
    ''' CancelActivateAsync or in the completion event.
    ''' </summary>
    Public Overloads Sub ActivateAsync(ByVal license As Byte())
        ActivateAsync(license, Nothing)
    End Sub

    ''' <summary>
    ''' Completion is reported through OnActivateOperationCompleted and then the ActivateCompleted
    ''' event, and userState is passed back unchanged.
    ''' </summary>
    Public Overloads Sub ActivateAsync(ByVal license As Byte(), ByVal userState As Object)
        If (_activateOperationCompleted Is Nothing) Then _activateOperationCompleted = New SendOrPostCallback(AddressOf OnActivateOperationCompleted)
        InvokeAsync("Activate", New Object() {license}, _activateOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Repackages the base class's results, error, cancellation flag and user state into the typed
    ''' event arguments; with no handler attached, RaiseEvent does nothing.
    ''' </summary>
    Private Sub OnActivateOperationCompleted(ByVal arg As Object)
        Dim invokeArgs As InvokeCompletedEventArgs = DirectCast(arg, InvokeCompletedEventArgs)
        RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
    End Sub

    ''' <summary>
    ''' Cancels the pending ActivateAsync call started with the same userState.
    ''' </summary>
    Public Sub CancelActivateAsync(ByVal userState As Object)
        CancelAsync(userState)
    End Sub

End Class

''' <summary>
''' Event arguments whose Result gives the reply bytes of an ActivateAsync call.
''' </summary>
<DesignerCategoryAttribute("code")> _
<GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
<DebuggerStepThroughAttribute()> _
Friend Class ActivateCompletedEventArgs : Inherits AsyncCompletedEventArgs

    Private _results As Object()

    Friend Sub New(ByVal results As Object(), ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        _results = results
    End Sub

    ''' <summary>
    ''' RaiseExceptionIfNecessary runs first, so reading Result after a failed or cancelled call
    ''' throws instead of returning _results(0).
    ''' </summary>
    Public ReadOnly Property Result() As Byte()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me._results(0), Byte())
        End Get
    End Property

End Class

    ''' <summary>
    ''' The tick acts only once, and only after _handlerDetached is True. Earlier ticks do nothing
    ''' and leave the timer running. The lock keeps two overlapping ticks from both passing the
    ''' check.
    ''' </summary>
    Private Class LicenseCheckScheduler

        Friend Shared CheckTimer As Threading.Timer

        ''' <summary>
        ''' _licenseChecked is set once and nothing in this class resets it, so the refresh cannot
        ''' repeat.
        ''' </summary>
        Private Shared _licenseChecked As Boolean = False, _syncLock As New Object

        Friend Shared Sub OnTimerTick(ByVal state As Object)
            SyncLock _syncLock
                If Not _licenseChecked AndAlso _handlerDetached Then
                    _licenseChecked = True
                    ' The flag is already True before this call, so if RefreshLicenseState throws,
                    ' the refresh is not retried and DisposeTimer is skipped.
                    RefreshLicenseState(True)
                    DisposeTimer()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Clears CheckTimer after disposing it, so a second call finds Nothing and only repeats
        ''' the assignment.
        ''' </summary>
        Public Shared Sub DisposeTimer()
            If Not CheckTimer Is Nothing Then CheckTimer.Dispose()
            CheckTimer = Nothing
        End Sub

    End Class

    Partial Friend Class FloatingSession

        ''' <summary>
        ''' Shared across the process; every caller reading Instance sees the same session object.
        ''' </summary>
        Friend Shared Instance As FloatingSession
        Friend HeartbeatTimer As Threading.Timer

        Private _expiryTicks As ULong
        Private _licenseData As Byte()
        Private _maxIdleSeconds As Integer
        Private _token As String
        Private _expiration As Date
        Private _licenseId As Guid
        Private _maxUsers As Integer
        ''' <summary>
        ''' Holds a LicenseCheckRequest, the type whose ParseLicense fills its flag, text, number
        ''' and date fields from a license blob.
        ''' </summary>
        Private _options As LicenseCheckRequest

    End Class

End Class
End Namespace
