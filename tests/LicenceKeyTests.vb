Imports TEAM_RegCore
Imports Xunit

Public Class LicenceKeyTests

    Private Const PRODUCT As String = "TEAM Testprodukt 1.0"

    Friend Shared Function newUserData(ByVal hardwareKey As String) As UserData
        Dim user As New UserData()
        user.setUserName("Max")
        user.setUserSurname("Mustermann")
        user.setCompanyName("Beispiel GmbH")
        user.setCompanyDepartment("Entwicklung")
        user.setUserAdress("Hauptstr. 5")
        user.setUserLocation("12345 Musterstadt")
        user.setUserEmail("max@example.org")
        user.setUserID("K-4711")
        user.setUserHardwareKey(hardwareKey)
        Return user
    End Function

    Friend Shared Sub assertSameUser(ByVal expected As UserData, ByVal actual As UserData)
        Assert.Equal(expected.ToString, actual.ToString)
        Assert.Equal(expected.getUserEmail, actual.getUserEmail)
        Assert.Equal(expected.getUserHardwareKey, actual.getUserHardwareKey)
    End Sub

    <Fact>
    Public Sub KeyDecodesToTheSameLicence()
        Dim user As UserData = newUserData("HWKEY-123")
        Dim licence As New Licence("Beispiel GmbH", user, "AB", PRODUCT)

        Dim key1 As String = licence.getEncryptedData
        Dim key2 As String = licence.getEncryptedData
        Assert.NotEqual(key1, key2)

        For Each key As String In {key1, key2}
            Dim decoded As Licence = LicenceManager.getLicenceFromEncryptedData(key, "Beispiel GmbH", PRODUCT)
            Assert.Equal("Beispiel GmbH", decoded.getLicensee)
            Assert.Equal("AB", decoded.getUserBuffer)
            Assert.Equal(PRODUCT, decoded.getProductDescription)
            Assert.Equal("HWKEY-123".PadRight(40), decoded.getUserData.getUserHardwareKey)
            assertSameUser(user, decoded.getUserData)
        Next
    End Sub

    <Fact>
    Public Sub KeyForAnotherProductOrChangedIsRefused()
        Dim key As String = New Licence("Beispiel GmbH", newUserData("HWKEY-123"), "AB", PRODUCT).getEncryptedData
        Dim changed As String = If(key.StartsWith("00"), "01", "00") & key.Substring(2)

        Assert.ThrowsAny(Of Exception)(Function() LicenceManager.getLicenceFromEncryptedData(key, "Beispiel GmbH", "Anderes Produkt"))
        Assert.ThrowsAny(Of Exception)(Function() LicenceManager.getLicenceFromEncryptedData(changed, "Beispiel GmbH", PRODUCT))
    End Sub

    <Fact>
    Public Sub StringComesBackOnlyForTheSameProduct()
        Dim encoded As String = Encoder.encodeString("Geheimer Text", PRODUCT)

        Assert.Equal("Geheimer Text", Encoder.decodeString(encoded, PRODUCT).TrimEnd())
        Assert.NotEqual("Geheimer Text", Encoder.decodeString(encoded, "Anderes Produkt").TrimEnd())
    End Sub

    <Fact>
    Public Sub LicenceFileIsReadBack()
        Dim user As UserData = newUserData("HWKEY-123")
        Dim filename As String = IO.Path.GetTempFileName()
        Try
            LicenceManager.writeLicenceToFile(New Licence("Beispiel GmbH", user, "AB", PRODUCT), filename)

            Dim plain As New UserData()
            Dim licence As Licence = LicenceManager.readLicenceFromFile(filename, plain, PRODUCT)

            Assert.Equal("Beispiel GmbH", licence.getLicensee)
            assertSameUser(user, licence.getUserData)
            Assert.Equal(user.ToString, plain.ToString)
        Finally
            IO.File.Delete(filename)
        End Try
    End Sub

End Class
