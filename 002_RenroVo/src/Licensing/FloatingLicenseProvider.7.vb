' Keeps floating-license sessions alive by periodically sending the license server a request that
' carries a fresh random nonce, and counts a reply as contact only when that nonce comes back.
' When no valid reply arrives within the idle limit, the session records a server-timeout status,
' stops its timer and raises a status change. The remaining classes check usage and trial expiry
' and record an expired status the same way. All failure paths then share one exit sequence:
' disable the main window, show the configured message, and terminate the process with exit code
' 1. FloatingLicenseClient keeps a shared registry keyed by id, and its static helpers stop,
' validate, close or remove the registered clients.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading
Imports System.Security.Cryptography

Namespace Licensing
Partial Friend Class FloatingLicenseProvider
	Inherits LicenseProvider

	Partial Friend Class FloatingSession

		''' <summary>
		''' Server address handed to a new LicenseEncryptor on each heartbeat.
		''' </summary>
		Private _serverUrl As String

		' Methods
		Friend Shared Sub HandleLicenseFailure(ByVal e As LicenseCheckRequest)
			' The message branch and the termination branch are independent: with
			' ShowServerTimeoutMessage false but CloseApplication true, the process still ends,
			' just without a message.
			If e.ShowServerTimeoutMessage Then
				Dim eInternal As String = e.ServerTimeoutMessage
				' When the application will close, the main window is disabled before the message
				' is shown, so it cannot be used in the meantime.
				If e.CloseApplication Then
					If FloatingLicenseProvider.IsDesignMode Then
						' In design mode a backup timer is armed with due time LicenseStatusCode
						' and a 30000 ms period; its callback terminates the process independently
						' of the message.
						FloatingLicenseProvider.ExitTimerHandler.ExitTimer = New Threading.Timer(New TimerCallback(AddressOf (New FloatingLicenseProvider.ExitTimerHandler()).OnExitTimer), Nothing, FloatingLicenseProvider.LicenseStatusCode, 30000)
					End If

					' Any failure to disable the window is swallowed so the message and
					' termination still run.
					Try
						FloatingLicenseProvider.EnableWindow(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle, False)
					Catch
					End Try
				End If

				FloatingLicenseProvider.ShowMessage(eInternal)
			End If

			If e.CloseApplication Then
				Try
					' Exit code 1. Exceptions are ignored, so if termination fails, control simply
					' returns to the caller.
					FloatingLicenseProvider.TerminateProcess(FloatingLicenseProvider.GetCurrentProcessHandle(), 1)
				Catch
				End Try
			End If
		End Sub


		' Fields


		' Constructors
		Public Sub New(ByVal expiryTicks As ULong, ByVal licenseData As Byte(), ByVal licenseId As Guid, ByVal maxIdleSeconds As Int32, ByVal serverUrl As String, ByVal maxUsers As Int32, ByVal options As LicenseCheckRequest)
			Me._expiryTicks = expiryTicks
			Me._licenseData = licenseData
			Me._licenseId = licenseId
			Me._maxIdleSeconds = maxIdleSeconds
			Me._serverUrl = serverUrl
			Me._maxUsers = maxUsers
			Me._options = options
			' Despite its name, _expiration holds the time of the last confirmed server contact.
			' Starting it at construction gives a full idle window before the first successful
			' heartbeat is needed.
			Me._expiration = DateTime.Now
		End Sub


		' Methods
		Public Sub StopHeartbeat()
			If Not Me.HeartbeatTimer Is Nothing Then
				Try
					' Change(-1, -1) disables further callbacks before disposal. Clearing the
					' field makes a second StopHeartbeat call a no-op.
					Me.HeartbeatTimer.Change(-1, -1)
					Me.HeartbeatTimer.Dispose()
					Me.HeartbeatTimer = Nothing
				Catch
				End Try
			End If

			' Instance is cleared whether or not a timer existed.
			FloatingSession.Instance = Nothing
		End Sub

		Friend Sub CheckHeartbeat(ByVal state As Object)
			' The timeout is checked before contacting the server. For example, with
			' _maxIdleSeconds 60 and the last confirmed contact 61 s ago, the session fails on
			' this tick without another request.
			If (DateTime.Now - Me._expiration).TotalSeconds > Me._maxIdleSeconds Then
				' While loading, only the in-memory status is set. Otherwise the timeout is saved
				' wherever the license is stored, either an HDD file or an external assembly.
				If LicenseContext2.LicenseCheckEvents.GetCurrent().IsLoading Then
					LicenseContext2.LicenseCheckEvents.GetCurrent().Status = IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout
				Else
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.HDD Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToFile(IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout)
					End If
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.ExternalAssembly Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToAssembly(IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout)
					End If
				End If

				' The heartbeat is stopped first so no further ticks run. The status event is
				' raised before the failure handler, which may end the process.
				Me.StopHeartbeat()
				LicenseContext2.LicenseCheckEvents.RaiseStatusChanged()
				HandleLicenseFailure(Me._options)
			Else
				Try

					' Request layout: byte 0 is the command (1), bytes 1–8 are the expiry ticks in
					' machine byte order, 9–16 the nonce, 17–32 the license GUID, and the license
					' data follows from 33.
					Dim byteArray As Byte() = BitConverter.GetBytes(Me._expiryTicks)

					Dim randomBytes As Byte() = New Byte(7) {}
					Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
						generator.GetBytes(randomBytes)
					End Using

					' The upper bound of 32 + n gives 33 + n bytes, exactly the header plus the
					' data. For example, 100 data bytes give a 133-byte request.
					Dim sendBytes As Byte() = New Byte(32 + Me._licenseData.Length) {}
					sendBytes(0) = 1
					Array.Copy(CType(byteArray, [Array]), 0, CType(sendBytes, [Array]), 1, 8)
					Array.Copy(CType(randomBytes, [Array]), 0, CType(sendBytes, [Array]), 9, 8)
					Array.Copy(CType(Me._licenseId.ToByteArray(), [Array]), 0, CType(sendBytes, [Array]), 17, 16)
					Array.Copy(CType(Me._licenseData, [Array]), 0, CType(sendBytes, [Array]), 33, Me._licenseData.Length)

					Dim aesChannel As New LicenseEncryptor(Me._serverUrl)
					Dim encryptedMessage As Byte() = aesChannel.ActivateLicense(sendBytes)

					' A missing reply or one shorter than 8 bytes leaves _expiration unchanged, so
					' repeated failures eventually trip the idle timeout.
					If encryptedMessage IsNot Nothing AndAlso encryptedMessage.Length >= 8 Then
						Dim decrypted As Byte() = New Byte(-1) {}
						Dim aesServiceProvider As SymmetricAlgorithm = StringResources.StringTable.CreateSymmetricAlgorithm()
						aesServiceProvider.Mode = CipherMode.CBC
						Dim decryptor As ICryptoTransform = aesServiceProvider.CreateDecryptor(FloatingLicenseProvider.EncryptionKey, FloatingLicenseProvider.EncryptionIv)
						Dim outputStream As New IO.MemoryStream()
						Dim decryptStream As New CryptoStream(outputStream, decryptor, CryptoStreamMode.Write)
						decryptStream.Write(encryptedMessage, 0, encryptedMessage.Length)
						' FlushFinalBlock throws on bad padding or a wrong key. The outer Catch
						' then treats that as no contact.
						decryptStream.FlushFinalBlock()
						decrypted = outputStream.ToArray()
						outputStream.Close()
						decryptStream.Close()

						' The reply counts only if the plaintext is exactly this request's 8 nonce
						' bytes. A reply to an earlier request carries a different nonce and is
						' rejected.
						If decrypted IsNot Nothing AndAlso decrypted.Length = 8 AndAlso FloatingLicenseProvider.BytesMatchAt(decrypted, randomBytes, 0, 0, 8) Then
							Me._expiration = DateTime.Now
						End If
					End If

				Catch
				End Try
			End If
		End Sub

	End Class

	''' <summary>
	''' Client variant of the floating check over a service channel. Each instance reconnects lazily
	''' and fails once _timeoutSeconds pass without a verified reply.
	''' </summary>
	Friend Class FloatingLicenseClient

		''' <summary>
		''' Registry of live clients. Most helpers lock it, but RegisterClient and ClientCount use
		''' it without the lock.
		''' </summary>
		Private Shared ActiveClients As New Dictionary(Of String, FloatingLicenseClient)()
		Friend RenewalTimer As Threading.Timer
		Private _productCode As ULong
		Private _payloadBytes As Byte()
		Private _timeoutSeconds As Integer
		Private _serverLocation As String
		''' <summary>
		''' Time of the last reply whose signature and echo both checked out. Validate compares it
		''' with _timeoutSeconds.
		''' </summary>
		Private _lastResponse As DateTime
		Private _sessionGuid As Guid
		Private _clientRevision As Integer
		Private _channel As ILicenseService
		Private _options As LicenseCheckRequest
		Private _serviceFactory As ChannelFactory(Of ILicenseService)
		Friend Binding As NetTcpBinding
		Friend Credential As System.Net.NetworkCredential
		Friend EndpointUrl As String
		Friend ClientId As String
		''' <summary>
		''' Set during Connect so that a Validate call overlapping a connection attempt returns
		''' immediately.
		''' </summary>
		Private _isConnecting As Boolean

		' Methods
		Private Shared Sub ForwardFailure(ByVal options As LicenseCheckRequest)
			' Routes client failures through the same message-and-exit path as the session.
			FloatingSession.HandleLicenseFailure(options)
		End Sub

		''' <summary>
		''' Stops every timer but keeps the entries and their channels.
		''' </summary>
		Friend Shared Sub StopAllTimers()
			SyncLock ActiveClients
				For Each entry As KeyValuePair(Of String, FloatingLicenseClient) In ActiveClients
					entry.Value.StopRenewal()
				Next
			End SyncLock
		End Sub

		Friend Shared Sub StopClient(ByVal id As String)
			SyncLock ActiveClients
				If ActiveClients.ContainsKey(id) Then
					ActiveClients(id).StopRenewal()
				End If
			End SyncLock
		End Sub

		Friend Shared Function ClientCount() As Integer
			Return ActiveClients.Count
		End Function

		''' <summary>
		''' Closes every channel, then empties the registry. The timers are not stopped here.
		''' </summary>
		Friend Shared Sub CloseAll()
			SyncLock ActiveClients
				For Each entry As KeyValuePair(Of String, FloatingLicenseClient) In ActiveClients
					entry.Value.CloseChannel()
				Next
				ActiveClients.Clear()
			End SyncLock
		End Sub

		Friend Shared Sub RemoveClient(ByVal id As String)
			SyncLock ActiveClients
				If ActiveClients.ContainsKey(id) Then
					ActiveClients(id).CloseChannel()
					ActiveClients.Remove(id)
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Drops all entries without stopping timers or closing channels.
		''' </summary>
		Friend Shared Sub ClearClients()
			SyncLock ActiveClients
				ActiveClients.Clear()
			End SyncLock
		End Sub

		Friend Shared Sub RegisterClient(ByVal id As String, ByVal client As FloatingLicenseClient)
			' Dictionary.Add throws ArgumentException if the id is already registered.
			ActiveClients.Add(id, client)
		End Sub

		' Constructors
		Public Sub New(ByVal productCode As ULong, ByVal payloadBytes As Byte(), ByVal sessionGuid As Guid, ByVal timeoutSeconds As Integer, ByVal serverLocation As String, ByVal clientRevision As Integer, ByVal options As LicenseCheckRequest, ByVal channel As ILicenseService, ByVal serviceFactory As ChannelFactory(Of ILicenseService))
			' Each instance gets its own id, which UnregisterClient later uses.
			Me.ClientId = Guid.NewGuid().ToString()
			Me._productCode = productCode
			Me._payloadBytes = payloadBytes
			Me._sessionGuid = sessionGuid
			Me._timeoutSeconds = timeoutSeconds
			Me._serverLocation = serverLocation
			Me._clientRevision = clientRevision
			Me._options = options
			Me._channel = channel
			Me._lastResponse = DateTime.Now
			Me._serviceFactory = serviceFactory
		End Sub

		' Methods
		Public Sub StopRenewal()
			If Me.RenewalTimer IsNot Nothing Then
				Try
					' Same disable-then-dispose order as the session timer. A cleared field makes
					' repeat calls harmless.
					Me.RenewalTimer.Change(-1, -1)
					Me.RenewalTimer.Dispose()
					Me.RenewalTimer = Nothing
				Catch
				End Try
			End If
		End Sub

		Friend Sub CloseChannel()
			Dim openChannel As IChannel = Nothing
			Try
				Try
					If Me._channel IsNot Nothing Then
						openChannel = CType(Me._channel, IChannel)
						' Close is only valid on a healthy channel, because Close on a faulted WCF
						' channel throws. A faulted channel is aborted instead.
						If openChannel.State <> CommunicationState.Faulted Then
							openChannel.Close()
						Else
							openChannel.Abort()
						End If
					End If
				Catch
					' If Close throws, Abort still releases the channel's resources.
					If openChannel IsNot Nothing Then
						openChannel.Abort()
					End If
				Finally
					' The channel is always cleared, so the next Validate sees Nothing and
					' reconnects.
					Me._channel = Nothing
				End Try
			Catch
			Finally
				Me._channel = Nothing
			End Try
		End Sub

		Friend Sub Connect()
			Me._isConnecting = True
			Try
				' The existing factory is tried first.
				Me._channel = Me._serviceFactory.CreateChannel()
			Catch
				Try
					' As a fallback, a fresh factory is built from Binding and EndpointUrl with no
					' address headers, and Credential is applied when one is set.
					Dim factory As New ChannelFactory(Of ILicenseService)(Me.Binding, New EndpointAddress(New Uri(Me.EndpointUrl), New AddressHeader(-1) {}))
					If Me.Credential IsNot Nothing Then
						factory.Credentials.Windows.ClientCredential = Me.Credential
					End If
					' The new factory replaces the old one for later Connect calls.
					Me._serviceFactory = factory
					Me._serviceFactory.CreateChannel()
				Catch
				End Try
			End Try
			' Every exception above is caught, so the flag is always reset.
			Me._isConnecting = False
		End Sub

		Friend Shared Sub ValidateAll(ByVal state As Object)
			SyncLock ActiveClients
				For Each entry As KeyValuePair(Of String, FloatingLicenseClient) In ActiveClients
					entry.Value.Validate(state)
				Next
			End SyncLock
		End Sub

		Friend Shared Sub ValidateClient(ByVal state As Object, ByVal id As String)
			SyncLock ActiveClients
				If ActiveClients.ContainsKey(id) Then
					ActiveClients(id).Validate(state)
				End If
			End SyncLock
		End Sub

		Friend Sub Validate(ByVal state As Object)
			' Returning early here also skips the timeout check for this tick.
			If Me._isConnecting Then
				Return
			End If
			If Me._channel Is Nothing Then
				Me.Connect()
			End If
			If Me._channel IsNot Nothing Then
				Try
					Dim productBytes As Byte() = BitConverter.GetBytes(Me._productCode)
					Dim nonce As Byte() = New Byte(7) {}
					Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
						generator.GetBytes(nonce)
					End Using
					Dim request As Byte() = New Byte(32 + Me._payloadBytes.Length) {}
					' A Boolean True state selects command 2. Any other value, including Nothing,
					' selects command 1. The rest of the layout matches the session heartbeat.
					If TypeOf state Is Boolean AndAlso CBool(state) Then
						request(0) = 2
					Else
						request(0) = 1
					End If
					Array.Copy(CType(productBytes, [Array]), 0, CType(request, [Array]), 1, 8)
					Array.Copy(CType(nonce, [Array]), 0, CType(request, [Array]), 9, 8)
					Array.Copy(CType(Me._sessionGuid.ToByteArray(), [Array]), 0, CType(request, [Array]), 17, 16)
					Array.Copy(CType(Me._payloadBytes, [Array]), 0, CType(request, [Array]), 33, Me._payloadBytes.Length)
					Dim response As Byte() = Me._channel.SendRequest(request)
					If response IsNot Nothing AndAlso response.Length >= 8 Then
						Dim signedResponse As Byte() = response
						' The whole response must pass VerifySignature before any field is read.
						If LicenseCheckRequest.VerifySignature(signedResponse) Then
							Dim responseStream As New IO.MemoryStream(signedResponse)
							Dim reader As New IO.BinaryReader(responseStream)
							responseStream.Position = 0L
							' Reply format: an Int32 length, that many body bytes, then the echo.
							' For example, a 40-byte reply with a prefix of 12 leaves 40 − 4 − 12
							' = 24 echo bytes.
							Dim body As Byte() = reader.ReadBytes(reader.ReadInt32())
							Dim echo As Byte() = reader.ReadBytes(CInt(responseStream.Length - 4L - body.Length))
							reader.Close()
							' The echo must hold this request's nonce followed by the session
							' GUID. Only then is the contact time refreshed.
							If FloatingLicenseProvider.BytesMatchAt(nonce, echo, 0, 0, 8) AndAlso FloatingLicenseProvider.BytesMatchAt(Me._sessionGuid.ToByteArray(), echo, 0, 8, 16) Then
								Me._lastResponse = DateTime.Now
							End If
						End If
					End If
				Catch
					' On any error the channel is closed and rebuilt, so the next tick starts from
					' a new channel.
					Try
						Me.CloseChannel()
					Catch
					End Try
					Try
						Me.Connect()
					Catch
					End Try
				End Try
			End If
			' This check runs on every call, even when no channel could be opened. With
			' _timeoutSeconds 120, two minutes without a verified reply ends the client.
			If (DateTime.Now - Me._lastResponse).TotalSeconds > Me._timeoutSeconds Then
				If LicenseContext2.LicenseCheckEvents.GetCurrent().IsLoading Then
					LicenseContext2.LicenseCheckEvents.GetCurrent().Status = IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout
				Else
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.HDD Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToFile(IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout)
					End If
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.ExternalAssembly Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToAssembly(IntelliLock.Licensing.LicenseStatus.FloatingLicenseServerTimeout)
					End If
				End If
				Me.StopRenewal()
				' The client is unregistered before the status event and the failure handler run.
				LicenseContext2.LicenseCheckEvents.UnregisterClient(Me.ClientId)
				LicenseContext2.LicenseCheckEvents.RaiseStatusChanged()
				ForwardFailure(Me._options)
			End If
		End Sub

	End Class

	''' <summary>
	''' Allowed uses against recorded uses, shared by both expiry checkers.
	''' </summary>
	Private Class UsageCounters
		Friend AllowedCount As Integer
		Friend UsedCount As Integer
	End Class

	Private Class ExpirationWatcher
		Friend Shared Instance As ExpirationWatcher
		Friend CheckTimer As Threading.Timer
		Friend Counters As UsageCounters
		Private _isCounted As Boolean
		Private _options As LicenseCheckRequest
		Private _ownerAssembly As Reflection.Assembly

		Public Sub New(ByVal options As LicenseCheckRequest, ByVal ownerAssembly As Reflection.Assembly)
			Me._ownerAssembly = ownerAssembly
			Me._options = options
		End Sub

		Public Sub [Stop]()
			If Me.CheckTimer IsNot Nothing Then
				Me.CheckTimer.Dispose()
			End If
			Instance = Nothing
		End Sub

		''' <summary>
		''' The timer is disposed on entry, so each watcher runs this check once.
		''' </summary>
		Friend Sub CheckExpiration(ByVal state As Object)
			Try
				Me.CheckTimer.Dispose()
			Catch
			End Try
			' _isCounted keeps a single instance from adding more than one use.
			If Not Me._isCounted Then
				Me.Counters.UsedCount += 1
				Me._isCounted = True
			End If
			Try
				' With a limit, expiry needs AllowedCount <= UsedCount: Allowed 3 and Used 3
				' expires, while Used 2 does not. Without a limit, any recorded use expires.
				If (Me._options.UseUsageLimit AndAlso Me.Counters.AllowedCount <= Me.Counters.UsedCount) OrElse (Not Me._options.UseUsageLimit AndAlso Me.Counters.UsedCount > 0) Then
					If Me._options IsNot Nothing AndAlso Me._options.IsFullVersion Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SetStatus(IntelliLock.Licensing.LicenseStatus.FullVersionExpired)
					Else
						LicenseContext2.LicenseCheckEvents.GetCurrent().SetStatus(IntelliLock.Licensing.LicenseStatus.EvaluationExpired)
					End If
					' The status just set is saved wherever the license is stored.
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.HDD Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToFile(LicenseContext2.LicenseCheckEvents.GetCurrent().GetStatus())
					End If
					If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.ExternalAssembly Then
						LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToAssembly(LicenseContext2.LicenseCheckEvents.GetCurrent().GetStatus())
					End If
					' Same exit sequence as HandleLicenseFailure, using the expiration message.
					If Me._options.ShowExpirationMessage Then
						If Me._options.CloseApplication Then
							If FloatingLicenseProvider.IsDesignMode Then
								FloatingLicenseProvider.ExitTimerHandler.ExitTimer = New Threading.Timer(New TimerCallback(AddressOf (New FloatingLicenseProvider.ExitTimerHandler()).OnExitTimer), Nothing, FloatingLicenseProvider.LicenseStatusCode, 30000)
							End If
							Try
								FloatingLicenseProvider.EnableWindow(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle, False)
							Catch
							End Try
						End If
						Dim message As String = Me._options.ExpirationMessage
						FloatingLicenseProvider.ShowMessage(message)
					End If
					If Me._options.CloseApplication Then
						Try
							FloatingLicenseProvider.TerminateProcess(FloatingLicenseProvider.GetCurrentProcessHandle(), 1)
						Catch
						End Try
					End If
				End If
			Catch
			End Try
		End Sub

	End Class

	''' <summary>
	''' Backup terminator armed in design mode. Its shared timer is disposed before the process is
	''' ended.
	''' </summary>
	Private Class ExitTimerHandler
		Friend Shared ExitTimer As Threading.Timer

		Friend Sub OnExitTimer(ByVal state As Object)
			ExitTimer.Dispose()
			Try
				FloatingLicenseProvider.TerminateProcess(FloatingLicenseProvider.GetCurrentProcessHandle(), 1)
			Catch
			End Try
		End Sub

	End Class

	''' <summary>
	''' Enforces a trial end date by persisting the latest observed time under SyncRoot.
	''' </summary>
	Private Class TrialTimeChecker
		Friend Shared Instance As TrialTimeChecker
		Friend CheckTimer As Threading.Timer
		Friend Counters As UsageCounters
		Private _isCounted As Boolean
		Private _options As LicenseCheckRequest
		Private _timeState As LicenseData
		Private _protectedType As Type
		Private _keyMaterial As Byte() = New Byte(-1) {}
		Private _ivMaterial As Byte() = New Byte(-1) {}

		Public Sub New(ByVal options As LicenseCheckRequest, ByVal timeState As LicenseData, ByVal protectedType As Type, ByVal keyMaterial As Byte(), ByVal ivMaterial As Byte())
			Me._options = options
			Me._timeState = timeState
			Me._protectedType = protectedType
			Me._keyMaterial = keyMaterial
			Me._ivMaterial = ivMaterial
		End Sub

		Public Sub StopTimer()
			If Me.CheckTimer IsNot Nothing Then
				Me.CheckTimer.Dispose()
			End If
			Instance = Nothing
		End Sub

		Friend Sub CheckTrial(ByVal state As Object)
			Dim message As String
			SyncLock FloatingLicenseProvider.SyncRoot
				' The stored time only moves forward. If the stored time is 10:00 and the clock
				' now reads 9:00, nothing is saved and the expiry test still uses 10:00.
				If DateTime.Compare(DateTime.Now, Me._timeState.LastUsedTime) >= 0 Then
					Me._timeState.LastUsedTime = DateTime.Now
					FloatingLicenseProvider.SaveLicense(Me._timeState, Me._protectedType, True, Nothing)
				End If
				' Expiry is judged from the stored last-used time, not directly from the clock.
				If Me._timeState.LastUsedTime >= Me._options.ExpirationDate Then
					If Not Me._isCounted Then
						Me.Counters.UsedCount += 1
						Me._isCounted = True
					End If
					If (Me._options.UseUsageLimit AndAlso Me.Counters.AllowedCount <= Me.Counters.UsedCount) OrElse (Not Me._options.UseUsageLimit AndAlso Me.Counters.UsedCount > 0) Then
						Try
							If Me._options IsNot Nothing AndAlso Me._options.IsFullVersion Then
								LicenseContext2.LicenseCheckEvents.GetCurrent().SetStatus(IntelliLock.Licensing.LicenseStatus.FullVersionExpired)
							Else
								LicenseContext2.LicenseCheckEvents.GetCurrent().SetStatus(IntelliLock.Licensing.LicenseStatus.EvaluationExpired)
							End If
							If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.HDD Then
								LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToFile(LicenseContext2.LicenseCheckEvents.GetCurrent().GetStatus())
							End If
							If LicenseContext2.LicenseCheckEvents.GetCurrent().GetLicenseLocation() = IntelliLock.Licensing.LicenseLocation.ExternalAssembly Then
								LicenseContext2.LicenseCheckEvents.GetCurrent().SaveStatusToAssembly(LicenseContext2.LicenseCheckEvents.GetCurrent().GetStatus())
							End If
							' Disposing the timer stops further trial checks once expiry has been
							' handled.
							Me.CheckTimer.Dispose()
							If Me._options.ShowTrialExpiredMessage Then
								message = Me._options.TrialExpiredMessage
								' Two placeholders in the message are replaced with the expiration
								' date and the current time.
								message = message.Replace(FloatingLicenseProvider.MessagePlaceholders.StoredValue19, Me._options.ExpirationDate.ToString())
								message = message.Replace(FloatingLicenseProvider.MessagePlaceholders.StoredValue20, DateTime.Now.ToString())
								If Me._options.CloseApplication Then
									If FloatingLicenseProvider.IsDesignMode Then
										FloatingLicenseProvider.ExitTimerHandler.ExitTimer = New Threading.Timer(New TimerCallback(AddressOf (New FloatingLicenseProvider.ExitTimerHandler()).OnExitTimer), Nothing, FloatingLicenseProvider.LicenseStatusCode, 30000)
									End If
									Try
										FloatingLicenseProvider.EnableWindow(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle, False)
									Catch
									End Try
								End If
								FloatingLicenseProvider.ShowMessage(message)
							End If
							If Me._options.CloseApplication Then
								Try
									FloatingLicenseProvider.TerminateProcess(FloatingLicenseProvider.GetCurrentProcessHandle(), 1)
								Catch
								End Try
								' Returning from inside SyncLock still releases SyncRoot.
								Return
							End If
						Catch
						End Try
					End If
				End If
			End SyncLock
		End Sub

	End Class

End Class
End Namespace
