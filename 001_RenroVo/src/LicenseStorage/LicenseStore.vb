' Finds, checks and saves encrypted license records kept in several places. ValidateLicense
' compares a user's 29-character key, segment by segment, against strings built by up to three
' generators and then a master string. Loaders read one record each from the current user's
' registry, the assembly folder, letter-named export folders, and the common application data
' folder. A record only replaces the caller's ByRef record when its IssuedOn is later. SaveLicense
' writes the same encrypted string to all of those places, each inside its own Try, so one failing
' target does not stop the others. Every read and write uses the shared EncryptionKey and
' EncryptionIv, so both must be set before any load or save.
Imports Microsoft.Win32

Namespace LicenseStorage

    Partial Class LicenseStore
        Inherits System.ComponentModel.LicenseProvider

        ' Internal Keys (used with either reg or file)
        Friend Shared EncryptionKey() As Byte
        ''' <summary>
        ''' Key and IV passed together to every LoadEncrypted and ToEncryptedString call in this
        ''' class; a record saved under one pair can only be loaded with the same pair.
        ''' </summary>
        Friend Shared EncryptionIv() As Byte
        ''' <summary>
        ''' Name used as the registry subkey prefix, the common-data file name and the export file
        ''' key whenever no non-empty license name is supplied.
        ''' </summary>
        Friend Shared DefaultLicenseName As String
        ''' <summary>
        ''' Second name, read only when includeAlternate is set and written only when saveAlternate
        ''' is set.
        ''' </summary>
        Friend Shared AlternateLicenseName As String

        ''' <summary>
        ''' Returns True when the number of mismatched checked segments is within allowedErrors. The
        ''' six ByRef flags report which segments matched the current generator, whether or not that
        ''' segment was checked. The key must be at least 29 characters long, or Substring throws
        ''' and nothing here catches it.
        ''' </summary>
        Friend Shared Function ValidateLicense(allowedErrors As Integer, options As LicenseCheckOptions, ByRef secondSegmentValid As Boolean, ByRef thirdSegmentValid As Boolean, ByRef fourthSegmentValid As Boolean, ByRef fifthSegmentValid As Boolean, ByRef firstSegmentValid As Boolean, ByRef sixthSegmentValid As Boolean) As Boolean

            secondSegmentValid = False
            thirdSegmentValid = False
            fourthSegmentValid = False
            fifthSegmentValid = False
            firstSegmentValid = False
            sixthSegmentValid = False

            ' The generator takes its flags in the order second, third, fourth, fifth, first,
            ' sixth, not first to sixth, so keep this order when editing any of the three
            ' generator calls.
            Dim hash As String = GenerateLicenseString(options.CheckSecondSegment, options.CheckThirdSegment, options.CheckFourthSegment, options.CheckFifthSegment, options.CheckFirstSegment, options.CheckSixthSegment, True)
            ' A length of 29 fits six 4-character segments joined by five one-character
            ' separators, starting at offsets 0, 5, 10, 15, 20 and 25; any other length rejects
            ' the key outright.
            If hash.Length = 29 Then
                'Compare
                Dim errorCount As Integer = 0

                ' Each checked segment that differs adds one error, while the validity flag on the
                ' next line is set from the comparison alone, so a flag can be True even for a
                ' segment that was not checked.
                If options.CheckFirstSegment Then If options.LicenseKey.Substring(0, 4) <> hash.Substring(0, 4) Then errorCount += 1
                If options.LicenseKey.Substring(0, 4) = hash.Substring(0, 4) Then firstSegmentValid = True
                If options.CheckSecondSegment Then If options.LicenseKey.Substring(5, 4) <> hash.Substring(5, 4) Then errorCount += 1
                If options.LicenseKey.Substring(5, 4) = hash.Substring(5, 4) Then secondSegmentValid = True
                ' The third segment, like the fifth, is not counted as an error when
                ' IsAcceptedThirdSegment approves the key's text, even if it differs from the
                ' generated segment.
                If options.CheckThirdSegment Then If options.LicenseKey.Substring(10, 4) <> hash.Substring(10, 4) Then If Not IsAcceptedThirdSegment(options.LicenseKey.Substring(10, 4)) Then errorCount += 1
                If options.LicenseKey.Substring(10, 4) = hash.Substring(10, 4) Then
                    thirdSegmentValid = True
                Else
                    If IsAcceptedThirdSegment(options.LicenseKey.Substring(10, 4)) Then thirdSegmentValid = True
                End If
                If options.CheckFourthSegment Then If options.LicenseKey.Substring(15, 4) <> hash.Substring(15, 4) Then errorCount += 1
                If options.LicenseKey.Substring(15, 4) = hash.Substring(15, 4) Then fourthSegmentValid = True
                If options.CheckFifthSegment Then If options.LicenseKey.Substring(20, 4) <> hash.Substring(20, 4) Then If Not IsAcceptedFifthSegment(options.LicenseKey.Substring(20, 4)) Then errorCount += 1
                If options.LicenseKey.Substring(20, 4) = hash.Substring(20, 4) Then
                    fifthSegmentValid = True
                Else
                    If IsAcceptedFifthSegment(options.LicenseKey.Substring(20, 4)) Then fifthSegmentValid = True
                End If
                If options.CheckSixthSegment Then If options.LicenseKey.Substring(25, 4) <> hash.Substring(25, 4) Then errorCount += 1
                If options.LicenseKey.Substring(25, 4) = hash.Substring(25, 4) Then sixthSegmentValid = True

                'Check the old way aswell
                If options.MismatchTolerance - errorCount < 0 Then
                    ' This runs only when errors exceed MismatchTolerance. The legacy string is
                    ' then compared with plain equality and no accepted-segment exceptions, and
                    ' the validity flags are not updated. If the legacy string is not 29
                    ' characters long, the earlier error count is kept.
                    hash = GenerateLegacyLicenseString(options.CheckSecondSegment, options.CheckThirdSegment, options.CheckFourthSegment, options.CheckFifthSegment, options.CheckFirstSegment, options.CheckSixthSegment, True)
                    If hash.Length = 29 Then
                        'Reset error count
                        errorCount = 0
                        'Compare
                        If options.CheckFirstSegment Then If options.LicenseKey.Substring(0, 4) <> hash.Substring(0, 4) Then errorCount += 1
                        If options.CheckSecondSegment Then If options.LicenseKey.Substring(5, 4) <> hash.Substring(5, 4) Then errorCount += 1
                        If options.CheckThirdSegment Then If options.LicenseKey.Substring(10, 4) <> hash.Substring(10, 4) Then errorCount += 1
                        If options.CheckFourthSegment Then If options.LicenseKey.Substring(15, 4) <> hash.Substring(15, 4) Then errorCount += 1
                        If options.CheckFifthSegment Then If options.LicenseKey.Substring(20, 4) <> hash.Substring(20, 4) Then errorCount += 1
                        If options.CheckSixthSegment Then If options.LicenseKey.Substring(25, 4) <> hash.Substring(25, 4) Then errorCount += 1

                    End If

                    'Check the old way aswell
                    If options.MismatchTolerance - errorCount < 0 Then
                        ' Third attempt, reached only if the legacy count also exceeds
                        ' MismatchTolerance; it follows the same counting rules as the legacy
                        ' pass.
                        hash = GenerateOriginalLicenseString(options.CheckSecondSegment, options.CheckThirdSegment, options.CheckFourthSegment, options.CheckFifthSegment, options.CheckFirstSegment, options.CheckSixthSegment, True)
                        If hash.Length = 29 Then
                            'Reset error count
                            errorCount = 0
                            'Compare
                            If options.CheckFirstSegment Then If options.LicenseKey.Substring(0, 4) <> hash.Substring(0, 4) Then errorCount += 1
                            If options.CheckSecondSegment Then If options.LicenseKey.Substring(5, 4) <> hash.Substring(5, 4) Then errorCount += 1
                            If options.CheckThirdSegment Then If options.LicenseKey.Substring(10, 4) <> hash.Substring(10, 4) Then errorCount += 1
                            If options.CheckFourthSegment Then If options.LicenseKey.Substring(15, 4) <> hash.Substring(15, 4) Then errorCount += 1
                            If options.CheckFifthSegment Then If options.LicenseKey.Substring(20, 4) <> hash.Substring(20, 4) Then errorCount += 1
                            If options.CheckSixthSegment Then If options.LicenseKey.Substring(25, 4) <> hash.Substring(25, 4) Then errorCount += 1

                        End If

                        'Check the old way aswell
                        If options.MismatchTolerance - errorCount < 0 Then
                            ' The last fallback compares the whole key, separators included, with
                            ' the master string. A match clears every error unless the master
                            ' string equals table entry 9498.
                            hash = GetMasterLicenseString()
                            If options.LicenseKey = hash Then
                                If Not hash = Localization.StringTable.GetString(9498) Then errorCount = 0
                            End If
                        End If
                    End If
                End If

                ' Tolerance picks which fallbacks run, but allowedErrors decides the result. With
                ' tolerance 0 and allowedErrors 1, one mismatch triggers the fallbacks. If the
                ' legacy pass finds 2 mismatches and the original pass finds 1, and the master
                ' string does not match, the count is 1 and 1 - 1 = 0, so the method returns True.
                If allowedErrors - errorCount < 0 Then Return False

            Else
                ' The generated string did not have the expected layout, so the key cannot be
                ' compared.
                Return False
            End If

            Return True

        End Function


        ''' <summary>
        ''' The alternate name is read before the default. Because replacement needs a strictly
        ''' later IssuedOn, the alternate record wins when both have the same date.
        ''' </summary>
        Friend Shared Sub LoadFromRegistry(ByRef record As LicenseRecord, registryRoot As String, includeAlternate As Boolean)
            If includeAlternate Then ReadRegistryLicense(record, registryRoot, LicenseStore.AlternateLicenseName)
            ReadRegistryLicense(record, registryRoot, LicenseStore.DefaultLicenseName)
        End Sub

        ''' <summary>
        ''' Reads one encrypted record from under HKEY_CURRENT_USER and merges it into record by
        ''' issue date. Any failure, such as a missing value or a bad decryption, is swallowed and
        ''' leaves record unchanged.
        ''' </summary>
        Friend Shared Sub ReadRegistryLicense(ByRef record As LicenseRecord, registryRoot As String, licenseName As String)
            Try
                Dim softwareKey As String = LicenseStore.StorageLocations.UserSoftwareKey
                Dim wowSoftwareKey As String = LicenseStore.StorageLocations.WowSoftwareKey
                Dim licenseDataSuffix As String = Localization.StringTable.GetString(9552)
                Dim licenseValueName As String = Localization.StringTable.GetString(9558)
                Dim licensePath As String = licenseName & licenseDataSuffix

                Dim rk As RegistryKey : Dim mySubKey As RegistryKey = Nothing
                Dim regValue As String

                rk = Registry.CurrentUser

                ' With no explicit root, the user software key is tried first, and the Wow
                ' software key only when the first subkey does not exist.
                If registryRoot Is Nothing Then
                    'Open Current User for read
                    mySubKey = rk.OpenSubKey(softwareKey & licensePath, False)
                    If mySubKey Is Nothing Then
                        'registry value was not found, try the alternate software path
                        mySubKey = rk.OpenSubKey(wowSoftwareKey & licensePath, False)
                    End If
                Else
                    'Open User level for read
                    mySubKey = rk.OpenSubKey(registryRoot & licensePath, False)
                End If

                If Not mySubKey Is Nothing Then
                    Dim Lic As New LicenseRecord
                    ' GetValue returns Nothing when the value is missing. LoadEncrypted then
                    ' receives Nothing, and any exception it throws lands in the empty Catch.
                    regValue = DirectCast(mySubKey.GetValue(licenseValueName), String)

                    Lic.LoadEncrypted(regValue, LicenseStore.EncryptionKey, EncryptionIv)

                    'select the most recent licence
                    If record Is Nothing Then record = Lic
                    ' The newer record wins; on equal dates the record already held is kept.
                    If Lic.IssuedOn > record.IssuedOn Then record = Lic

                End If
            Catch

            End Try
        End Sub


        ''' <summary>
        ''' Loads the license from the folder holding ownerType's assembly, then from export folders
        ''' under My Documents and on qualifying drives. Every source merges into record by
        ''' IssuedOn.
        ''' </summary>
        Friend Shared Sub LoadFromAssemblyAndDrives(ByRef record As LicenseRecord, ownerType As Type, licenseName As String)

            'INSERT Licence into local assembly, for custom instalation. should control if the licence is sutable.
            Dim licenceKey As String = LicenseStore.DefaultLicenseName
            ' A Nothing or empty licenseName falls back to the default name; this same key names
            ' both the assembly-folder file and the export files.
            If Not licenseName Is Nothing Then If licenseName.Length > 0 Then licenceKey = licenseName

            Try
                ' The assembly path must be non-empty and point at an existing file; only its
                ' directory is searched.
                If Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString.Length > 0 Then
                    If System.IO.File.Exists(Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString) Then
                        Dim fLic As New LicenseRecord
                        Dim rData As String = ReadLicenseFromFolder(System.IO.Path.GetDirectoryName(Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString), licenceKey)
                        If rData IsNot Nothing Then
                            If rData.Length > 0 Then
                                fLic.LoadEncrypted(rData, LicenseStore.EncryptionKey, EncryptionIv)
                                'select the most recent licence
                                If record Is Nothing Then record = fLic
                                If fLic.IssuedOn > record.IssuedOn Then record = fLic
                            End If
                        End If
                    End If
                End If
            Catch

            End Try


            Try
                'Get first letter and convert letter to number
                Dim chr As Integer = System.Text.Encoding.UTF8.GetBytes(licenceKey)(0)
                ' The masking turns the key's first UTF-8 byte into a start letter code. A byte
                ' over 26 keeps its low four bits, giving 0 to 15, then adds 64. For a key
                ' starting with "L" (76), 76 And 15 = 12, and 12 + 64 = 76 again. An empty key
                ' makes the index throw, and the outer Catch then skips the whole scan.
                chr = chr And &HFF
                If chr > 26 Then
                    chr = chr And 15
                End If
                chr = chr + 64

                'Try to detect licence file in each drive
                ScanExportFolders(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), licenceKey, chr, record)
                ' Each drive has its own Try, so a drive that throws while its format or type is
                ' read is skipped and the loop continues. Only drives that are ready and whose
                ' format and type name match table entries 9564 and 9576 are scanned.
                Dim di As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives()
                For Each element As System.IO.DriveInfo In di
                    Try
                        'skip unready drives - like usb hub without a usb stick connected CDROMS etc
                        If element.IsReady AndAlso element.DriveFormat = Localization.StringTable.GetString(9564) AndAlso element.DriveType.ToString.ToUpper = Localization.StringTable.GetString(9576) Then
                            ScanExportFolders(element.Name, licenceKey, chr, record)
                        End If

                    Catch

                    End Try
                Next
            Catch

            End Try

        End Sub

        ''' <summary>
        ''' Tries up to 26 folder-name letters, starting one after startLetter, and reads the
        ''' license from the first folder that matches. The start letter 76 checks 77 through 90,
        ''' wraps to 65, and ends on 76, so every letter from A to Z is tried once.
        ''' </summary>
        Private Shared Sub ScanExportFolders(ByVal folder As String, ByVal licenceKey As String, ByVal startLetter As Integer, ByRef record As LicenseRecord)
            Try
                Dim chr As Byte = CByte(startLetter)

                For i As Integer = 0 To 25
                    chr += 1
                    ' chr is incremented before use and never passes 91, so the Byte cannot
                    ' overflow; 91 wraps back to 65.
                    If chr > 90 Then chr = 65

                    'file detect drive letter
                    Dim gDr As String() = System.IO.Directory.GetDirectories(folder, System.Text.Encoding.ASCII.GetString(New Byte() {chr}) & Localization.StringTable.GetString(9590))
                    Dim gdir As String
                    If gDr IsNot Nothing Then
                        If gDr.Length > 0 Then
                            'check to see if file exists
                            Try
                                Dim fLic As New LicenseRecord
                                ' The loop stops at the first matching folder whether or not it
                                ' held license data, and also when reading it throws, so later
                                ' letters are never tried.
                                gdir = ReadLicenseFromFolder(gDr(0), licenceKey)
                                If gdir IsNot Nothing Then
                                    If gdir.Length > 0 Then
                                        fLic.LoadEncrypted(gdir, LicenseStore.EncryptionKey, EncryptionIv)

                                        'select the most recent licence
                                        If record Is Nothing Then record = fLic
                                        If fLic.IssuedOn > record.IssuedOn Then record = fLic
                                    End If
                                End If
                                'file was detected do not look for any more drive letters
                                Exit For
                            Catch
                                'problem accesing this file - drive letter max reached or file privlidge problem, cannot pursue this
                                Exit For
                            End Try
                        End If
                    End If
                Next

            Catch

            End Try
        End Sub


        ''' <summary>
        ''' Here the default name is read before the alternate, the opposite of LoadFromRegistry, so
        ''' on equal dates the default record wins.
        ''' </summary>
        Friend Shared Sub LoadFromCommonData(ByRef record As LicenseRecord, folderName As String, includeAlternate As Boolean)
            'Check AllDirs
            ReadLicenseFile(record, folderName, LicenseStore.DefaultLicenseName)
            If includeAlternate Then ReadLicenseFile(record, folderName, LicenseStore.AlternateLicenseName)
        End Sub

        ''' <summary>
        ''' Reads an encrypted record from a file under the common application data folder and
        ''' merges it by IssuedOn; all errors are swallowed.
        ''' </summary>
        Friend Shared Sub ReadLicenseFile(ByRef record As LicenseRecord, folderName As String, licenseName As String)
            'Search for file
            Try
                Dim licenceFilename As String = LicenseStore.StorageLocations.LicenseFolderName
                ' folderName replaces the stored folder name as it stands. The path is built by
                ' plain concatenation, so either value must carry its own leading and trailing
                ' separators.
                If Not folderName Is Nothing Then licenceFilename = folderName

                If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & licenceFilename & licenseName) Then
                    Dim Lic As LicenseRecord
                    Lic = New LicenseRecord()
                    ' The file bytes are decoded as UTF-16, which matches how SaveLicense writes
                    ' the common-data copy.
                    Lic.LoadEncrypted(System.Text.Encoding.Unicode.GetString(ReadAllFileBytes(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & licenceFilename & licenseName)), LicenseStore.EncryptionKey, EncryptionIv)

                    'select the most recent licence
                    If record Is Nothing Then record = Lic
                    If Lic.IssuedOn > record.IssuedOn Then record = Lic
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes the same encrypted record to every store the loaders read: the alternate registry
        ''' key, the main registry key, the assembly folder, the export folders and the common-data
        ''' file. Each store has its own Try, so a failing store is skipped silently and no result
        ''' is reported.
        ''' </summary>
        Friend Shared Sub SaveLicense(ByRef record As LicenseRecord, ownerType As Type, saveAlternate As Boolean, licenseName As String)

            Dim licenceKey As String = LicenseStore.DefaultLicenseName
            If Not licenseName Is Nothing Then If licenseName.Length > 0 Then licenceKey = licenseName

            ' The alternate copy always goes under the user software key, never the Wow key or a
            ' custom root, even though ReadRegistryLicense can read from those.
            If saveAlternate Then
                Try
                    Dim softwareKey As String = LicenseStore.StorageLocations.UserSoftwareKey
                    Dim licenseDataSuffix As String = Localization.StringTable.GetString(9552)
                    Dim licenseValueName As String = Localization.StringTable.GetString(9558)
                    Dim alternateName As String = LicenseStore.AlternateLicenseName
                    Dim licensePath As String = alternateName & licenseDataSuffix

                    Dim rk As RegistryKey
                    rk = Registry.CurrentUser
                    Dim rkNewSubKey As RegistryKey
                    Dim mySubKey As Microsoft.Win32.RegistryKey
                    ' The subkey is probed read-only, created if missing, then reopened writable,
                    ' so SetValue always works on a key opened for writing.
                    mySubKey = rk.OpenSubKey(softwareKey & licensePath, False)
                    rk = Registry.CurrentUser
                    If mySubKey Is Nothing Then
                        rkNewSubKey = rk.CreateSubKey(softwareKey & licensePath)
                    End If
                    rk = Registry.CurrentUser
                    mySubKey = rk.OpenSubKey(softwareKey & licensePath, True)
                    If Not mySubKey Is Nothing Then
                        Dim Str As String = record.ToEncryptedString(LicenseStore.EncryptionKey, LicenseStore.EncryptionIv)
                        mySubKey.SetValue(licenseValueName, CStr(Str))
                        mySubKey.Close()
                    End If
                Catch
                End Try
            End If

            'Now Save to normal location.
            Try
                ' The main copy is stored under the resolved licence key name, so a non-default
                ' licenseName writes a subkey that LoadFromRegistry reads only when it is passed
                ' that same root or name.
                Dim softwareKey As String = LicenseStore.StorageLocations.UserSoftwareKey
                Dim licenseDataSuffix As String = Localization.StringTable.GetString(9552)
                Dim licenseValueName As String = Localization.StringTable.GetString(9558)
                Dim normalName As String = licenceKey
                Dim licensePath As String = normalName & licenseDataSuffix

                Dim rk As RegistryKey
                rk = Registry.CurrentUser
                Dim rkNewSubKey As RegistryKey
                Dim mySubKey As Microsoft.Win32.RegistryKey
                mySubKey = rk.OpenSubKey(softwareKey & licensePath, False)
                rk = Registry.CurrentUser
                If mySubKey Is Nothing Then
                    rkNewSubKey = rk.CreateSubKey(softwareKey & licensePath)
                End If
                rk = Registry.CurrentUser
                mySubKey = rk.OpenSubKey(softwareKey & licensePath, True)
                If Not mySubKey Is Nothing Then
                    Dim Str As String = record.ToEncryptedString(LicenseStore.EncryptionKey, LicenseStore.EncryptionIv)
                    mySubKey.SetValue(licenseValueName, CStr(Str))
                    mySubKey.Close()
                End If
            Catch
            End Try

            'Save Licence to local directory if exists
            'INSERT Licence into local assembly, for custom instalation. should cotrol if the licence is sutable.
            Try

                ' Same assembly-path checks as the loader, so the file is written into the
                ' directory that LoadFromAssemblyAndDrives searches.
                If Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString.Length > 0 Then
                    If System.IO.File.Exists(Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString) Then

                        WriteLicenseToFolder(System.IO.Path.GetDirectoryName(Localization.StringTable.GetAssemblyPath(ownerType.Assembly).ToString), licenceKey, record.ToEncryptedString(LicenseStore.EncryptionKey, LicenseStore.EncryptionIv))

                    End If
                End If
            Catch

            End Try


            Try
                'Get first letter and convert letter to number
                Dim chr As Integer = System.Text.Encoding.UTF8.GetBytes(licenceKey)(0)
                chr = chr And &HFF
                If chr > 26 Then
                    chr = chr And 15
                End If
                chr = chr + 64

                'Save licence to export drive file
                Dim Str As String = record.ToEncryptedString(LicenseStore.EncryptionKey, LicenseStore.EncryptionIv)

                ' The start letter is computed as in the loader, so the save and the load search
                ' the same letters in the same order and find the same folder first.
                WriteExportFolders(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), licenceKey, Str, chr)

                'Try to detect licence file in each drive
                Dim di As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives()
                For Each element As System.IO.DriveInfo In di
                    Try
                        'skip unready drives - like usb hub without a usb stick connected CDROMS etc
                        If element.IsReady AndAlso element.DriveFormat = Localization.StringTable.GetString(9564) AndAlso element.DriveType.ToString.ToUpper = Localization.StringTable.GetString(9576) Then

                            ' Only drives passing the same ready, format and type checks as the
                            ' loader are written, and each drive is isolated by its own Try.
                            WriteExportFolders(element.Name, licenceKey, Str, chr)

                        End If
                    Catch

                    End Try
                Next
            Catch

            End Try

            'Saves file license to ALL USERS
            Try
                ' The save always uses the stored folder name, while ReadLicenseFile accepts an
                ' override; a record saved here is found only when the reader is given no
                ' folderName or the same value.
                Dim licenceFilename As String = LicenseStore.StorageLocations.LicenseFolderName

                ' FileMode.Create truncates any existing file, so the newest save always replaces
                ' the previous common-data copy instead of adding to it.
                Dim rOS As New IO.FileStream(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & licenceFilename & licenceKey, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                ' The encrypted string is stored as UTF-16 bytes, matching the decoding in
                ' ReadLicenseFile.
                Dim Data As Byte() = System.Text.Encoding.Unicode.GetBytes(record.ToEncryptedString(LicenseStore.EncryptionKey, LicenseStore.EncryptionIv))
                rOS.Write(Data, 0, Data.Length)
                rOS.Close()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes data into the first letter-named folder found, using the same letter rotation as
        ''' ScanExportFolders.
        ''' </summary>
        Private Shared Sub WriteExportFolders(ByVal folder As String, ByVal licenceKey As String, ByVal data As String, ByVal startLetter As Integer)
            Try
                Dim chr As Byte = CByte(startLetter)
                For i As Integer = 0 To 25
                    chr += 1
                    If chr > 90 Then chr = 65
                    'file detect drive letter
                    Dim gDr As String() = System.IO.Directory.GetDirectories(folder, System.Text.Encoding.ASCII.GetString(New Byte() {chr}) & Localization.StringTable.GetString(9590))
                    If gDr IsNot Nothing Then
                        If gDr.Length > 0 Then
                            Try
                                ' On success the loop ends. On failure, unlike ScanExportFolders,
                                ' it goes on to the next letter, so a later matching folder can
                                ' still receive the file.
                                WriteLicenseToFolder(gDr(0), licenceKey, data)
                                'file was detected do not look for any more drive letters
                                Exit For
                            Catch
                                'problem accesing this file - drive letter max reached or file privlidge problem, cannot pursue this
                            End Try
                        End If
                    End If
                Next
            Catch

            End Try
        End Sub

    End Class

End Namespace
