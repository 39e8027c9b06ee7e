''' <summary>
''' Tests drive LicenseKeyProvider through the framework's LicenseManager, its text and record
''' encryption, its three stored copies of a license and its signature checks. The copies live under
''' a current-user registry key, beside the provider's assembly and in a shared folder under common
''' application data. DefaultKeyName and AltKeyName are shared static state that name those copies,
''' so each storage test sets them to a fresh name and deletes its copies in Finally. As a result,
''' later load calls see only what that test wrote.
''' </summary>
<LicenseProvider(GetType(LicenseKeyProvider))>
Friend Class LicensedComponent
    Inherits Component
End Class

Public Class LicenseKeyProviderTests

    <Fact>
    Public Sub LicenseManagerRefusesTheComponentOnThisMachine()
        ' The attribute on LicensedComponent routes LicenseManager to LicenseKeyProvider, so on a
        ' machine with no saved license IsValid returns False and Validate throws
        ' LicenseException.
        Assert.False(LicenseManager.IsValid(GetType(LicensedComponent)))
        Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(LicensedComponent)))
    End Sub

    <Fact>
    Public Sub MachineCodeIsStableAndNamesTheStoredCopies()
        ' Two calls must give the same code, and the default copy name must equal it; storage
        ' tests later overwrite DefaultKeyName with their own names.
        Dim code As String = LicenseKeyProvider.GetMachineCode(True)
        Assert.Equal(code, LicenseKeyProvider.GetMachineCode(True))
        Assert.Equal(code, LicenseKeyProvider.DefaultKeyName)
        Assert.False(String.IsNullOrEmpty(LicenseKeyProvider.AltKeyName))
    End Sub

    <Fact>
    Public Sub ValidateLicenseRefusesTypedKeys()
        ' A hyphen-grouped key typed into Title is refused.
        Dim loader As New LicenseKeyProvider.LicenseLoader With {.Title = "ABCD-EFGH-IJKL-MNOP-QRST-UVWX"}
        Dim f1, f2, f3, f4, f5, f6 As Boolean
        Assert.False(LicenseKeyProvider.ValidateLicense(0, loader, f1, f2, f3, f4, f5, f6))
        ' All six flags start True so that the second assertion proves ValidateLicense writes
        ' False to each of them rather than leaving them untouched.
        f1 = True : f2 = True : f3 = True : f4 = True : f5 = True : f6 = True
        loader.Title = "AB"
        Assert.False(LicenseKeyProvider.ValidateLicense(0, loader, f1, f2, f3, f4, f5, f6))
        Assert.False(f1 Or f2 Or f3 Or f4 Or f5 Or f6)
    End Sub

    <Fact>
    Public Sub EncryptTextIsDeterministicPerText()
        ' The same text gives the same cipher text, and a one-character change gives a different
        ' one.
        Assert.Equal(LicenseKeyProvider.EncryptText("machine"), LicenseKeyProvider.EncryptText("machine"))
        Assert.NotEqual(LicenseKeyProvider.EncryptText("machine"), LicenseKeyProvider.EncryptText("machine2"))
    End Sub

    <Fact>
    Public Sub LicenseRecordDecryptsOnlyWithItsKey()
        ' Key and IV are zero-filled arrays; wrongKey differs from key only in its first byte.
        Dim key(31) As Byte, iv(15) As Byte, wrongKey(31) As Byte
        wrongKey(0) = 1
        Dim packet As String = New LicenseKeyProvider.LicenseData().EncryptToString(key, iv)
        Assert.True(New LicenseKeyProvider.LicenseData().TryDecrypt(packet, key, iv))
        Dim wrongKeyReads As Boolean
        ' With the wrong key, decryption may throw CryptographicException instead of returning
        ' False, and the catch counts that as the same refusal.
        Try
            wrongKeyReads = New LicenseKeyProvider.LicenseData().TryDecrypt(packet, wrongKey, iv)
        Catch ex As Security.Cryptography.CryptographicException
            wrongKeyReads = False
        End Try
        Assert.False(wrongKeyReads)
    End Sub

    <Fact>
    Public Sub RecordFieldsAreReadByKeyAndABadNumberFails()
        Dim record As New LicenseKeyProvider.LicenseData
        ' The record is pipe-separated name|value pairs. 202403150930 is read as 2024-03-15 09:30,
        ' and the trailing unpaired "odd" does not make TryDecrypt fail.
        Dim text As String = LicenseKeyProvider.LicenseLocations.SerialKey & "|42|" & LicenseKeyProvider.LicenseLocations.IssueDateKey & "|202403150930|odd"
        Assert.True(record.TryDecrypt(LicenseKeyProvider.EncryptText(text), LicenseKeyProvider.CipherKey, LicenseKeyProvider.CipherIv))
        Assert.Equal(42UL, record.Serial)
        Assert.Equal(New Date(2024, 3, 15, 9, 30, 0), record.IssueDate)
        ' A Serial value that is not a number, such as "x", makes TryDecrypt return False.
        Dim bad As String = LicenseKeyProvider.EncryptText(LicenseKeyProvider.LicenseLocations.SerialKey & "|x")
        Assert.False(New LicenseKeyProvider.LicenseData().TryDecrypt(bad, LicenseKeyProvider.CipherKey, LicenseKeyProvider.CipherIv))
    End Sub

    Private Shared Function SharedFile(ByVal name As String) As String
        ' Plain concatenation is used rather than Path.Combine, so SharedDataFolder must carry its
        ' own separators.
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & LicenseKeyProvider.LicenseLocations.SharedDataFolder & name
    End Function

    Private Shared Function ProgramFile(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(LicenseKeyProvider).Assembly.Location), name)
    End Function

    Private Shared Sub RemoveCopies(ByVal name As String)
        ' DeleteSubKeyTree with False and File.Delete do not throw when the copy is absent, so
        ' this works after a partial save.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(LicenseKeyProvider.LicenseLocations.SoftwareKeyPath & name & ResourceCrypto.GetString(334), False)
        File.Delete(ProgramFile(name))
        File.Delete(SharedFile(name))
    End Sub

    <Fact>
    Public Sub SavedLicenseIsFoundByEveryLoadPathAndNothingBefore()
        ' The "N" format gives 32 hex digits with no hyphens. The letter prefix and the GUID keep
        ' this name apart from any earlier or parallel copies.
        Dim name As String = "T" & Guid.NewGuid().ToString("N")
        LicenseKeyProvider.DefaultKeyName = name
        Dim fromRegistry As LicenseKeyProvider.LicenseData = Nothing, fromDisk As LicenseKeyProvider.LicenseData = Nothing, fromFile As LicenseKeyProvider.LicenseData = Nothing
        Try
            LicenseKeyProvider.LoadRegistryLicense(fromRegistry, Nothing, False)
            LicenseKeyProvider.LoadLicenseFromDisk(fromDisk, GetType(LicenseKeyProvider), Nothing)
            LicenseKeyProvider.LoadFileLicenses(fromFile, Nothing, False)
            ' Before SaveLicense runs, none of the three load paths may find anything under the
            ' new name.
            Assert.Null(fromRegistry) : Assert.Null(fromDisk) : Assert.Null(fromFile)

            LicenseKeyProvider.SaveLicense(New LicenseKeyProvider.LicenseData, GetType(LicenseKeyProvider), False, Nothing)
            LicenseKeyProvider.LoadRegistryLicense(fromRegistry, Nothing, False)
            LicenseKeyProvider.LoadLicenseFromDisk(fromDisk, GetType(LicenseKeyProvider), Nothing)
            LicenseKeyProvider.LoadFileLicenses(fromFile, Nothing, False)
            Assert.NotNull(fromRegistry) : Assert.NotNull(fromDisk) : Assert.NotNull(fromFile)
        Finally
            RemoveCopies(name)
        End Try
    End Sub

    <Fact>
    Public Sub HighestSerialWinsAmongStoredCopies()
        Dim name As String = "S" & Guid.NewGuid().ToString("N")
        LicenseKeyProvider.DefaultKeyName = name
        LicenseKeyProvider.AltKeyName = name & "Alt"
        Try
            ' Copies are written as UTF-16 bytes of the encrypted text, one with serial 5 and one
            ' with serial 9.
            File.WriteAllBytes(SharedFile(name), Text.Encoding.Unicode.GetBytes(LicenseKeyProvider.EncryptText(LicenseKeyProvider.LicenseLocations.SerialKey & "|5")))
            File.WriteAllBytes(SharedFile(name & "Alt"), Text.Encoding.Unicode.GetBytes(LicenseKeyProvider.EncryptText(LicenseKeyProvider.LicenseLocations.SerialKey & "|9")))
            Dim license As LicenseKeyProvider.LicenseData = Nothing
            ' With either value of the third argument, the copy with serial 9 must win. The second
            ' call also starts with license already loaded.
            LicenseKeyProvider.LoadFileLicenses(license, Nothing, True)
            Assert.Equal(9UL, license.Serial)
            LicenseKeyProvider.LoadFileLicenses(license, Nothing, False)
            Assert.Equal(9UL, license.Serial)
        Finally
            File.Delete(SharedFile(name))
            File.Delete(SharedFile(name & "Alt"))
        End Try
    End Sub

    <Fact>
    Public Sub DriveFolderCopyIsFoundWithoutTheProgramCopy()
        Dim name As String = "D" & Guid.NewGuid().ToString("N")
        LicenseKeyProvider.DefaultKeyName = name
        ' Whether the folder existed beforehand is recorded so that Finally removes it only if
        ' this test made it.
        Dim driveFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "A" & ResourceCrypto.GetString(372))
        Dim created As Boolean = Not Directory.Exists(driveFolder)
        Directory.CreateDirectory(driveFolder)
        Try
            LicenseKeyProvider.SaveLicense(New LicenseKeyProvider.LicenseData, GetType(LicenseKeyProvider), False, Nothing)
            ' Deleting the copy beside the assembly leaves the copy in this folder as the one
            ' LoadLicenseFromDisk can still find.
            File.Delete(ProgramFile(name))
            Dim license As LicenseKeyProvider.LicenseData = Nothing
            LicenseKeyProvider.LoadLicenseFromDisk(license, GetType(LicenseKeyProvider), Nothing)
            Assert.NotNull(license)
        Finally
            RemoveCopies(name)
            File.Delete(Path.Combine(driveFolder, name))
            If created Then Directory.Delete(driveFolder)
        End Try
    End Sub

    <Fact>
    Public Sub SignatureCheckAcceptsOnlyTheSignedContent()
        Using signer As New Security.Cryptography.RSACryptoServiceProvider(1024)
            Dim content() As Byte = Text.Encoding.UTF8.GetBytes("licence")
            Dim signature() As Byte = signer.SignData(content, "SHA1")
            ' CreateRsa gets only the public XML, so it can verify signatures but not create them.
            Dim keySet As LicenseKeyProvider.LicenseKeySet = LicenseKeyProvider.CreateRsa(signer.ToXmlString(False), 1024)
            Assert.True(LicenseKeyProvider.VerifySignature(keySet, content, signature))
            ' Changing one byte of the signed content must make verification fail.
            content(0) = 0
            Assert.False(LicenseKeyProvider.VerifySignature(keySet, content, signature))
        End Using
    End Sub

    <Fact>
    Public Sub VerifyLicenseRefusesForeignAndTruncatedBlobs()
        ' The blob is 360 bytes: a 4-byte length field announcing 256 bytes, then those 256 zero
        ' bytes, then 100 more. It carries no valid signature, so it is refused.
        Dim blob(4 + 256 + 100 - 1) As Byte
        BitConverter.GetBytes(256).CopyTo(blob, 0)
        Dim loader As New LicenseKeyProvider.LicenseLoader
        Assert.False(loader.VerifyLicense(blob))
        ' Two bytes cannot even hold the 4-byte length field.
        Assert.False(loader.VerifyLicense(New Byte() {1, 0}))
    End Sub

End Class
