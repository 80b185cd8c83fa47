' Supplies the floating-license side of a license provider: finding the assembly's directory, a
' seeded shift-and-xor pseudo-random generator kept in four state words, and two activation routes
' that send a nonce plus machine identity to a license server. Each route builds a byte request,
' sends it through a LicenseEncryptor call or a NetTcp WCF channel, verifies the signed reply, and
' requires the reply to echo the 8-byte nonce. It then reads a session GUID, license count and
' heartbeat interval at fixed offsets and starts a repeating timer. Failures set a ByRef status
' and, unless silent, go to HandleServerError or HandleUserLimitExceeded, which may show a message
' and end the process. All generator methods advance the same shared state, so a call to any one
' of them moves the sequence seen by every other.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Text
Imports System.Threading
Imports IntelliLock.Licensing
Imports LicenseContext2
Imports ResourceTokens
Imports StringResources

Namespace Licensing
Partial Friend Class FloatingLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Asks the design-time ITypeResolutionService from the context for the assembly's path first;
    ''' with no context, no service or a null path (GetDirectoryName of Nothing is Nothing), it
    ''' falls back to the assembly's own location.
    ''' </summary>
    Friend Shared Function ResolveAssemblyDirectory(context As LicenseContext) As String
        Dim location As String = Nothing
        If context IsNot Nothing Then
            Dim resolver As ITypeResolutionService = CType(context.GetService(Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(16777452))), ITypeResolutionService)
            If resolver IsNot Nothing Then
                location = Path.GetDirectoryName(resolver.GetPathOfAssembly(Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554462)).Assembly.GetName()))
            End If
        End If
        If location IsNot Nothing Then
            Return location
        End If
        location = Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554462)).Assembly.CodeBase
        ' CodeBase is URI-style text; when it starts with the table prefix, that prefix is
        ' stripped to leave a file path, otherwise the module's FullyQualifiedName is used.
        If location.StartsWith(StringTable.GetString(73838)) Then
            location = location.Replace(StringTable.GetString(73838), "")
        Else
            location = Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554462)).Module.FullyQualifiedName
        End If
        Return Path.GetDirectoryName(location)
    End Function

    ''' <summary>
    ''' The seed's bits are reinterpreted, not converted, so -1 becomes 4294967295; the other three
    ''' words reset to fixed defaults, so equal seeds always replay the same sequence.
    ''' </summary>
    Friend Sub SetSeed(seed As Integer)
        _rngStateA = BitConverter.ToUInt32(BitConverter.GetBytes(seed), 0)
        _rngStateB = DefaultSeedB
        _rngStateC = DefaultSeedC
        _rngStateD = DefaultSeedD
    End Sub

    ''' <summary>
    ''' One generator step: t = a Xor (a &lt;&lt; 11), the words shift down one place, and the new
    ''' last word mixes its own right shift by 19 with t and t &gt;&gt; 8.
    ''' </summary>
    Friend Function NextInt31() As Integer
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        ' The top bit is masked off and 2147483647 is rejected by drawing again, so results run 0
        ' to 2147483646; each retry advances the state one more step.
        Dim result As UInteger = _rngStateD And 2147483647UI
        If result = 2147483647UI Then
            Return NextInt31()
        End If
        Return CInt(result)
    End Function

    ''' <summary>
    ''' A negative bound throws; otherwise one step's 31-bit value is scaled by InverseIntRange and
    ''' maxValue and truncated toward zero by Fix, so a maxValue of 0 yields 0.
    ''' </summary>
    Friend Function NextMax(maxValue As Integer) As Integer
        If maxValue < 0 Then
            Throw New Exception(StringTable.GetString(73858) & maxValue.ToString() & StringTable.GetString(73884))
        End If
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        Return CInt(Fix(InverseIntRange * CInt(_rngStateD And &H7FFFFFFFUI) * maxValue))
    End Function

    ''' <summary>
    ''' Any core result outside minValue..maxValue is replaced by maxValue, so callers only ever see
    ''' values inside the inclusive range.
    ''' </summary>
    Friend Function NextInRange(minValue As Integer, maxValue As Integer) As Integer
        Dim result As Integer = NextRangeCore(minValue, maxValue)
        If result < minValue OrElse result > maxValue Then
            Return maxValue
        End If
        Return result
    End Function

    ''' <summary>
    ''' Throws when minValue exceeds maxValue; equal bounds give a range of 0 and so return
    ''' minValue.
    ''' </summary>
    Private Function NextRangeCore(minValue As Integer, maxValue As Integer) As Integer
        If minValue > maxValue Then
            Throw New Exception(StringTable.GetString(73936))
        End If
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        ' The range is taken in Long so it cannot overflow: minValue -2147483648 and maxValue
        ' 2147483647 give 4294967295, which exceeds Integer.MaxValue and takes the full 32-bit
        ' path.
        Dim range As Long = CLng(maxValue) - minValue
        If range > Integer.MaxValue Then
            ' Wide ranges scale the whole unsigned word by InverseUIntRange instead of the 31-bit
            ' value, since 31 bits cannot cover more than Integer.MaxValue steps; both branches
            ' advance the state exactly once.
            _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
            Return CInt(minValue + CLng(Fix(InverseUIntRange * _rngStateD * (CLng(maxValue) - CLng(minValue)))))
        End If
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        Return minValue + CInt(Fix(InverseIntRange * CInt(_rngStateD And &H7FFFFFFFUI) * range))
    End Function

    ''' <summary>
    ''' Scales one 31-bit draw by InverseIntRange.
    ''' </summary>
    Friend Function NextDouble() As Double
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        Return InverseIntRange * CInt(_rngStateD And &H7FFFFFFFUI)
    End Function

    ''' <summary>
    ''' Works on local copies of the state and emits each 32-bit word low byte first; the loop runs
    ''' while at least four bytes remain, since limit is Length - 3.
    ''' </summary>
    Friend Sub FillRandomBytes(buffer As Byte())
        Dim a As UInteger = _rngStateA
        Dim b As UInteger = _rngStateB
        Dim c As UInteger = _rngStateC
        Dim d As UInteger = _rngStateD
        Dim index As Integer = 0
        Dim tmp As UInteger
        Dim limit As Integer = buffer.Length - 3
        ' For a 10-byte buffer the limit is 7: two steps fill indexes 0 to 7, leaving index 8 for
        ' the tail.
        While index < limit
            tmp = a Xor (a << 11)
            a = b
            b = c
            c = d
            d = d Xor (d >> 19) Xor (tmp Xor (tmp >> 8))
            buffer(index) = CByte(d And &HFFUI)
            index += 1
            buffer(index) = CByte((d >> 8) And &HFFUI)
            index += 1
            buffer(index) = CByte((d >> 16) And &HFFUI)
            index += 1
            buffer(index) = CByte((d >> 24) And &HFFUI)
            index += 1
        End While
        ' A leftover of one to three bytes costs one extra step, using only its low bytes, so the
        ' unused high bytes are discarded; an empty buffer skips both loops and leaves the state
        ' unchanged.
        If index < buffer.Length Then
            tmp = a Xor (a << 11)
            a = b
            b = c
            c = d
            d = d Xor (d >> 19) Xor (tmp Xor (tmp >> 8))
            buffer(index) = CByte(d And &HFFUI)
            index += 1
            If index < buffer.Length Then
                buffer(index) = CByte((d >> 8) And &HFFUI)
                index += 1
                If index < buffer.Length Then
                    buffer(index) = CByte((d >> 16) And &HFFUI)
                    index += 1
                    If index < buffer.Length Then
                        buffer(index) = CByte((d >> 24) And &HFFUI)
                    End If
                End If
            End If
        End If
        ' Writing the locals back lets the next call of any generator method continue after the
        ' bytes just produced.
        _rngStateA = a
        _rngStateB = b
        _rngStateC = c
        _rngStateD = d
    End Sub

    ''' <summary>
    ''' Returns the full 32-bit word, so every unsigned value is possible, unlike the masked
    ''' methods.
    ''' </summary>
    Friend Function NextUInt() As UInteger
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        Return _rngStateD
    End Function

    ''' <summary>
    ''' Keeps only the low 31 bits, giving 0 to 2147483647 inclusive, and unlike NextInt31 does not
    ''' reject the top value.
    ''' </summary>
    Friend Function NextPositiveInt() As Integer
        Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
        _rngStateA = _rngStateB
        _rngStateB = _rngStateC
        _rngStateC = _rngStateD
        _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
        Return CInt(_rngStateD And &H7FFFFFFFUI)
    End Function

    ''' <summary>
    ''' Serves bits from a cached word: when the mask has reached 1 a fresh word is drawn and the
    ''' mask restarts at GenericRead, otherwise the mask moves right one bit. The result is True
    ''' when the selected bit is zero.
    ''' </summary>
    Friend Function NextBit() As Boolean
        If _bitMask = 1UI Then
            Dim tmp As UInteger = _rngStateA Xor (_rngStateA << 11)
            _rngStateA = _rngStateB
            _rngStateB = _rngStateC
            _rngStateC = _rngStateD
            _rngStateD = _rngStateD Xor (_rngStateD >> 19) Xor (tmp Xor (tmp >> 8))
            _bitBuffer = _rngStateD
            _bitMask = GenericRead
            Return (_bitBuffer And _bitMask) = 0UI
        End If
        _bitMask = _bitMask >> 1
        Return (_bitBuffer And _bitMask) = 0UI
    End Function

    Private Sub ResetState()
    End Sub

    ''' <summary>
    ''' FILETIME values count 100 ns units, so 10000000 is one second; if this handler runs less
    ''' than one second from the stored time, in either direction, the process is terminated with
    ''' exit code 1, otherwise the time is recorded.
    ''' </summary>
    Private Shared Sub CheckClockRollback(sender As Object, e As System.Timers.ElapsedEventArgs)
        If Math.Abs(DateTime.Now.ToFileTimeUtc() - _lastCheckTime.ToFileTimeUtc()) < 10000000L Then
            TerminateProcess(GetCurrentProcess(), 1)
        End If
        _lastCheckTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Returns False rather than throwing when either range would run past its array; a count of 0
    ''' within bounds returns True.
    ''' </summary>
    Private Shared Function BytesMatchAt(first As Byte(), second As Byte(), firstOffset As Integer, secondOffset As Integer, count As Integer) As Boolean
        If firstOffset + count > first.Length OrElse secondOffset + count > second.Length Then
            Return False
        End If
        For i As Integer = 0 To count - 1
            If first(firstOffset + i) <> second(secondOffset + i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' When termination is requested, the exit timer (due after LicenseStatusCode ms, then every
    ''' 30000 ms, in design mode only) is created and the main window disabled before ShowMessage is
    ''' called. Termination follows whenever TerminateOnError is set, even if no message is shown.
    ''' </summary>
    Private Shared Sub HandleServerError(request As LicenseCheckRequest)
        If request.ShowServerErrorMessage Then
            Dim message As String = request.ServerErrorMessage
            If request.TerminateOnError Then
                If IsDesignMode Then
                    Dim exitHandler As New ExitTimerHandler()
                    ExitTimerHandler.ExitTimer = New System.Threading.Timer(New TimerCallback(AddressOf exitHandler.OnExitTimer), Nothing, LicenseStatusCode, 30000)
                End If
                ' Empty catches keep a missing window handle or a failed call from stopping the
                ' message or the termination that follows.
                Try
                    EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                Catch
                End Try
            End If
            ShowMessage(message)
        End If
        If request.TerminateOnError Then
            Try
                TerminateProcess(GetCurrentProcess(), 1)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as HandleServerError, driven by the user-limit flag and message instead of the
    ''' server-error ones.
    ''' </summary>
    Private Shared Sub HandleUserLimitExceeded(request As LicenseCheckRequest)
        If request.ShowUserExceededMessage Then
            Dim message As String = request.UserExceededMessage
            If request.TerminateOnError Then
                If IsDesignMode Then
                    Dim exitHandler As New ExitTimerHandler()
                    ExitTimerHandler.ExitTimer = New System.Threading.Timer(New TimerCallback(AddressOf exitHandler.OnExitTimer), Nothing, LicenseStatusCode, 30000)
                End If
                Try
                    EnableWindow(Process.GetCurrentProcess().MainWindowHandle, False)
                Catch
                End Try
            End If
            ShowMessage(message)
        End If
        If request.TerminateOnError Then
            Try
                TerminateProcess(GetCurrentProcess(), 1)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a decrypted, signature-checked reply starts with 0 and echoes this
    ''' call's nonce; every other outcome sets status and returns False, and any exception,
    ''' including malformed replies, ends as a server error.
    ''' </summary>
    Friend Shared Function TryActivateFloatingLicense(key As Byte(), iv As Byte(), payload As Byte(), serverRequest As LicenseCheckRequest, messageRequest As LicenseCheckRequest, ByRef status As LicenseStatus, silent As Boolean) As Boolean
        Try
            Dim random As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim nonce As Byte() = New Byte(7) {}
            random.GetBytes(nonce)
            ' The session id is the same random nonce read as a UInt64, so it matches the bytes
            ' the server must echo.
            Dim sessionId As ULong = BitConverter.ToUInt64(nonce, 0)
            ' The hardware id is sent as UTF-16; a non-empty override replaces it unless it equals
            ' a reserved table string.
            Dim machineId As Byte() = Encoding.Unicode.GetBytes(GetHardwareId(True, True, True, True, True, True, True))
            Dim overrideId As String = GetHardwareIdOverride()
            If overrideId IsNot Nothing AndAlso overrideId.Length > 0 AndAlso overrideId <> StringTable.GetString(74002) Then
                machineId = Encoding.Unicode.GetBytes(overrideId)
            End If
            Dim lengthBytes As Byte() = BitConverter.GetBytes(payload.Length)
            ' Layout of 14 + m + p bytes: byte 0 is 0, bytes 1 to 8 the nonce, byte 9 the id
            ' length, bytes 10 to 13 the payload length, then the id and the payload; a 40-byte id
            ' and a 100-byte payload give 154 bytes with the payload at offset 54.
            Dim request As Byte() = New Byte(13 + machineId.Length + payload.Length) {}
            request(0) = 0
            Array.Copy(nonce, 0, request, 1, 8)
            ' Convert.ToByte throws OverflowException for an id above 255 bytes, about 127 UTF-16
            ' characters, and the outer Catch turns that into a server error.
            request(9) = Convert.ToByte(machineId.Length)
            Array.Copy(lengthBytes, 0, request, 10, 4)
            Array.Copy(machineId, 0, request, 14, machineId.Length)
            Array.Copy(payload, 0, request, 14 + machineId.Length, payload.Length)
            Dim encryptor As New LicenseEncryptor(serverRequest.ServiceUrl)
            Dim response As Byte() = encryptor.ActivateLicense(request)
            ' A leading 1 on the raw, still encrypted reply means the user limit was hit; it is
            ' checked before the empty test and before any decryption.
            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                status = LicenseStatus.FloatingLicenseUserExceeded
                If Not silent Then
                    HandleUserLimitExceeded(messageRequest)
                End If
                Return False
            End If
            If response Is Nothing OrElse response.Length = 0 Then
                status = LicenseStatus.FloatingLicenseServerError
                If Not silent Then
                    HandleServerError(messageRequest)
                End If
                Return False
            End If
            ' The reply is decrypted in CBC mode with the caller's key and IV; a wrong key or bad
            ' padding throws into the outer Catch.
            Dim decrypted As Byte() = New Byte(-1) {}
            Dim algorithm As SymmetricAlgorithm = StringTable.CreateSymmetricAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
            Dim buffer As New MemoryStream()
            Dim decryptStream As New CryptoStream(buffer, decryptor, CryptoStreamMode.Write)
            decryptStream.Write(response, 0, response.Length)
            ' FlushFinalBlock must run before ToArray, or the last block would be missing from the
            ' buffer.
            decryptStream.FlushFinalBlock()
            decrypted = buffer.ToArray()
            buffer.Close()
            decryptStream.Close()
            If messageRequest.VerifySignature(decrypted) Then
                Dim responseStream As New MemoryStream(decrypted)
                Dim reader As New BinaryReader(responseStream)
                responseStream.Position = 0L
                ' The decrypted reply is a 4-byte signature length, the signature, then the
                ' content, whose length is the total minus 4 minus the signature length.
                Dim signature As Byte() = reader.ReadBytes(reader.ReadInt32())
                Dim content As Byte() = reader.ReadBytes(CInt(responseStream.Length - 4L - signature.Length))
                reader.Close()
                ' Content starting with anything other than 0 is treated as the user limit being
                ' exceeded, not as a server error.
                If content.Length > 0 AndAlso content(0) = 0 Then
                    ' Requiring the nonce at content bytes 1 to 8 ties the reply to this request;
                    ' content shorter than 33 bytes makes the GUID copy or the Int32 reads throw
                    ' into the Catch.
                    If BytesMatchAt(nonce, content, 0, 1, 8) Then
                        Dim guidBytes As Byte() = New Byte(15) {}
                        Array.Copy(content, 9, guidBytes, 0, 16)
                        Dim sessionGuid As New Guid(guidBytes)
                        Dim licenseCount As Integer = BitConverter.ToInt32(content, 25)
                        Dim heartbeatSeconds As Integer = BitConverter.ToInt32(content, 29)
                        ' The previous session's heartbeat is stopped before the shared instance
                        ' is replaced, so only one heartbeat timer is kept running through that
                        ' instance.
                        If FloatingSession.Instance IsNot Nothing Then
                            FloatingSession.Instance.StopHeartbeat()
                        End If
                        FloatingSession.Instance = New FloatingSession(sessionId, machineId, sessionGuid, licenseCount, serverRequest.ServiceUrl, heartbeatSeconds, messageRequest)
                        ' Due time and period are both heartbeatSeconds * 1000 ms, so 60 seconds
                        ' gives a first check after 60000 ms and one every 60000 ms after that.
                        FloatingSession.Instance.HeartbeatTimer = New System.Threading.Timer(New TimerCallback(AddressOf FloatingSession.Instance.CheckHeartbeat), Nothing, heartbeatSeconds * 1000, heartbeatSeconds * 1000)
                        Return True
                    End If
                    status = LicenseStatus.FloatingLicenseServerError
                    If Not silent Then
                        HandleServerError(messageRequest)
                    End If
                    Return False
                End If
                status = LicenseStatus.FloatingLicenseUserExceeded
                If Not silent Then
                    HandleUserLimitExceeded(messageRequest)
                End If
                Return False
            End If
            status = LicenseStatus.FloatingLicenseServerError
            If Not silent Then
                HandleServerError(messageRequest)
            End If
            Return False
        Catch ex As Exception
            status = LicenseStatus.FloatingLicenseServerError
            If Not silent Then
                HandleServerError(messageRequest)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases every registered floating client when the process exits; exceptions are swallowed
    ''' because there is no caller left to report them to.
    ''' </summary>
    Private Shared Sub OnProcessExit(sender As Object, e As EventArgs)
        Try
            FloatingLicenseClient.ReleaseAll(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The WCF route: the request carries the machine name instead of a payload, and the reply is
    ''' signature-checked without decryption. On success the new client is registered and its id
    ''' returned through clientId, which stays empty on every failure path.
    ''' </summary>
    Friend Shared Function TryActivateFloatingService(key As Byte(), iv As Byte(), serverRequest As LicenseCheckRequest, messageRequest As LicenseCheckRequest, ByRef status As LicenseStatus, silent As Boolean, replaceExisting As Boolean, <Out> ByRef clientId As String, securityMode As SecurityMode, credential As NetworkCredential) As Boolean
        clientId = ""
        Try
            ' The flag limits the ProcessExit hook to the first call, so clients are released once
            ' at exit however many activations ran.
            If Not _exitHookRegistered Then
                _exitHookRegistered = True
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
            End If
            Dim random As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim nonce As Byte() = New Byte(7) {}
            random.GetBytes(nonce)
            Dim sessionId As ULong = BitConverter.ToUInt64(nonce, 0)
            Dim machineId As Byte() = Encoding.Unicode.GetBytes(GetHardwareId(True, True, True, True, True, True, True))
            Dim overrideId As String = GetHardwareIdOverride()
            If overrideId IsNot Nothing AndAlso overrideId.Length > 0 AndAlso overrideId <> StringTable.GetString(74002) Then
                machineId = Encoding.Unicode.GetBytes(overrideId)
            End If
            Dim machineName As Byte() = Encoding.Unicode.GetBytes(Environment.MachineName)
            ' Layout of 11 + m + n bytes: byte 0 is 0, bytes 1 to 8 the nonce, byte 9 the id
            ' length, the id, one byte for the name length, then the name; with m = 40 and n = 16
            ' the name length sits at 50 and the name starts at 51.
            Dim request As Byte() = New Byte(10 + machineId.Length + machineName.Length) {}
            request(0) = 0
            Array.Copy(nonce, 0, request, 1, 8)
            request(9) = Convert.ToByte(machineId.Length)
            Array.Copy(machineId, 0, request, 10, machineId.Length)
            request(10 + machineId.Length) = Convert.ToByte(machineName.Length)
            Array.Copy(machineName, 0, request, 11 + machineId.Length, machineName.Length)
            ' An endpoint with no extra headers over NetTcp in the caller's security mode; Windows
            ' credentials are applied only when one is given.
            Dim address As New EndpointAddress(New Uri(serverRequest.FloatingServiceUrl), New AddressHeader(-1) {})
            Dim tcpBinding As New NetTcpBinding(securityMode)
            tcpBinding.MaxConnections = 4500
            Dim factory As New ChannelFactory(Of ILicenseService)(tcpBinding, address)
            If credential IsNot Nothing Then
                factory.Credentials.Windows.ClientCredential = credential
            End If
            Dim service As ILicenseService = factory.CreateChannel()
            Dim response As Byte() = service.RequestLicense(request)
            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                status = LicenseStatus.FloatingLicenseUserExceeded
                If Not silent Then
                    HandleUserLimitExceeded(messageRequest)
                End If
                Return False
            End If
            If response Is Nothing OrElse response.Length = 0 Then
                status = LicenseStatus.FloatingLicenseServerError
                If Not silent Then
                    HandleServerError(messageRequest)
                End If
                Return False
            End If
            Dim signedResponse As Byte() = response
            ' Same content layout and checks as TryActivateFloatingLicense: status byte 0, nonce
            ' echo, GUID at 9, license count at 25, heartbeat seconds at 29.
            If LicenseCheckRequest.VerifyServiceSignature(signedResponse) Then
                Dim responseStream As New MemoryStream(signedResponse)
                Dim reader As New BinaryReader(responseStream)
                responseStream.Position = 0L
                Dim signature As Byte() = reader.ReadBytes(reader.ReadInt32())
                Dim content As Byte() = reader.ReadBytes(CInt(responseStream.Length - 4L - signature.Length))
                reader.Close()
                If content.Length > 0 AndAlso content(0) = 0 Then
                    If BytesMatchAt(nonce, content, 0, 1, 8) Then
                        Dim guidBytes As Byte() = New Byte(15) {}
                        Array.Copy(content, 9, guidBytes, 0, 16)
                        Dim sessionGuid As New Guid(guidBytes)
                        Dim licenseCount As Integer = BitConverter.ToInt32(content, 25)
                        Dim heartbeatSeconds As Integer = BitConverter.ToInt32(content, 29)
                        ' With replaceExisting set, timers of clients already registered are
                        ' stopped before the new one is added.
                        If replaceExisting Then
                            FloatingLicenseClient.StopAllTimers()
                        End If
                        ' The client keeps the live channel and factory, and also gets its own
                        ' binding built with the same security mode and connection limit along
                        ' with the credential.
                        Dim client As New FloatingLicenseClient(sessionId, machineId, sessionGuid, licenseCount, serverRequest.FloatingServiceUrl, heartbeatSeconds, messageRequest, service, factory)
                        client.EndpointUrl = serverRequest.FloatingServiceUrl
                        client.Binding = New NetTcpBinding(securityMode)
                        client.Binding.MaxConnections = 4500
                        client.Credential = credential
                        FloatingLicenseClient.RegisterClient(client.ClientId, client)
                        ' Validate runs every heartbeatSeconds * 1000 ms, starting one interval
                        ' after registration.
                        client.RenewalTimer = New System.Threading.Timer(New TimerCallback(AddressOf client.Validate), Nothing, heartbeatSeconds * 1000, heartbeatSeconds * 1000)
                        clientId = client.ClientId
                        Return True
                    End If
                    status = LicenseStatus.FloatingLicenseServerError
                    If Not silent Then
                        HandleServerError(messageRequest)
                    End If
                    Return False
                End If
                status = LicenseStatus.FloatingLicenseUserExceeded
                If Not silent Then
                    HandleUserLimitExceeded(messageRequest)
                End If
                Return False
            End If
            status = LicenseStatus.FloatingLicenseServerError
            If Not silent Then
                HandleServerError(messageRequest)
            End If
            Return False
        Catch ex As Exception
            status = LicenseStatus.FloatingLicenseServerError
            If Not silent Then
                HandleServerError(messageRequest)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Background worker entry point; always forces a refresh.
    ''' </summary>
    Private Shared Sub OnBackgroundCheck(sender As Object, e As DoWorkEventArgs)
        RefreshLicenseState(True)
    End Sub

    ''' <summary>
    ''' Runs once unless forced. A non-forced call reuses a stored identity, while a forced call
    ''' always rebuilds it from hardware ids and saves it; only the first successful non-forced load
    ''' starts the 500 ms check timer.
    ''' </summary>
    Friend Shared Sub RefreshLicenseState(forceRefresh As Boolean)
        If Not _checkStarted OrElse forceRefresh Then
            _checkStarted = True
            Dim licenseDirectory As String = ""
            Dim loaded As Boolean = False
            Dim data As LicenseData = Nothing
            Try
                licenseDirectory = GetLicenseDirectory(False)
                ReadRegistryLicense(data, Nothing, licenseDirectory)
                LoadLicenseFromFiles(data, Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554470)), licenseDirectory)
                ReadLicenseFile(data, Nothing, licenseDirectory)
                ' The stored identity is split on backslashes with empty entries dropped, so
                ' "a\\b\c" yields a, b and c; fewer than three parts or invalid Base64 throw, are
                ' swallowed, and leave loaded False.
                If Not forceRefresh AndAlso data IsNot Nothing AndAlso data.Identity IsNot Nothing AndAlso data.Identity.Length > 0 Then
                    Dim identity As String = data.Identity
                    Dim separators As Char() = New Char(0) {}
                    separators(0) = "\"c
                    Dim parts As String() = identity.Split(separators, StringSplitOptions.RemoveEmptyEntries)
                    _customerName = parts(0).Trim()
                    _companyName = parts(1).Trim()
                    _instanceCode = parts(2).Trim()
                    _installPath = Encoding.Unicode.GetString(Convert.FromBase64String(data.EncodedPath))
                    loaded = True
                End If
            Catch
            End Try
            ' A validation key equal to ExpiredStateCode discards whatever was loaded, so the
            ' identity is regenerated.
            If GetValidationKey() = ExpiredStateCode Then
                loaded = False
            End If
            If Not loaded Then
                _customerName = GetCustomerHardwareId(True, True, True, True, True, True, False)
                _companyName = GetCompanyHardwareId(True, True, True, True, True, True, False)
                _instanceCode = GetHardwareId(True, True, True, True, True, True, False)
                ' The install path takes the first non-empty of the composite serial, the
                ' alternate license name and the BIOS serial; if all are empty it keeps its
                ' previous value.
                If _compositeSerial IsNot Nothing AndAlso _compositeSerial.Length > 0 Then
                    _installPath = _compositeSerial
                ElseIf _alternateLicenseName IsNot Nothing AndAlso _alternateLicenseName.Length > 0 Then
                    _installPath = _alternateLicenseName
                ElseIf _biosSerial IsNot Nothing AndAlso _biosSerial.Length > 0 Then
                    _installPath = _biosSerial
                End If
                ' If none of the readers produced an object, a new one is created so the rebuilt
                ' identity can still be saved.
                If data Is Nothing Then
                    data = New LicenseData()
                End If
                Dim target As LicenseData = data
                Dim identityParts As String() = New String(4) {}
                identityParts(0) = _customerName
                identityParts(1) = StringTable.GetString(74056)
                identityParts(2) = _companyName
                identityParts(3) = StringTable.GetString(74056)
                identityParts(4) = _instanceCode
                target.Identity = String.Concat(identityParts)
                data.EncodedPath = Convert.ToBase64String(Encoding.Unicode.GetBytes(_installPath))
                SaveLicense(data, Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554470)), False, licenseDirectory)
            End If
            ' The lock makes the test and set of _isExpired atomic, so concurrent callers cannot
            ' each start a timer and attach the handler twice.
            SyncLock _stateLock
                If Not forceRefresh Then
                    If loaded AndAlso Not _isExpired Then
                        _isExpired = True
                        LicenseCheckScheduler.CheckTimer = New System.Threading.Timer(New TimerCallback(AddressOf LicenseCheckScheduler.OnTimerTick), Nothing, 500, 500)
                        AddHandler LicenseCheckEvents.LicenseCheckFinishedHID, New LicenseCheckEvents.LicenseCheckHandler(AddressOf OnLicenseCheckFinished)
                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The flag makes the detach happen once; later events do nothing, and a failure to remove the
    ''' handler is ignored.
    ''' </summary>
    Private Shared Sub OnLicenseCheckFinished()
        If Not _handlerDetached Then
            _handlerDetached = True
            Try
                ' A new delegate to the same shared method compares equal to the one added, so
                ' RemoveHandler finds and removes it.
                RemoveHandler LicenseCheckEvents.LicenseCheckFinishedHID, New LicenseCheckEvents.LicenseCheckHandler(AddressOf OnLicenseCheckFinished)
            Catch
            End Try
        End If
    End Sub

End Class
End Namespace
