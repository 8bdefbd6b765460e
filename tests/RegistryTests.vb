''' <summary>
''' Exercises the demo period and registered licences through the registry. Each test builds its own
''' product description, so entries left by other tests or earlier runs cannot change what
''' checkLicenceState reports. The demo test expects FIRSTSTART before startDemoMode, then a valid
''' demo with all 30 days left and an empty licensee; zero allowed days or a wrong demo password
''' make it invalid. A licence written with the static hardware key reads back and is valid, while
''' one holding another key is invalid on this machine.
''' </summary>
Public Class RegistryTests

    Private Const DEMO_PWD As String = "teamVN_1"

    ' Mono's registry emulation cannot hold a key whose name begins with "/". The first 16 characters
    ' are fixed, so the encoded key name always begins the same way; only its rest comes from the Guid.
    Private Shared Function newProduct() As String
        ' The Guid makes each product, and so its registry entry, new on every call.
        Return "Registry-Test Produkt " & Guid.NewGuid().ToString
    End Function

    <Fact>
    Public Sub DemoModeRunsForItsDays()
        Dim product As String = newProduct()
        Dim licensee As String = Nothing
        Dim restTage As Integer

        Assert.Equal(LicenceManager.enumRegState.FIRSTSTART, LicenceManager.checkLicenceState(DEMO_PWD, product, 30))
        Assert.True(LicenceManager.startDemoMode(product))

        Assert.Equal(LicenceManager.enumRegState.VALID_DEMOMODE, LicenceManager.checkLicenceState(DEMO_PWD, product, 30, licensee, restTage))
        Assert.Equal(30, restTage)
        Assert.Equal("", licensee)
        Assert.Equal(LicenceManager.enumRegState.INVALID_DEMOMODE, LicenceManager.checkLicenceState(DEMO_PWD, product, 0))
        Assert.Equal(LicenceManager.enumRegState.INVALID_DEMOMODE, LicenceManager.checkLicenceState("falsch", product, 30))
    End Sub

    <Fact>
    Public Sub RegisteredLicenceIsValidOnlyWithTheStaticHardwareKey()
        Dim product As String = newProduct()
        Dim user As UserData = LicenceKeyTests.newUserData(LicenceManager.HARDWAREKEY_CONST)
        Dim licensee As String = Nothing
        Dim lizenz As Licence = Nothing

        Assert.True(LicenceManager.writeLicenceToReg(New Licence("Müller GmbH", user, "AB", product), ""))

        Dim read As Licence = LicenceManager.readLicenceFromReg(product)
        ' The licensee read straight from the registry may carry trailing padding, unlike the one
        ' checkLicenceState returns.
        Assert.Equal("Müller GmbH", read.getLicensee.TrimEnd())
        LicenceKeyTests.assertSameUser(user, read.getUserData)

        Assert.Equal(LicenceManager.enumRegState.VALID_REGISTRATION, LicenceManager.checkLicenceState(DEMO_PWD, product, 30, licensee, 0, lizenz))
        Assert.Equal("Müller GmbH", licensee)
        LicenceKeyTests.assertSameUser(user, lizenz.getUserData)

        Dim other As String = newProduct()
        Assert.True(LicenceManager.writeLicenceToReg(New Licence("Müller GmbH", LicenceKeyTests.newUserData("ANDERER-KEY"), "AB", other), ""))
        Assert.Equal(LicenceManager.enumRegState.INVALID_REGISTRATION, LicenceManager.checkLicenceState(DEMO_PWD, other, 30))
        Assert.True(LicenceManager.isRegistryWritePermission())
    End Sub

End Class
