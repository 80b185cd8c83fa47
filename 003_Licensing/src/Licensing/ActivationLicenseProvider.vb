' Implements a .NET LicenseProvider that the component licensing framework calls through
' GetLicense to validate a licensed type. GetLicense guards against re-entry with a shared flag.
' It then either runs ValidateLicense inline or, when the token check differs at runtime, hands it
' to a BackgroundWorker whose handlers take SyncRoot. The inline path and the worker's completion
' handler both call Release on LicenseRuntime.LicenseGate. EnsureInitialized runs one validation
' per process, and the Build*Message helpers compose text from string-table entries, a directory,
' the assembly name and a file name.
Imports System.ComponentModel
Imports System.Text
Namespace Licensing
<DesignTimeVisible(False)> _
Partial Friend Class ActivationLicenseProvider
Inherits LicenseProvider
#Region "Imports API Functions"
	
	''' <summary>
	''' Win32 imports used by the provider; EnableWindow returns whether the window was previously
	''' disabled, not whether the call succeeded.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="EnableWindow")> _
    Friend Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
    End Function
    ''' <summary>
    ''' Writes at most size characters into fileName, so the caller's StringBuilder needs at least
    ''' that capacity; the return value is the number of characters copied, with 0 meaning failure.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetModuleFileName", SetLastError:=True)> _
    Public Shared Function GetModuleFileName(<System.Runtime.InteropServices.In()> ByVal hModule As System.IntPtr, <System.Runtime.InteropServices.Out()> ByVal fileName As System.Text.StringBuilder, <System.Runtime.InteropServices.[In]()> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal size As Integer) As UInteger
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="TerminateProcess", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Friend Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal exitCode As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Returns a pseudo-handle for the calling process that needs no CloseHandle; it is the natural
    ''' argument for TerminateProcess above.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetCurrentProcess", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Friend Shared Function GetCurrentProcess() As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="GetFileSize", SetLastError:=True)> _
    Private Shared Function GetFileSize(ByVal hFile As UInteger, ByVal fileSizeHigh As IntPtr) As UInteger
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="ReadFile", SetLastError:=True)> _
    Private Shared Function ReadFile(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToRead As UInteger, ByRef bytesRead As UInteger, ByVal overlapped As IntPtr) As UInteger
    End Function
    ''' <summary>
    ''' This import returns the handle as UInteger so it can be passed straight to GetFileSize,
    ''' ReadFile, WriteFile and CloseHandle, which all take UInteger handles.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32", EntryPoint:="CreateFile", SetLastError:=True)> _
    Private Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As UInteger
    End Function
    ''' <summary>
    ''' Binds the same CreateFile entry point a second time, returning IntPtr; without SetLastError,
    ''' Marshal.GetLastWin32Error is not reliable after this call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CreateFile")> _
    Private Shared Function CreateFileHandle(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As Integer, ByVal securityAttributes As IntPtr, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As IntPtr) As IntPtr
    End Function
	<System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)> _
    Private Shared Function WriteFile(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToWrite As UInteger, ByRef bytesWritten As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)> _
    Private Shared Function CloseHandle(ByVal hObject As UInteger) As Boolean
    End Function
	<System.Runtime.InteropServices.DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Friend Shared Function GetAdaptersInfo(ByVal adapterInfo As System.IntPtr, ByRef bufferLength As Long) As Integer
    End Function
#End Region
#Region "Private Properties"
    ''' <summary>
    ''' GetLicense compares GetExpectedToken against this value to pick between background and
    ''' inline validation.
    ''' </summary>
    Private Const ExpectedToken As Integer = 1718264361
	Private Const TwoToMinus31 As Double = 4.656612873077393E-10
	Private Const TwoToMinus32 As Double = 2.3283064365386963E-10
	Private Const SeedPrimeA As UInteger = 842502087UI
	Private Const SeedPrimeB As UInteger = 3579807591UI
	Private Const SeedPrimeC As UInteger = 273326509UI
	Private Const BitFlag30 As UInteger = 1073741824UI
	Private Const BitFlag31 As UInteger = 2147483648UI
	Private Const UnitValue As UInteger = 1UI
	Private Const DoubleValue As UInteger = 2UI
	Private Const StepOne As UInteger = 1UI
	Private Const StepTwo As UInteger = 2UI
	Private Const StepThree As UInteger = 3UI
	Private Const StepFour As UInteger = 4UI
	''' <summary>
	''' Serializes ValidateLicense runs from the worker and EnsureInitialized, and the gate release
	''' in the completion handler.
	''' </summary>
	Friend Shared SyncRoot As Object = New Object()
	Friend Shared SecondarySyncRoot As Object = New Object()
	Private Shared _licenseCache As SortedList = New SortedList()
	Private Shared _keyCache As SortedList = New SortedList()
	''' <summary>
	''' Re-entrancy flag: while True, GetLicense returns at once with an empty-key RuntimeLicense;
	''' only the inline path clears it.
	''' </summary>
	Private Shared _isChecking As Boolean = False
	''' <summary>
	''' Checked and set outside SyncRoot, so it stops repeat calls but not a caller who arrives
	''' while the first validation is still running.
	''' </summary>
	Private Shared _isInitialized As Boolean = False
	Friend Shared EmptyBytes As Byte() = New Byte() {}
	Private _pollCount As UInteger
	Private _retryCount As UInteger
	Private _offsetValue As UInteger
	Private _elapsedTicks As UInteger
	Private _lastIndex As UInteger
    Friend Shared EncryptionKey As Byte() = New Byte(31) {} ' placeholder
	Friend Shared EncryptionIv As Byte() = New Byte(15) {} ' placeholder
    Friend Shared KeyPrefix As String = ""
    Friend Shared AlternateKey As String = ""
	Private Shared _refreshTimer As System.Timers.Timer
	Private Shared _lastCheckTime As DateTime
	Private Shared _cachedPayload As Byte() = New Byte() {}
	Private Shared _hasPayload As Boolean = False
	Private Shared _machineName As String = String.Empty
	Private Shared _userName As String = String.Empty
	Private Shared _companyName As String = String.Empty
	Private Shared _contactEmail As String = String.Empty
	Private Shared _isExpired As Boolean = False
	Private Shared _isTrial As Boolean = False
	Private Shared _dataLock As Object = New Object()
	Private Shared _isLicensed As Boolean = False
	Friend Shared IsActivated As Boolean = False
	Friend Shared DaysRemaining As Integer = -1
	Friend Shared CurrentLicense As KeyValidationInput = Nothing
	Private Shared _serialNumber As String = Nothing
    Friend Shared ActivationCode As String = ""
    Friend Shared MachineKey As String = ""
    Private Shared _cachedBiosSerial As String = ""
    Private Shared _biosSerialRead As Boolean = False
    Private Shared _cachedSystemUuid As String = ""
    Private Shared _isRevoked As Boolean = False
    Private Shared _cachedAdapterId As String = ""
    Private Shared _adapterIdRead As Boolean = False
    Private Shared _cachedMacAddress As String = ""
    Private Shared _isBlocked As Boolean = False
    Private Shared _featureTable As System.Collections.Hashtable = New System.Collections.Hashtable()
    Private Shared _cachedBoardId As String = ""
    Private Shared _boardIdRead As Boolean = False
    Private Shared _activationHost As String = ""
    Private Shared _isSuspended As Boolean = False
    Private Shared _cachedProductId As String = ""
    Private Shared _hasRevocation As Boolean = False
    Private Shared _knownNicHashes As System.Collections.Hashtable = New System.Collections.Hashtable()
    Private Shared _cachedNicSerial As String = ""
    Private Shared _nicSerialRead As Boolean = False
    Private Shared _cachedDeviceName As String = ""
    Private Shared _deviceNameRead As Boolean = False
#End Region

    ''' <summary>
    ''' Returns the same constant that GetLicense compares it with.
    ''' </summary>
    Private Shared Function GetExpectedToken() As Integer
        Return ExpectedToken
    End Function

    ''' <summary>
    ''' Unpacks the array built in GetLicense in the order context, type, instance, allowExceptions.
    ''' TryCast yields Nothing for a mismatched context or type, while DirectCast throws if slot 3
    ''' is not a Boolean. The result goes to e.Result for the completion event.
    ''' </summary>
    Private Sub OnLicenseDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim args As Object() = DirectCast(e.Argument, Object())
        Dim context As LicenseContext = TryCast(args(0), LicenseContext)
        Dim licensedType As Type = TryCast(args(1), Type)
        Dim instance As Object = args(2)
        Dim allowExceptions As Boolean = DirectCast(args(3), Boolean)
        SyncLock SyncRoot
            e.Result = ValidateLicense(context, licensedType, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Frees the license gate once the background validation ends; e.Result is not read here, so
    ''' the caller keeps the empty-key license it was already given.
    ''' </summary>
    Private Sub OnLicenseCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        SyncLock SyncRoot
            LicenseRuntime.LicenseGate.Release()
        End SyncLock
    End Sub

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        ' Set before any early return, so even a re-entrant call records that a check was
        ' requested.
        LicenseRuntime.LicenseGate.CheckRequested = True
        If _isChecking Then
            Return New RuntimeLicense(Me, "")
        End If
        _isChecking = True
        Dim runInBackground As Boolean = True
        ' A design-time context forces inline validation; a Nothing context counts as runtime.
        If context IsNot Nothing AndAlso context.UsageMode = LicenseUsageMode.Designtime Then
            runInBackground = False
        End If
        Dim worker As BackgroundWorker
        Dim result As License
        ' Only when the token check differs and the context is not design time does validation
        ' move to a worker; the caller then gets an empty-key RuntimeLicense immediately.
        If GetExpectedToken() <> ExpectedToken Then
            If runInBackground Then
                worker = New BackgroundWorker()
                AddHandler worker.DoWork, AddressOf OnLicenseDoWork
                AddHandler worker.RunWorkerCompleted, AddressOf OnLicenseCompleted
                worker.RunWorkerAsync(New Object() {context, type, instance, allowExceptions})
                Return New RuntimeLicense(Me, "")
            End If
        End If
        ' Inline path. There is no Try/Finally, so if ValidateLicense throws, _isChecking stays
        ' True and Release is skipped.
        result = ValidateLicense(context, type, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
        _isChecking = False
        LicenseRuntime.LicenseGate.Release()
        Return result
    End Function

    ''' <summary>
    ''' Runs a validation once per process for a type resolved from a handle token, then releases
    ''' the gate; the returned license is discarded.
    ''' </summary>
    Friend Shared Sub EnsureInitialized()
        If Not _isInitialized Then
            _isInitialized = True
            SyncLock SyncRoot
                ' Passes a boxed True as the instance and True for allowExceptions, with the same
                ' trailing defaults as GetLicense.
                Call New ActivationLicenseProvider().ValidateLicense(Nothing, Type.GetTypeFromHandle(LicenseResources.TypeHandleResolver.ResolveTypeHandle(33554515)), True, True, False, False, False, "", "", Nothing, False, False, False)
                LicenseRuntime.LicenseGate.Release()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Fills format entry 15060 with {0} as the license directory for the current context and {1}
    ''' as the assembly's simple name, then entry 15086, then fileName. For example, with fileName
    ''' "a.lic", {1} becomes the name, the separator text and "a.lic".
    ''' </summary>
    Friend Shared Function BuildLicenseMessage(ByVal fileName As String) As String
        Dim location As String = GetLicenseDirectory(LicenseManager.CurrentContext)
        Return String.Format(ResourceStrings.StringTable.GetString(15060), location, Type.GetTypeFromHandle(LicenseResources.TypeHandleResolver.ResolveTypeHandle(33554507)).Assembly.GetName().Name & ResourceStrings.StringTable.GetString(15086) & fileName)
    End Function

    ''' <summary>
    ''' Same composition as BuildLicenseMessage, but uses format entry 15092.
    ''' </summary>
    Friend Shared Function BuildDesignMessage(ByVal fileName As String) As String
        Dim location As String = GetLicenseDirectory(LicenseManager.CurrentContext)
        Return String.Format(ResourceStrings.StringTable.GetString(15092), location, Type.GetTypeFromHandle(LicenseResources.TypeHandleResolver.ResolveTypeHandle(33554507)).Assembly.GetName().Name & ResourceStrings.StringTable.GetString(15086) & fileName)
    End Function

    ''' <summary>
    ''' Same as BuildLicenseMessage, except {0} is the user's temp folder rather than the license
    ''' directory.
    ''' </summary>
    Friend Shared Function BuildTempPathMessage(ByVal fileName As String) As String
        Return String.Format(ResourceStrings.StringTable.GetString(15060), System.IO.Path.GetTempPath(), Type.GetTypeFromHandle(LicenseResources.TypeHandleResolver.ResolveTypeHandle(33554507)).Assembly.GetName().Name & ResourceStrings.StringTable.GetString(15086) & fileName)
    End Function
End Class
End Namespace
