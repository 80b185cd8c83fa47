' Validates a 29-character serial key against keys built from this machine, and reads and writes
' encrypted license records across several stores. ValidateLicense compares the key segment by
' segment with BuildExpectedKey, then BuildExpectedKeyV3, BuildExpectedKeyV2 and GetFallbackKey,
' stopping once the mismatch count fits the allowance. The loaders read from the current-user
' registry, the owner assembly's folder, lettered folders under the Personal folder and on
' qualifying drives, and the common application data folder. Each loader decrypts with the shared
' EncryptionKey and EncryptionIv and keeps the LicenseData with the higher Revision in its ByRef
' argument. SaveLicense writes the same encrypted string to all of these stores, each wrapped in
' its own Try so that one failure does not stop the rest.
Imports System.ComponentModel
Imports System.Text
Imports Microsoft.Win32

Namespace Licensing
Partial Friend Class FloatingLicenseProvider
    Inherits LicenseProvider


    '

    '
    '
    '
    ' validate the serial key
    '
    Friend Shared Function ValidateLicense(
                ByVal allowedMismatches As Integer,
                ByVal request As FloatingLicenseProvider.LicenseCheckRequest,
                ByRef segment1Matches As Boolean,
                ByRef macMatches As Boolean,
                ByRef segment3Matches As Boolean,
                ByRef diskMatches As Boolean,
                ByRef segment0Matches As Boolean,
                ByRef segment5Matches As Boolean) _
                As Boolean
        '
        segment1Matches = False
        macMatches = False
        segment3Matches = False
        diskMatches = False
        segment0Matches = False
        segment5Matches = False
        '
        Dim StringToUse As String = BuildExpectedKey(request.CheckSegment1, request.CheckMacAddress, request.CheckSegment3, request.CheckDiskId, request.CheckSegment0, request.CheckSegment5, True)

        ' The expected key must be 29 characters: six four-character segments at offsets 0, 5, 10,
        ' 15, 20 and 25, with one separator between each (6 × 4 + 5 = 29). The request key is read
        ' at the same offsets, so it needs at least 29 characters for the Substring calls.
        If StringToUse.Length = 29 Then
            '
            'add a safeguard to allow fixing a broken licensekey
            '
            Dim fixitCounter As Integer = 0
            ' fixitCounter counts mismatches only in segments whose Check flag is set. The
            ' matching flags below come from the comparison alone, whatever the Check flags say,
            ' so the caller sees matches even for segments that were not required.
            If request.CheckSegment0 = True AndAlso request.LicenseKey.Substring(0, 4) <> StringToUse.Substring(0, 4) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(0, 4) = StringToUse.Substring(0, 4) Then segment0Matches = True
            If request.CheckSegment1 = True AndAlso request.LicenseKey.Substring(5, 4) <> StringToUse.Substring(5, 4) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(5, 4) = StringToUse.Substring(5, 4) Then segment1Matches = True
            ' A MAC segment that differs from the expected one is still not counted as a mismatch
            ' when IsKnownMacIdentifier accepts it. The disk segment follows the same rule through
            ' IsKnownDiskIdentifier.
            If request.CheckMacAddress = True AndAlso request.LicenseKey.Substring(10, 4) <> StringToUse.Substring(10, 4) AndAlso Not IsKnownMacIdentifier(request.LicenseKey.Substring(10, 4)) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(10, 4) = StringToUse.Substring(10, 4) Then
                macMatches = True
            Else
                If IsKnownMacIdentifier(request.LicenseKey.Substring(10, 4)) = True Then macMatches = True
            End If
            If request.CheckSegment3 = True AndAlso request.LicenseKey.Substring(15, 4) <> StringToUse.Substring(15, 4) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(15, 4) = StringToUse.Substring(15, 4) Then segment3Matches = True
            If request.CheckDiskId = True AndAlso request.LicenseKey.Substring(20, 4) <> StringToUse.Substring(20, 4) AndAlso Not IsKnownDiskIdentifier(request.LicenseKey.Substring(20, 4)) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(20, 4) = StringToUse.Substring(20, 4) Then
                diskMatches = True
            Else
                If IsKnownDiskIdentifier(request.LicenseKey.Substring(20, 4)) = True Then diskMatches = True
            End If
            If request.CheckSegment5 = True AndAlso request.LicenseKey.Substring(25, 4) <> StringToUse.Substring(25, 4) Then
                fixitCounter += 1
            End If
            If request.LicenseKey.Substring(25, 4) = StringToUse.Substring(25, 4) Then segment5Matches = True

            ' Example: with AllowedMismatches 1 and two checked segments differing, 1 - 2 = -1 <
            ' 0, so the key is retried against BuildExpectedKeyV3. The retry recounts from zero,
            ' gives no MAC or disk identifier allowance, and leaves the output flags from the
            ' first comparison untouched.
            If request.AllowedMismatches - fixitCounter < 0 Then
                'try v3.0
                StringToUse = BuildExpectedKeyV3(request.CheckSegment1, request.CheckMacAddress, request.CheckSegment3, request.CheckDiskId, request.CheckSegment0, request.CheckSegment5, True)
                ' If the V3 key is not 29 characters, fixitCounter keeps its value from the first
                ' pass and control falls through to the V2 attempt.
                If StringToUse.Length = 29 Then
                    fixitCounter = 0
                    If request.CheckSegment0 = True AndAlso request.LicenseKey.Substring(0, 4) <> StringToUse.Substring(0, 4) Then
                        fixitCounter += 1
                    End If
                    If request.CheckSegment1 = True AndAlso request.LicenseKey.Substring(5, 4) <> StringToUse.Substring(5, 4) Then
                        fixitCounter += 1
                    End If
                    If request.CheckMacAddress = True AndAlso request.LicenseKey.Substring(10, 4) <> StringToUse.Substring(10, 4) Then
                        fixitCounter += 1
                    End If
                    If request.CheckSegment3 = True AndAlso request.LicenseKey.Substring(15, 4) <> StringToUse.Substring(15, 4) Then
                        fixitCounter += 1
                    End If
                    If request.CheckDiskId = True AndAlso request.LicenseKey.Substring(20, 4) <> StringToUse.Substring(20, 4) Then
                        fixitCounter += 1
                    End If
                    If request.CheckSegment5 = True AndAlso request.LicenseKey.Substring(25, 4) <> StringToUse.Substring(25, 4) Then
                        fixitCounter += 1
                    End If
                End If
                ' The same recount against BuildExpectedKeyV2, entered only when the V3 pass still
                ' exceeded the allowance.
                If request.AllowedMismatches - fixitCounter < 0 Then
                    'try v2.0
                    StringToUse = BuildExpectedKeyV2(request.CheckSegment1, request.CheckMacAddress, request.CheckSegment3, request.CheckDiskId, request.CheckSegment0, request.CheckSegment5, True)
                    If StringToUse.Length = 29 Then
                        fixitCounter = 0
                        If request.CheckSegment0 = True AndAlso request.LicenseKey.Substring(0, 4) <> StringToUse.Substring(0, 4) Then
                            fixitCounter += 1
                        End If
                        If request.CheckSegment1 = True AndAlso request.LicenseKey.Substring(5, 4) <> StringToUse.Substring(5, 4) Then
                            fixitCounter += 1
                        End If
                        If request.CheckMacAddress = True AndAlso request.LicenseKey.Substring(10, 4) <> StringToUse.Substring(10, 4) Then
                            fixitCounter += 1
                        End If
                        If request.CheckSegment3 = True AndAlso request.LicenseKey.Substring(15, 4) <> StringToUse.Substring(15, 4) Then
                            fixitCounter += 1
                        End If
                        If request.CheckDiskId = True AndAlso request.LicenseKey.Substring(20, 4) <> StringToUse.Substring(20, 4) Then
                            fixitCounter += 1
                        End If
                        If request.CheckSegment5 = True AndAlso request.LicenseKey.Substring(25, 4) <> StringToUse.Substring(25, 4) Then
                            fixitCounter += 1
                        End If
                    End If

                    ' As a last resort, the whole key must equal GetFallbackKey exactly, and that
                    ' key must differ from string table entry 74002. A match clears the counter so
                    ' that the final test passes.
                    If request.AllowedMismatches - fixitCounter < 0 Then
                        StringToUse = GetFallbackKey()
                        If request.LicenseKey = StringToUse AndAlso StringToUse <> StringResources.StringTable.GetString(74002) Then
                            fixitCounter = 0
                        End If
                    End If
                End If
            End If
            ' The final decision subtracts from the allowedMismatches parameter, while the retry
            ' decisions above read request.AllowedMismatches.
            If allowedMismatches - fixitCounter < 0 Then Return False
        Else
            Return False
        End If

        ' Reaching here means the mismatch count from whichever pass ran last fitted the
        ' allowance.
        Return True
    End Function
    '
    '
    Friend Shared Sub LoadRegistryLicenses(ByRef license As LicenseData,
                                 ByVal basePath As String,
                                 ByVal includeProxy As Boolean)

        Dim licenseName As String
        '
        If includeProxy = True Then
            ' The proxy-named record is read before the primary one. ReadRegistryLicense replaces
            ' only on a strictly higher Revision, so when the two revisions are equal the record
            ' read first stays.
            licenseName = ProxyAddress
            ReadRegistryLicense(license, basePath, licenseName)
        End If
        '
        licenseName = PrimaryName
        ReadRegistryLicense(license, basePath, licenseName)
        '
    End Sub
    '
    Friend Shared Sub ReadRegistryLicense(ByRef license As LicenseData,
                              ByVal basePath As String,
                              ByVal licenseName As String)
        '
        Try
            '
            Dim primaryPath As String = MessagePlaceholders.StoredValue01
            Dim secondaryPath As String = MessagePlaceholders.StoredValue03
            ' The subkey name is the license name followed by string table entry 74056, appended
            ' to whichever base path is used.
            Dim subKeyName As String = licenseName & StringResources.StringTable.GetString(74056)

            Dim rootKey As RegistryKey = Nothing
            rootKey = Registry.CurrentUser
            Dim licenseKey As RegistryKey = Nothing
            ' Without a basePath, StoredValue01 is tried first and StoredValue03 only when that
            ' subkey does not exist. A given basePath is the only path tried. Both opens are
            ' read-only.
            If basePath Is Nothing Then
                licenseKey = rootKey.OpenSubKey(primaryPath & subKeyName, False)
                If licenseKey Is Nothing Then licenseKey = rootKey.OpenSubKey(secondaryPath & subKeyName, False)
            Else
                licenseKey = rootKey.OpenSubKey(basePath & subKeyName, False)
            End If
            '
            If licenseKey IsNot Nothing Then
                '
                Dim candidate As New LicenseData
                ' Any exception from reading the value or decrypting it is swallowed by the empty
                ' Catch below, which leaves license as it was.
                candidate.LoadFromEncrypted(DirectCast(licenseKey.GetValue(StringResources.StringTable.GetString(74062)), String), EncryptionKey, EncryptionIv)
                '
                If license Is Nothing Then license = candidate
                '
                If candidate.Revision > license.Revision Then license = candidate
                '
            End If
        Catch
        End Try
        '
    End Sub
    '
    Friend Shared Sub LoadLicenseFromFiles(ByRef license As LicenseData,
                              ByVal ownerType As Type,
                              ByVal nameOverride As String)

        Dim licenseName As String = PrimaryName
        ' An empty nameOverride is treated like Nothing, and the primary name is used.
        If nameOverride IsNot Nothing AndAlso nameOverride.Length > 0 Then licenseName = nameOverride
        '
        'from executable path
        Try
            ' GetAssemblyLocation for the owner type's assembly must be a non-empty path to an
            ' existing file. The license is then looked up in that file's directory.
            If StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString.Length > 0 AndAlso System.IO.File.Exists(StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString) Then
                Dim candidate As New LicenseData
                Dim content As String = ReadLicenseFromFolder(System.IO.Path.GetDirectoryName(StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString), licenseName)
                If content IsNot Nothing AndAlso content.Length > 0 Then
                    candidate.LoadFromEncrypted(content, EncryptionKey, EncryptionIv)
                    ' As in the other loaders, a candidate replaces license when license is
                    ' Nothing or when its Revision is strictly higher, so an equal revision keeps
                    ' the earlier record.
                    If license Is Nothing Then license = candidate
                    If candidate.Revision > license.Revision Then license = candidate
                End If
            End If
        Catch
        End Try
        '
        'from root path
        Try
            ' The start letter comes from the first UTF-8 byte of the name. Example: a name
            ' starting with F gives byte 70; that is above 26, so 70 And &HF = 6 and 6 + 64 = 70.
            ' SearchDriveForLicense increments before its first try, so G is searched first. An
            ' empty name makes the index throw, and the outer Catch then skips every drive search.
            Dim startLetter As Integer = Encoding.UTF8.GetBytes(licenseName)(0)
            startLetter = startLetter And &HFF
            If startLetter > 26 Then startLetter = startLetter And &HF
            startLetter = startLetter + 64

            ' The Personal folder is searched before any drive, using the same start letter.
            SearchDriveForLicense(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), licenseName, startLetter, license)

            Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives()
            Dim drive As IO.DriveInfo
            ' Each drive has its own Try, so a drive that is not ready or refuses access does not
            ' end the loop. Only drives whose format equals entry 74068 and whose upper-cased
            ' DriveType name equals entry 74080 are searched.
            For Each drive In drives
                Try
                    If (drive.IsReady = True) Then
                        If (drive.DriveFormat = StringResources.StringTable.GetString(74068)) Then
                            If drive.DriveType.ToString.ToUpper = StringResources.StringTable.GetString(74080) Then
                                SearchDriveForLicense(drive.Name, licenseName, startLetter, license)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try


    End Sub
    '
    '
    '
    Private Shared Sub SearchDriveForLicense(
                        ByVal rootPath As String,
                        ByVal licenseName As String,
                                     ByVal startLetter As Integer,
                                     ByRef license As LicenseData)
        Try
            Dim i As Integer
            Dim folders() As String
            ' letter is incremented before use and wraps from 91 back to 65, so the 26 iterations
            ' visit A to Z once each, starting after startLetter. startLetter is at most 90 (64
            ' plus a value of at most 26), so CByte cannot overflow.
            Dim letter As Byte = CByte(startLetter)
            For i = 0 To 25
                letter = CByte(letter + 1)
                If letter > 90 Then letter = 65
                ' The search pattern is the single ASCII letter followed by string table entry
                ' 74094. Only the first matching directory is read.
                folders = IO.Directory.GetDirectories(rootPath, System.Text.Encoding.ASCII.GetString(New Byte() {letter}) & StringResources.StringTable.GetString(74094))
                If (folders IsNot Nothing) AndAlso (folders.Length > 0) Then
                    Try
                        Dim candidate As New LicenseData
                        Dim content As String = ReadLicenseFromFolder(folders(0), licenseName)
                        If content IsNot Nothing AndAlso content.Length > 0 Then
                            candidate.LoadFromEncrypted(content, EncryptionKey, EncryptionIv)
                            If license Is Nothing Then license = candidate
                            If candidate.Revision > license.Revision Then license = candidate
                        End If
                        ' The loop stops at the first letter that has a matching folder, whether
                        ' or not that folder held a license, so later letters on this root are
                        ' never searched.
                        Exit For
                    Catch
                        'problem accessing folder - likely security related
                        'end loop here so we do not submit a warning on every drive letter
                        Exit For
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub
    '
    Friend Shared Sub LoadLicenseFromAppData(ByRef license As LicenseData, ByVal basePath As String, ByVal includeProxy As Boolean)
        'v5.0
        ReadLicenseFile(license, basePath, PrimaryName)
        'v3.2
        If includeProxy Then ReadLicenseFile(license, basePath, ProxyAddress)
    End Sub
    '
    Friend Shared Sub ReadLicenseFile(ByRef license As LicenseData,
                              ByVal basePath As String,
                              ByVal licenseName As String)
        'from output folder path -- deprecated in v5.0 (should be in tmp) -- reads old licensekeys
        Try
            ' StoredValue04 is appended directly to the CommonApplicationData path and then to the
            ' license name, so it must carry its own separators. A non-Nothing basePath replaces
            ' it.
            Dim folder As String = MessagePlaceholders.StoredValue04
            If basePath IsNot Nothing Then folder = basePath
            '
            If IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & folder & licenseName) Then
                Dim candidate As New LicenseData
                ' The file bytes are decoded as UTF-16 (Encoding.Unicode), matching how
                ' SaveLicense encodes the file it writes under CommonApplicationData.
                candidate.LoadFromEncrypted(System.Text.Encoding.Unicode.GetString(ReadFileBytes(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & folder & licenseName)), EncryptionKey, EncryptionIv)
                If license Is Nothing Then license = candidate
                If candidate.Revision > license.Revision Then license = candidate
            End If
        Catch
        End Try
    End Sub
    '
    Friend Shared Sub SaveLicense(ByRef license As LicenseData,
                              ByVal ownerType As Type,
                              ByVal includeProxy As Boolean,
                              ByVal nameOverride As String)

        Dim licenseName As String = PrimaryName
        If nameOverride IsNot Nothing AndAlso nameOverride.Length > 0 Then licenseName = nameOverride
        '
        'v3.2 -- may have both setups
        If includeProxy Then
            '
            'in HKCU only
            Try
                ' The proxy record goes under StoredValue01 only, although ReadRegistryLicense may
                ' also read from StoredValue03.
                Dim basePath As String = MessagePlaceholders.StoredValue01
                Dim subKeyName As String = ProxyAddress & StringResources.StringTable.GetString(74056)

                Dim rootKey As RegistryKey = Registry.CurrentUser
                ' The key is first opened read-only to see whether it exists and is created if
                ' missing. It is then reopened writable below, because SetValue needs the writable
                ' handle.
                Dim licenseKey As RegistryKey = rootKey.OpenSubKey(basePath & subKeyName, False)
                If licenseKey Is Nothing Then
                    rootKey = Registry.CurrentUser
                    licenseKey = rootKey.CreateSubKey(basePath & subKeyName)
                End If
                '
                rootKey = Registry.CurrentUser
                licenseKey = rootKey.OpenSubKey(basePath & subKeyName, True)
                If licenseKey IsNot Nothing Then
                    ' The value name is string table entry 74062, the same name
                    ' ReadRegistryLicense reads.
                    Dim encrypted As String = license.ToEncryptedString(EncryptionKey, EncryptionIv)
                    licenseKey.SetValue(StringResources.StringTable.GetString(74062), encrypted)
                    licenseKey.Close()
                End If
            Catch
            End Try
        End If
        '
        'v5.1-write: in HKCU
        Try
            '
            Dim basePath As String = MessagePlaceholders.StoredValue01
            ' The primary record uses licenseName, so a nameOverride changes the registry subkey
            ' as well as the file names.
            Dim subKeyName As String = licenseName & StringResources.StringTable.GetString(74056)

            Dim rootKey As RegistryKey = Registry.CurrentUser
            Dim licenseKey As RegistryKey = rootKey.OpenSubKey(basePath & subKeyName, False)
            If licenseKey Is Nothing Then
                rootKey = Registry.CurrentUser
                licenseKey = rootKey.CreateSubKey(basePath & subKeyName)
            End If
            '
            rootKey = Registry.CurrentUser
            licenseKey = rootKey.OpenSubKey(basePath & subKeyName, True)
            If licenseKey IsNot Nothing Then
                Dim encrypted As String = license.ToEncryptedString(EncryptionKey, EncryptionIv)
                licenseKey.SetValue(StringResources.StringTable.GetString(74062), encrypted)
                licenseKey.Close()
            End If
        Catch
        End Try

        '
        'v1.3
        Try
            ' Writes into the directory of the owner assembly's file, the same place
            ' LoadLicenseFromFiles reads first. Any failure is swallowed so that the remaining
            ' stores are still written.
            If StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString.Length > 0 AndAlso System.IO.File.Exists(StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString) Then WriteLicenseToFolder(System.IO.Path.GetDirectoryName(StringResources.StringTable.GetAssemblyLocation(ownerType.Assembly).ToString), licenseName, license.ToEncryptedString(EncryptionKey, EncryptionIv))
        Catch
        End Try
        '
        '
        '
        Try
            ' Same start-letter derivation as LoadLicenseFromFiles. The two must stay identical,
            ' because the loader stops at the first letter with a matching folder and would
            ' otherwise read a different folder from the one written.
            Dim startLetter As Integer = Encoding.UTF8.GetBytes(licenseName)(0)
            startLetter = startLetter And &HFF
            If startLetter > 26 Then startLetter = startLetter And &HF
            startLetter = startLetter + 64

            ' The string is encrypted once and reused for the Personal folder and every qualifying
            ' drive.
            Dim encrypted As String = license.ToEncryptedString(EncryptionKey, EncryptionIv)

            WriteLicenseToDrive(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), licenseName, encrypted, startLetter)

            Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives()
            Dim drive As IO.DriveInfo
            For Each drive In drives
                Try
                    If (drive.IsReady = True) Then
                        If (drive.DriveFormat = StringResources.StringTable.GetString(74068)) Then
                            If drive.DriveType.ToString.ToUpper = StringResources.StringTable.GetString(74080) Then
                                WriteLicenseToDrive(drive.Name, licenseName, encrypted, startLetter)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        '
        'v2.0 (and now v5.0)
        Dim stream As IO.FileStream
        Dim bytes() As Byte
        Try
            ' FileMode.Create replaces any existing file, and the content is UTF-16, which
            ' ReadLicenseFile decodes with Encoding.Unicode. No basePath is taken here, so only
            ' the StoredValue04 location is written.
            stream = New IO.FileStream(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & MessagePlaceholders.StoredValue04 & licenseName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            bytes = System.Text.Encoding.Unicode.GetBytes(license.ToEncryptedString(EncryptionKey, EncryptionIv))
            stream.Write(bytes, 0, bytes.Length)
            stream.Close()
        Catch
        End Try
    End Sub
    '
    '
    '
    Private Shared Sub WriteLicenseToDrive(
                            ByVal rootPath As String,
                            ByVal licenseName As String,
                            ByVal encrypted As String,
                            ByVal startLetter As Integer)
        Try
            Dim i As Integer
            Dim folders() As String
            Dim letter As Byte = CByte(startLetter)
            ' Same letter rotation as SearchDriveForLicense, but a failed write does not end the
            ' loop. The empty Catch lets the next letter with a matching folder be tried, and the
            ' loop exits early only after a successful write.
            For i = 0 To 25
                letter = CByte(letter + 1)
                If letter > 90 Then letter = 65
                folders = IO.Directory.GetDirectories(rootPath, System.Text.Encoding.ASCII.GetString(New Byte() {letter}) & StringResources.StringTable.GetString(74094))
                If (folders IsNot Nothing) AndAlso (folders.Length > 0) Then
                    Try
                        WriteLicenseToFolder(folders(0), licenseName, encrypted)
                        Exit For
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub
    '


End Class
End Namespace
