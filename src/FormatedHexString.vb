Option Explicit On

''' <summary>
''' Konvertierungsfunktionen für formatierte Hex-Daten
''' </summary>
''' <remarks></remarks>
Public Class FormatedHexString

    ''' <summary>
    ''' Konvertierung eines Hex-Strings in ein Byte-Array
    ''' </summary>
    ''' <param name="formatedString">Hex-String (xx xx xx xx)</param>
    ''' <returns>null-Terminiertes Byte-Array</returns>
    ''' <remarks>
    ''' Wandelt einen mit Leerzeichen formatierten Hexdump in ein Byte-Array um.
    ''' </remarks>
    Public Shared Function FormatedString2ByteArray(ByVal formatedString As String) As Byte()

        formatedString = formatedString.Replace(vbCrLf, " ")
        formatedString = formatedString.Replace(vbLf, " ")

        Do While (formatedString.IndexOf("  ") >= 0)
            formatedString = formatedString.Replace("  ", " ")
        Loop

        formatedString = formatedString.Trim()

        Dim result() As String
        result = formatedString.Split(" ".ToCharArray())

        Dim bytes(0 To result.Length - 1) As Byte

        For i As Integer = 0 To result.Length - 1
            Try
                bytes(i) = Convert.ToByte(result(i).Trim(), 16)
            Catch ex As Exception
                bytes(i) = 0
            End Try
        Next i

        'Daten und Länge zurückgeben
        FormatedString2ByteArray = bytes


    End Function

    ''' <summary>
    ''' Konvertierung eines Byte-Arrays in einen Hex-String
    ''' </summary>
    ''' <param name="bytes">null-Terminiertes Byte_Array</param>
    ''' <returns>Hex-String (xx xx xx xx)</returns>
    ''' <remarks>
    ''' Wandelt ein Byte-Array in einne Mit Leerzeichen formatierten Hexdump um.
    ''' </remarks>
    Public Shared Function ByteArray2FormatedString(ByVal bytes() As Byte, Optional ByVal lineCount As Integer = 0) As String
        Dim tempString As String

        tempString = ""

        For i As Integer = 0 To bytes.Length - 1

            If i > 0 And lineCount > 0 Then
                If (i Mod lineCount = 0) Then
                    tempString = tempString & vbCrLf
                End If
            End If

            If (Hex(bytes(i))).Length = 1 Then
                tempString = tempString & "0" & Hex(bytes(i)) & " "
            Else
                tempString = tempString & Hex(bytes(i)) & " "
            End If

        Next

        ByteArray2FormatedString = tempString.Trim()

    End Function

    Public Shared Function String2FormatedString(ByVal str As String, Optional ByVal lineCount As Integer = 0) As String

        Dim data(0 To str.Length - 1) As Byte

        For i As Integer = 0 To str.Length - 1
            data(i) = CByte(Asc(str.Chars(i)))
        Next


        Return ByteArray2FormatedString(data, lineCount)


    End Function


End Class
