' Collects hardware and network identifiers from WMI, the .NET network classes and the IP helper
' API, and turns one of them into a machine key for license activation. It also has helpers that
' read and write license text files and check RSA signatures. ComputeMachineKey picks one
' identifier source, wraps and transforms it, then formats part of its bytes as a braced,
' hyphenated decimal string. Most identifier getters run their query at most once per process: a
' shared flag is set and the text is kept in a shared cache field. GetMacAddress and GetNicSerial
' also fill shared hash tables, which IsKnownMacHash and IsKnownNicHash only see after those
' getters have run.
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Net.NetworkInformation

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Private _revision As UInteger = 1UI

    Friend Shared Function ComputeMachineKey() As String
        ' The result is built in the shared MachineKey field and returned, so a later read of that
        ' field sees the last key computed.
        MachineKey = String.Empty
        ' A _contactEmail of 29 or more characters takes the place of any hardware identifier.
        ' Otherwise the nested Try blocks try the processor-based value first, then the adapter IP
        ' value, then the baseboard serial.
        If _contactEmail IsNot Nothing AndAlso _contactEmail.Length >= 29 Then
            MachineKey = _contactEmail
        Else
            ' A later source is tried only when the earlier call throws. An empty string returned
            ' by a getter is used as it is.
            Try
                MachineKey = GetSystemUuid()
            Catch
                Try
                    MachineKey = GetProductId()
                Catch
                    Try
                        MachineKey = GetBiosSerial()
                    Catch
                        MachineKey = String.Empty
                    End Try
                End Try
            End Try
        End If

        ' The "+" separator and fixed literal are appended before the optional prefix. The key
        ' therefore reads prefix, identifier, "+", literal in that order.
        MachineKey = MachineKey & "+" & "CNzvQ8h"

        If KeyPrefix.Length > 0 Then
            MachineKey = KeyPrefix & MachineKey
        End If
        ' Only the first 16 UTF-16 bytes of the transformed key are used below, so TransformKey
        ' must return at least 8 characters.
        MachineKey = TransformKey(MachineKey)

        Dim bytData() As Byte = System.Text.Encoding.Unicode.GetBytes(MachineKey)
        MachineKey = String.Empty
        ' Each byte is written in decimal with no padding, so the digit count varies from 16 to
        ' 48. For a transformed key of ABCDEFGH the bytes 65,0,66,0,...,72,0 give
        ' "650660670680690700710720".
        For i As Integer = 0 To 15
            MachineKey = MachineKey + bytData(i).ToString("d")
        Next
        MachineKey = "{" & MachineKey & "}"
        ' Each Insert counts the hyphens already added, which gives groups of 8, 4, 4 and 4
        ' digits. The example becomes "{65066067-0680-6907-0071-0720}", and any remaining digits
        ' go in the last group.
        MachineKey = MachineKey.Insert(9, "-") 'Insert Hyphens
        MachineKey = MachineKey.Insert(14, "-") 'Insert Hyphens
        MachineKey = MachineKey.Insert(19, "-") 'Insert Hyphens
        MachineKey = MachineKey.Insert(24, "-") 'Insert Hyphens
        Return MachineKey
    End Function


    ''' <summary>
    ''' The parameter order differs from WriteLicenseFile, which takes the key first. The result is
    ''' 0 when an exception is thrown, 33 when the write call fails, and otherwise the number of
    ''' bytes written.
    ''' </summary>
    Friend Shared Function WriteLicenseFileSafe(ByVal FileNm As String, ByVal Section As String, ByVal Ky As String) As UInteger
        Try
            Dim Res As UInteger = WriteLicenseFile(Ky, FileNm, Section)
            Return Res
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The file name and section are passed through unchanged. Any failure, including the
    ''' missing-file exception from ReadLicenseFile, becomes an empty string.
    ''' </summary>
    Friend Shared Function ReadLicenseFileSafe(ByVal FileNm As String, ByVal Section As String) As String
        Try
            Return ReadLicenseFile(FileNm, Section)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The key size is set on the LicenseMode before FromXmlString loads the key parameters from
    ''' rsaP. The loaded object is returned for use with VerifyRsaSignature.
    ''' </summary>
    Friend Shared Function CreateRsaKey(ByVal rsaP As String, _
        ByVal intKeySize As Integer) As LicenseMode
        Dim RSA As New LicenseMode(intKeySize)
        RSA.FromXmlString(rsaP)
        Return RSA
    End Function

    ''' <summary>
    ''' The check is passed straight to LicenseMode.VerifySignature, with data as the signed bytes
    ''' and hash as the signature to compare.
    ''' </summary>
    Friend Shared Function VerifyRsaSignature(ByVal rsa As LicenseMode, ByVal data As Byte(), ByVal hash As Byte()) As Boolean
        Return rsa.VerifySignature(data, hash)

    End Function

    ''' <summary>
    ''' The function name serves as the result buffer, sized to the file length taken when the file
    ''' is opened. FileShare.Read lets other readers open the file at the same time.
    ''' </summary>
    Friend Shared Function ReadFileBytes(ByVal fileName As String) As Byte()

        Using fs As New System.IO.FileStream _
        (fileName, System.IO.FileMode.Open, _
        System.IO.FileAccess.Read, _
        System.IO.FileShare.Read)

            Dim offset As Integer = 0
            Dim length As Integer = CInt(fs.Length)
            ReadFileBytes = New Byte(length - 1) {}

            ' Stream.Read may return fewer bytes than asked for, so the loop moves offset forward
            ' and shrinks length until the whole file is in the buffer.
            While (length > 0)
                Dim read As Integer = fs.Read( _
                    ReadFileBytes, offset, length)
                offset += read
                length -= read
            End While
        End Using

    End Function

    Public Shared Sub WriteFileBytes(ByVal fileName As String, ByVal bytes As Byte())

        ' FileMode.Create makes a new file or truncates an existing one, so the file ends up
        ' holding exactly the given bytes.
        Using fs As New System.IO.FileStream _
        (fileName, System.IO.FileMode.Create, _
        System.IO.FileAccess.Write, _
        System.IO.FileShare.Read)

            fs.Write(bytes, 0, bytes.Length)
        End Using

    End Sub

    Private Shared Function ReadLicenseFile(ByVal FileName As String, ByVal SectionName As String) As String
        Dim hFile1 As UInteger = 0
        Dim NumberOfBytesRead As UInteger = 0
        ' The path on disk is the file name, " - ", then the section name, so each section lives
        ' in its own file. Share mode 1 and disposition 3 follow the Win32 CreateFile convention
        ' of shared read on an existing file only.
        hFile1 = CreateFile(FileName & " - " & SectionName, BitFlag31, CUInt(1), IntPtr.Zero, CUInt(3), CUInt(0), IntPtr.Zero)
        ' The handle is held as a 32-bit value, so the all-ones invalid-handle result shows up as
        ' UInteger.MaxValue.
        If hFile1 <> UInteger.MaxValue Then
            Dim FileSize As UInteger = GetFileSize(hFile1, IntPtr.Zero)
            Dim Buffer As Byte() = New Byte(CInt(FileSize) - 1) {}
            ReadFile(hFile1, Buffer, FileSize, NumberOfBytesRead, IntPtr.Zero)

            CloseHandle(hFile1)
            ' The whole buffer is decoded as ASCII. Bytes above 127 become "?" under that
            ' encoding.
            Return System.Text.Encoding.ASCII.GetString(Buffer, 0, Buffer.Length)
        Else
            Throw New Exception(FileName)
        End If
    End Function

    Private Shared Function WriteLicenseFile(ByVal Key As String, ByVal FileName As String, ByVal SectionName As String) As UInteger
        Dim NumberOfBytesWritten As UInteger = 0
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(Key)
        ' Disposition 2 in the Win32 CreateFile convention creates the file or overwrites it. A
        ' previous key in the same section file is replaced rather than appended.
        Dim hFile As UInteger = CreateFile(FileName & " - " & SectionName, BitFlag30, CUInt(2), IntPtr.Zero, 2UI, 0UI, IntPtr.Zero)
        Dim bResult As Boolean = WriteFile(hFile, data, CType(data.Length, UInt32), NumberOfBytesWritten, IntPtr.Zero)
        CloseHandle(hFile)
        If Not bResult Then
            Return 33UI
        Else
            Return NumberOfBytesWritten
        End If
    End Function

    ''' <summary>
    ''' The serial comes from Win32_BaseBoard, not from a BIOS class. The first instance with a
    ''' non-empty SerialNumber wins, and an instance that throws while being read is skipped.
    ''' </summary>
    Private Shared Function GetBiosSerial() As String
        If _biosSerialRead = False Then
            Try
                Dim serialNumber As String = String.Empty
                Dim oMs As ManagementClass = New ManagementClass("Win32_BaseBoard")
                Dim oCollection As ManagementObjectCollection = oMs.GetInstances()
                For Each oMo As ManagementObject In oCollection
                    If serialNumber = String.Empty Then
                        Try
                            serialNumber = oMo.Properties("SerialNumber").Value.ToString()
                            If serialNumber.Length = 0 Then
                                serialNumber = String.Empty
                            End If
                            If serialNumber <> String.Empty Then
                                Exit For
                            End If
                        Catch
                        End Try
                    End If
                Next
                _cachedBiosSerial = serialNumber
            Catch
            End Try
            ' The flag is set even when the query failed, so the WMI query runs once and later
            ' calls return whatever was cached, possibly an empty string.
            _biosSerialRead = True
        End If
        If _cachedBiosSerial Is String.Empty Then _cachedBiosSerial = ""
        Return _cachedBiosSerial
    End Function

    Private Shared Function GetSystemUuid() As String
        If _isRevoked = False Then
            ' The flag is set before the query, so a failing query is not retried on later calls.
            _isRevoked = True
            Try
                Dim colHW As Management.ManagementObjectCollection = GetWmiInstances("Win32_Processor")
                ' The first readable value of ProcessorId, UniqueID and SerialNumber from the
                ' processor instances are joined with no separator. A property that cannot be read
                ' adds nothing.
                _cachedSystemUuid = GetFirstPropertyValue(colHW, "ProcessorId") & GetFirstPropertyValue(colHW, "UniqueID") & GetFirstPropertyValue(colHW, "SerialNumber")
            Catch
            End Try
            If _cachedSystemUuid Is String.Empty Then _cachedSystemUuid = ""
        End If
        Return _cachedSystemUuid
    End Function

    Private Shared Function GetAdapterId() As String
        If _adapterIdRead = False Then
            Try
                ' The IP helper address digits are preferred. Disk drive serials are read only
                ' when that string is empty.
                Dim strNum As String = GetAdapterMacAddress()

                If strNum.Length = 0 Then
                    strNum = String.Empty
                    Dim s As ManagementClass = New ManagementClass("Win32_DiskDrive")
                    Dim c As ManagementObjectCollection = s.GetInstances()
                    For Each o As ManagementObject In c
                        If (strNum <> String.Empty) Then Exit For
                        Try
                            If Not (o("MediaType") Is Nothing) AndAlso DirectCast(o("MediaType"), Boolean) AndAlso o("SerialNumber") IsNot Nothing AndAlso o("SerialNumber").ToString.Length > 0 Then
                                ' The disk serial is upper-cased and its hyphens removed before
                                ' caching, so differences in case or hyphens do not change the
                                ' identifier.
                                strNum = o("SerialNumber").ToString.ToUpper
                                strNum = strNum.Replace("-", "")
                            End If
                        Catch
                        End Try
                    Next
                End If

                _cachedAdapterId = strNum
            Catch
            End Try
            _adapterIdRead = True
        End If
        If _cachedAdapterId Is String.Empty Then _cachedAdapterId = ""
        Return _cachedAdapterId
    End Function

    Friend Shared Function IsKnownMacHash(ByVal Fingerprint As String) As Boolean
        ' The table holds two-byte hashes of adapter addresses added by GetMacAddress. It is empty
        ' until that method has run.
        If _featureTable.Contains(Fingerprint) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function GetMacAddress() As String
        If _isBlocked = False Then
            Try
                Dim macaddr As New List(Of String)
                Dim searcher As System.Management.ManagementObjectSearcher =
                   New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter")

                ' Only MACAddress values containing the text VMWARE are kept here, with hyphens
                ' removed, in the same form as PhysicalAddress.ToString returns.
                For Each queryObj As System.Management.ManagementObject In searcher.Get()
                    If (queryObj("MACAddress").ToString.Contains("VMWARE")) Then
                        Dim V4 As String = queryObj("MACAddress").ToString.Replace("-", "")
                        macaddr.Add(V4)
                    End If
                Next


                Dim nm As String = ""
                Dim lowMac As String = ""
                Dim lowidx As Integer = Integer.MaxValue
                Dim strtmp As String = ""
                For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    ' Only Ethernet and Fast Ethernet adapters that support IPv4 are hashed or
                    ' considered for the cached address.
                    If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT Then
                        If adapter.Supports(NetworkInterfaceComponent.IPv4) Then
                            nm = adapter.GetPhysicalAddress.ToString()
                            If nm IsNot Nothing AndAlso nm.Length > 0 Then
                                strtmp = ""

                                If nm.Length > 0 Then
                                    ' The hex address is split into two-character pairs joined by
                                    ' hyphens. For example "001A2B3C4D5E" becomes
                                    ' "00-1A-2B-3C-4D-5E".
                                    For i As Integer = 0 To nm.Length \ 2 - 1
                                        If i > 0 Then
                                            strtmp = strtmp + "-"
                                        End If
                                        strtmp = strtmp + nm.Substring(i * 2, 2)
                                    Next
                                    Dim rtmp() As Byte = ResourceStrings.StringTable.TransformBytes(System.Text.Encoding.Unicode.GetBytes(strtmp))
                                    ' The hash is the decimal text of transformed bytes 3 and 11
                                    ' put together. Values 7 and 142 give "7142".
                                    Dim dstgU As String = rtmp(3).ToString("d")
                                    dstgU += rtmp(11).ToString("d")
                                    _featureTable.Add(dstgU, dstgU)
                                End If
                            End If
                            If macaddr.Contains(nm) Then
                                Dim p As IPInterfaceProperties = adapter.GetIPProperties()
                                Dim ipv4prop As IPv4InterfaceProperties = p.GetIPv4Properties()

                                ' Among adapters whose address is in the kept list, the one with
                                ' the lowest IPv4 interface index is chosen, so the choice does
                                ' not depend on enumeration order.
                                If ipv4prop IsNot Nothing AndAlso ipv4prop.Index < lowidx Then
                                    lowidx = ipv4prop.Index
                                    lowMac = nm
                                End If
                            End If
                        End If
                    End If
                Next

                strtmp = ""

                ' The chosen address gets the same hyphenated pair format as the hashed addresses.
                ' With no match the cache holds an empty string.
                If lowMac.Length > 0 Then
                    For i As Integer = 0 To lowMac.Length \ 2 - 1
                        If i > 0 Then
                            strtmp = strtmp + "-"
                        End If
                        strtmp = strtmp + lowMac.Substring(i * 2, 2)
                    Next
                    _cachedMacAddress = strtmp
                Else
                    _cachedMacAddress = ""
                End If


            Catch
                _cachedMacAddress = ""
            End Try

            ' The flag is set after the try, so later calls neither rebuild _featureTable nor
            ' repeat the query.
            _isBlocked = True
            If _cachedMacAddress Is String.Empty Then _cachedMacAddress = ""
        End If
        Return _cachedMacAddress
    End Function

    ''' <summary>
    ''' The value of Prop is read from the first instance of the WMI class Ci that does not throw,
    ''' with an empty string when nothing can be read. Each call runs a new query.
    ''' </summary>
    Friend Shared Function GetWmiPropertyValue(ByVal Ci As String, ByVal Prop As String) As String
        Dim strPcid As String = ""
        Try
            Dim s As ManagementClass
            s = New ManagementClass(Ci)
            Dim c As ManagementObjectCollection = s.GetInstances()
            For Each o As ManagementObject In c
                If strPcid = "" Then
                    Try
                        ' A missing property gives Nothing, and ToString on it throws. The catch
                        ' then moves on to the next instance instead of stopping.
                        strPcid = o(Prop).ToString
                        Exit For
                    Catch
                        strPcid = ""
                    End Try
                End If
            Next
        Catch
            strPcid = ""
        End Try
        Return strPcid
    End Function

    ''' <summary>
    ''' This works like GetWmiPropertyValue but walks a collection already fetched. One query can
    ''' then serve several properties, as GetSystemUuid and GetBoardId do.
    ''' </summary>
    Friend Shared Function GetFirstPropertyValue(ByVal Pcol As Management.ManagementObjectCollection, ByVal Property1 As String) As String
        Dim strPcid As String = ""
        Try
            For Each o As Management.ManagementObject In Pcol
                If strPcid = "" Then
                    Try
                        strPcid = o(Property1).ToString
                        Exit For
                    Catch
                        strPcid = ""
                    End Try
                End If
            Next
        Catch
            strPcid = ""
        End Try
        Return strPcid
    End Function

    ''' <summary>
    ''' Unlike the two readers above, this catches nothing, so WMI errors reach the caller's own
    ''' Try.
    ''' </summary>
    Friend Shared Function GetWmiInstances(ByVal p_CiName As String) As Management.ManagementObjectCollection
        Dim s As ManagementClass
        s = New ManagementClass(p_CiName)
        Dim c As ManagementObjectCollection = s.GetInstances()
        Return c
    End Function

    Private Shared Function GetBoardId() As String
        If _boardIdRead = False Then
            Try
                _boardIdRead = True
                Dim colHW As Management.ManagementObjectCollection = GetWmiInstances("Win32_OperatingSystem")
                ' Four properties of the operating system instance are joined with no separator. A
                ' property that cannot be read adds an empty string.
                _cachedBoardId = GetFirstPropertyValue(colHW, "Name") & GetFirstPropertyValue(colHW, "Version") & GetFirstPropertyValue(colHW, "SerialNumber") & GetFirstPropertyValue(colHW, "RegisteredUser")
            Catch
                _cachedBoardId = ""
            End Try
        End If
        Return _cachedBoardId
    End Function

    Private Shared Function GetProcessorId() As String
        If _isSuspended = False Then
            Try
                _isSuspended = True
                ' The processor's ProcessorId is cached in _activationHost. GetWmiPropertyValue
                ' already returns "" on failure, so the catch here is only an extra guard.
                _activationHost = GetWmiPropertyValue("Win32_Processor", "ProcessorId")
            Catch
                _activationHost = ""
            End Try
        End If
        Return _activationHost
    End Function

    Private Shared Function GetProductId() As String
        If _hasRevocation = True Then Return _cachedProductId
        ' The flag and an empty cache are set before the query, so a repeat call after a failed
        ' first attempt returns "" without querying WMI again.
        _hasRevocation = True
        _cachedProductId = ""
        Try
            Dim dksa As New ArrayList()
            Dim searcher As ManagementObjectSearcher =
                   New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter")

            For Each queryObj As ManagementObject In searcher.Get()
                ' Adapters without a MAC address or name are left out, as are the two named
                ' dial-up and WAN adapters. The order of the rest sets which MAC is matched first.
                If queryObj("MacAddress") IsNot Nothing AndAlso queryObj("Name") IsNot Nothing AndAlso queryObj("Name").ToString() <> "RAS Async Adapter" AndAlso queryObj("Name").ToString() <> "WAN Miniport (IP)" Then
                    dksa.Add(queryObj("MacAddress").ToString())
                End If
            Next

            searcher = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")

            Dim enclosures As ManagementObjectCollection = searcher.Get()
            For Each it As String In dksa
                For Each queryObj As ManagementObject In enclosures
                    Dim xt As String
                    If queryObj("MacAddress") IsNot Nothing Then
                        xt = queryObj("MacAddress").ToString()
                        If xt = it AndAlso queryObj("IPAddress") IsNot Nothing Then
                            Dim ipaD As Object = queryObj("IPAddress")
                            ' An empty address value, or one starting with character code 31, ends
                            ' the search for this MAC only. The outer loop then tries the next
                            ' MAC.
                            If ipaD Is Nothing OrElse ipaD.ToString() = String.Empty OrElse ipaD.ToString().Chars(0) = Convert.ToChar(31) Then
                                Exit For
                            End If
                            ' The first MAC that has a usable configuration address fixes the
                            ' cached text for the rest of the process.
                            _cachedProductId = ipaD.ToString().Trim()
                            Return _cachedProductId
                        End If
                    End If
                Next
            Next
        Catch
            _cachedProductId = ""
        End Try
        Return ""
    End Function

    Friend Shared Function IsKnownNicHash(ByVal Fgp As String) As Boolean
        ' The table holds hashes of adapter descriptions added by GetNicSerial, so this returns
        ' False until that method has run.
        If _knownNicHashes.Contains(Fgp) Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Shared Function GetNicSerial() As String
        If _nicSerialRead = True Then Return _cachedNicSerial
        _nicSerialRead = True
        _cachedNicSerial = ""
        Dim gotmactoaddr As Boolean = False

        Try
            Dim dksa As New ArrayList()

            Dim descriptions As New Generic.Dictionary(Of String, String)
            Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter")

            For Each queryObj As ManagementObject In searcher.Get()
                If queryObj("MacAddress") IsNot Nothing AndAlso queryObj("Name") IsNot Nothing AndAlso queryObj("Name").ToString() <> "RAS Async Adapter" AndAlso queryObj("Name").ToString() <> "WAN Miniport (IP)" Then
                    dksa.Add(queryObj("MacAddress").ToString())
                    If queryObj("Description") IsNot Nothing AndAlso queryObj("Description").ToString().Trim().Length > 0 Then
                        ' A repeated MAC overwrites the earlier description, so the last adapter
                        ' listed with that MAC supplies its description.
                        descriptions(queryObj("MacAddress").ToString()) = queryObj("Description").ToString().Trim()
                    End If

                End If
            Next

            searcher = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")

            Dim enclosures As ManagementObjectCollection = searcher.Get()
            For Each it As String In dksa
                For Each queryObj As ManagementObject In enclosures


                    Dim xt As String
                    If queryObj("MacAddress") IsNot Nothing Then
                        xt = queryObj("MacAddress").ToString()
                        If xt = it AndAlso descriptions.ContainsKey(xt) Then
                            ' Descriptions are hashed the same way as addresses in GetMacAddress,
                            ' from the decimal text of transformed bytes 3 and 11.
                            Dim bAx As Byte() = ResourceStrings.StringTable.TransformBytes(System.Text.Encoding.Unicode.GetBytes(descriptions(xt)))
                            Dim dstgU As String = bAx(3).ToString("d")
                            dstgU += bAx(11).ToString("d")
                            _knownNicHashes.Add(dstgU, dstgU)
                            ' Every matching description is hashed, but only the first match
                            ' becomes the cached serial.
                            If Not gotmactoaddr Then
                                gotmactoaddr = True
                                _cachedNicSerial = descriptions(xt)
                            End If
                        End If
                    End If
                Next

            Next
        Catch
        End Try
        If gotmactoaddr Then Return _cachedNicSerial
        Return ""
    End Function

    Private Shared Function GetDeviceName() As String
        If _deviceNameRead = False Then
            _deviceNameRead = True
            Try
                Dim ChNmC As String = String.Empty
                Dim oMs As ManagementClass = New ManagementClass("Win32_DiskPartition")
                Dim oCollection As ManagementObjectCollection = oMs.GetInstances()
                For Each oMo As ManagementObject In oCollection
                    Try
                        ' Only the first partition whose name passes the checks is kept. Names
                        ' with any "0" are rejected, so "Disk #0, Partition 0" is skipped and
                        ' "Disk #1, Partition 1" is kept.
                        If ChNmC = String.Empty AndAlso (oMo.Properties("Name") IsNot Nothing) AndAlso oMo.Properties("Name").Value IsNot Nothing Then
                            ChNmC = oMo.Properties("Name").Value.ToString()
                            If ChNmC.Length > 0 AndAlso ChNmC.IndexOf("0") >= 0 Then
                                ChNmC = ""
                            End If
                            If oMo.Properties("SerialNumber") IsNot Nothing AndAlso oMo.Properties("SerialNumber").Value IsNot Nothing Then
                                ' A SerialNumber of exactly "+" or "SanDisk" also rejects the
                                ' partition. Clearing ChNmC lets the loop go on to the next one.
                                If oMo.Properties("SerialNumber").Value.ToString() = "+" Then
                                    ChNmC = ""
                                End If
                                If oMo.Properties("SerialNumber").Value.ToString() = "SanDisk" Then
                                    ChNmC = ""
                                End If
                            End If

                            If ChNmC.Length = 0 Then
                                ChNmC = String.Empty
                            Else
                                Exit For
                            End If

                        End If
                    Catch
                    End Try
                Next
                If ChNmC Is String.Empty Then ChNmC = ""
                _cachedDeviceName = ChNmC
                If _cachedDeviceName.Length > 0 Then
                    ' Only the text after the last backslash is cached. A name with no backslash
                    ' stays whole.
                    Dim rg8y As String() = _cachedDeviceName.Split("\"c)
                    _cachedDeviceName = rg8y(rg8y.Length - 1)
                End If
            Catch
                _cachedDeviceName = ""
            End Try
        End If
        Return _cachedDeviceName
    End Function

    Friend Shared Function GetAdapterMacAddress() As String

        Dim sSerialNumber As String = String.Empty
        Try
            Dim intLen As Long = Marshal.SizeOf(GetType(AdapterBuffer))
            Dim adapterPtr As IntPtr = Marshal.AllocHGlobal(New IntPtr(intLen))
            ' When the buffer is too small, GetAdaptersInfo returns 111 (&H6F) and puts the size
            ' it needs in intLen. The buffer is then grown and the call repeated once.
            Dim intRet As Integer = GetAdaptersInfo(adapterPtr, intLen)
            If intRet = &H6F Then
                adapterPtr = Marshal.ReAllocHGlobal(adapterPtr, New IntPtr(intLen))
                intRet = GetAdaptersInfo(adapterPtr, intLen)
            End If
            If intRet = 0 Then
                Dim pInfo As IntPtr = adapterPtr
                ' Only the first adapter record in the returned list is read.
                Dim adpinfo As AdapterBuffer = Marshal.PtrToStructure(pInfo, GetType(AdapterBuffer))
                ' Address bytes are written in decimal with no separator or padding, so bytes
                ' 0x00, 0x1A, 0x2B give "02643".
                For i As Integer = 0 To adpinfo.AddressLength - 1
                    sSerialNumber += adpinfo.Address(i).ToString("d")
                Next
                ' The unmanaged buffer is freed on both the success and failure branches, once the
                ' structure has been copied out.
                Marshal.FreeHGlobal(adapterPtr)
            Else
                Marshal.FreeHGlobal(adapterPtr)
            End If
        Catch
        End Try
        If sSerialNumber Is String.Empty Then sSerialNumber = ""
        Return sSerialNumber
    End Function

    ''' <summary>
    ''' These six functions each return a fixed constant and read no state.
    ''' </summary>
    Friend Shared Function GetTrueFlagA() As Boolean
        Return True
    End Function

    Friend Shared Function GetFalseFlagA() As Boolean
        Return False
    End Function

    Friend Shared Function GetTrueFlagB() As Boolean
        Return True
    End Function

    Friend Shared Function GetFalseFlagB() As Boolean
        Return False
    End Function

    Friend Shared Function GetTrueFlagC() As Boolean
        Return True
    End Function

    Friend Shared Function GetFalseFlagC() As Boolean
        Return False
    End Function

End Class
End Namespace
