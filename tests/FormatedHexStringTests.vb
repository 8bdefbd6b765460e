''' <summary>
''' Round-trips bytes through the line-wrapped hex text form.
''' </summary>
Public Class FormatedHexStringTests

    <Fact>
    Public Sub BytesRoundTripThroughFormatedLines()
        Dim bytes() As Byte = {&HA, &HFF, &H0, &H7F, &H10}

        Dim text As String = FormatedHexString.ByteArray2FormatedString(bytes, 2)

        Assert.Equal("0A FF " & vbCrLf & "00 7F " & vbCrLf & "10", text)
        ' Doubled spaces and a trailing line feed must still parse back to the original bytes.
        Assert.Equal(bytes, FormatedHexString.FormatedString2ByteArray(text.Replace(" ", "  ") & vbLf))
    End Sub

End Class
