' Collects hardware-derived strings from WMI, the .NET network interface list and the IP helper
' API, and also holds small helpers for whole files, named streams and signature checks. Each
' private Get reader follows one pattern: a shared loaded flag guards a Try block, exceptions are
' swallowed, and the result is cached in a shared field, so the query runs once per process and
' later calls return the stored string. GetMacIdentifier and GetDriveSerial also fill
' _macIdentifiers and _diskIdentifiers as they run. IsKnownMacIdentifier and IsKnownDiskIdentifier
' can only match entries after those readers have been called. GetCompositeSerial and
' GetRegionCode build their values from one instance collection, using GetWmiInstances and
' GetFirstPropertyValue.
Imports System.IO
Imports System.ComponentModel
Imports System.Management
Imports System.Runtime.InteropServices
Namespace Licensing
Partial Friend Class FloatingLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Shared table keyed by two-byte identifiers derived from adapter addresses. GetMacIdentifier
    ''' adds the entries and IsKnownMacIdentifier reads them.
    ''' </summary>
    Private Shared _macIdentifiers As Hashtable

    ''' <summary>
    ''' Passes the call straight to keyParams.OmMMVK0H7Y with data and signature unchanged. A
    ''' Nothing keyParams raises NullReferenceException instead of returning False.
    ''' </summary>
    Friend Shared Function VerifySignature(ByVal keyParams As RsaKeyParams, ByVal data As Byte(), ByVal signature As Byte()) As Boolean
        Return keyParams.OmMMVK0H7Y(data, signature)
    End Function

    ''' <summary>
    ''' Reads a whole file into one array with a single open. FileShare.Read lets other readers keep
    ''' the file open at the same time.
    ''' </summary>
    Friend Shared Function ReadFileBytes(ByVal fileName As String) As Byte()
        Dim buffer As Byte()
        Using stream As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim offset As Integer = 0
            Dim length As Long = stream.Length
            ' The Long length is narrowed to Integer. A file whose length is outside the Integer
            ' range makes this conversion throw OverflowException before anything is read.
            Dim remaining As Integer = CType(length, Integer)
            ' For a zero-length file this is New Byte(-1), an empty array, so the loop below is
            ' skipped and an empty array is returned.
            buffer = New Byte(remaining - 1) {}

            ' Stream.Read may return fewer bytes than requested, so the loop moves offset forward
            ' and shrinks remaining after each call. For example, a 10-byte file read as 6 and
            ' then 4 ends with offset 10 and remaining 0.
            While remaining > 0
                Dim bytesRead As Integer = stream.Read(buffer, offset, remaining)
                offset += bytesRead
                remaining -= bytesRead
            End While
        End Using

        Return buffer
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file or creates a new one, so data fully replaces the
    ''' previous contents. Other processes may still open the file for reading while it is written.
    ''' </summary>
    Public Shared Sub WriteFileBytes(ByVal fileName As String, ByVal data As Byte())
        Using stream As FileStream = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Read)
            stream.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Opens path joined to streamName by a string-table separator, reads the whole content and
    ''' decodes it as ASCII. By .NET behaviour, bytes above 127 become question marks.
    ''' </summary>
    Private Shared Function ReadStreamText(ByVal path As String, ByVal streamName As String) As String
        Dim handle As UInteger = CreateFile(path + StringResources.StringTable.SxZTqGok87(75716) + streamName, GenericRead, 1UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)

        ' CreateFile's invalid-handle result shows up as all bits set when held in a UInteger. Any
        ' other value is treated as an open handle.
        If handle <> UInteger.MaxValue Then
            Dim size As UInteger = GetFileSize(handle, IntPtr.Zero)
            ' The size comes from GetFileSize with no high-part pointer, so only the low 32 bits
            ' of the length are used to size the buffer.
            Dim buffer As Byte() = New Byte(CType(size, Long) - 1) {}
            Dim bytesRead As UInteger = 0
            ReadFile(handle, buffer, size, bytesRead, IntPtr.Zero)
            ' The handle is closed before decoding, so the decode step cannot leak it.
            CloseHandle(handle)
            Return System.Text.Encoding.ASCII.GetString(buffer, 0, buffer.Length)
        Else
            ' A failed open raises a general Exception whose message is the path alone.
            Throw New Exception(path)
        End If
    End Function

    ''' <summary>
    ''' Encodes text as ASCII and writes it to path plus separator plus streamName, a counterpart to
    ''' ReadStreamText. It returns the byte count that WriteFile reports, or 33 when WriteFile
    ''' returns False.
    ''' </summary>
    Private Shared Function WriteStreamBytes(ByVal text As String, ByVal path As String, ByVal streamName As String) As UInteger
        Dim written As UInteger = 0
        ' ASCII encoding turns characters outside 0 to 127 into question marks. A round trip
        ' through ReadStreamText therefore keeps only ASCII text exactly.
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
        Dim handle As UInteger = CreateFile(path + StringResources.StringTable.SxZTqGok87(75716) + streamName, BitThirty, 2UI, IntPtr.Zero, 2UI, 0UI, IntPtr.Zero)
        Dim success As Boolean = WriteFile(handle, data, CUInt(data.Length), written, IntPtr.Zero)
        CloseHandle(handle)

        If Not success Then
            Return 33
        End If

        Return written
    End Function

    Private Shared Function GetBiosSerial() As String
        ' The loaded flag is set after the Try block, so a failed query is still marked done and
        ' is not retried.
        If Not _biosSerialLoaded Then
            Try
                Dim serial As String = String.Empty
                Dim biosClass As ManagementClass = New ManagementClass(StringResources.StringTable.SxZTqGok87(75722))
                Dim instances As ManagementObjectCollection = biosClass.GetInstances()

                For Each instance As ManagementObject In instances
                    ' Takes the property of the first instance whose value is non-empty. An
                    ' instance whose Value is Nothing throws on ToString; that exception is
                    ' swallowed here and the next instance is tried.
                    If serial = String.Empty Then
                        Try
                            serial = instance.Properties(StringResources.StringTable.SxZTqGok87(75756)).Value.ToString()

                            If serial.Length = 0 Then
                                serial = String.Empty
                            Else
                                Exit For
                            End If
                        Catch
                        End Try
                    End If
                Next

                _biosSerial = serial
            Catch
            End Try

            _biosSerialLoaded = True
        End If

        ' In Visual Basic, Nothing = String.Empty is True, so this turns a field that was never
        ' assigned into "" and callers never see Nothing.
        If _biosSerial = String.Empty Then
            _biosSerial = ""
        End If

        Return _biosSerial
    End Function

    Private Shared Function GetCompositeSerial() As String
        If Not _compositeSerialLoaded Then
            ' The flag is set before the query, so an exception still marks the value as loaded.
            _compositeSerialLoaded = True

            Try
                Dim instances As ManagementObjectCollection = GetWmiInstances(StringResources.StringTable.SxZTqGok87(75782))
                ' Joins the first value of three properties from one instance collection. A
                ' missing property contributes "", so values "A", missing and "C" give "AC".
                _compositeSerial = GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(75816)) & GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(75834)) & GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(75862))
            Catch
            End Try

            If _compositeSerial = String.Empty Then
                _compositeSerial = ""
            End If
        End If

        Return _compositeSerial
    End Function

    Private Shared Function GetAdapterSerial() As String
        If Not _adapterSerialLoaded Then
            Try
                ' Tries the IP helper address first and falls back to WMI adapter instances only
                ' when that address is empty.
                Dim serial As String = GetPrimaryMacAddress()
                If serial.Length = 0 Then
                    serial = String.Empty
                    Dim adapterClass As ManagementClass = New ManagementClass(StringResources.StringTable.SxZTqGok87(75890))
                    Dim adapters As ManagementObjectCollection = adapterClass.GetInstances()

                    For Each adapter As ManagementObject In adapters
                        ' Checked at the top of each pass, so the loop stops on the pass after the
                        ' first adapter that produced a value.
                        If serial <> String.Empty Then
                            Exit For
                        End If

                        Try
                            ' An adapter counts only when the first property is present and
                            ' converts to True, and the second property is a non-empty string.
                            ' That string is upper-cased and the separator entry is removed, which
                            ' puts it in the same form as the IP helper result.
                            If Not adapter.Item(StringResources.StringTable.SxZTqGok87(75960)) Is Nothing AndAlso CBool(adapter.Item(StringResources.StringTable.SxZTqGok87(75960))) Then
                                If Not adapter.Item(StringResources.StringTable.SxZTqGok87(75982)) Is Nothing AndAlso adapter.Item(StringResources.StringTable.SxZTqGok87(75982)).ToString().Length > 0 Then
                                    serial = adapter.Item(StringResources.StringTable.SxZTqGok87(75982)).ToString().ToUpper()
                                    serial = serial.Replace(StringResources.StringTable.SxZTqGok87(75716), "")
                                End If
                            End If
                        Catch
                        End Try
                    Next
                End If

                _adapterSerial = serial
            Catch
            End Try

            _adapterSerialLoaded = True
        End If

        If _adapterSerial = String.Empty Then
            _adapterSerial = ""
        End If

        Return _adapterSerial
    End Function

    ''' <summary>
    ''' Returns True only for identifiers that GetMacIdentifier has already added. Before that call
    ''' the table holds none of them.
    ''' </summary>
    Friend Shared Function IsKnownMacIdentifier(ByVal identifier As String) As Boolean
        If _macIdentifiers.Contains(identifier) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function GetMacIdentifier() As String
        ' _isCountryLocked is the cache flag for this reader, and the result is stored in
        ' _countryCode.
        If Not _isCountryLocked Then
            Try
                Dim adapterIds As List(Of String) = New List(Of String)()
                Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher(StringResources.StringTable.SxZTqGok87(76006))

                For Each adapter As ManagementObject In searcher.Get()
                    ' Collects adapter IDs from the search results whose first property contains a
                    ' marker string, with the separator entry removed. They are compared later
                    ' against raw physical-address strings.
                    If adapter.Item(StringResources.StringTable.SxZTqGok87(76234)).ToString().Contains(StringResources.StringTable.SxZTqGok87(76260)) Then
                        Dim adapterId As String = adapter.Item(StringResources.StringTable.SxZTqGok87(76272)).ToString().Replace(StringResources.StringTable.SxZTqGok87(75716), "")
                        adapterIds.Add(adapterId)
                    End If
                Next

                Dim selectedAddress As String = ""
                Dim lowestIndex As Integer = Integer.MaxValue
                Dim formatted As String = ""

                For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    ' Only Ethernet, FastEthernetFx and FastEthernetT interfaces that support IPv4
                    ' take part, both in identifier collection and in address selection.
                    If nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet OrElse nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.FastEthernetFx OrElse nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.FastEthernetT Then
                        If nic.Supports(System.Net.NetworkInformation.NetworkInterfaceComponent.IPv4) Then
                            Dim address As String = nic.GetPhysicalAddress().ToString()

                            If Not address Is Nothing AndAlso address.Length > 0 Then
                                Dim index As Integer = 0
                                formatted = ""

                                If address.Length > 0 Then
                                    ' PhysicalAddress.ToString gives hex digits with no
                                    ' separators, and this loop splits them into pairs joined by a
                                    ' table separator. A 12-character address runs 12 \ 2 = 6
                                    ' passes and gives six pairs. With an odd length, the last
                                    ' digit is dropped.
                                    While index < address.Length \ 2
                                        If index > 0 Then
                                            formatted &= StringResources.StringTable.SxZTqGok87(73832)
                                        End If

                                        formatted &= address.Substring(index * 2, 2)
                                        index += 1
                                    End While

                                    ' The identifier is two bytes of the DE3qzOwbGw output, at
                                    ' positions 3 and 11, each formatted with the same format
                                    ' string and joined. Different addresses can therefore share
                                    ' an identifier.
                                    Dim hash As Byte() = StringResources.StringTable.DE3qzOwbGw(System.Text.Encoding.Unicode.GetBytes(formatted))
                                    Dim identifier As String = hash(3).ToString(StringResources.StringTable.SxZTqGok87(75498))
                                    identifier += hash(11).ToString(StringResources.StringTable.SxZTqGok87(75498))
                                    ' Hashtable.Add throws on a key already present. That
                                    ' exception reaches the outer Catch, which sets _countryCode
                                    ' to "".
                                    _macIdentifiers.Add(identifier, identifier)
                                End If
                            End If

                            ' Among interfaces whose raw address matches a collected adapter ID,
                            ' the one with the lowest IPv4 index wins. The comparison is strict,
                            ' so on a tie the interface listed first is kept.
                            If adapterIds.Contains(address) Then
                                Dim ipv4Properties As System.Net.NetworkInformation.IPv4InterfaceProperties = nic.GetIPProperties().GetIPv4Properties()

                                If Not ipv4Properties Is Nothing AndAlso ipv4Properties.Index < lowestIndex Then
                                    lowestIndex = ipv4Properties.Index
                                    selectedAddress = address
                                End If
                            End If
                        End If
                    End If
                Next

                formatted = ""

                ' The chosen address is reformatted into separated pairs the same way as above. If
                ' nothing matched, the cached result is "".
                If selectedAddress.Length > 0 Then
                    Dim position As Integer = 0

                    While position < selectedAddress.Length \ 2
                        If position > 0 Then
                            formatted &= StringResources.StringTable.SxZTqGok87(73832)
                        End If

                        formatted &= selectedAddress.Substring(position * 2, 2)
                        position += 1
                    End While

                    _countryCode = formatted
                Else
                    _countryCode = ""
                End If
            Catch
                _countryCode = ""
            End Try

            _isCountryLocked = True

            If _countryCode = String.Empty Then
                _countryCode = ""
            End If
        End If

        Return _countryCode
    End Function

    ''' <summary>
    ''' Returns the property from the first instance whose value can be converted to a string, even
    ''' when that string is empty. Exit For runs after any successful assignment. An instance whose
    ''' value throws is skipped, and a failure to build the class or list its instances gives "".
    ''' </summary>
    Friend Shared Function GetWmiValue(ByVal className As String, ByVal propertyName As String) As String
        Dim value As String = ""

        Try
            Dim wmiClass As ManagementClass = New ManagementClass(className)
            Dim instances As ManagementObjectCollection = wmiClass.GetInstances()

            For Each instance As ManagementObject In instances
                If value = "" Then
                    Try
                        value = instance.Item(propertyName).ToString()
                        Exit For
                    Catch
                        value = ""
                    End Try
                End If
            Next
        Catch
            value = ""
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Works like GetWmiValue but on a collection the caller already holds, so several properties
    ''' can be read from the same instances. Each call enumerates the collection again from the
    ''' start.
    ''' </summary>
    Friend Shared Function GetFirstPropertyValue(ByVal instances As ManagementObjectCollection, ByVal propertyName As String) As String
        Dim value As String = ""

        Try
            For Each instance As ManagementObject In instances
                If value = "" Then
                    Try
                        value = instance.Item(propertyName).ToString()
                        Exit For
                    Catch
                        value = ""
                    End Try
                End If
            Next
        Catch
            value = ""
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Has no exception handling, so failures reach the caller. GetCompositeSerial and
    ''' GetRegionCode call it inside their own Try blocks.
    ''' </summary>
    Friend Shared Function GetWmiInstances(ByVal className As String) As ManagementObjectCollection
        Dim wmiClass As ManagementClass = New ManagementClass(className)
        Dim instances As ManagementObjectCollection = wmiClass.GetInstances()
        Return instances
    End Function

    Private Shared Function GetRegionCode() As String
        If Not _isRegionSet Then
            Try
                ' The flag is set inside the Try block but before the query, so a failure is
                ' cached as "" and not retried.
                _isRegionSet = True
                Dim instances As ManagementObjectCollection = GetWmiInstances(StringResources.StringTable.SxZTqGok87(76296))
                ' Joins the first values of four properties in a fixed order. Any property that
                ' cannot be read adds nothing, so the result can be shorter than four parts or
                ' empty.
                _regionCode = GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(75834)) & GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(76320)) & GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(76358)) & GetFirstPropertyValue(instances, StringResources.StringTable.SxZTqGok87(76384))
            Catch
                _regionCode = ""
            End Try
        End If

        Return _regionCode
    End Function

    Private Shared Function GetProcessorSerial() As String
        ' _isCurrencySet and _currencyCode serve as the cache flag and value for this reader.
        ' GetWmiValue already catches its own failures, so this Catch only backs it up.
        If Not _isCurrencySet Then
            Try
                _isCurrencySet = True
                _currencyCode = GetWmiValue(StringResources.StringTable.SxZTqGok87(76402), StringResources.StringTable.SxZTqGok87(75862))
            Catch
                _currencyCode = ""
            End Try
        End If

        Return _currencyCode
    End Function

    Private Shared Function GetPnpSerial() As String
        If Not _isLanguageSet Then
            ' The flag and an empty result are set before the search, so a failure or an empty
            ' search is remembered as "".
            _isLanguageSet = True
            _alternateLicenseName = ""
            Try
                Dim deviceIds As New ArrayList
                Dim searcher As New ManagementObjectSearcher(StringResources.StringTable.SxZTqGok87(76448))
                For Each device As ManagementObject In searcher.Get
                    ' Keeps the ID of each device whose second property is present and equal to
                    ' neither of two excluded values. GetDriveSerial and GetDeviceInstanceId apply
                    ' the same exclusion.
                    If device.Item(StringResources.StringTable.SxZTqGok87(76510)) IsNot Nothing AndAlso device.Item(StringResources.StringTable.SxZTqGok87(76530)) IsNot Nothing AndAlso device.Item(StringResources.StringTable.SxZTqGok87(76530)).ToString <> StringResources.StringTable.SxZTqGok87(76560) AndAlso device.Item(StringResources.StringTable.SxZTqGok87(76530)).ToString <> StringResources.StringTable.SxZTqGok87(76570) Then
                        deviceIds.Add(device.Item(StringResources.StringTable.SxZTqGok87(76510)).ToString)
                    End If
                Next
                searcher = New ManagementObjectSearcher(StringResources.StringTable.SxZTqGok87(76582))
                Dim media As ManagementObjectCollection = searcher.Get
                ' Device IDs are tried in the order the first search returned them. For each one,
                ' the media list is scanned for an entry with a matching tag.
                For Each deviceId As String In deviceIds
                    For Each medium As ManagementObject In media
                        If medium.Item(StringResources.StringTable.SxZTqGok87(76652)) IsNot Nothing Then
                            Dim mediaTag As String = medium.Item(StringResources.StringTable.SxZTqGok87(76652)).ToString
                            If mediaTag = deviceId AndAlso medium.Item(StringResources.StringTable.SxZTqGok87(75862)) IsNot Nothing Then
                                Dim serial As Object = medium.Item(StringResources.StringTable.SxZTqGok87(75862))
                                ' A blank value, or one whose first character is code 31, leaves
                                ' only the inner loop. The search then moves on to the next device
                                ' ID.
                                If serial Is Nothing OrElse serial.ToString = String.Empty OrElse serial.ToString.Chars(0) = Convert.ToChar(31) Then
                                    Exit For
                                End If
                                _alternateLicenseName = serial.ToString.Trim
                                ' The first usable value is trimmed, cached and returned at once.
                                Return _alternateLicenseName
                            End If
                        End If
                    Next
                Next
            Catch
                _alternateLicenseName = ""
            End Try
        Else
            Return _alternateLicenseName
        End If
        ' Reached only on the first call when nothing was found; the cached "" is returned on
        ' later calls.
        Return ""
    End Function

    ''' <summary>
    ''' Matches only identifiers that GetDriveSerial has already added to _diskIdentifiers.
    ''' </summary>
    Friend Shared Function IsKnownDiskIdentifier(ByVal identifier As String) As Boolean
        If _diskIdentifiers.Contains(identifier) Then
            Return True
        End If

        Return False
    End Function

    Private Shared Function GetDriveSerial() As String
        If Not _driveSerialLoaded Then
            _driveSerialLoaded = True
            _driveSerial = ""
            ' found records whether any value was cached. Only the first match sets _driveSerial,
            ' but every match adds an identifier.
            Dim found As Boolean = False

            Try
                Dim deviceIds As ArrayList = New ArrayList()
                Dim serials As Dictionary(Of String, String) = New Dictionary(Of String, String)
                Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher(StringResources.StringTable.SxZTqGok87(76448))

                For Each drive As ManagementObject In searcher.Get()
                    If Not drive.Item(StringResources.StringTable.SxZTqGok87(76510)) Is Nothing AndAlso Not drive.Item(StringResources.StringTable.SxZTqGok87(76530)) Is Nothing AndAlso drive.Item(StringResources.StringTable.SxZTqGok87(76530)).ToString() <> StringResources.StringTable.SxZTqGok87(76560) AndAlso drive.Item(StringResources.StringTable.SxZTqGok87(76530)).ToString() <> StringResources.StringTable.SxZTqGok87(76570) Then
                        deviceIds.Add(drive.Item(StringResources.StringTable.SxZTqGok87(76510)).ToString())

                        If Not drive.Item(StringResources.StringTable.SxZTqGok87(75862)) Is Nothing AndAlso drive.Item(StringResources.StringTable.SxZTqGok87(75862)).ToString().Trim().Length > 0 Then
                            ' Only devices with a non-blank value are placed in serials, keyed by
                            ' device ID. A device without one is kept in deviceIds but can never
                            ' match below.
                            serials(drive.Item(StringResources.StringTable.SxZTqGok87(76510)).ToString()) = drive.Item(StringResources.StringTable.SxZTqGok87(75862)).ToString().Trim()
                        End If
                    End If
                Next

                searcher = New ManagementObjectSearcher(StringResources.StringTable.SxZTqGok87(76582))
                Dim media As ManagementObjectCollection = searcher.Get()

                For Each deviceId As String In deviceIds
                    For Each medium As ManagementObject In media
                        If Not medium.Item(StringResources.StringTable.SxZTqGok87(76652)) Is Nothing Then
                            Dim tag As String = medium.Item(StringResources.StringTable.SxZTqGok87(76652)).ToString()

                            ' A medium counts only when its tag equals the current device ID and
                            ' that device has a stored value. The identifier is built from two
                            ' bytes of the hash of that value, in the same way as in
                            ' GetMacIdentifier.
                            If tag = deviceId AndAlso serials.ContainsKey(tag) Then
                                Dim hash As Byte() = StringResources.StringTable.DE3qzOwbGw(System.Text.Encoding.Unicode.GetBytes(serials(tag)))
                                Dim identifier As String = hash(3).ToString(StringResources.StringTable.SxZTqGok87(75498))
                                identifier += hash(11).ToString(StringResources.StringTable.SxZTqGok87(75498))
                                ' A device ID shared by two media adds the same key twice.
                                ' Hashtable.Add then throws, and the empty Catch ends the scan
                                ' early with whatever was found so far.
                                _diskIdentifiers.Add(identifier, identifier)

                                If Not found Then
                                    found = True
                                    _driveSerial = serials(tag)
                                End If
                            End If
                        End If
                    Next
                Next
            Catch
            End Try

            ' _driveSerial was set to "" at the start, so the first call returns "" when no match
            ' was found.
            If found Then
                Return _driveSerial
            End If
        Else
            Return _driveSerial
        End If

        Return ""
    End Function

    Private Shared Function GetDeviceInstanceId() As String
        If Not _deviceInstanceIdLoaded Then
            _deviceInstanceIdLoaded = True

            Try
                Dim instanceId As String = String.Empty
                Dim wmiClass As ManagementClass = New ManagementClass(StringResources.StringTable.SxZTqGok87(76662))
                Dim instances As ManagementObjectCollection = wmiClass.GetInstances()

                For Each instance As ManagementObject In instances
                    Try
                        ' Considers an instance only while no value has been chosen and the first
                        ' property has a value.
                        If instanceId = String.Empty AndAlso Not instance.Properties(StringResources.StringTable.SxZTqGok87(76696)) Is Nothing AndAlso Not instance.Properties(StringResources.StringTable.SxZTqGok87(76696)).Value Is Nothing Then
                            instanceId = instance.Properties(StringResources.StringTable.SxZTqGok87(76696)).Value.ToString()

                            ' A value that contains the marker string is dropped, and so is one
                            ' whose second property equals either excluded value. The loop then
                            ' goes on to the next instance.
                            If instanceId.Length > 0 AndAlso instanceId.IndexOf(StringResources.StringTable.SxZTqGok87(76722)) >= 0 Then
                                instanceId = ""
                            End If

                            If Not instance.Properties(StringResources.StringTable.SxZTqGok87(76530)) Is Nothing AndAlso Not instance.Properties(StringResources.StringTable.SxZTqGok87(76530)).Value Is Nothing Then
                                If instance.Properties(StringResources.StringTable.SxZTqGok87(76530)).Value.ToString() = StringResources.StringTable.SxZTqGok87(76560) Then instanceId = ""
                                If instance.Properties(StringResources.StringTable.SxZTqGok87(76530)).Value.ToString() = StringResources.StringTable.SxZTqGok87(76570) Then instanceId = ""
                            End If

                            If instanceId.Length = 0 Then
                                instanceId = String.Empty
                            Else
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next

                If instanceId = String.Empty Then
                    instanceId = ""
                End If

                _deviceInstanceId = instanceId

                If _deviceInstanceId.Length > 0 Then
                    ' Keeps only the text after the last backslash. For example, "A\B\C" becomes
                    ' "C". A value with no backslash is kept whole.
                    Dim parts As String() = _deviceInstanceId.Split("\"c)
                    _deviceInstanceId = parts(parts.Length - 1)
                End If
            Catch
                _deviceInstanceId = ""
            End Try
        End If

        Return _deviceInstanceId
    End Function

    ''' <summary>
    ''' Returns the hardware address bytes of the first adapter that GetAdaptersInfo reports, each
    ''' formatted with the table format string. The value is not cached, and any failure gives "".
    ''' </summary>
    Friend Shared Function GetPrimaryMacAddress() As String
        Dim address As String = String.Empty

        Try
            ' Starts with room for one AddressBlock, which is enough when only one adapter is
            ' listed.
            Dim bufferLength As Long = Marshal.SizeOf(GetType(AddressBlock))
            Dim buffer As IntPtr = Marshal.AllocHGlobal(New IntPtr(bufferLength))
            Dim result As Integer = GetAdaptersInfo(buffer, bufferLength)

            ' GetAdaptersInfo returns 111 when the buffer is too small and writes the size it
            ' needs into its length argument. The buffer is reallocated to that size and the call
            ' is repeated.
            If result = 111 Then
                buffer = Marshal.ReAllocHGlobal(buffer, New IntPtr(bufferLength))
                result = GetAdaptersInfo(buffer, bufferLength)
            End If

            If result = 0 Then
                Dim pointer As IntPtr = buffer
                Dim info As AddressBlock = CType(Marshal.PtrToStructure(pointer, GetType(AddressBlock)), AddressBlock)
                Dim index As Integer = 0

                ' Only the first block in the returned list is read. The loop formats as many
                ' bytes as the block's RsUMxXlHZS count gives.
                While index < CLng(info.RsUMxXlHZS)
                    address &= info.AsIMk9ZxMx(index).ToString(StringResources.StringTable.SxZTqGok87(75498))
                    index += 1
                End While

                Marshal.FreeHGlobal(buffer)
            Else
                Marshal.FreeHGlobal(buffer)
            End If
        Catch
        End Try

        If address = String.Empty Then
            address = ""
        End If

        Return address
    End Function

#Region "New Code"

    ''' <summary>
    ''' The six functions in this region take no input, touch no state and each returns a fixed
    ''' Boolean.
    ''' </summary>
    Friend Shared Function AlwaysTrueFirst() As Boolean
        Return True
    End Function

    Friend Shared Function AlwaysFalseFirst() As Boolean
        Return False
    End Function

    Friend Shared Function AlwaysTrueSecond() As Boolean
        Return True
    End Function

    Friend Shared Function AlwaysFalseSecond() As Boolean
        Return False
    End Function

    Friend Shared Function AlwaysTrueThird() As Boolean
        Return True
    End Function

    Friend Shared Function AlwaysFalseThird() As Boolean
        Return False
    End Function

#End Region
#Region "Private members"


    ''' <summary>
    ''' An instance field, unlike the Shared members above it, so each provider object has its own
    ''' copy, starting at 1.
    ''' </summary>
    Private _bitMask As UInteger = 1

#End Region
#Region "Methods/Functions"


#End Region

    Partial Friend Class MessagePlaceholders
        ''' <summary>
        ''' Forty Shared string slots, each Nothing until assigned. Because they are Shared, every
        ''' caller in the process reads and writes the same value for a slot.
        ''' </summary>
        Friend Shared StoredValue01 As String
        Friend Shared StoredValue02 As String
        Friend Shared StoredValue03 As String
        Friend Shared StoredValue04 As String
        Friend Shared StoredValue05 As String
        Friend Shared StoredValue06 As String
        Friend Shared StoredValue07 As String
        Friend Shared StoredValue08 As String
        Friend Shared StoredValue09 As String
        Friend Shared StoredValue10 As String
        Friend Shared StoredValue11 As String
        Friend Shared StoredValue12 As String
        Friend Shared StoredValue13 As String
        Friend Shared StoredValue14 As String
        Friend Shared StoredValue15 As String
        Friend Shared StoredValue16 As String
        Friend Shared StoredValue17 As String
        Friend Shared StoredValue18 As String
        Friend Shared StoredValue19 As String
        Friend Shared StoredValue20 As String
        Friend Shared StoredValue21 As String
        Friend Shared StoredValue22 As String
        Friend Shared StoredValue23 As String
        Friend Shared StoredValue24 As String
        Friend Shared StoredValue25 As String
        Friend Shared StoredValue26 As String
        Friend Shared StoredValue27 As String
        Friend Shared StoredValue28 As String
        Friend Shared StoredValue29 As String
        Friend Shared StoredValue30 As String
        Friend Shared StoredValue31 As String
        Friend Shared StoredValue32 As String
        Friend Shared StoredValue33 As String
        Friend Shared StoredValue34 As String
        Friend Shared StoredValue35 As String
        Friend Shared StoredValue36 As String
        Friend Shared StoredValue37 As String
        Friend Shared StoredValue38 As String
        Friend Shared StoredValue39 As String
        Friend Shared StoredValue40 As String
    End Class
End Class
End Namespace
