' Finds, checks and stores licence records for the .NET component licensing model. GetLicense
' builds a LicenseLoader and hands it to ValidateLicense, which compares the loader's key against
' machine fingerprints segment by segment. Separate load routines gather encrypted LicenseData
' records from the current user's registry, the assembly's folder, lettered folders in the
' Personal folder and on filtered drives, and CommonApplicationData, and each keeps whichever
' record has the highest Serial. SaveLicense writes one packet to each of those places. Every read
' and write uses the shared CipherKey and CipherIv, so writer and reader must hold the same pair.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Partial Friend Class LicenseKeyProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Key and IV used by every TryDecrypt and EncryptToString call in this class. A record written
    ''' with one pair can only be read back with the same pair. The shared constructor sizes them at
    ''' 32 and 16 bytes.
    ''' </summary>
    Friend Shared CipherKey() As Byte
    Friend Shared CipherIv() As Byte

    ''' <summary>
    ''' Name of the primary registry subkey and file, and the product name used when a caller passes
    ''' none.
    ''' </summary>
    Friend Shared DefaultKeyName As String
    ''' <summary>
    ''' Second record name, read and written only when useAltKey is True.
    ''' </summary>
    Friend Shared AltKeyName As String

    ''' <summary>
    ''' Sets the shared state once, before the provider's first use: the lock, the application
    ''' name that prefixes the machine code, and the record key and IV (placeholders, like
    ''' EncryptText's).
    ''' </summary>
    Shared Sub New()
        LockObject = New Object
        KeyPrefix = AppDomain.CurrentDomain.FriendlyName
        CipherKey = New Byte(31) {}
        CipherIv = New Byte(15) {}
    End Sub

    ''' <summary>
    ''' The start: LicenseManager.Validate and IsValid call this for a component marked with
    ''' LicenseProviderAttribute. The loader's key must pass ValidateLicense on this machine.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim loader As New LicenseLoader
        ' The literal False arguments fill ByRef parameters, so the per-segment flags from
        ' ValidateLicense are discarded here. A maxErrors of 0 means every checked segment must
        ' match.
        If ValidateLicense(0, loader, False, False, False, False, False, False) Then Return New KeyLicense(loader.Title)
        ' When allowExceptions is False the caller gets Nothing instead of an exception.
        If allowExceptions Then Throw New LicenseException(type, instance, "No valid licence key for " & type.FullName & " on this machine.")
        Return Nothing
    End Function

    ''' <summary>
    ''' License handed back to LicenseManager. It only carries the loader's key text and holds no
    ''' resources, so Dispose has nothing to release.
    ''' </summary>
    Friend Class KeyLicense
        Inherits License
        Private ReadOnly _key As String

        Friend Sub New(ByVal key As String)
            _key = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return _key
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' Counts mismatches between the key in loader.Title and up to four codes in turn: the machine
    ''' fingerprint, the alternate fingerprint, the legacy fingerprint and then a master code. It
    ''' moves to the next code only while the errors exceed loader.PollIntervalSeconds, and returns
    ''' True when the final count is at most maxErrors. Title must be at least 29 characters
    ''' whenever the fingerprint is, or Substring throws.
    ''' </summary>
    Friend Shared Function ValidateLicense(ByVal maxErrors As Integer, ByVal loader As LicenseLoader, ByRef useProxyOk As Boolean, ByRef allowOfflineOk As Boolean, _
    ByRef allowExportOk As Boolean, ByRef showDialogOk As Boolean, ByRef checksumOk As Boolean, ByRef lockOnExpiryOk As Boolean) As Boolean

        ' Flags are cleared first, so a short fingerprint or a failed check leaves them all False.
        useProxyOk = False
        allowOfflineOk = False
        allowExportOk = False
        showDialogOk = False
        checksumOk = False
        lockOnExpiryOk = False

        Dim strCode As String
        strCode = BuildFingerprint(loader.UseProxy, loader.AllowOffline, loader.AllowExport, loader.ShowDialog, loader.ValidateChecksum, loader.LockOnExpiry, True)

        ' A fingerprint is read as six 4-character segments starting at 0, 5, 10, 15, 20 and 25.
        ' Any other length fails at once.
        If strCode.Length = 29 Then
            Dim iErrors As Integer = 0

            ' Only options the loader enables add errors. The matching flag below is set whether
            ' or not the option is enabled, and only this first pass sets the flags.
            If loader.ValidateChecksum = True Then
                If (loader.Title.Substring(0, 4) <> strCode.Substring(0, 4)) Then
                    iErrors = iErrors + 1
                End If
            End If
            If loader.Title.Substring(0, 4) = strCode.Substring(0, 4) Then
                checksumOk = True
            End If

            If loader.UseProxy = True Then
                If (loader.Title.Substring(5, 4) <> strCode.Substring(5, 4)) Then
                    iErrors = iErrors + 1
                End If
            End If
            If loader.Title.Substring(5, 4) = strCode.Substring(5, 4) Then
                useProxyOk = True
            End If

            If loader.AllowOffline = True Then
                If (loader.Title.Substring(10, 4) <> strCode.Substring(10, 4)) Then
                    ' The offline segment gets a second chance. A mismatched segment that
                    ' IsOfflineSegmentValid accepts adds no error and still sets allowOfflineOk.
                    If IsOfflineSegmentValid(loader.Title.Substring(10, 4)) = False Then
                        iErrors = iErrors + 1
                    End If
                End If
            End If
            If loader.Title.Substring(10, 4) = strCode.Substring(10, 4) Then
                allowOfflineOk = True
            Else
                If IsOfflineSegmentValid(loader.Title.Substring(10, 4)) = True Then
                    allowOfflineOk = True
                End If
            End If

            If loader.AllowExport = True Then
                If (loader.Title.Substring(15, 4) <> strCode.Substring(15, 4)) Then
                    iErrors = iErrors + 1
                End If
            End If
            If loader.Title.Substring(15, 4) = strCode.Substring(15, 4) Then
                allowExportOk = True
            End If

            If loader.ShowDialog = True Then
                If (loader.Title.Substring(20, 4) <> strCode.Substring(20, 4)) Then
                    ' The dialog segment gets the same second chance through IsDialogSegmentValid.
                    If IsDialogSegmentValid(loader.Title.Substring(20, 4)) = False Then
                        iErrors = iErrors + 1
                    End If
                End If
            End If
            If loader.Title.Substring(20, 4) = strCode.Substring(20, 4) Then
                showDialogOk = True
            Else
                If IsDialogSegmentValid(loader.Title.Substring(20, 4)) = True Then
                    showDialogOk = True
                End If
            End If

            If loader.LockOnExpiry = True Then
                If loader.Title.Substring(25, 4) <> strCode.Substring(25, 4) Then
                    iErrors = iErrors + 1
                End If
            End If
            If loader.Title.Substring(25, 4) = strCode.Substring(25, 4) Then
                lockOnExpiryOk = True
            End If

            ' PollIntervalSeconds is the allowance before falling back. Example: with an allowance
            ' of 0 and one mismatch, 0 - 1 < 0, so the alternate fingerprint is tried. With an
            ' allowance of 1 and one mismatch, this result stands.
            If loader.PollIntervalSeconds - iErrors < 0 Then

                strCode = BuildAltFingerprint(loader.UseProxy, loader.AllowOffline, loader.AllowExport, loader.ShowDialog, loader.ValidateChecksum, loader.LockOnExpiry, True)

                ' If the alternate code is not 29 characters, iErrors keeps its first-pass value
                ' and the next test sees the same count.
                If strCode.Length = 29 Then
                    ' The fallback passes recount from zero. They skip the offline and dialog
                    ' second chances and leave the ByRef flags untouched.
                    iErrors = 0
                    If loader.ValidateChecksum = True Then
                        If (loader.Title.Substring(0, 4) <> strCode.Substring(0, 4)) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                    If loader.UseProxy = True Then
                        If (loader.Title.Substring(5, 4) <> strCode.Substring(5, 4)) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                    If loader.AllowOffline = True Then
                        If (loader.Title.Substring(10, 4) <> strCode.Substring(10, 4)) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                    If loader.AllowExport = True Then
                        If (loader.Title.Substring(15, 4) <> strCode.Substring(15, 4)) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                    If loader.ShowDialog = True Then
                        If loader.Title.Substring(20, 4) <> strCode.Substring(20, 4) Then
                            iErrors = iErrors + 1
                        End If
                    End If

                    If loader.LockOnExpiry = True Then
                        If loader.Title.Substring(25, 4) <> strCode.Substring(25, 4) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                End If

                If loader.PollIntervalSeconds - iErrors < 0 Then

                    ' The legacy fingerprint is checked with the same rules as the alternate pass,
                    ' but only while errors still exceed the allowance.
                    strCode = BuildLegacyFingerprint(loader.UseProxy, loader.AllowOffline, loader.AllowExport, loader.ShowDialog, loader.ValidateChecksum, loader.LockOnExpiry, True)

                    If strCode.Length = 29 Then
                        iErrors = 0
                        If loader.ValidateChecksum = True Then
                            If (loader.Title.Substring(0, 4) <> strCode.Substring(0, 4)) Then
                                iErrors = iErrors + 1
                            End If
                        End If
                        If loader.UseProxy = True Then
                            If (loader.Title.Substring(5, 4) <> strCode.Substring(5, 4)) Then
                                iErrors = iErrors + 1
                            End If
                        End If
                        If loader.AllowOffline = True Then
                            If (loader.Title.Substring(10, 4) <> strCode.Substring(10, 4)) Then
                                iErrors = iErrors + 1
                            End If
                        End If
                        If loader.AllowExport = True Then
                            If (loader.Title.Substring(15, 4) <> strCode.Substring(15, 4)) Then
                                iErrors = iErrors + 1
                            End If
                        End If
                        If loader.ShowDialog = True Then
                            If loader.Title.Substring(20, 4) <> strCode.Substring(20, 4) Then
                                iErrors = iErrors + 1
                            End If
                        End If

                        If loader.LockOnExpiry = True Then
                            If loader.Title.Substring(25, 4) <> strCode.Substring(25, 4) Then
                                iErrors = iErrors + 1
                            End If
                        End If
                    End If

                    If loader.PollIntervalSeconds - iErrors < 0 Then
                        ' Last resort: a key equal to the master code clears all errors, unless
                        ' the master code equals resource string 274.
                        strCode = GetMasterCode()
                        If loader.Title = strCode _
                            AndAlso strCode <> ResourceCrypto.GetString(274) Then
                            iErrors = 0
                        End If
                    End If

                End If
            End If

            ' Example: a maxErrors of 0 passes only with zero errors, while a maxErrors of 1
            ' tolerates one mismatched enabled segment.
            If maxErrors - iErrors >= 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the alternate name before the default. A later record replaces the held one only with
    ''' a strictly higher Serial, so the alternate wins a tie.
    ''' </summary>
    Friend Shared Sub LoadRegistryLicense(ByRef license As LicenseData, ByVal rootPath As String, ByVal useAltKey As Boolean)
        If useAltKey = True Then ReadRegistryValue(license, rootPath, AltKeyName)
        ReadRegistryValue(license, rootPath, DefaultKeyName)
    End Sub

    ''' <summary>
    ''' Reads one encrypted record from the current user's registry and merges it into license. A
    ''' null rootPath tries SoftwareKeyPath, then FallbackSoftwareKeyPath. Otherwise only rootPath
    ''' is used, joined directly to keyName and the suffix. Any exception leaves license as it was.
    ''' </summary>
    Friend Shared Sub ReadRegistryValue(ByRef license As LicenseData, ByVal rootPath As String, ByVal keyName As String)

        Try


            Dim strSoftwarePath As String = LicenseLocations.SoftwareKeyPath
            Dim strSoftwarePath2 As String = LicenseLocations.FallbackSoftwareKeyPath

            Dim strProductPath As String = keyName & ResourceCrypto.GetString(334)

            Dim objRoot As RegistryKey = Nothing
            Dim objSubRoot As RegistryKey = Nothing

            'THIS IS FOR HKEY_CURRENT_USER
            objRoot = Registry.CurrentUser

            If rootPath Is Nothing Then
                objSubRoot = objRoot.OpenSubKey(strSoftwarePath + strProductPath, False)
                If objSubRoot Is Nothing Then
                    objSubRoot = objRoot.OpenSubKey(strSoftwarePath2 + strProductPath, False)
                End If
            Else
                objSubRoot = objRoot.OpenSubKey(rootPath + strProductPath, False)
            End If

            If Not objSubRoot Is Nothing Then
                Dim lcRead As LicenseData = New LicenseData
                ' The value named by resource string 340 is read as a string. A value of another
                ' type makes DirectCast throw, and the Catch swallows it.
                lcRead.TryDecrypt(DirectCast(objSubRoot.GetValue(ResourceCrypto.GetString(340)), String), CipherKey, CipherIv)
                ' Every loader here uses this merge rule: take the record if none is held,
                ' otherwise replace only on a strictly higher Serial.
                If license Is Nothing Then license = lcRead
                If lcRead.Serial > license.Serial Then license = lcRead
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Gathers records from the owning assembly's folder, then from lettered folders in the
    ''' Personal folder and on each ready drive whose format and type name match resource strings
    ''' 346 and 358. Each source is merged by Serial. A failure in the assembly step does not stop
    ''' the drive scans, but a failure before the drive loop skips all of them.
    ''' </summary>
    Friend Shared Sub LoadLicenseFromDisk(ByRef license As LicenseData, ByVal ownerType As Type, ByVal productName As String)

        Dim strProductName As String = DefaultKeyName
        If (productName Is Nothing) = False AndAlso productName.Length > 0 Then strProductName = productName

        Try
            If ResourceCrypto.GetAssemblyLocation(ownerType.Assembly).Length > 0 Then
                If System.IO.File.Exists(ResourceCrypto.GetAssemblyLocation(ownerType.Assembly)) = True Then
                    Dim lcRead As LicenseData = New LicenseData
                    Dim strLicense As String = TryReadPacketFile(Path.GetDirectoryName(ResourceCrypto.GetAssemblyLocation(ownerType.Assembly)), strProductName)
                    If (strLicense Is Nothing) = False AndAlso strLicense.Length > 0 Then
                        lcRead.TryDecrypt(strLicense, CipherKey, CipherIv)
                        If license Is Nothing Then license = lcRead
                        If lcRead.Serial > license.Serial Then license = lcRead
                    End If
                End If
            End If
        Catch
        End Try

        Try
            ' The start letter comes from the product name's first UTF-8 byte. Bytes above 26 keep
            ' only their low four bits, giving 64 to 79, while bytes 0 to 26 give 64 to 90.
            ' Example: "Acme" gives 65 And 15 = 1, plus 64 = 65. An empty name throws here and
            ' skips the drive scans.
            Dim firstLetter As Integer = System.Text.Encoding.UTF8.GetBytes(strProductName)(0)
            firstLetter = firstLetter And 255
            If firstLetter > 26 Then
                firstLetter = firstLetter And 15
            End If
            firstLetter = firstLetter + 64

            'This is the default directory that an Administrator will use
            ScanDriveForLicense(Environment.GetFolderPath(Environment.SpecialFolder.Personal), strProductName, firstLetter, license)

            Dim m_Drives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives()
            Dim objDriveInfo As System.IO.DriveInfo

            ' Each drive has its own Try, so one unreadable drive does not end the loop.
            For Each objDriveInfo In m_Drives
                Try
                    If objDriveInfo.IsReady = True Then
                        If objDriveInfo.DriveFormat = ResourceCrypto.GetString(346) Then
                            If objDriveInfo.DriveType.ToString().ToUpper() = ResourceCrypto.GetString(358) Then
                                ScanDriveForLicense(objDriveInfo.Name, strProductName, firstLetter, license)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Tries the 26 capital letters in rotation, starting one past firstLetter and wrapping from 90
    ''' back to 65. Example: a firstLetter of 65 tries B through Z, then A. Only the first letter
    ''' with matching folders is used, and only its first folder. The loop ends whether that read
    ''' succeeds or fails, and a GetDirectories error ends the whole scan.
    ''' </summary>
    Private Shared Sub ScanDriveForLicense(ByVal location As String, ByVal productName As String, ByVal firstLetter As Integer, ByRef license As LicenseData)
        Try
            Dim orderChar As Byte = CByte(firstLetter)
            For u As Integer = 0 To 25
                orderChar += CByte(1) : If orderChar > CByte(90) Then orderChar = CByte(65)
                Dim folders() As String = Directory.GetDirectories(location, Encoding.ASCII.GetString(New Byte() {orderChar}) & ResourceCrypto.GetString(372))
                If (folders Is Nothing) = False AndAlso folders.Length > 0 Then
                    Dim lcRead As LicenseData
                    Dim strmyLicense As String
                    Try
                        lcRead = New LicenseData
                        strmyLicense = TryReadPacketFile(folders(0), productName)
                        If (strmyLicense Is Nothing) = False AndAlso strmyLicense.Length > 0 Then
                            lcRead.TryDecrypt(strmyLicense, CipherKey, CipherIv)
                            If license Is Nothing Then license = lcRead
                            If lcRead.Serial > license.Serial Then license = lcRead
                        End If
                        Exit For
                    Catch
                        Exit For
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the default name before the alternate, the reverse of LoadRegistryLicense, so here the
    ''' default record wins a Serial tie.
    ''' </summary>
    Friend Shared Sub LoadFileLicenses(ByRef license As LicenseData, ByVal folder As String, ByVal useAltKey As Boolean)
        ReadLicenseFile(license, folder, DefaultKeyName)
        If useAltKey = True Then ReadLicenseFile(license, folder, AltKeyName)
    End Sub


    ''' <summary>
    ''' The path joins CommonApplicationData, folder (or SharedDataFolder when folder is Nothing)
    ''' and keyName with no separators added, so folder must carry its own. The file holds the
    ''' packet as UTF-16 text, matching what SaveLicense writes.
    ''' </summary>
    Friend Shared Sub ReadLicenseFile(ByRef license As LicenseData, ByVal folder As String, ByVal keyName As String)
        Try

            Dim strFolder As String = LicenseLocations.SharedDataFolder
            If folder Is Nothing = False Then strFolder = folder

            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & strFolder & keyName) = True Then
                Dim lcRead As LicenseData = New LicenseData
                lcRead.TryDecrypt(Encoding.Unicode.GetString(ReadAllBytesShared(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & strFolder & keyName)), CipherKey, CipherIv)
                If license Is Nothing Then license = lcRead
                If lcRead.Serial > license.Serial Then license = lcRead
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Writes the encrypted record to each place the loaders read: the alternate and primary
    ''' registry keys, the assembly folder, lettered folders in the Personal folder and on filtered
    ''' drives, and CommonApplicationData. Each destination has its own Try, so one failure does not
    ''' stop the rest. Registry writes use strProductName, which is DefaultKeyName unless
    ''' productName overrides it.
    ''' </summary>
    Friend Shared Sub SaveLicense(ByRef license As LicenseData, ByVal ownerType As Type, ByVal useAltKey As Boolean, ByVal productName As String)

        Dim strProductName As String = DefaultKeyName
        If (productName Is Nothing) = False AndAlso productName.Length > 0 Then strProductName = productName

        If useAltKey = True Then
            Try
                Dim strSoftwarePath As String = LicenseLocations.SoftwareKeyPath
                Dim strProductPath As String = AltKeyName & ResourceCrypto.GetString(334)

                Dim objRoot As RegistryKey = Registry.CurrentUser
                ' Opens the key read-only to check that it exists, creates it if missing, then
                ' reopens it writable for SetValue.
                Dim objSubRoot As RegistryKey = objRoot.OpenSubKey(strSoftwarePath & strProductPath, False)

                If objSubRoot Is Nothing = True Then
                    objRoot = Registry.CurrentUser
                    objSubRoot = objRoot.CreateSubKey(strSoftwarePath & strProductPath)
                End If

                objRoot = Registry.CurrentUser
                objSubRoot = objRoot.OpenSubKey(strSoftwarePath & strProductPath, True)

                If Not objSubRoot Is Nothing Then
                    Dim strLicensePacket As String = license.EncryptToString(CipherKey, CipherIv)
                    objSubRoot.SetValue(ResourceCrypto.GetString(340), strLicensePacket)
                    objSubRoot.Close()
                End If
            Catch
            End Try
        End If

        Try
            ' Saves use SoftwareKeyPath only. FallbackSoftwareKeyPath is only a read fallback.
            Dim strSoftwarePath As String = LicenseLocations.SoftwareKeyPath
            Dim strProductPath As String = strProductName & ResourceCrypto.GetString(334)

            Dim objRoot As RegistryKey = Registry.CurrentUser
            Dim objSubRoot As RegistryKey = objRoot.OpenSubKey(strSoftwarePath & strProductPath, False)

            If objSubRoot Is Nothing = True Then
                objRoot = Registry.CurrentUser
                objSubRoot = objRoot.CreateSubKey(strSoftwarePath & strProductPath)
            End If

            objRoot = Registry.CurrentUser
            objSubRoot = objRoot.OpenSubKey(strSoftwarePath & strProductPath, True)

            If Not objSubRoot Is Nothing Then
                Dim strLicensePacket As String = license.EncryptToString(CipherKey, CipherIv)
                objSubRoot.SetValue(ResourceCrypto.GetString(340), strLicensePacket)
                objSubRoot.Close()
            End If
        Catch
        End Try

        Try
            If ResourceCrypto.GetAssemblyLocation(ownerType.Assembly).Length > 0 Then
                If System.IO.File.Exists(ResourceCrypto.GetAssemblyLocation(ownerType.Assembly)) = True Then
                    ' The program folder here is the same one LoadLicenseFromDisk reads through
                    ' TryReadPacketFile.
                    TryWritePacketFile(System.IO.Path.GetDirectoryName(ResourceCrypto.GetAssemblyLocation(ownerType.Assembly)), strProductName, license.EncryptToString(CipherKey, CipherIv))
                End If
            End If
        Catch
        End Try

        Try
            ' Uses the same start letter as LoadLicenseFromDisk, so writes land where the scan
            ' looks first.
            Dim firstLetter As Integer = System.Text.Encoding.UTF8.GetBytes(strProductName)(0)
            firstLetter = firstLetter And 255
            If firstLetter > 26 Then
                firstLetter = firstLetter And 15
            End If
            firstLetter = firstLetter + 64

            ' The packet is encrypted once and reused for every drive folder.
            Dim strLicensePacket As String = license.EncryptToString(CipherKey, CipherIv)
            'This is the default directory that an Administrator will use
            SaveToDriveFolder(Environment.GetFolderPath(Environment.SpecialFolder.Personal), strProductName, strLicensePacket, firstLetter)

            Dim m_Drives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives()
            Dim objDriveInfo As System.IO.DriveInfo

            For Each objDriveInfo In m_Drives
                Try
                    If objDriveInfo.IsReady = True Then
                        If objDriveInfo.DriveFormat = ResourceCrypto.GetString(346) Then
                            If objDriveInfo.DriveType.ToString().ToUpper() = ResourceCrypto.GetString(358) Then
                                SaveToDriveFolder(objDriveInfo.Name, strProductName, strLicensePacket, firstLetter)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next

        Catch
        End Try

        Try

            ' FileMode.Create truncates any existing file. This always writes under SharedDataFolder,
            ' with no folder override as ReadLicenseFile allows.
            Dim objFile As FileStream = New FileStream(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & LicenseLocations.SharedDataFolder & strProductName, FileMode.Create, FileAccess.ReadWrite)
            ' Encoding.Unicode here matches the decoding in ReadLicenseFile.
            Dim by() As Byte = Encoding.Unicode.GetBytes(license.EncryptToString(CipherKey, CipherIv))
            objFile.Write(by, 0, by.Length)
            objFile.Close()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same letter rotation and folder pattern as ScanDriveForLicense and writes to the
    ''' first folder of the first matching letter. Unlike the scan, a failed write moves on to the
    ''' next letter, and the loop ends early only after a successful write.
    ''' </summary>
    Private Shared Sub SaveToDriveFolder(ByVal location As String, ByVal productName As String, ByVal licensePacket As String, ByVal firstLetter As Integer)
        Try
            Dim orderChar As Byte = CByte(firstLetter)
            For u As Integer = 0 To 25
                orderChar += CByte(1) : If orderChar > CByte(90) Then orderChar = CByte(65)
                Dim folders() As String = Directory.GetDirectories(location, Encoding.ASCII.GetString(New Byte() {orderChar}) & ResourceCrypto.GetString(372))
                If (folders Is Nothing) = False AndAlso folders.Length > 0 Then
                    Try
                        TryWritePacketFile(folders(0), productName, licensePacket)
                        Exit For
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

End Class
