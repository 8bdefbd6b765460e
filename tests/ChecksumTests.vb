''' <summary>
''' Checks that the string, byte-array and stream overloads of getChecksum agree on one fixed value,
''' that a length argument limits the bytes summed, and that an unsupported method is rejected.
''' </summary>
Public Class ChecksumTests

    <Fact>
    Public Sub AdlerOfWikipediaIsKnownValue()
        Dim chk As New Checksum()
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("Wikipedia")
        Dim ms As New IO.MemoryStream()
        ' Write leaves the stream positioned at its end, so the third assertion expects the stream
        ' overload to sum the whole content anyway.
        ms.Write(bytes, 0, bytes.Length)

        Assert.Equal(&H11E60398, chk.getChecksum("Wikipedia", 0))
        Assert.Equal(&H11E60398, chk.getChecksum(bytes))
        Assert.Equal(&H11E60398, chk.getChecksum(ms))
    End Sub

    <Fact>
    Public Sub LengthCountsBytesOfTheRequestedPart()
        Dim chk As New Checksum()
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("Wikipedia")

        Assert.Equal(&H11E60398, chk.getChecksum(bytes, bytes.Length))
        ' Length 9 cuts off the "!", so only "Wikipedia" is summed.
        Assert.Equal(&H11E60398, chk.getChecksum("Wikipedia!", 9))
        Assert.Equal(chk.getChecksum(System.Text.Encoding.Default.GetBytes("Jürgen")), chk.getChecksum("Jürgen", 0))
    End Sub

    <Fact>
    Public Sub UnknownMethodThrows()
        Assert.ThrowsAny(Of Exception)(Sub() Call New Checksum().setCRCMethod(1))
    End Sub

End Class
