' Checks signed license bytes against an RSA key. The key is read from an encrypted manifest
' resource, decrypted, parsed into its components and cached in a shared field. Each license is
' split into a length-prefixed signature and the payload it covers, and both go to VerifySignature
' with the cached key. Exceptions while loading the key are swallowed, and any later exception
' yields False.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports ResourceTokens
Imports StringResources

Namespace Licensing
    Partial Friend Class FloatingLicenseProvider
        Inherits LicenseProvider

        Partial Friend Class LicenseCheckRequest

            ''' <summary>
            ''' Once this is assigned, later calls skip the resource read and decryption.
            ''' </summary>
            Friend Shared SigningKey As RsaKeyParams

            ' Decrypts the embedded RSA key on first use and verifies the signature of the license data.
            <MethodImpl(MethodImplOptions.NoInlining)>
            Friend Shared Function VerifyLicenseData(licenseData As Byte()) As Boolean
                Try
                    Try
                        ' The empty Then branch makes loading happen only while no key has been
                        ' cached.
                        If Not (SigningKey Is Nothing) Then
                        Else
                            Dim reader As BinaryReader = New BinaryReader(Type.GetTypeFromHandle(TokenResolver.ResolveTypeHandle(33554463)).Assembly.GetManifestResourceStream(StringTable.GetString(80332)))
                            reader.BaseStream.Position = 0
                            ' Reads the whole resource from position zero as ciphertext.
                            Dim encrypted As Byte() = reader.ReadBytes(CInt(reader.BaseStream.Length))
                            ' Key and IV (placeholders)
                            Dim key As Byte() = New Byte(31) {}
                            Dim iv As Byte() = New Byte(15) {}
                            Dim algorithm As SymmetricAlgorithm = StringTable.CreateSymmetricAlgorithm()
                            ' Only the mode is set here; block size and padding are those of
                            ' whatever algorithm the factory returns.
                            algorithm.Mode = CipherMode.CBC
                            Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
                            Dim buffer As MemoryStream = New MemoryStream()
                            Dim cryptoStream As CryptoStream = New CryptoStream(buffer, decryptor, CryptoStreamMode.Write)
                            cryptoStream.Write(encrypted, 0, encrypted.Length)
                            ' Without FlushFinalBlock the last block would not be processed or
                            ' unpadded, and buffer.ToArray would return truncated key data.
                            cryptoStream.FlushFinalBlock()
                            Dim keyData As Byte() = buffer.ToArray()
                            buffer.Close()
                            cryptoStream.Close()
                            reader.Close()
                            SigningKey = New RsaKeyParams(1024)
                            ' Each component is read in turn using this position. The order
                            ' Modulus, Exponent, D, P, Q, DP, DQ, InverseQ must match the layout
                            ' of the decrypted data.
                            Dim position As Integer = 0
                            SigningKey.Modulus = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                            SigningKey.Exponent = New BigIntegerValue(ReadByteArrayValue(position, keyData))

                            ' Private components are read only when unread bytes remain. For a
                            ' 300-byte buffer with position 140, 140 < 299 holds, so six more
                            ' values are parsed.
                            If (position < keyData.Length - 1) Then
                                SigningKey.D = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                                SigningKey.P = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                                SigningKey.Q = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                                SigningKey.DP = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                                SigningKey.DQ = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                                SigningKey.InverseQ = New BigIntegerValue(ReadByteArrayValue(position, keyData))
                            End If
                        End If
                    Catch
                    End Try

                    ' Verifica la licenza
                    If (licenseData Is Nothing) Then Return False

                    Dim licenseStream As MemoryStream = New MemoryStream(licenseData)
                    Dim licenseReader As BinaryReader = New BinaryReader(licenseStream)
                    licenseStream.Position = 0
                    ' Layout is a four-byte Int32 signature length, then the signature, then the
                    ' payload.
                    Dim signature As Byte() = licenseReader.ReadBytes(licenseReader.ReadInt32())
                    ' The payload is everything after the prefix and signature. For 192 bytes with
                    ' a 128-byte signature, 192 - 4 - 128 = 60 bytes.
                    Dim data As Byte() = licenseReader.ReadBytes(CInt(licenseStream.Length - 4 - signature.Length))
                    licenseReader.Close()

                    If (FloatingLicenseProvider.VerifySignature(SigningKey, data, signature)) Then
                        Return True
                    End If

                    Return False
                Catch
                    ' Malformed input, such as a length prefix that makes the count negative, ends
                    ' here as False.
                    Return False
                End Try
            End Function
        End Class
    End Class
End Namespace
