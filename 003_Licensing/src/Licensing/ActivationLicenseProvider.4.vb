Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports ResourceStrings


Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    Partial Friend Class KeyValidationInput

        ''' <summary>
        ''' Reads a license blob laid out as an Int32 length, that many signature bytes, and then a
        ''' payload of UTF-16 text. The text holds pipe-separated key/value pairs, which are copied
        ''' onto this object's fields. The result is True if the whole parse finishes and False if
        ''' any step throws. Fields assigned before a failure keep their new values.
        ''' </summary>
        Friend Function Validate(ByVal data As Byte()) As Boolean
            Dim stream As MemoryStream
            Dim reader As BinaryReader
            Dim signature As Byte(), payload As Byte()
            Dim text As String
            Dim parts As String()
            Dim i As Integer
            Dim cacheText As String
            Dim cacheParts As String()
            Dim j As Integer
            Try
                stream = New MemoryStream(data)
                reader = New BinaryReader(stream)
                stream.Position = 0
                ' The leading Int32 gives the signature length, and reading the signature moves
                ' the reader onto the payload. For example, a 100-byte blob that starts with 20
                ' puts the signature at bytes 4 to 23.
                signature = reader.ReadBytes(reader.ReadInt32())
                ' The payload is everything after the 4-byte prefix and the signature. In the
                ' 100-byte example that is 100 - 4 - 20 = 76 bytes. A prefix larger than the data
                ' makes this count negative, ReadBytes throws, and Validate returns False.
                payload = reader.ReadBytes(CInt(stream.Length - 4 - signature.Length))
                reader.Close()
                ' Encoding.Unicode is UTF-16 little-endian, so each character takes two bytes. The
                ' 76-byte payload becomes 38 characters.
                text = Encoding.Unicode.GetString(payload, 0, payload.Length)
                ' Both collections are emptied before parsing, so nothing from an earlier call
                ' survives, even if this parse fails partway.
                Entries.Clear()
                Cache.Clear()
                ' Even-indexed parts are keys and each following odd-indexed part is its value.
                parts = text.Split("|"c)
                ' Integer division drops a trailing key that has no value. Five parts give 5 \ 2 =
                ' 2 pairs, and the fifth part is ignored.
                For i = 0 To parts.Length \ 2 - 1
                    ' Each key is compared with strings looked up in StringTable by number. A key
                    ' that matches no case is skipped. A key that appears twice leaves the value
                    ' of its last occurrence.
                    Select Case parts(i * 2)
                        Case StringTable.GetString(21672)
                            CheckMachine = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21716)
                            CheckVersion = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21750)
                            HostName = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(21792)
                            ProductName = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(21820)
                            CheckEdition = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21840)
                            CheckHostName = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21862)
                            CheckProduct = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21884)
                            CheckExpiry = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21910)
                            CheckSeats = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21938)
                            CheckTrial = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21948)
                            CheckSignature = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21958)
                            AllowOffline = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21970)
                            CheckRegion = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(21978)
                            CheckLocale = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22002)
                            CheckModule = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22028)
                            Edition = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(22054)
                            CheckFeatures = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22064)
                            AllowGrace = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22086)
                            CheckPlan = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22114)
                            CheckUsers = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22134)
                            DefaultRegion = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(22164)
                            CheckTamper = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22198)
                            GraceDays = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22232)
                            StatusText = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(22256)
                            RetryCount = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22300)
                            RetryDelay = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22332)
                            CheckCustomer = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22370)
                            CheckEmail = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22402)
                            MaxUsers = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22446)
                            CheckTrialStart = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22478)
                            NextCheck = ParseDate(parts(i * 2 + 1))
                        Case StringTable.GetString(22522)
                            CheckIssued = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22546)
                            CacheHours = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22582)
                            CheckCache = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22600)
                            WarnDays = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22630)
                            CheckWarning = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22654)
                            Timeout = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22690)
                            CheckTimeout = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22712)
                            MinVersion = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(22746)
                            QuietMode = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22762)
                            LogEnabled = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22810)
                            CheckReplay = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22864)
                            CheckClock = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22890)
                            CheckDebugger = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22924)
                            CheckVirtualMachine = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22972)
                            CheckProxy = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(22998)
                            CheckHardware = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23024)
                            CheckNetwork = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23062)
                            CheckRevocation = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23108)
                            CheckBlacklist = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23144)
                            CheckWhitelist = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23174)
                            CheckOffline = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23198)
                            CheckLicenseFile = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23238)
                            CheckFingerprint = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23278)
                            CheckRegistry = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23322)
                            CheckServer = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23354)
                            ServerUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23392)
                            BackupServerUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23430)
                            ActivationUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23480)
                            DeactivationUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23538)
                            StatusUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23586)
                            RenewUrl = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23628)
                            SecretSalt = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23664)
                            CipherIv = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23716)
                            CipherKey = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23772)
                            HashAlgorithm = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23824)
                            PublicKey = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23868)
                            UseCache = ParseBool(parts(i * 2 + 1))
                        Case StringTable.GetString(23898)
                            CacheDays = ParseInt(parts(i * 2 + 1))
                        Case StringTable.GetString(23942)
                            LastError = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(23986)
                            LicenseFileName = DecodeText(parts(i * 2 + 1))
                        Case StringTable.GetString(24012)
                            ' This value is Base64 text that decodes to a second pipe-separated
                            ' list of pairs, and those pairs fill Cache.
                            cacheText = DecodeText(parts(i * 2 + 1))
                            cacheParts = cacheText.Split("|"c)
                            ' The nested list follows the same pairing rule, so an odd trailing
                            ' element is dropped here too.
                            For j = 0 To cacheParts.Length \ 2 - 1
                                ' Each key and value has one StringTable string replaced by
                                ' another before it is stored. If Cache.Add throws, for example on
                                ' a repeated key, Validate returns False.
                                Cache.Add(cacheParts(j * 2).Replace(StringTable.GetString(24042), StringTable.GetString(19048)), cacheParts(j * 2 + 1).Replace(StringTable.GetString(24042), StringTable.GetString(19048)))
                            Next
                    End Select
                Next
                ' This runs after the loop, so any of these six flags forces QuietMode off,
                ' whatever value the payload gave it and wherever its key appeared.
                If CheckEmail Or CheckTrialStart Or CheckIssued Or CheckCache Or CheckWarning Or CheckTimeout Then
                    QuietMode = False
                End If
            Catch
                ' Every exception ends here, including a short or corrupt blob, bad Base64,
                ' non-numeric integers and malformed dates.
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Only an exact match with the StringTable string counts as True. Any other text,
        ''' including an empty string, gives False.
        ''' </summary>
        Friend Function ParseBool(ByVal value As String) As Boolean
            If value = StringTable.GetString(15350) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Convert.ToInt32 throws FormatException on non-numeric text and OverflowException outside
        ''' the Int32 range. Both propagate up to the catch in Validate.
        ''' </summary>
        Friend Function ParseInt(ByVal value As String) As Integer
            Return Convert.ToInt32(value)
        End Function

        ''' <summary>
        ''' Values are Base64 encodings of UTF-16 text. An empty field short-circuits to "" so that
        ''' the Base64 decoder is never called.
        ''' </summary>
        Friend Function DecodeText(ByVal value As String) As String
            If value.Length <> 0 Then
                Dim bytes As Byte() = Convert.FromBase64String(value)
                ' The result has leading and trailing whitespace removed. For example, "QQA="
                ' decodes to the bytes 41 00, which give "A".
                Return Encoding.Unicode.GetString(bytes, 0, bytes.Length).Trim()
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Expects at least eight digits laid out as four for the year, two for the month and two
        ''' for the day. Any characters after the eighth are ignored.
        ''' </summary>
        Friend Function ParseDate(ByVal value As String) As DateTime
            ' A value shorter than eight characters makes Substring throw. An out-of-range month
            ' or day makes the DateTime constructor throw. Either way, Validate returns False.
            Dim year As String = value.Substring(0, 4)
            Dim month As String = value.Substring(4, 2)
            Dim day As String = value.Substring(6, 2)
            Return New DateTime(Convert.ToInt32(year), Convert.ToInt32(month), Convert.ToInt32(day))
        End Function

        ''' <summary>
        ''' Returns a constant and does not depend on any parsed field.
        ''' </summary>
        Friend Shared Function IsLicensed() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns a constant False, the counterpart of IsLicensed.
        ''' </summary>
        Friend Shared Function IsNotLicensed() As Boolean
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Wraps an ActivationService proxy for a single URL so that callers can send an activation
    ''' request with one call.
    ''' </summary>
    Friend Class ActivationClientHandle
        ''' <summary>
        ''' Stored as Object and cast back to ActivationService on each use.
        ''' </summary>
        Private _proxy As Object

        Public Sub New(ByVal url As String)
            _proxy = New ActivationService(url)
        End Sub

        ''' <summary>
        ''' Makes a synchronous SOAP call, so it blocks until the server replies. Transport and SOAP
        ''' faults are not caught here and reach the caller.
        ''' </summary>
        Public Function Activate2(ByVal license As Byte()) As Byte()
            Return CType(_proxy, ActivationService).Activate(license)
        End Function
    End Class

    ''' <summary>
    ''' Drives a one-time check from a thread-pool timer. The first tick that sees _isLicensed set
    ''' calls ShutDown(True) and then stops the timer.
    ''' </summary>
    Private Class LicenseCheckScheduler
        ''' <summary>
        ''' Shared across the process, so only one scheduled check can exist at a time. StopTimer
        ''' clears it.
        ''' </summary>
        Friend Shared CheckTimer As System.Threading.Timer

        ''' <summary>
        ''' Latches to True after the first successful tick, so later or overlapping ticks do
        ''' nothing.
        ''' </summary>
        Private Shared _isChecked As Boolean = False
        ''' <summary>
        ''' Serialises ticks, because System.Threading.Timer can run callbacks on several pool
        ''' threads at once.
        ''' </summary>
        Private Shared _syncLock As New Object  'Lock object

        ''' <summary>
        ''' Has the TimerCallback signature, and state is not used.
        ''' </summary>
        Friend Shared Sub OnTimerTick(ByVal state As Object)
            Dim locktaken As Boolean = False
            Try
                ' The lockTaken overload of Monitor.Enter lets the Finally block release the lock
                ' only if it was actually acquired.
                Monitor.Enter(_syncLock, locktaken)
                ' The latch is tested and set inside the lock, so at most one tick gets past it.
                If _isChecked = False Then
                    If _isLicensed = True Then
                        _isChecked = True
                        ' _isChecked is set before this call, so a tick that was queued behind the
                        ' lock sees True and returns.
                        ShutDown(True)
                        StopTimer()
                    End If
                End If
            Finally
                ' Releasing inside Finally keeps the lock from staying held if ShutDown or
                ' StopTimer throws.
                If locktaken Then Monitor.Exit(_syncLock)
            End Try
        End Sub

        ''' <summary>
        ''' Can be called more than once. When CheckTimer is already Nothing, it only assigns
        ''' Nothing again.
        ''' </summary>
        Public Shared Sub StopTimer()

            ' Dispose stops future ticks but does not wait for a callback that is already running.
            ' That is why the latch in OnTimerTick still matters.
            If Not CheckTimer Is Nothing Then CheckTimer.Dispose()
            CheckTimer = Nothing
        End Sub

    End Class

    ''' <summary>
    ''' SOAP client proxy for the activation web service. It offers the Activate operation as a
    ''' blocking call, as a Begin/End pair and as an event-based async call.
    ''' </summary>
    <WebServiceBindingAttribute(Name:="ActivationServiceSoap", [Namespace]:="http://tempuri.org/"), _
    DesignerCategoryAttribute("code"), _
    GeneratedCodeAttribute("wsdl", "2.0.50727.42"), _
    DebuggerStepThroughAttribute()> _
    Friend Class ActivationService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Created lazily on the first ActivateAsync call and then reused for every later call.
        ''' </summary>
        Private ActivateOperationCompleted As System.Threading.SendOrPostCallback


        ''' <summary>
        ''' Sets the endpoint that all Invoke calls use. Other protocol settings keep their
        ''' SoapHttpClientProtocol defaults.
        ''' </summary>
        Public Sub New(ByVal url As String)
            Me.Url = url
        End Sub


        ''' <summary>
        ''' Raised once for each ActivateAsync call, whether it completes, fails or is cancelled.
        ''' </summary>
        Public Event ActivateCompleted As ActivateCompletedEventHandler

        ''' <summary>
        ''' The attribute sets the SOAP action and namespaces. The license bytes are sent and
        ''' received as base64Binary XML elements in a wrapped, literal document.
        ''' </summary>
        <SoapDocumentMethodAttribute("http://tempuri.org/Activate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function Activate(<XmlElement(DataType:="base64Binary")> ByVal license() As Byte) As <XmlElement(DataType:="base64Binary")> Byte()
            ' Invoke finds this method by the name "Activate" and serialises the arguments in
            ' array order. The reply's return value comes back at index 0.
            Dim results() As Object = Me.Invoke("Activate", New Object() {license})
            Return CType(results(0), Byte())
        End Function

        ''' <summary>
        ''' Begin half of the IAsyncResult pattern. The result must be passed to EndActivate to get
        ''' the reply bytes or the fault.
        ''' </summary>
        Public Function BeginActivate(ByVal license() As Byte, ByVal callback As AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Activate", New Object() {license}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any fault from the call and otherwise returns the reply bytes from index 0.
        ''' </summary>
        Public Function EndActivate(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Byte())
        End Function

        ''' <summary>
        ''' A convenience overload with no user state. Because the state is Nothing, CancelActivate
        ''' cannot single out this call unless it is also given Nothing.
        ''' </summary>
        Public Overloads Sub ActivateAsync(ByVal license() As Byte)
            Me.ActivateAsync(license, Nothing)
        End Sub

        ''' <summary>
        ''' InvokeAsync posts the completion callback through the SynchronizationContext captured at
        ''' call time, so handlers run on that context, such as a UI thread.
        ''' </summary>
        Public Overloads Sub ActivateAsync(ByVal license() As Byte, ByVal userState As Object)
            ' Creates the completion delegate only once and reuses it on later calls.
            If (Me.ActivateOperationCompleted Is Nothing) Then
                Me.ActivateOperationCompleted = AddressOf Me.OnActivateOperationCompleted
            End If
            Me.InvokeAsync("Activate", New Object() {license}, Me.ActivateOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Unpacks the InvokeCompletedEventArgs into the typed event args, keeping the results,
        ''' error, cancel flag and user state.
        ''' </summary>
        Private Sub OnActivateOperationCompleted(ByVal arg As Object)
            RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(CType(arg, InvokeCompletedEventArgs).Results, CType(arg, InvokeCompletedEventArgs).Error, CType(arg, InvokeCompletedEventArgs).Cancelled, CType(arg, InvokeCompletedEventArgs).UserState))
        End Sub


        ''' <summary>
        ''' Cancels the pending ActivateAsync call started with this userState. Its
        ''' ActivateCompleted event is then raised with Cancelled set.
        ''' </summary>
        Public Sub CancelActivate(ByVal userState As Object)
            Me.CancelAsync(userState)
        End Sub
    End Class


    ''' <summary>
    ''' Typed completion arguments for ActivateCompleted. They expose the reply bytes only when the
    ''' call succeeded.
    ''' </summary>
    <DesignerCategoryAttribute("code"), _
    GeneratedCodeAttribute("wsdl", "2.0.50727.42"), _
    DebuggerStepThroughAttribute()> _
    Friend Class ActivateCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw results from the SOAP call. The reply bytes are at index 0.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' The exception, cancel flag and user state go to AsyncCompletedEventArgs, which drives
        ''' RaiseExceptionIfNecessary.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading this property after a failed or cancelled call throws instead of returning
        ''' bytes.
        ''' </summary>
        Public ReadOnly Property Result() As Byte()
            Get
                ' Throws TargetInvocationException wrapping Error if the call failed, or
                ' InvalidOperationException if it was cancelled.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Byte())
            End Get
        End Property
    End Class

End Class
End Namespace
