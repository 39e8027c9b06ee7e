' The host's part: a licensed component, then the machine code, a key check and the stored copies.
<LicenseProvider(GetType(LicenseKeyProvider))>
Friend Class LicensedComponent
    Inherits Component
End Class

Module Program
    Sub Main(ByVal args() As String)
        ' IsValid reports the licence check as a Boolean, while Validate signals a failed check by
        ' throwing LicenseException.
        Console.WriteLine("LicenseManager.IsValid: " & LicenseManager.IsValid(GetType(LicensedComponent)))
        Try
            LicenseManager.Validate(GetType(LicensedComponent))
            Console.WriteLine("LicenseManager.Validate: licensed")
        Catch ex As LicenseException
            Console.WriteLine("LicenseManager.Validate: " & ex.Message)
        End Try

        ' With True, GetMachineCode first refreshes AltKeyName and reads KeyPrefix.Length, so
        ' KeyPrefix must already be set; the result is also stored in DefaultKeyName.
        Console.WriteLine("Machine code: " & LicenseKeyProvider.GetMachineCode(True))

        Dim loader As New LicenseKeyProvider.LicenseLoader
        ' A first command-line argument replaces the default Title, LicenseLocations.TitleKey.
        If args.Length > 0 Then loader.Title = args(0)
        Dim useProxyOk, allowOfflineOk, allowExportOk, showDialogOk, checksumOk, lockOnExpiryOk As Boolean
        Dim valid As Boolean = LicenseKeyProvider.ValidateLicense(0, loader, useProxyOk, allowOfflineOk, allowExportOk, showDialogOk, checksumOk, lockOnExpiryOk)
        Console.WriteLine("Key " & loader.Title & " valid: " & valid)

        ' Unset fields keep the LicenseData defaults, such as ExpiryDate of 1 January 1700 and
        ' IsActive True.
        Dim saved As New LicenseKeyProvider.LicenseData With {.Serial = 1, .CustomerName = "Example"}
        LicenseKeyProvider.SaveLicense(saved, GetType(LicensedComponent), True, Nothing)
        ' Each target starts as Nothing, so the summary printed below shows only whether the
        ' matching load call assigned it.
        Dim fromRegistry As LicenseKeyProvider.LicenseData = Nothing
        LicenseKeyProvider.LoadRegistryLicense(fromRegistry, Nothing, True)
        Dim fromDisk As LicenseKeyProvider.LicenseData = Nothing
        LicenseKeyProvider.LoadLicenseFromDisk(fromDisk, GetType(LicensedComponent), Nothing)
        Dim fromFile As LicenseKeyProvider.LicenseData = Nothing
        LicenseKeyProvider.LoadFileLicenses(fromFile, Nothing, True)
        Console.WriteLine("Saved licence found in registry: " & (fromRegistry IsNot Nothing) & ", program folder: " & (fromDisk IsNot Nothing) & ", shared data: " & (fromFile IsNot Nothing))
    End Sub
End Module
