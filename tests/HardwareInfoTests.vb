''' <summary>
''' Checks that this machine's hardware key is reproducible and accepted, that a padded firm code
''' passes, and that an altered key is refused naming the changed position.
''' </summary>
Public Class HardwareInfoTests

    <Fact>
    Public Sub MachineKeyIsStableAndAccepted()
        Dim errorInfo As String = Nothing
        Dim key As String = HardwareInfo.generateHardwareKey()

        Assert.Equal(key, HardwareInfo.generateHardwareKey())
        Assert.InRange(key.Length, 1, 40)
        Assert.True(HardwareInfo.checkHardwareKey(key, errorInfo))
        Assert.Equal("", errorInfo)
    End Sub

    <Fact>
    Public Sub FirmCodeIsAccepted()
        Assert.True(HardwareInfo.checkHardwareKey("0X1X2XFIRMA".PadRight(40), ""))
    End Sub

    <Fact>
    Public Sub ChangedKeyIsRefusedAtItsPosition()
        Dim errorInfo As String = Nothing
        Dim key As String = HardwareInfo.generateHardwareKey()
        ' Puts A at index 5, or B if it already is A, so the key always changes there.
        Dim changed As String = key.Substring(0, 5) & If(key(5) = "A"c, "B", "A") & key.Substring(6)

        Assert.False(HardwareInfo.checkHardwareKey(changed, errorInfo))
        Assert.Contains("Position 5", errorInfo)
    End Sub

End Class
