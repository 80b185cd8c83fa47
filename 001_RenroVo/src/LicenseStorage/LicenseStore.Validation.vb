Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace LicenseStorage

    Partial Class LicenseStore

        ''' <summary>
        ''' The record's encryption key and IV (placeholders) and the licence names, which are not
        ''' part of this build.
        ''' </summary>
        Shared Sub New()
            EncryptionKey = New Byte(31) {}
            EncryptionIv = New Byte(15) {}
            DefaultLicenseName = ""
            AlternateLicenseName = ""
        End Sub

        ''' <summary>
        ''' Loads the newest licence record from the registry, beside the assembly, on the export
        ''' drives and in the shared data folder, and checks its key against this machine's. Nothing
        ''' means refused, and LicenseManager.Validate then throws a LicenseException.
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
            Try
                Dim record As LicenseRecord = Nothing
                LoadFromRegistry(record, Nothing, True)
                LoadFromAssemblyAndDrives(record, type, Nothing)
                LoadFromCommonData(record, Nothing, True)
                If record IsNot Nothing AndAlso record.LicenseKey.Length >= 29 Then
                    Dim options As New LicenseCheckOptions With {.LicenseKey = record.LicenseKey}
                    Dim s1, s2, s3, s4, s5, s6 As Boolean
                    If ValidateLicense(options.MismatchTolerance, options, s2, s3, s4, s5, s1, s6) Then Return New StoredLicense(record.LicenseKey)
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The key this machine's licence must match: six 4-character segments. The layouts are
        ''' not part of this build, so the keys are empty and ValidateLicense refuses at its length
        ''' check.
        ''' </summary>
        Friend Shared Function GenerateLicenseString(ByVal second As Boolean, ByVal third As Boolean, ByVal fourth As Boolean, ByVal fifth As Boolean, ByVal first As Boolean, ByVal sixth As Boolean, ByVal current As Boolean) As String
            Return String.Empty
        End Function

        Friend Shared Function GenerateLegacyLicenseString(ByVal second As Boolean, ByVal third As Boolean, ByVal fourth As Boolean, ByVal fifth As Boolean, ByVal first As Boolean, ByVal sixth As Boolean, ByVal current As Boolean) As String
            Return String.Empty
        End Function

        Friend Shared Function GenerateOriginalLicenseString(ByVal second As Boolean, ByVal third As Boolean, ByVal fourth As Boolean, ByVal fifth As Boolean, ByVal first As Boolean, ByVal sixth As Boolean, ByVal current As Boolean) As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' The table string that ValidateLicense never accepts as a key.
        ''' </summary>
        Friend Shared Function GetMasterLicenseString() As String
            Return Localization.StringTable.GetString(9498)
        End Function

        ''' <summary>
        ''' Segments of other adapters and disks of this machine that would also be accepted; none
        ''' are known.
        ''' </summary>
        Friend Shared Function IsAcceptedThirdSegment(ByVal segment As String) As Boolean
            Return False
        End Function

        Friend Shared Function IsAcceptedFifthSegment(ByVal segment As String) As Boolean
            Return False
        End Function

        Friend Shared Function ReadLicenseFromFolder(ByVal folder As String, ByVal licenseName As String) As String
            Dim file As String = Path.Combine(folder, licenseName)
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Function

        Friend Shared Sub WriteLicenseToFolder(ByVal folder As String, ByVal licenseName As String, ByVal data As String)
            IO.File.WriteAllText(Path.Combine(folder, licenseName), data)
        End Sub

        Friend Shared Function ReadAllFileBytes(ByVal file As String) As Byte()
            Return IO.File.ReadAllBytes(file)
        End Function

        ''' <summary>
        ''' Where licence records are kept: registry keys under the current user, and a folder
        ''' under the shared application data, which begins and ends with a separator.
        ''' </summary>
        Friend NotInheritable Class StorageLocations
            Friend Shared UserSoftwareKey As String = "Software\RenleTro\"
            Friend Shared WowSoftwareKey As String = "Software\Wow6432Node\RenleTro\"
            Friend Shared LicenseFolderName As String = "\RenleTro\"
        End Class

        ''' <summary>
        ''' The key to check and which of its six segments count; MismatchTolerance segments may
        ''' differ.
        ''' </summary>
        Friend Class LicenseCheckOptions
            Friend LicenseKey As String = ""
            Friend MismatchTolerance As Integer = 0
            Friend CheckFirstSegment As Boolean = True
            Friend CheckSecondSegment As Boolean = True
            Friend CheckThirdSegment As Boolean = True
            Friend CheckFourthSegment As Boolean = True
            Friend CheckFifthSegment As Boolean = True
            Friend CheckSixthSegment As Boolean = True
        End Class

        ''' <summary>
        ''' A stored licence: its key and the day it was issued, kept AES-encrypted as
        ''' "yyyyMMdd|key" in UTF-16.
        ''' </summary>
        Friend Class LicenseRecord
            Friend IssuedOn As Date = Date.MinValue
            Friend LicenseKey As String = ""

            Friend Function LoadEncrypted(ByVal text As String, ByVal key As Byte(), ByVal iv As Byte()) As Boolean
                Using cipher As Aes = Aes.Create()
                    Dim data As Byte() = Convert.FromBase64String(text)
                    Dim parts As String() = Encoding.Unicode.GetString(cipher.CreateDecryptor(key, iv).TransformFinalBlock(data, 0, data.Length)).Split("|"c)
                    If parts.Length <> 2 Then Return False
                    IssuedOn = Date.ParseExact(parts(0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                    LicenseKey = parts(1)
                    Return True
                End Using
            End Function

            Friend Function ToEncryptedString(ByVal key As Byte(), ByVal iv As Byte()) As String
                Using cipher As Aes = Aes.Create()
                    Dim data As Byte() = Encoding.Unicode.GetBytes(IssuedOn.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "|" & LicenseKey)
                    Return Convert.ToBase64String(cipher.CreateEncryptor(key, iv).TransformFinalBlock(data, 0, data.Length))
                End Using
            End Function
        End Class

        Private Class StoredLicense
            Inherits License

            Private ReadOnly m_Key As String

            Public Sub New(ByVal key As String)
                m_Key = key
            End Sub

            Public Overrides ReadOnly Property LicenseKey As String
                Get
                    Return m_Key
                End Get
            End Property

            Public Overrides Sub Dispose()
            End Sub
        End Class

    End Class

End Namespace
