' Turns a license record into encrypted text and back, and checks a signed byte block, within the
' nested types of ActivationLicenseProvider. LicenseData writes its fields as key and value pieces
' joined by pipes. It encrypts the UTF-16 bytes with a CBC cipher from the string table and
' Base64-encodes the result, and TryLoad reverses those steps with the same key and IV. Both
' directions take their keys from the shared CachedStrings fields, so a field is restored only
' when writer and reader use the same cached key. KeyValidationInput holds validation settings and
' splits a length-prefixed buffer into two parts for an RSA signature check.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography

Namespace Licensing

  Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    Partial Friend Class CachedStrings

      ''' <summary>
      ''' Each cached field is fetched from the string table once, when the class is first used, and
      ''' is then shared by every caller; CachedString27 through CachedString38 serve as the record
      ''' keys in LicenseData.
      ''' </summary>
      Friend Shared CachedString01 As String = ResourceStrings.StringTable.GetString(18022)
      Friend Shared CachedString02 As String = ResourceStrings.StringTable.GetString(18068)
      Friend Shared CachedString03 As String = ResourceStrings.StringTable.GetString(18084)

      Friend Shared CachedString04 As String = ResourceStrings.StringTable.GetString(18134)
      Friend Shared CachedString05 As String = ResourceStrings.StringTable.GetString(18174)
      Friend Shared CachedString06 As String = ResourceStrings.StringTable.GetString(18212)

      Friend Shared CachedString07 As String = ResourceStrings.StringTable.GetString(18244)
      Friend Shared ActiveKey As String = ResourceStrings.StringTable.GetString(18282)
      Friend Shared CachedString09 As String = ResourceStrings.StringTable.GetString(18324)

      Friend Shared CachedString10 As String = ResourceStrings.StringTable.GetString(18366)
      Friend Shared CachedString11 As String = ResourceStrings.StringTable.GetString(18404)
      Friend Shared CachedString12 As String = ResourceStrings.StringTable.GetString(18442)

      Friend Shared CachedString13 As String = ResourceStrings.StringTable.GetString(18488)
      Friend Shared CachedString14 As String = ResourceStrings.StringTable.GetString(18522)

      Friend Shared CachedString15 As String = ResourceStrings.StringTable.GetString(18584)
      Friend Shared CachedString16 As String = ResourceStrings.StringTable.GetString(18616)

      Friend Shared CachedString17 As String = ResourceStrings.StringTable.GetString(18642)
      Friend Shared CachedString18 As String = ResourceStrings.StringTable.GetString(18672)
      Friend Shared CachedString19 As String = ResourceStrings.StringTable.GetString(18696)
      Friend Shared CachedString20 As String = ResourceStrings.StringTable.GetString(18734)

      Friend Shared CachedString21 As String = ResourceStrings.StringTable.GetString(18766)
      Friend Shared CachedString22 As String = ResourceStrings.StringTable.GetString(18808)

      Friend Shared CachedString23 As String = ResourceStrings.StringTable.GetString(18844)

      Friend Shared CachedString24 As String = ResourceStrings.StringTable.GetString(18882)
      Friend Shared CachedString25 As String = ResourceStrings.StringTable.GetString(18916)
      Friend Shared CachedString26 As String = ResourceStrings.StringTable.GetString(18952)

      Friend Shared CachedString27 As String = ResourceStrings.StringTable.GetString(18980)
      Friend Shared CachedString28 As String = ResourceStrings.StringTable.GetString(18986)
      Friend Shared CachedString29 As String = ResourceStrings.StringTable.GetString(114)
      Friend Shared CachedString30 As String = ResourceStrings.StringTable.GetString(108)
      Friend Shared CachedString31 As String = ResourceStrings.StringTable.GetString(18992)
      Friend Shared CachedString32 As String = ResourceStrings.StringTable.GetString(18998)
      Friend Shared CachedString33 As String = ResourceStrings.StringTable.GetString(19004)
      Friend Shared CachedString34 As String = ResourceStrings.StringTable.GetString(19010)
      Friend Shared CachedString35 As String = ResourceStrings.StringTable.GetString(19016)
      Friend Shared CachedString36 As String = ResourceStrings.StringTable.GetString(19022)
      Friend Shared CachedString37 As String = ResourceStrings.StringTable.GetString(19028)
      Friend Shared CachedString38 As String = ResourceStrings.StringTable.GetString(19034)
      Friend Shared CachedString39 As String = ResourceStrings.StringTable.GetString(19040)

      Friend Shared CachedString40 As String = ResourceStrings.StringTable.GetString(4964)

    End Class

    Friend Class LicenseData

      ''' <summary>
      ''' IssuedOn and CheckedOn start at today's date with the time of day dropped, so a written
      ''' record holds only year, month and day, which is what ParseDate expects.
      ''' </summary>
      Friend IssuedOn As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)
      Friend CheckedOn As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)
      ''' <summary>
      ''' ExpiresOn keeps this early value unless a loaded record supplies its own.
      ''' </summary>
      Friend ExpiresOn As Date = New Date(1700, 1, 1)

      Friend Level As Integer
      Friend MaxUsers As Integer
      Friend Version As Integer = 1
      Friend MachineId As ULong

      Friend Quantity As Integer
      Friend CustomerName As String = ""
      Friend IsActive As Boolean = True
      Friend ProductCode As String = ""

      Friend Email As String = ""
      ''' <summary>
      ''' SerializedText is the working buffer shared by ToEncryptedString, AppendKey and
      ''' AppendValue; after encryption it holds the Base64 result.
      ''' </summary>
      Private SerializedText As String = ""

      Friend Function TryLoad(e As String, s As Byte(), u As Byte()) As Boolean

        ' Base64 decoding and decryption run outside the Try, so malformed Base64 or a wrong key,
        ' IV or padding throws to the caller instead of returning False. Here e is the encrypted
        ' text, s the key and u the IV.
        Dim cyptableRes As Byte() = Convert.FromBase64String(e)
        Dim crpS As SymmetricAlgorithm = ResourceStrings.StringTable.CreateCipher()
        crpS.Mode = CipherMode.CBC
        Dim DES As ICryptoTransform = crpS.CreateDecryptor(s, u)
        Dim outStream As New MemoryStream
        Dim cl As New CryptoStream(outStream, DES, CryptoStreamMode.Write)
        cl.Write(cyptableRes, 0, cyptableRes.Length)
        cl.FlushFinalBlock()
        Dim resData() As Byte = outStream.ToArray

        outStream.Close()
        cl.Close()
        ' Decoding must use Unicode to match the GetBytes call in ToEncryptedString, or the pieces
        ' will not split correctly.
        e = Text.Encoding.Unicode.GetString(resData, 0, resData.Length)

        Try

          ' Pieces are read in pairs, with the key at an even index and its value after it. With
          ' five pieces the loop runs for i = 0 and 1, and the fifth piece is ignored. A value
          ' containing a pipe shifts every later pair. Unknown keys are skipped, a repeated key
          ' keeps its last value, and missing keys leave the field at its default.
          Dim cmpS As String() = e.Split("|"c)
          Dim i As Integer
          For i = 0 To cmpS.Length \ 2 - 1
            If cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString27 Then
              ' If a parse throws, the Catch returns False, but fields set by earlier pairs keep
              ' their new values, so the object may be partly loaded.
              Level = ParseInt(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString28 Then
              MaxUsers = ParseInt(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString29 Then
              Version = ParseInt(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString30 Then
              Quantity = ParseInt(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString31 Then
              MachineId = ParseULong(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString32 Then
              IssuedOn = ParseDate(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString33 Then
              CheckedOn = ParseDate(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString35 Then
              ExpiresOn = ParseDate(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString36 Then
              IsActive = ParseFlag(cmpS(i * 2 + 1))
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString34 Then
              CustomerName = cmpS(i * 2 + 1)
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString37 Then
              ProductCode = cmpS(i * 2 + 1)
            ElseIf cmpS(i * 2) = ActivationLicenseProvider.CachedStrings.CachedString38 Then
              Email = cmpS(i * 2 + 1)
            End If
          Next

        Catch
          Return False
        End Try
        Return True

      End Function

      Friend Function ParseFlag(e As String) As Boolean
        ' Only an exact match with the string-table entry counts as true; the N written by
        ' AppendValue and any other text give False.
        If e = ResourceStrings.StringTable.GetString(15350) Then
          Return True
        Else
          Return False
        End If
      End Function

      Friend Function ParseInt(e As String) As Integer
        ' Convert.ToInt32 throws FormatException on non-numeric text and OverflowException beyond
        ' the Integer range; TryLoad catches both.
        Return Convert.ToInt32(e)
      End Function

      Friend Function ParseULong(e As String) As ULong
        Return Convert.ToUInt64(e)
      End Function

      Friend Function ParseDate(e As String) As Date
        ' The layout is a fixed yyyyMMdd: characters 0-3 hold the year, 4-5 the month and 6-7 the
        ' day, and anything after is ignored. Text shorter than eight characters, or an impossible
        ' month or day, throws, which TryLoad turns into False.
        Dim yr As String = e.Substring(0, 4)
        Dim mo As String = e.Substring(4, 2)
        Dim dy As String = e.Substring(6, 2)
        Return New Date(Convert.ToInt32(yr), Convert.ToInt32(mo), Convert.ToInt32(dy))
      End Function

      ' kad je ova metoda gotova mora biti SerializedText popunjena
      Friend Function ToEncryptedString(e As Byte(), s As Byte()) As String
        ' Here e is the key and s the IV. Clearing the buffer first keeps AppendKey from putting a
        ' pipe before the first key. Keys are then written in a fixed order, each followed by its
        ' value, giving key|value|key|value.
        SerializedText = ""
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString27)
        AppendValue(Level)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString28)
        AppendValue(MaxUsers)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString29)
        AppendValue(Version)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString30)
        AppendValue(Quantity)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString31)
        AppendValue(MachineId)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString32)
        AppendValue(IssuedOn)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString33)
        AppendValue(CheckedOn)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString35)
        AppendValue(ExpiresOn)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString36)
        AppendValue(IsActive)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString34)
        AppendValue(CustomerName)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString37)
        AppendValue(ProductCode)
        AppendKey(ActivationLicenseProvider.CachedStrings.CachedString38)
        AppendValue(Email)

        ' kraj kodiranja

        Dim res1 As Byte() = Text.Encoding.Unicode.GetBytes(SerializedText)
        ' The cipher, CBC mode and Unicode encoding must match TryLoad, or the text will not
        ' decrypt there.
        Dim crpS As SymmetricAlgorithm = ResourceStrings.StringTable.CreateCipher()
        crpS.Mode = CipherMode.CBC
        Dim DES As ICryptoTransform = crpS.CreateEncryptor(e, s)
        Dim outStream As New MemoryStream
        Dim cl As New CryptoStream(outStream, DES, CryptoStreamMode.Write)
        cl.Write(res1, 0, res1.Length)
        ' FlushFinalBlock writes the padded last block, so ToArray must come after it to capture
        ' the whole ciphertext.
        cl.FlushFinalBlock()
        Dim resData() As Byte = outStream.ToArray
        outStream.Close()
        cl.Close()
        SerializedText = Convert.ToBase64String(resData)
        Return SerializedText
      End Function

      ''' <summary>
      ''' A pipe is added only when the buffer already has text, so the first key has none before
      ''' it.
      ''' </summary>
      Friend Sub AppendKey(e As String)
        If SerializedText.Length > 0 Then
          SerializedText &= "|"
        End If
        SerializedText &= e
      End Sub

      Friend Sub AppendValue(e As Object)
        ' Every value is preceded by a pipe, which pairs it with the key just written.
        SerializedText &= "|"
        If TypeOf e Is Integer Then
          SerializedText &= CInt(e).ToString
        ElseIf TypeOf e Is Date Then
          ' Each part is zero-padded, so year 987 becomes 0987 and month 3 becomes 03. This keeps
          ' the eight-character form that ParseDate reads by position.
          SerializedText &= CDate(e).Year.ToString("0000") & CDate(e).Month.ToString("00") & CDate(e).Day.ToString("00")
        ElseIf TypeOf e Is ULong Then
          SerializedText &= CULng(e).ToString
        ElseIf TypeOf e Is String Then
          SerializedText &= e.ToString
        ElseIf TypeOf e Is Boolean Then
          If CBool(e) Then
            SerializedText &= ResourceStrings.StringTable.GetString(15350)
          Else
            ' False is written as N, which ParseFlag reads back as False like any other
            ' non-matching text.
            SerializedText &= "N"
          End If
        Else
          ' Types without a branch, such as Long or Double, throw; a boxed Integer field takes the
          ' first branch.
          Throw New Exception("Nepoznati tip u EncodePacket")
        End If
      End Sub

    End Class

    Partial Friend Class KeyValidationInput

      Friend Prefix As String = ""

      ''' <summary>
      ''' Entries is an untyped ArrayList, so items are not checked by type when they are added.
      ''' </summary>
      Friend Entries As New ArrayList

      Friend CheckHostName As Boolean = True

      Friend CheckProduct As Boolean = True
      Friend CheckExpiry As Boolean
      Friend CheckMachine As Boolean

      Friend CheckVersion As Boolean
      Friend HostName As String = ""
      Friend ProductName As String = ""
      Friend CheckEdition As Boolean
      Friend CheckSeats As Boolean
      Friend CheckTrial As Boolean = True
      Friend CheckSignature As Boolean
      Friend CheckFeatures As Boolean
      Friend AllowOffline As Boolean = True
      Friend CheckRegion As Boolean
      Friend CheckLocale As Boolean
      Friend CheckModule As Boolean
      Friend Edition As String = ""
      Friend AllowGrace As Boolean = True
      Friend CheckPlan As Boolean
      Friend CheckUsers As Boolean
      Friend DefaultRegion As String = "01.01.1707"
      Friend CheckTamper As Boolean
      Friend GraceDays As Integer = 28
      ''' <summary>
      ''' StatusText takes its starting value from a shared CachedStrings field, loaded the first
      ''' time that class is used.
      ''' </summary>
      Friend StatusText As String = ActivationLicenseProvider.CachedStrings.CachedString14
      Friend RetryCount As Integer = 5
      Friend RetryDelay As Integer
      Friend CheckCustomer As Boolean
      Friend CheckEmail As Boolean
      Friend MaxUsers As Integer = 31
      Friend CheckTrialStart As Boolean
      ''' <summary>
      ''' Unlike the LicenseData dates, NextCheck keeps the time of day: it is one day after this
      ''' instance is created.
      ''' </summary>
      Friend NextCheck As Date = DateTime.Now.AddDays(1)
      Friend CheckIssued As Boolean
      Friend CacheHours As Integer = 20
      Friend CheckCache As Boolean
      Friend WarnDays As Integer = 10
      Friend CheckWarning As Boolean
      Friend Timeout As Integer = 60
      Friend CheckTimeout As Boolean
      Friend MinVersion As Integer = 1
      Friend QuietMode As Boolean
      Friend LogEnabled As Boolean = True
      Friend CheckReplay As Boolean = True
      Friend CheckClock As Boolean = True
      Friend CheckDebugger As Boolean = True
      Friend CheckVirtualMachine As Boolean = True
      Friend CheckProxy As Boolean = True
      Friend CheckHardware As Boolean = True
      Friend CheckNetwork As Boolean = True
      Friend CheckServer As Boolean = True
      Friend CheckRevocation As Boolean = True
      Friend CheckBlacklist As Boolean = True
      Friend CheckWhitelist As Boolean = True
      Friend CheckOffline As Boolean
      Friend CheckLicenseFile As Boolean = True
      Friend CheckRegistry As Boolean = True
      Friend CheckFingerprint As Boolean = True
      Friend ServerUrl As String = "iqZcIobA7O$8aLf!nGSjtg"
      Friend BackupServerUrl As String = "&w1XfdRuZq&UbhUR8QOwmg"
      Friend ActivationUrl As String = "TpYKII&QFkIBALFXQ!V^glg$qfKFWEELO0(tjQ"

      Friend DeactivationUrl As String = "Z13!|@c>kKm^w!0k@q|%^=.FZmnU=GO}H_=xc*5VPENG/yFSW"
      Friend StatusUrl As String = "oGoTe8fx!h|aDG{@^mSc|arJrmHud?O:^#((k0iNA^4|+h4ia0$GW/?{!Ax8qF4h2Gd2SiAF"
      Friend RenewUrl As String = "WO9j'6TTo'`_f3P|FF40>k81-k'428!#g?&4og,!NN|HzxiT~CVX~{Shp140n*Z=MC27!0;8"
      Friend PublicKey As String = "HzxiT~CVX~{Shp80n*Z=MC27!0uH7KA5@y3B+kX4b*7Xrnj]hw(*#C*a>#L@Vezxv)l+2HD"
      Friend SecretSalt As String = "Sv<kYU^RN!mmbPB!0B2{o}>l#!:L%uJ6.)9@?96A|hrr?<Iyh&eGpx]-LUb:%n;}O}_;ue6k_0"
      Friend CipherIv As String = "ngojL?=ty>LP(exxv|~7>--Y1>n8B!ipx)W?Mpfhu1$OZ+}JNImjLI$_=u!zk3Q,WwLbU(tWH!7d7A"
      Friend CipherKey As String = "H?FMRqlAlYPy3>|K5gIfmLg(j)2ra3ZzrGjtco{xee#E{Tdious@4pAB@Sf(e!FL;#vS0Sk=_fhZ<V"

      Friend HashAlgorithm As String = "3U6vH>qlN?)k?y:aW*@--Eri iDq4ZxxFkyttd `ep (B== %uzN?3}#NTT>]1w[@<$9GJ\w!1w9P&h#"

      Friend UseCache As Boolean = True
      Friend CacheDays As Integer = 90
      Friend LastError As String = ""
      Friend LicenseFileName As String = "KOja"

      Friend Cache As New Hashtable
      ''' <summary>
      ''' DefaultMode is Shared, so one value serves every KeyValidationInput instance.
      ''' </summary>
      Friend Shared DefaultMode As ActivationLicenseProvider.LicenseMode

      Friend Function VerifySignedData(e As Byte()) As Boolean

        Try

          ' The expected layout is a little-endian Int32 length N, then N bytes, then the rest of
          ' the buffer. For a 300-byte buffer with N = 256, v1 gets 256 bytes and v2 the remaining
          ' 40.
          Dim s As New IO.MemoryStream(e)
          Dim u As New IO.BinaryReader(s)
          s.Position = 0
          Dim v1 As Byte() = u.ReadBytes(u.ReadInt32)
          ' If N exceeds the bytes left, ReadBytes returns fewer bytes and the computed count for
          ' v2 goes negative. ReadBytes then throws and the Catch returns False; a negative N also
          ' throws.
          Dim v2 As Byte() = u.ReadBytes(CInt(s.Length - 4 - v1.Length))
          u.Close()

          ' A 2048-bit RSA key is built from a string-table entry on each call. The check passes
          ' the trailing block as the second argument and the length-prefixed block as the third.
          Dim v3 As ActivationLicenseProvider.LicenseMode = ActivationLicenseProvider.CreateRsaKey(ResourceStrings.StringTable.GetString(15388), 2048)
          If ActivationLicenseProvider.VerifyRsaSignature(v3, v2, v1) Then
            Return True
          End If
          Return False

        Catch
          ' Any exception while reading or verifying counts as a failed check rather than reaching
          ' the caller.
          Return False
        End Try

      End Function

      ''' <summary>
      ''' Reads one length byte at index e, copies that many following bytes, and moves e past both,
      ''' so the caller can chain calls on the same buffer.
      ''' </summary>
      Private Shared Function ReadLengthPrefixed(ByRef e As Integer, s As Byte()) As Byte()

        ' With e = 0 and s = {3, a, b, c, d}, the result is {a, b, c} and e becomes 4. A length
        ' byte of 0 gives an empty array and advances e by one. Lengths run from 0 to 255, and a
        ' length past the buffer end makes Array.Copy throw.
        Dim u(s(e) - 1) As Byte
        Array.Copy(s, e + 1, u, 0, u.Length)
        e += 1 + u.Length
        Return u

      End Function

    End Class

  End Class

End Namespace
