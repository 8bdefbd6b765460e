<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicenceKeyTests

    Private Const PRODUCT As String = "TEAM Testprodukt 1.0"

    Friend Shared Function newUserData(ByVal hardwareKey As String) As UserData
        Dim user As New UserData()
        user.setUserName("Jürgen")
        user.setUserSurname("Mustermann")
        user.setCompanyName("Müller GmbH")
        user.setCompanyDepartment("Entwicklung")
        user.setUserAdress("Straße 1")
        user.setUserLocation("12345 Musterstadt")
        user.setUserEmail("max@example.org")
        user.setUserID("K-4711")
        user.setUserHardwareKey(hardwareKey)
        Return user
    End Function

    ''' <summary>
    ''' UserData.ToString covers only the eight text fields, so the hardware key is compared
    ''' separately.
    ''' </summary>
    Friend Shared Sub assertSameUser(ByVal expected As UserData, ByVal actual As UserData)
        Assert.Equal(expected.ToString, actual.ToString)
        Assert.Equal(expected.getUserHardwareKey, actual.getUserHardwareKey)
    End Sub

    <Fact>
    Public Sub KeyDecodesToTheSameLicence()
        Dim user As UserData = newUserData("HWKEY-123")
        Dim licence As New Licence("Müller GmbH", user, "AB", PRODUCT)

        Dim key1 As String = licence.getEncryptedData
        Dim key2 As String = licence.getEncryptedData
        ' Two encodings of the same licence differ, so encoding is not deterministic, yet both
        ' must decode to the same content.
        Assert.NotEqual(key1, key2)

        For Each key As String In {key1, key2}
            Dim decoded As Licence = LicenceManager.getLicenceFromEncryptedData(key, "Müller GmbH", PRODUCT)
            Assert.Equal("Müller GmbH", decoded.getLicensee)
            Assert.Equal("AB", decoded.getUserBuffer)
            Assert.Equal(PRODUCT, decoded.getProductDescription)
            ' getUserHardwareKey pads to 40 characters, so the short key comes back with trailing
            ' spaces.
            Assert.Equal("HWKEY-123".PadRight(40), decoded.getUserData.getUserHardwareKey)
            assertSameUser(user, decoded.getUserData)
        Next
    End Sub

    <Fact>
    Public Sub FailedDecodeKeepsItsErrorCode()
        Dim key As String = New Licence("Müller GmbH", newUserData("HWKEY-123"), "AB", PRODUCT).getEncryptedData
        ' Alters the first two characters; choosing 01 when the key already starts with 00
        ' guarantees a change.
        Dim changed As String = If(key.StartsWith("00"), "01", "00") & key.Substring(2)
        ' Each expected error code maps to a decode that must fail: altered key, empty product,
        ' other product.
        Dim cases As New Dictionary(Of Integer, Func(Of Licence)) From {
            {1001, Function() Encoder.decode(changed, "Müller GmbH", PRODUCT)},
            {1002, Function() Encoder.decode(key, "Müller GmbH", "")},
            {1003, Function() Encoder.decode(key, "Müller GmbH", "Anderes Produkt")}}

        For Each errorCase In cases
            Assert.ThrowsAny(Of Exception)(errorCase.Value)
            ' iERROR is shared static state that the failed decode must leave set, which is why
            ' test parallelization is disabled for the assembly.
            Assert.Equal(errorCase.Key, LicenceManager.iERROR)
        Next
        ' A different licensee must also fail, but no error code is required for it.
        Assert.ThrowsAny(Of Exception)(Function() Encoder.decode(key, "Anderer Lizenznehmer", PRODUCT))

        Encoder.decode(key, "Müller GmbH", PRODUCT)
        ' A successful decode must reset iERROR to 0, so it is checked after the failures.
        Assert.Equal(0, LicenceManager.iERROR)
    End Sub

    <Fact>
    Public Sub StringComesBackOnlyForTheSameProduct()
        Dim encoded As String = Encoder.encodeString("Müller GmbH", PRODUCT)

        ' TrimEnd drops trailing padding the decoded text may carry.
        Assert.Equal("Müller GmbH", Encoder.decodeString(encoded, PRODUCT).TrimEnd())
        Assert.NotEqual("Müller GmbH", Encoder.decodeString(encoded, "Anderes Produkt").TrimEnd())
    End Sub

    <Fact>
    Public Sub LicenceFileIsReadBack()
        Dim user As UserData = newUserData("HWKEY-123")
        Dim filename As String = IO.Path.GetTempFileName()
        Try
            LicenceManager.writeLicenceToFile(New Licence("Müller GmbH", user, "AB", PRODUCT), filename)

            ' Starts empty and is expected to receive the decoded user fields, as the later
            ' comparison with user.ToString shows.
            Dim plain As New UserData()
            Dim licence As Licence = LicenceManager.readLicenceFromFile(filename, plain, PRODUCT)

            Assert.Equal("Müller GmbH", licence.getLicensee)
            assertSameUser(user, licence.getUserData)
            Assert.Equal(user.ToString, plain.ToString)
        Finally
            ' Deletes the temp file even when an assertion fails.
            IO.File.Delete(filename)
        End Try
    End Sub

End Class
