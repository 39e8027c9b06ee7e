Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Friend Class LicenseKeyProvider
    Inherits LicenseProvider

    Friend Shared LockObject As Object
    Friend Shared KeyPrefix As String
    Private Shared _cachedKey As String
    Private Shared _cachedAltKey As String

    ''' <summary>
    ''' Builds six hash-derived segments, two formatted bytes each. A separator follows every
    ''' segment but the last. When a flag is false, that segment hashes the text built so far
    ''' instead of a system source, so the result depends on which flags are set and on segment
    ''' order.
    ''' </summary>
    Friend Shared Function BuildFingerprint(ByVal b As Boolean, ByVal e As Boolean, ByVal o As Boolean, ByVal ae As Boolean, ByVal af As Boolean, ByVal ag As Boolean, ByVal ah As Boolean) As String
        ' LockObject must be assigned before the first call, since SyncLock on Nothing throws.
        SyncLock LockObject
            If ah Then
                If Not _cachedKey Is Nothing Then
                    ' The cached key is applied only when it is at least 29 characters, the
                    ' same minimum UpdateAltKeyName uses.
                    If _cachedKey.Length >= 29 Then
                        ApplyCachedKey(_cachedKey, b, e, o, ae, af, ag)
                    End If
                End If
            End If
            Dim xmlKey As String = ""
            If (af = True) Then
                Dim list1 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceA()))
                xmlKey = list1(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list1(11).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            Else
                ' With af false the fingerprint starts from a fixed string, so the later
                ' fallback segments still have text to hash.
                xmlKey = ResourceCrypto.GetString(1766)
            End If

            If (b = True) Then
                Dim list2 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceB()))
                xmlKey &= list2(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list2(11).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            Else
                ' The fallback hashes everything built so far, so moving or changing an
                ' earlier block changes this segment too.
                Dim list2 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(xmlKey))
                xmlKey &= list2(6).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list2(7).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            End If

            If (e = True) Then
                Dim list3 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceC()))
                xmlKey &= list3(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list3(11).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            Else
                Dim list3 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(xmlKey))
                xmlKey &= list3(15).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list3(7).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            End If

            If (o = True) Then
                Dim list4 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceD()))
                xmlKey &= list4(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list4(11).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            Else
                Dim list4 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(xmlKey))
                xmlKey &= list4(2).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list4(14).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            End If

            If (ae = True) Then
                Dim list5 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceE()))
                xmlKey &= list5(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list5(11).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            Else
                Dim list5 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(xmlKey))
                xmlKey &= list5(1).ToString(ResourceCrypto.GetString(1758))
                xmlKey = xmlKey & list5(9).ToString(ResourceCrypto.GetString(1758)) & ResourceCrypto.GetString(104)
            End If

            If (ag = True) Then
                Dim list6 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(GetFingerprintSourceF()))
                xmlKey &= list6(3).ToString(ResourceCrypto.GetString(1758))
                xmlKey &= list6(11).ToString(ResourceCrypto.GetString(1758))
            Else
                Dim list6 As Byte() = ResourceCrypto.ComputeHash(ASCIIEncoding.Unicode.GetBytes(xmlKey))
                xmlKey &= list6(6).ToString(ResourceCrypto.GetString(1758))
                xmlKey &= list6(8).ToString(ResourceCrypto.GetString(1758))
            End If

            BuildFingerprint = xmlKey
        End SyncLock
    End Function
    ''' <summary>
    ''' Key and IV are the same on every call, so equal input gives equal output. GetMachineCode
    ''' and UpdateAltKeyName rely on that for a stable code.
    ''' </summary>
    Friend Shared Function EncryptText(ByVal prmStr As String) As String
        'Placeholder: set the 16-byte initialization vector here.
        Dim m_btIV(15) As Byte
        'Placeholder: set the 32-byte secret key here.
        Dim m_btKey(31) As Byte

        Dim m_cipher As SymmetricAlgorithm = ResourceCrypto.CreateSymmetricAlgorithm()
        ' Only the mode is set here; padding stays at the algorithm's default.
        m_cipher.Mode = CipherMode.CBC

        '
        ' Create an encryptor from this instance.
        '
        Dim encryptor As ICryptoTransform = m_cipher.CreateEncryptor(m_btKey, m_btIV)
        '
        ' Get bytes of original data.
        '
        Dim buffer() As Byte = ASCIIEncoding.Unicode.GetBytes(prmStr)
        'Create a MemoryStream.
        Dim ms As New MemoryStream() 'the output stream
        'Create a CryptoStream using the MemoryStream 
        'and the passed key and initialization vector (IV).
        Dim cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
        'Write the byte array to the crypto stream.
        cs.Write(buffer, 0, buffer.Length)
        'Flush the data through the crypto stream into the memory stream
        cs.FlushFinalBlock()
        'Get the encrypted array of bytes.
        Dim encrypted() As Byte = ms.ToArray
        ms.Close()
        cs.Close()

        'Return the encrypted buffer.
        Return Convert.ToBase64String(encrypted)
    End Function
    ''' <summary>
    ''' With prmAppName true, KeyPrefix must not be Nothing. AndAlso skips it when prmAppName is
    ''' false.
    ''' </summary>
    Friend Shared Function GetMachineCode(ByVal prmAppName As Boolean) As String
        ' Called for its side effect on AltKeyName; the returned value is not used.
        If prmAppName Then Call UpdateAltKeyName()

        Dim m_strAppPath As String = ResourceCrypto.GetString(1796)
        If prmAppName AndAlso KeyPrefix.Length > 0 Then
            m_strAppPath = KeyPrefix & m_strAppPath
        End If

        Dim m_strCode As String = EncryptText(m_strAppPath)
        Dim m_btCode As Byte() = ASCIIEncoding.Unicode.GetBytes(m_strCode)

        m_strCode = ""
        ' The 16 bytes cover the first 8 Base64 characters, each a character byte followed by
        ' a zero byte in UTF-16.
        For i As Int32 = 0 To 15
            m_strCode &= m_btCode(i).ToString(ResourceCrypto.GetString(1758))
        Next
        m_strCode = ResourceCrypto.GetString(1880) & m_strCode & ResourceCrypto.GetString(1886)
        ' Each position counts the separators already inserted, so these calls must stay in
        ' this order.
        m_strCode = m_strCode.Insert(9, ResourceCrypto.GetString(104))
        m_strCode = m_strCode.Insert(14, ResourceCrypto.GetString(104))
        m_strCode = m_strCode.Insert(19, ResourceCrypto.GetString(104))
        m_strCode = m_strCode.Insert(24, ResourceCrypto.GetString(104))

        If prmAppName Then
            DefaultKeyName = m_strCode
        End If
        Return m_strCode
    End Function
    ''' <summary>
    ''' A cached value of at least 29 characters is used as is. Otherwise sources D, fallback
    ''' and B are tried in order, and the first that does not throw wins. If all throw, the code
    ''' is built from an empty string plus suffix and prefix.
    ''' </summary>
    Friend Shared Function UpdateAltKeyName() As String
        AltKeyName = ""

        If Not _cachedAltKey Is Nothing Then
            If _cachedAltKey.Length >= 29 Then
                AltKeyName = _cachedAltKey
            End If
        End If

        If AltKeyName = "" Then
            Try
                AltKeyName = GetFingerprintSourceD()
            Catch
                Try
                    AltKeyName = GetFallbackMachineId()
                Catch
                    Try
                        AltKeyName = GetFingerprintSourceB()
                    Catch
                        AltKeyName = ""
                    End Try
                End Try
            End Try
        End If

        AltKeyName = AltKeyName & ResourceCrypto.GetString(1892)
        ' KeyPrefix.Length is read on every call, so KeyPrefix must be set first.
        If KeyPrefix.Length > 0 Then
            AltKeyName = KeyPrefix & AltKeyName
        End If

        AltKeyName = EncryptText(AltKeyName)
        Dim m_btCode As Byte() = ASCIIEncoding.Unicode.GetBytes(AltKeyName)

        AltKeyName = ""
        For i As Int32 = 0 To 15
            AltKeyName &= m_btCode(i).ToString(ResourceCrypto.GetString(1758))
        Next
        AltKeyName = ResourceCrypto.GetString(1880) & AltKeyName & ResourceCrypto.GetString(1886)
        AltKeyName = AltKeyName.Insert(9, ResourceCrypto.GetString(104))
        AltKeyName = AltKeyName.Insert(14, ResourceCrypto.GetString(104))
        AltKeyName = AltKeyName.Insert(19, ResourceCrypto.GetString(104))
        AltKeyName = AltKeyName.Insert(24, ResourceCrypto.GetString(104))

        Return AltKeyName
    End Function
    ''' <summary>
    ''' Any failure returns 0, which cannot be told apart from an empty packet. The arguments are
    ''' passed on in a different order than this method takes them.
    ''' </summary>
    Friend Shared Function TryWritePacketFile(ByVal prmFolder As String, ByVal prmFileName As String, ByVal prmPacket As String) As UInteger
        Try
            Return WritePacketFile(prmPacket, prmFolder, prmFileName)
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Any failure returns an empty string.
    ''' </summary>
    Friend Shared Function TryReadPacketFile(ByVal prmFolder As String, ByVal prmFileName As String) As String
        Try
            Return ReadPacketFile(prmFolder, prmFileName)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Errors from FromXmlString are not caught here and reach the caller.
    ''' </summary>
    Friend Shared Function CreateRsa(ByVal prmXMLKey As String, ByVal prmVbox As Integer) As LicenseKeySet
        'Instancia um RSA para uso na criptografia
        Dim RSA As New LicenseKeySet(prmVbox)
        'Carrega o XMLToken
        RSA.FromXmlString(prmXMLKey)

        Return RSA
    End Function
    Friend Shared Function VerifySignature(ByVal prmRSA As LicenseKeySet, ByVal prmHash As Byte(), ByVal prmSig() As Byte) As Boolean
        Return prmRSA.VerifyHash(prmHash, prmSig)
    End Function
    ''' <summary>
    ''' FileShare.Read lets other readers keep the file open. The open fails if another handle
    ''' already has write access.
    ''' </summary>
    Friend Shared Function ReadAllBytesShared(ByVal prmFilePath As String) As Byte()
        Dim m_btFile() As Byte
        Using m_fs As New FileStream(prmFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim m_intOffset As Integer = 0
            Dim m_intLength As Long = m_fs.Length
            Dim m_intBytesRead As Integer = 0
            ' Files over Integer.MaxValue bytes make this conversion throw OverflowException.
            Dim m_intBytesToRead As Integer = CType(m_intLength, Integer)

            ' For an empty file this gives a zero-length array, the loop is skipped, and an
            ' empty array is returned.
            ReDim m_btFile(m_intBytesToRead - 1)

            ' Read may return fewer bytes than requested, so reading repeats until the count
            ' reaches zero.
            While m_intBytesToRead > 0
                m_intBytesRead = m_fs.Read(m_btFile, m_intOffset, m_intBytesToRead)
                m_intOffset += m_intBytesRead
                m_intBytesToRead -= m_intBytesRead
            End While
        End Using
        Return m_btFile
    End Function
    ''' <summary>
    ''' Each group of the cached code, in the order BuildFingerprint builds them (af, b, e, o, ae,
    ''' ag), decides its flag: a group of zeros turns the flag off, any other turns it on.
    ''' </summary>
    Friend Shared Sub ApplyCachedKey(ByVal cachedKey As String, ByRef b As Boolean, ByRef e As Boolean, ByRef o As Boolean, ByRef ae As Boolean, ByRef af As Boolean, ByRef ag As Boolean)
        af = cachedKey.Substring(0, 4) <> "0000"
        b = cachedKey.Substring(5, 4) <> "0000"
        e = cachedKey.Substring(10, 4) <> "0000"
        o = cachedKey.Substring(15, 4) <> "0000"
        ae = cachedKey.Substring(20, 4) <> "0000"
        ag = cachedKey.Substring(25, 4) <> "0000"
    End Sub
    Friend Shared Function GetFingerprintSourceA() As String
        Return Environment.MachineName
    End Function
    Friend Shared Function GetFingerprintSourceB() As String
        Return Environment.ProcessorCount.ToString()
    End Function
    Friend Shared Function GetFingerprintSourceC() As String
        Return Environment.OSVersion.VersionString
    End Function
    ''' <summary>
    ''' The size of the volume that holds the framework. Throws when the volume can't be read.
    ''' </summary>
    Friend Shared Function GetFingerprintSourceD() As String
        Return New DriveInfo(Path.GetPathRoot(GetType(Object).Assembly.Location)).TotalSize.ToString()
    End Function
    Friend Shared Function GetFingerprintSourceE() As String
        Return Environment.UserDomainName
    End Function
    Friend Shared Function GetFingerprintSourceF() As String
        Return Environment.Is64BitOperatingSystem.ToString()
    End Function
    ''' <summary>
    ''' The system's machine id. Throws where the system keeps none.
    ''' </summary>
    Friend Shared Function GetFallbackMachineId() As String
        Return File.ReadAllText("/etc/machine-id").Trim()
    End Function
    ''' <summary>
    ''' The code under the alternate cached code's flags, when one is cached.
    ''' </summary>
    Friend Shared Function BuildAltFingerprint(ByVal b As Boolean, ByVal e As Boolean, ByVal o As Boolean, ByVal ae As Boolean, ByVal af As Boolean, ByVal ag As Boolean, ByVal ah As Boolean) As String
        If ah AndAlso Not _cachedAltKey Is Nothing AndAlso _cachedAltKey.Length >= 29 Then
            ApplyCachedKey(_cachedAltKey, b, e, o, ae, af, ag)
        End If
        Return BuildFingerprint(b, e, o, ae, af, ag, False)
    End Function
    ''' <summary>
    ''' The code as built before cached codes: the flags alone choose the sources.
    ''' </summary>
    Friend Shared Function BuildLegacyFingerprint(ByVal b As Boolean, ByVal e As Boolean, ByVal o As Boolean, ByVal ae As Boolean, ByVal af As Boolean, ByVal ag As Boolean, ByVal ah As Boolean) As String
        Return BuildFingerprint(b, e, o, ae, af, ag, False)
    End Function
    ''' <summary>
    ''' This machine's code with every source on, whatever the loader's options.
    ''' </summary>
    Friend Shared Function GetMasterCode() As String
        Return BuildFingerprint(True, True, True, True, True, True, False)
    End Function
    ''' <summary>
    ''' An offline group passes when it is the group of this machine's fallback id.
    ''' </summary>
    Friend Shared Function IsOfflineSegmentValid(ByVal group As String) As Boolean
        Try
            Return group = BuildSegment(GetFallbackMachineId())
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A dialog group passes when it is the group of the user signed in on this machine.
    ''' </summary>
    Friend Shared Function IsDialogSegmentValid(ByVal group As String) As Boolean
        Return group = BuildSegment(Environment.UserName)
    End Function
    ''' <summary>
    ''' One group as BuildFingerprint makes it from a source: hash bytes 3 and 11.
    ''' </summary>
    Private Shared Function BuildSegment(ByVal source As String) As String
        Dim m_btHash As Byte() = ResourceCrypto.ComputeHash(Encoding.Unicode.GetBytes(source))
        Return m_btHash(3).ToString(ResourceCrypto.GetString(1758)) & m_btHash(11).ToString(ResourceCrypto.GetString(1758))
    End Function
    ''' <summary>
    ''' Writes the licence packet as UTF-16 to fileName in folder and returns the bytes written.
    ''' </summary>
    Friend Shared Function WritePacketFile(ByVal packet As String, ByVal folder As String, ByVal fileName As String) As UInteger
        Dim m_btPacket() As Byte = Encoding.Unicode.GetBytes(packet)
        File.WriteAllBytes(Path.Combine(folder, fileName), m_btPacket)
        Return CUInt(m_btPacket.Length)
    End Function
    ''' <summary>
    ''' Reads back what WritePacketFile wrote. A missing file throws.
    ''' </summary>
    Friend Shared Function ReadPacketFile(ByVal folder As String, ByVal fileName As String) As String
        Return Encoding.Unicode.GetString(ReadAllBytesShared(Path.Combine(folder, fileName)))
    End Function
End Class
