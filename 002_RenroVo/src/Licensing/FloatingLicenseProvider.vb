' Supplies licenses to the .NET LicenseManager by overriding GetLicense, which runs CheckLicense
' either inline or on a BackgroundWorker and then raises
' LicenseContext2.LicenseCheckEvents.RaiseCheckCompleted. Most state is Shared, so every provider
' object sees the same _licenseBusy guard, _initialized flag and SyncRoot. OnDoWork,
' OnWorkCompleted and EnsureInitialized hold SyncRoot while they call CheckLicense or raise the
' completion event. Win32 imports are declared for file, process, window and network-adapter
' calls. Shared helpers build formatted messages from the string table and turn hashed text into
' hex strings.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Licensing
	<DesignTimeVisible(False)>
	Partial Friend Class FloatingLicenseProvider
		Inherits LicenseProvider

#Region "Members "

		''' <summary>
		''' GetValidationKey returns this value, and GetLicense compares the two to decide whether
		''' the background path is considered at all.
		''' </summary>
		Private Const ExpiredStateCode As Integer = 1718264361
		''' <summary>
		''' Equals 1/2^31 (1/2147483648), the reciprocal of the count of non-negative Int32 values.
		''' </summary>
		Private Const InverseIntRange As Double = 4.656612873077393E-10
		''' <summary>
		''' Equals 1/2^32 (1/4294967296), the reciprocal of the count of UInt32 values.
		''' </summary>
		Private Const InverseUIntRange As Double = 2.3283064365386963E-10
		Private Const DefaultSeedB As UInteger = 842502087UI
		Private Const DefaultSeedC As UInteger = 3579807591UI
		Private Const DefaultSeedD As UInteger = 273326509UI
		''' <summary>
		''' 2^30: only bit 30 is set.
		''' </summary>
		Private Const BitThirty As UInteger = 1073741824UI
		''' <summary>
		''' 0x80000000, the Win32 GENERIC_READ access right used as CreateFile's desiredAccess.
		''' </summary>
		Private Const GenericRead As UInteger = 2147483648UI
		Private Const LoadFlagOne As UInteger = 1UI
		Private Const LoadFlagTwo As UInteger = 2UI
		Private Const SaveFlagOne As UInteger = 1UI
		Private Const SaveFlagTwo As UInteger = 2UI
		Private Const SaveFlagThree As UInteger = 3UI
		Private Const SaveFlagFour As UInteger = 4UI

		''' <summary>
		''' OnDoWork, OnWorkCompleted and EnsureInitialized each hold this lock, so a background
		''' check, the completion event and the one-off initial check cannot overlap.
		''' </summary>
		Friend Shared SyncRoot As Object
		Friend Shared CacheLock As Object
		Private Shared _licenseCache As SortedList
		Private Shared _secondaryCache As SortedList
		''' <summary>
		''' While True, GetLicense returns an empty-key ProvidedLicense at once instead of starting
		''' another check. GetLicense's inline path sets it back to False after CheckLicense
		''' returns.
		''' </summary>
		Private Shared _licenseBusy As Boolean
		''' <summary>
		''' EnsureInitialized sets this before running its check, so later calls skip the check even
		''' if the first one throws.
		''' </summary>
		Private Shared _initialized As Boolean
		Friend Shared ServiceBytes() As Byte

		''' <summary>
		''' These are instance fields, unlike the Shared state around them, so each provider object
		''' keeps its own values.
		''' </summary>
		Private _rngStateA As UInteger
		Private _rngStateB As UInteger
		Private _rngStateC As UInteger
		Private _rngStateD As UInteger
		Private _bitBuffer As UInteger

		Friend Shared EncryptionKey() As Byte
		Friend Shared EncryptionIv() As Byte
		Friend Shared LicenseKey As String
		Friend Shared LicenseSecret As String

		Private Shared _refreshTimer As System.Timers.Timer
		Private Shared _lastCheckTime As Date

		Private Shared _cachedKeyBytes() As Byte
		Private Shared _exitHookRegistered As Boolean = False

		Private Shared _customerName As String = String.Empty
		Private Shared _companyName As String = String.Empty
		Private Shared _instanceCode As String = String.Empty

		Private Shared _installPath As String = String.Empty

		Private Shared _checkStarted As Boolean = False
		Private Shared _isExpired As Boolean = False

		Private Shared _stateLock As Object
		Private Shared _handlerDetached As Boolean = False


		Friend Shared IsDesignMode As Boolean
		Friend Shared LicenseStatusCode As Integer = -1
		Friend Shared CurrentStatus As LicenseCheckRequest = Nothing

		Private Shared _licenseText As String = Nothing

		Friend Shared PrimaryName As String = ""
		Friend Shared ProxyAddress As String = ""
		Private Shared _biosSerial As String = ""
		Private Shared _biosSerialLoaded As Boolean = False

		Private Shared _compositeSerial As String = ""
		Private Shared _compositeSerialLoaded As Boolean = False
		Private Shared _adapterSerial As String = ""
		Private Shared _adapterSerialLoaded As Boolean = False
		Private Shared _countryCode As String = ""
		Private Shared _isCountryLocked As Boolean = False
		Private Shared _networkIdentifiers As New Hashtable
		Private Shared _regionCode As String = ""
		Private Shared _isRegionSet As Boolean = False
		Private Shared _currencyCode As String = ""
		Private Shared _isCurrencySet As Boolean = False
		Private Shared _alternateLicenseName As String = ""
		Private Shared _isLanguageSet As Boolean = False
		Private Shared _diskIdentifiers As New Hashtable
		Private Shared _driveSerial As String = ""
		Private Shared _driveSerialLoaded As Boolean = False
		Private Shared _deviceInstanceId As String = ""
		Private Shared _deviceInstanceIdLoaded As Boolean = False

#End Region 'Members

#Region "Unmanaged code "

		''' <summary>
		''' In Win32, EnableWindow's return value tells whether the window was disabled before the
		''' call, not whether the call succeeded.
		''' </summary>
		<DllImport("user32.dll", EntryPoint:="EnableWindow")>
		Friend Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
		End Function

		<DllImport("kernel32.dll", EntryPoint:="GetModuleFileName", SetLastError:=True)>
		Public Shared Function GetModuleFileName(<[In]> ByVal hModule As IntPtr, <Out> ByVal fileName As StringBuilder, <[In], MarshalAs(UnmanagedType.U4)> ByVal size As Integer) As UInteger
		End Function

		<DllImport("kernel32.dll", EntryPoint:="TerminateProcess", CharSet:=CharSet.Auto, SetLastError:=True)>
		Friend Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal exitCode As Integer) As Boolean
		End Function

		<DllImport("kernel32.dll", EntryPoint:="GetCurrentProcess", CharSet:=CharSet.Ansi, SetLastError:=True)>
		Friend Shared Function GetCurrentProcess() As IntPtr
		End Function

		<DllImport("kernel32", EntryPoint:="GetFileSize", SetLastError:=True)>
		Private Shared Function GetFileSize(ByVal hFile As UInteger, ByVal fileSizeHigh As IntPtr) As UInteger
		End Function

		<DllImport("kernel32", EntryPoint:="ReadFile", SetLastError:=True)>
		Private Shared Function ReadFile(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToRead As UInteger, ByRef bytesRead As UInteger, ByVal overlapped As IntPtr) As UInteger
		End Function

		''' <summary>
		''' This overload returns the handle as UInteger so that it matches the handle parameter of
		''' GetFileSize, ReadFile, WriteFile and CloseHandle below.
		''' </summary>
		<DllImport("kernel32", EntryPoint:="CreateFile", SetLastError:=True)>
		Private Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As UInteger
		End Function

		''' <summary>
		''' This overload differs in its IntPtr return, Integer flags and the lack of SetLastError,
		''' so Marshal.GetLastWin32Error is not reliable after calling it.
		''' </summary>
		<DllImport("kernel32.dll", EntryPoint:="CreateFile")>
		Private Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As Integer, ByVal securityAttributes As IntPtr, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As IntPtr) As IntPtr
		End Function

		<DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)>
		Private Shared Function WriteFile(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToWrite As UInteger, ByRef bytesWritten As UInteger, ByVal overlapped As IntPtr) As Boolean
		End Function

		<DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
		Private Shared Function CloseHandle(ByVal handle As UInteger) As Boolean
		End Function

		''' <summary>
		''' The caller allocates the buffer. bufferLength is ByRef so the API can report the size it
		''' needs when the buffer given is too small.
		''' </summary>
		<DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=CharSet.Ansi)>
		Friend Shared Function GetAdaptersInfo(ByVal adapterInfo As IntPtr, ByRef bufferLength As Long) As Integer
		End Function

#End Region 'Unmanaged code

		''' <summary>
		''' Runs once, before the first Shared member is used. EncryptionKey and EncryptionIv get 32
		''' and 16 elements, because VB array bounds give the upper index (31 and 15).
		''' </summary>
		Shared Sub New()
			SyncRoot = New Object
			CacheLock = New Object
			_licenseCache = New SortedList
			_secondaryCache = New SortedList
			_licenseBusy = False
			_initialized = False
			ServiceBytes = New Byte() {}
			EncryptionKey = New Byte(31) {}
			EncryptionIv = New Byte(15) {}
			LicenseKey = ""
			LicenseSecret = ""
			_cachedKeyBytes = {}
			_exitHookRegistered = False
			_customerName = String.Empty
			_companyName = String.Empty
			_instanceCode = String.Empty
			_installPath = String.Empty
			_checkStarted = False
			_isExpired = False
			_stateLock = New Object
			_handlerDetached = False
			IsDesignMode = False
			LicenseStatusCode = -1
			CurrentStatus = Nothing
			_licenseText = Nothing
			PrimaryName = ""
			ProxyAddress = ""
			_biosSerial = ""
			_biosSerialLoaded = False
			_compositeSerial = ""
			_compositeSerialLoaded = False
			_adapterSerial = ""
			_adapterSerialLoaded = False
			_countryCode = ""
			_isCountryLocked = False
			_macIdentifiers = New Hashtable
			_regionCode = ""
			_isRegionSet = False
			_currencyCode = ""
			_isCurrencySet = False
			_alternateLicenseName = ""
			_isLanguageSet = False
			_diskIdentifiers = New Hashtable
			_driveSerial = ""
			_driveSerialLoaded = False
			_deviceInstanceId = ""
			_deviceInstanceIdLoaded = False

		End Sub

		''' <summary>
		''' LicenseManager creates providers through a public parameterless constructor, and
		''' EnsureInitialized uses it too. It sets nothing, so the instance fields start at their
		''' defaults.
		''' </summary>
		Public Sub New()

		End Sub

		Private Shared Function GetValidationKey() As Integer
			Return ExpiredStateCode
		End Function

		Private Sub OnDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
			' The array is unpacked in the order GetLicense packs it for RunWorkerAsync: context,
			' type, instance, allowExceptions. A change to either side must keep that order.
			Dim args As Object() = CType(e.Argument, Object())
			Dim context As LicenseContext = TryCast(args(0), LicenseContext)
			Dim componentType As Type = TryCast(args(1), Type)
			Dim instance As Object = args(2)
			Dim allowExceptions As Boolean = CBool(args(3))
			SyncLock SyncRoot
				' The result goes to e.Result on the worker thread, while GetLicense has already
				' returned its placeholder license to the caller.
				e.Result = CheckLicense(context, componentType, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
			End SyncLock
		End Sub

		Private Sub OnWorkCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
			SyncLock SyncRoot
				' The event is raised on the thread BackgroundWorker chooses for
				' RunWorkerCompleted, which is the UI thread only when RunWorkerAsync was called
				' from one.
				LicenseContext2.LicenseCheckEvents.RaiseCheckCompleted()
			End SyncLock
		End Sub

		Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal componentType As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
			' The flag is set before the busy test, so even a rejected reentrant call records that
			' a check was requested.
			LicenseContext2.LicenseCheckEvents.CheckRequested = True
			If _licenseBusy Then
				Return New ProvidedLicense(Me, "")
			End If
			_licenseBusy = True
			Dim runInBackground As Boolean = True
			' A null context counts as runtime. At design time the check runs inline, so the
			' designer gets the real result.
			If context IsNot Nothing AndAlso context.UsageMode = LicenseUsageMode.Designtime Then
				runInBackground = False
			End If
			Dim worker As BackgroundWorker
			Dim result As License
			If GetValidationKey() <> ExpiredStateCode Then
				If runInBackground Then
					worker = New BackgroundWorker()
					AddHandler worker.DoWork, AddressOf OnDoWork
					AddHandler worker.RunWorkerCompleted, AddressOf OnWorkCompleted
					With worker
						' The four-element array is the only channel to OnDoWork, because DoWork
						' gets a single Argument object.
						.RunWorkerAsync(New Object() {context, componentType, instance, allowExceptions})
					End With
					' The caller gets a placeholder at once, and the real outcome is reported
					' later through RaiseCheckCompleted.
					Return New ProvidedLicense(Me, "")
				End If
			End If
			' This inline path does not take SyncRoot, unlike the worker and initialization paths.
			result = CheckLicense(context, componentType, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
			_licenseBusy = False
			LicenseContext2.LicenseCheckEvents.RaiseCheckCompleted()
			Return result
		End Function

		Friend Shared Sub EnsureInitialized()
			If Not _initialized Then
				_initialized = True
				SyncLock SyncRoot
					' A throwaway instance runs the check for the type resolved from the token.
					' The third argument, True, fills CheckLicense's instance parameter, and the
					' fourth sets allowExceptions.
					Call New FloatingLicenseProvider().CheckLicense(Nothing, Type.GetTypeFromHandle(ResourceTokens.TokenResolver.ResolveTypeHandle(33554470)), True, True, False, False, False, "", "", Nothing, False, False, False)
					LicenseContext2.LicenseCheckEvents.RaiseCheckCompleted()
				End SyncLock
			End If
		End Sub

		''' <summary>
		''' The two format arguments are the folder from ResolveAssemblyDirectory and the resolved
		''' type's assembly name joined to fileName by a string-table separator.
		''' </summary>
		Friend Shared Function BuildErrorMessage(ByVal fileName As String) As String
			Dim assemblyFolder As String = ResolveAssemblyDirectory(LicenseManager.CurrentContext)
			Return String.Format(StringResources.StringTable.GetString(73772), assemblyFolder, Type.GetTypeFromHandle(ResourceTokens.TokenResolver.ResolveTypeHandle(33554462)).Assembly.GetName().Name & StringResources.StringTable.GetString(73798) & fileName)
		End Function

		''' <summary>
		''' This builds the same arguments as BuildErrorMessage but formats them with a different
		''' string-table entry.
		''' </summary>
		Friend Shared Function BuildWarningMessage(ByVal fileName As String) As String
			Dim assemblyFolder As String = ResolveAssemblyDirectory(LicenseManager.CurrentContext)
			Return String.Format(StringResources.StringTable.GetString(73804), assemblyFolder, Type.GetTypeFromHandle(ResourceTokens.TokenResolver.ResolveTypeHandle(33554462)).Assembly.GetName().Name & StringResources.StringTable.GetString(73798) & fileName)
		End Function

		''' <summary>
		''' This uses the same format entry as BuildErrorMessage but puts Path.GetTempPath() in
		''' place of the assembly folder.
		''' </summary>
		Friend Shared Function BuildTempMessage(ByVal fileName As String) As String
			Return String.Format(StringResources.StringTable.GetString(73772), Path.GetTempPath(), Type.GetTypeFromHandle(ResourceTokens.TokenResolver.ResolveTypeHandle(33554462)).Assembly.GetName().Name & StringResources.StringTable.GetString(73798) & fileName)
		End Function

		Friend Shared Function ComputeHexHash(ByVal text As String) As String
			' Null or empty text returns String.Empty without hashing, so it cannot be told apart
			' from a missing value.
			If text Is Nothing OrElse text.Length = 0 Then
				Return String.Empty
			End If
			' Encoding.Default depends on the runtime and the machine's code page, so the same
			' non-ASCII text can hash differently on different machines.
			Dim data As Byte() = Encoding.Default.GetBytes(text)
			Dim hash As Byte() = StringResources.StringTable.HashBytes(data)
			' BitConverter.ToString writes two hex digits per byte joined by separators. The
			' Replace strips a string-table entry from that output, giving one continuous hex
			' string.
			Return BitConverter.ToString(hash).Replace(StringResources.StringTable.GetString(73832), "")
		End Function
	End Class
End Namespace
