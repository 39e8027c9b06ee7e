' Keeps licence records as encrypted text and checks signed licence data, through types nested in
' a System.ComponentModel.LicenseProvider subclass. LicenseData writes its fields as alternating
' tag and value text, using the shared tag strings in LicenseLocations. It turns that text into
' UTF-16 bytes, encrypts them in CBC mode with the algorithm from
' ResourceCrypto.CreateSymmetricAlgorithm and returns Base64, and TryDecrypt runs the same path
' backwards and matches each tag to a field. LicenseLoader carries settings with defaults and
' splits a length-prefixed signature from its content before handing both to the provider's
' signature check. LicenseKeySet wraps an RSA key for that kind of check, and text from
' EncryptToString reads back only with the same key and IV.
Partial Friend Class LicenseKeyProvider
    Inherits System.ComponentModel.LicenseProvider
#Region "Classes"
    Partial Friend Class LicenseLocations
        ''' <summary>
        ''' Each field is filled once, when the class is first touched, from
        ''' ResourceCrypto.CjVsLGIdS with its own number. The tags from LicenseTypeKey to NotesKey
        ''' name the fields in LicenseData's text, so they must differ from one another: TryDecrypt
        ''' tests them in a fixed order and the first match wins.
        ''' </summary>
        Friend Shared SoftwareKeyPath As String = ResourceCrypto.CjVsLGIdS(3184)
        Friend Shared SettingKey02 As String = ResourceCrypto.CjVsLGIdS(3230)
        Friend Shared FallbackSoftwareKeyPath As String = ResourceCrypto.CjVsLGIdS(3246)
        Friend Shared SharedDataFolder As String = ResourceCrypto.CjVsLGIdS(3296)
        Friend Shared SettingKey05 As String = ResourceCrypto.CjVsLGIdS(3336)
        Friend Shared SettingKey06 As String = ResourceCrypto.CjVsLGIdS(3374)
        Friend Shared SettingKey07 As String = ResourceCrypto.CjVsLGIdS(3406)
        Friend Shared SettingKey08 As String = ResourceCrypto.CjVsLGIdS(3444)
        Friend Shared SettingKey09 As String = ResourceCrypto.CjVsLGIdS(3486)
        Friend Shared SettingKey10 As String = ResourceCrypto.CjVsLGIdS(3528)
        Friend Shared SettingKey11 As String = ResourceCrypto.CjVsLGIdS(3566)
        Friend Shared SettingKey12 As String = ResourceCrypto.CjVsLGIdS(3604)
        Friend Shared SettingKey13 As String = ResourceCrypto.CjVsLGIdS(3650)
        ''' <summary>
        ''' Also the default for LicenseLoader.Title.
        ''' </summary>
        Friend Shared TitleKey As String = ResourceCrypto.CjVsLGIdS(3684)
        Friend Shared SettingKey15 As String = ResourceCrypto.CjVsLGIdS(3746)
        Friend Shared SettingKey16 As String = ResourceCrypto.CjVsLGIdS(3778)
        Friend Shared SettingKey17 As String = ResourceCrypto.CjVsLGIdS(3804)
        Friend Shared SettingKey18 As String = ResourceCrypto.CjVsLGIdS(3834)
        Friend Shared SettingKey19 As String = ResourceCrypto.CjVsLGIdS(3858)
        Friend Shared SettingKey20 As String = ResourceCrypto.CjVsLGIdS(3896)
        Friend Shared SettingKey21 As String = ResourceCrypto.CjVsLGIdS(3928)
        Friend Shared SettingKey22 As String = ResourceCrypto.CjVsLGIdS(3970)
        Friend Shared SettingKey23 As String = ResourceCrypto.CjVsLGIdS(4006)
        Friend Shared SettingKey24 As String = ResourceCrypto.CjVsLGIdS(4044)
        Friend Shared SettingKey25 As String = ResourceCrypto.CjVsLGIdS(4078)
        Friend Shared SettingKey26 As String = ResourceCrypto.CjVsLGIdS(4114)
        Friend Shared LicenseTypeKey As String = ResourceCrypto.CjVsLGIdS(4142)
        Friend Shared SeatCountKey As String = ResourceCrypto.CjVsLGIdS(4148)
        Friend Shared VersionKey As String = ResourceCrypto.CjVsLGIdS(4154)
        Friend Shared GraceDaysKey As String = ResourceCrypto.CjVsLGIdS(4160)
        Friend Shared SerialKey As String = ResourceCrypto.CjVsLGIdS(4166)
        Friend Shared IssueDateKey As String = ResourceCrypto.CjVsLGIdS(4172)
        Friend Shared LastCheckKey As String = ResourceCrypto.CjVsLGIdS(4178)
        Friend Shared CustomerNameKey As String = ResourceCrypto.CjVsLGIdS(4184)
        Friend Shared ExpiryDateKey As String = ResourceCrypto.CjVsLGIdS(4190)
        Friend Shared IsActiveKey As String = ResourceCrypto.CjVsLGIdS(4196)
        Friend Shared CustomerEmailKey As String = ResourceCrypto.CjVsLGIdS(4202)
        Friend Shared NotesKey As String = ResourceCrypto.CjVsLGIdS(4208)
        Friend Shared SettingKey43 As String = ResourceCrypto.CjVsLGIdS(4214)
        Friend Shared SettingKey44 As String = ResourceCrypto.CjVsLGIdS(4222)
    End Class

    ''' <summary>
    ''' One licence record. The defaults stand for any field that decoded text leaves out, since
    ''' TryDecrypt assigns only fields whose tag it finds.
    ''' </summary>
    Friend Class LicenseData
        Friend IssueDate As Date = Date.Now
        Friend LastCheckDate As Date = Date.Now
        Friend ExpiryDate As New Date(1700, 1, 1)
        Friend LicenseType As Integer
        Friend SeatCount As Integer
        Friend Version As Integer = 1
        Friend Serial As ULong
        Friend GraceDays As Integer
        Friend CustomerName As String = ""
        Friend IsActive As Boolean = True
        Friend CustomerEmail As String = ""
        Friend Notes As String = ""
        ''' <summary>
        ''' Scratch text: EncryptToString clears it, AppendKey and AppendValue grow it, and at the
        ''' end it holds the Base64 result that is returned.
        ''' </summary>
        Private _serializedData As String = ""
#Region "Codificação/Decodificação"
        ''' <summary>
        ''' Loads fields from text made by EncryptToString. Only failures while reading the pairs
        ''' return False; a string that is not valid Base64 or that fails to decrypt throws to the
        ''' caller before the Try is reached. Fields set before a failing pair stay changed.
        ''' </summary>
        Friend Function TryDecrypt(ByVal data As String, ByVal key() As Byte, ByVal iv() As Byte) As Boolean
            Dim encrypted() As Byte = Convert.FromBase64String(data)
            Dim cipher As System.Security.Cryptography.SymmetricAlgorithm = ResourceCrypto.CreateSymmetricAlgorithm()
            cipher.Mode = System.Security.Cryptography.CipherMode.CBC
            ' The key, IV and CBC mode must match those used by EncryptToString, or FlushFinalBlock
            ' throws on the padding.
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = cipher.CreateDecryptor(key, iv)
            Dim buffer As New System.IO.MemoryStream
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(buffer, decryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            cryptoStream.Write(encrypted, 0, encrypted.Length)
            ' Processes the last block and strips its padding; without this the final block of
            ' plain text would never reach the buffer.
            cryptoStream.FlushFinalBlock()
            Dim plain() As Byte = buffer.ToArray()
            buffer.Close()
            cryptoStream.Close()
            ' Decoded as UTF-16 to mirror Encoding.Unicode in EncryptToString.
            data = System.Text.Encoding.Unicode.GetString(plain, 0, plain.Length)
            Try
                ' The text alternates tag, value, tag, value. The separator written by AppendKey
                ' and AppendValue comes from ResourceCrypto.CjVsLGIdS(4244), so pairs line up only
                ' while it matches the bar split here. A value that contains the bar splits into
                ' extra parts and shifts every later pair.
                Dim parts() As String = data.Split("|"c)
                Dim index As Integer
                ' Walks whole pairs only: for five parts, 5 \ 2 - 1 = 1, so pairs 0 and 1 are read
                ' and the odd last part is ignored. A tag seen twice keeps the later value, and
                ' unknown tags are skipped.
                For index = 0 To parts.Length \ 2 - 1
                    If parts(index * 2) = LicenseLocations.LicenseTypeKey Then
                        Me.LicenseType = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.SeatCountKey Then
                        Me.SeatCount = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.VersionKey Then
                        Me.Version = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.GraceDaysKey Then
                        Me.GraceDays = Me.ParseInt(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.SerialKey Then
                        Me.Serial = Me.ParseULong(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.IssueDateKey Then
                        Me.IssueDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.LastCheckKey Then
                        Me.LastCheckDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.ExpiryDateKey Then
                        Me.ExpiryDate = Me.ParseDate(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.IsActiveKey Then
                        Me.IsActive = Me.ParseBool(parts(index * 2 + 1))
                    ElseIf parts(index * 2) = LicenseLocations.CustomerNameKey Then
                        Me.CustomerName = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = LicenseLocations.CustomerEmailKey Then
                        Me.CustomerEmail = parts(index * 2 + 1)
                    ElseIf parts(index * 2) = LicenseLocations.NotesKey Then
                        Me.Notes = parts(index * 2 + 1)
                    End If
                Next
            Catch
                ' Reached when ParseInt, ParseULong or ParseDate rejects a value, for example
                ' non-digit text or a date string shorter than eight characters.
                Return False
            End Try
            Return True
        End Function
        ''' <summary>
        ''' True only for an exact match with the text AppendValue writes for True; any other text
        ''' gives False, so this never throws.
        ''' </summary>
        Friend Function ParseBool(ByVal value As String) As Boolean
            If value = ResourceCrypto.CjVsLGIdS(340) Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Convert.ToInt32 throws on non-numeric or out-of-range text, and TryDecrypt turns that
        ''' into False.
        ''' </summary>
        Friend Function ParseInt(ByVal value As String) As Integer
            Return Convert.ToInt32(value)
        End Function
        ''' <summary>
        ''' A negative value or one beyond the ULong range throws, which TryDecrypt catches.
        ''' </summary>
        Friend Function ParseULong(ByVal value As String) As ULong
            Return Convert.ToUInt64(value)
        End Function
        ''' <summary>
        ''' Reads fixed positions: year from 0 to 3, month 4 to 5, day 6 to 7 and, when the text is
        ''' longer than eight characters, hour 8 to 9 and minute 10 to 11. For "202403151230" that
        ''' gives 15 March 2024 at 12:30; for "20240315" the hour and minute fall back to the
        ''' default texts set below. Seconds are always zero. A length of 9 to 11, or a month or day
        ''' out of range, throws.
        ''' </summary>
        Friend Function ParseDate(ByVal value As String) As Date
            Dim yearText As String = value.Substring(0, 4)
            Dim monthText As String = value.Substring(4, 2)
            Dim dayText As String = value.Substring(6, 2)
            Dim hourText As String = ResourceCrypto.CjVsLGIdS(4228)
            Dim minuteText As String = ResourceCrypto.CjVsLGIdS(340)
            If value.Length > 8 Then
                hourText = value.Substring(8, 2)
                minuteText = value.Substring(10, 2)
            End If
            ' Text ending in the marker from CjVsLGIdS(4234) is taken as UTC and converted to
            ' local time; otherwise the Date has Unspecified kind. AppendValue never writes this
            ' marker.
            If value.EndsWith(ResourceCrypto.CjVsLGIdS(4234)) Then
                Return New Date(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText), Convert.ToInt32(hourText), Convert.ToInt32(minuteText), 0, DateTimeKind.Utc).ToLocalTime
            Else
                Return New Date(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText), Convert.ToInt32(hourText), Convert.ToInt32(minuteText), 0)
            End If
        End Function
        ''' <summary>
        ''' Writes every field in a fixed order, so the output always carries all twelve tags; the
        ''' order does not matter to TryDecrypt, which matches by tag.
        ''' </summary>
        Friend Function EncryptToString(ByVal key() As Byte, ByVal iv() As Byte) As String
            ' Cleared first so the first AppendKey adds no leading separator and a second call
            ' does not encrypt the previous Base64 output.
            Me._serializedData = ""
            Me.AppendKey(LicenseLocations.LicenseTypeKey)
            Me.AppendValue(Me.LicenseType)
            Me.AppendKey(LicenseLocations.SeatCountKey)
            Me.AppendValue(Me.SeatCount)
            Me.AppendKey(LicenseLocations.VersionKey)
            Me.AppendValue(Me.Version)
            Me.AppendKey(LicenseLocations.GraceDaysKey)
            Me.AppendValue(Me.GraceDays)
            Me.AppendKey(LicenseLocations.SerialKey)
            Me.AppendValue(Me.Serial)
            Me.AppendKey(LicenseLocations.IssueDateKey)
            Me.AppendValue(Me.IssueDate)
            Me.AppendKey(LicenseLocations.LastCheckKey)
            Me.AppendValue(Me.LastCheckDate)
            Me.AppendKey(LicenseLocations.ExpiryDateKey)
            Me.AppendValue(Me.ExpiryDate)
            Me.AppendKey(LicenseLocations.IsActiveKey)
            Me.AppendValue(Me.IsActive)
            Me.AppendKey(LicenseLocations.CustomerNameKey)
            Me.AppendValue(Me.CustomerName)
            Me.AppendKey(LicenseLocations.CustomerEmailKey)
            Me.AppendValue(Me.CustomerEmail)
            Me.AppendKey(LicenseLocations.NotesKey)
            Me.AppendValue(Me.Notes)
            ' UTF-16 bytes, matching the decode in TryDecrypt.
            Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(Me._serializedData)
            Dim cipher As System.Security.Cryptography.SymmetricAlgorithm = ResourceCrypto.CreateSymmetricAlgorithm()
            cipher.Mode = System.Security.Cryptography.CipherMode.CBC
            Dim encryptor As System.Security.Cryptography.ICryptoTransform = cipher.CreateEncryptor(key, iv)
            Dim buffer As New System.IO.MemoryStream
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(buffer, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            cryptoStream.Write(plain, 0, plain.Length)
            ' Pads and writes the final block; the buffer holds the full cipher text only after
            ' this.
            cryptoStream.FlushFinalBlock()
            Dim encrypted() As Byte = buffer.ToArray()
            buffer.Close()
            cryptoStream.Close()
            ' Base64 keeps the cipher bytes as plain text, and the same string stays in
            ' _serializedData.
            Me._serializedData = Convert.ToBase64String(encrypted)
            Return Me._serializedData
        End Function
        ''' <summary>
        ''' Puts the separator before every tag but the first, so the text runs tag, separator,
        ''' value, separator, tag.
        ''' </summary>
        Friend Sub AppendKey(ByVal key As String)
            If Me._serializedData.Length > 0 Then
                Me._serializedData &= ResourceCrypto.CjVsLGIdS(4244)
            End If
            Me._serializedData &= key
        End Sub
        ''' <summary>
        ''' Always writes a separator first, then the value as text chosen by its runtime type. Any
        ''' other type, such as Long or Double, throws; every field EncryptToString passes is one of
        ''' the five handled types.
        ''' </summary>
        Friend Sub AppendValue(ByVal value As Object)
            Me._serializedData &= ResourceCrypto.CjVsLGIdS(4244)
            If TypeOf value Is Integer Then
                Me._serializedData &= CType(value, Integer).ToString
            ElseIf TypeOf value Is Date Then
                ' Year, month, day, hour and minute are written side by side with format strings
                ' from CjVsLGIdS. ParseDate reads them back at fixed offsets, so the year must
                ' fill four characters and each other part two. Seconds are dropped and the kind
                ' is not recorded.
                Me._serializedData &= CType(value, Date).Year.ToString(ResourceCrypto.CjVsLGIdS(4250)) & CType(value, Date).Month.ToString(ResourceCrypto.CjVsLGIdS(4258)) & CType(value, Date).Day.ToString(ResourceCrypto.CjVsLGIdS(4258)) & CType(value, Date).Hour.ToString(ResourceCrypto.CjVsLGIdS(4258)) & CType(value, Date).Minute.ToString(ResourceCrypto.CjVsLGIdS(4258))
            ElseIf TypeOf value Is ULong Then
                Me._serializedData &= CType(value, ULong).ToString
            ElseIf TypeOf value Is String Then
                Me._serializedData &= value.ToString
            ElseIf TypeOf value Is Boolean Then
                ' Writes the text ParseBool treats as True, or a different text for False.
                If CType(value, Boolean) = True Then
                    Me._serializedData &= ResourceCrypto.CjVsLGIdS(340)
                Else
                    Me._serializedData &= ResourceCrypto.CjVsLGIdS(4228)
                End If
            Else
                Throw New Exception(ResourceCrypto.CjVsLGIdS(4266))
            End If
        End Sub
#End Region
    End Class

    Partial Friend Class LicenseLoader
        Friend Message As String = ""
        Friend Entries As New ArrayList
        Friend ShowNagScreen As Boolean = True
        Friend AllowTrial As Boolean = True
        Friend CheckOnStartup As Boolean
        Friend EnableLogging As Boolean
        Friend UseCompression As Boolean
        Friend EditionName As String = ""
        Friend Footer As String = ""
        Friend ShowBalloon As Boolean
        Friend AutoRetry As Boolean
        Friend ShowDialog As Boolean = True
        Friend UseProxy As Boolean
        Friend AllowOffline As Boolean
        Friend ValidateChecksum As Boolean = True
        Friend LockOnExpiry As Boolean
        Friend RequireActivation As Boolean
        Friend ShowCountdown As Boolean
        Friend ContactUrl As String = ""
        Friend AllowExport As Boolean = True
        Friend EnableTelemetry As Boolean
        Friend RemindLater As Boolean
        Friend ProductName As String = ResourceCrypto.CjVsLGIdS(4302)
        Friend ShowTrayIcon As Boolean
        Friend TrialDays As Integer = 28
        ''' <summary>
        ''' Reads LicenseLocations.TitleKey, which runs that class's shared setup if it has not run
        ''' yet.
        ''' </summary>
        Friend Title As String = LicenseLocations.TitleKey
        Friend MaxRetries As Integer = 5
        Friend PollIntervalSeconds As Integer = 31
        Friend IsLocked As Boolean
        Friend IsRegistered As Boolean
        Friend ReminderDays As Integer = 31
        Friend ShowReminder As Boolean
        ''' <summary>
        ''' Set to one day after the moment each LicenseLoader is created.
        ''' </summary>
        Friend NextCheck As Date = Date.Now.AddDays(1)
        Friend IsOnline As Boolean
        Friend MaxAttempts As Integer = 20
        Friend SendReport As Boolean
        Friend WarningThreshold As Integer = 10
        Friend AllowBypass As Boolean
        Friend CheckAheadDays As Integer = 60
        Friend AllowUpgrade As Boolean
        Friend MinimumBuild As Integer = 1
        Friend ShowAbout As Boolean
        Friend ShowSplash As Boolean = True
        Friend ShowNotice As Boolean = True
        Friend AllowRepair As Boolean = True
        Friend CheckClock As Boolean = True
        Friend ValidateSignature As Boolean = True
        Friend UseLocalCache As Boolean = True
        Friend AllowRemoteReset As Boolean = True
        Friend ShowPrompt As Boolean = True
        Friend EnableAudit As Boolean = True
        Friend LogErrors As Boolean = True
        Friend AllowSkip As Boolean = True
        Friend CheckPeriodically As Boolean = True
        Friend CheckRevocation As Boolean = True
        Friend ShowWarnings As Boolean = True
        Friend UseFallback As Boolean = True
        Friend ShowBanner As Boolean = True
        Friend SupportEmail As String = ResourceCrypto.CjVsLGIdS(4320)
        Friend SupportUrl As String = ResourceCrypto.CjVsLGIdS(4632)
        Friend PurchaseUrl As String = ResourceCrypto.CjVsLGIdS(4854)
        Friend ActivationUrl As String = ResourceCrypto.CjVsLGIdS(5282)
        Friend ValidationUrl As String = ResourceCrypto.CjVsLGIdS(5552)
        Friend DeactivationUrl As String = ResourceCrypto.CjVsLGIdS(5726)
        Friend RenewalUrl As String = ResourceCrypto.CjVsLGIdS(6060)
        Friend ProxyHost As String = ResourceCrypto.CjVsLGIdS(6114)
        Friend ProxyUser As String = ResourceCrypto.CjVsLGIdS(6276)
        Friend LanguageCode As String = ResourceCrypto.CjVsLGIdS(6468)
        Friend PublicKeyXml As String = ResourceCrypto.CjVsLGIdS(6654)
        Friend IsEnabled As Boolean = True
        Friend SyncIntervalDays As Integer = 90
        Friend LastError As String = ""
        Friend DataFolder As String = ResourceCrypto.CjVsLGIdS(6764)
        Friend Lookup As New Hashtable
        ''' <summary>
        ''' Shared by every LicenseLoader instance and Nothing until assigned.
        ''' </summary>
        Friend Shared Instance As LicenseKeySet
#Region "Codificação"
        ''' <summary>
        ''' Expects a 4-byte little-endian signature length, the signature bytes, then the content
        ''' to the end. With 1000 bytes and a length of 256, the content is 1000 - 4 - 256 = 740
        ''' bytes. Any exception, such as too few bytes for the length or a negative length, gives
        ''' False.
        ''' </summary>
        Friend Function VerifyLicense(ByVal data() As Byte) As Boolean
            Dim stream As IO.MemoryStream
            Dim reader As IO.BinaryReader
            Dim signature() As Byte
            Dim content() As Byte
            Try
                stream = New IO.MemoryStream(data)
                reader = New IO.BinaryReader(stream)
                stream.Position = 0
                ' If the prefix is larger than what remains, ReadBytes returns the shorter array,
                ' so the content count below is based on what was actually read.
                signature = reader.ReadBytes(reader.ReadInt32)
                content = reader.ReadBytes(CInt(stream.Length - 4 - signature.Length))
                reader.Close()
                ' The outcome rests on LicenseKeyProvider.VerifySignature, given a key from
                ' LicenseKeyProvider.CreateRsa with size 2048.
                If LicenseKeyProvider.VerifySignature(LicenseKeyProvider.CreateRsa(ResourceCrypto.CjVsLGIdS(378), 2048), content, signature) Then
                    Return True
                End If
                Return False
            Catch
                Return False
            End Try
        End Function
#End Region
#Region "Verificação de validade das licenças"
        ''' <summary>
        ''' Reads a block whose length is the single byte at position, so a block holds 0 to 255
        ''' bytes, and moves position past both. If data(3) is 5, bytes 4 to 8 are copied and
        ''' position becomes 9. A length running past the end of data makes Array.Copy throw.
        ''' </summary>
        Private Shared Function ReadBlock(ByRef position As Integer, ByVal data() As Byte) As Byte()
            Dim block As Byte()
            block = New Byte(CInt(data(position)) - 1) {}
            Array.Copy(data, position + 1, block, 0, block.Length)
            position += 1 + block.Length
            Return block
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Holds the RSA key that checks a licence signature. The content is hashed with SHA-1 and
    ''' checked against the signature; a signature made with another key gives False.
    ''' </summary>
    Friend Class LicenseKeySet
        ''' <summary>
        ''' Created in the constructor; FromXmlString replaces its key.
        ''' </summary>
        Private _rsa As System.Security.Cryptography.RSACryptoServiceProvider

        ''' <summary>
        ''' Generates a fresh key of keySize bits, so signatures made elsewhere check against it
        ''' only after FromXmlString loads a known key.
        ''' </summary>
        Friend Sub New(ByVal keySize As Integer)
            _rsa = New System.Security.Cryptography.RSACryptoServiceProvider(keySize)
        End Sub

        Friend Sub FromXmlString(ByVal xml As String)
            _rsa.FromXmlString(xml)
        End Sub

        ''' <summary>
        ''' Takes the content itself, not a hash; VerifyData hashes it before comparing.
        ''' </summary>
        Friend Function VerifyHash(ByVal content() As Byte, ByVal signature() As Byte) As Boolean
            Return _rsa.VerifyData(content, "SHA1", signature)
        End Function
    End Class
#End Region
End Class
