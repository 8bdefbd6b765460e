Option Explicit On

''' <summary>
''' Klasse zum Berechnen einer Checksumme
''' </summary>
''' <remarks>
''' Die Klasse Checksumme enthält Funktionen zum Berechnen einer 4-Byte Checksumme aus Strings,
''' Bytearays oder MemoryStreams.
''' </remarks>
Public Class Checksum

    'Implementierte CRC-Methoden
    Private Const METHODADLER32 As Integer = 0 'Verwendet ADLER32-Algorithmus

    'Für ADLER32 benötigte Konstanten
    Private Const ADLER32BASE As Integer = 65521 'Größte 16-Bit Primzahl

    'Fehlermeldungen
    Private Const METHODUNKNOWN As String = "Nichtunterstützte CRC-Methode"

    'Interne Datanfelder
    Private method As Integer

    ''' <summary>
    ''' Neues CheckSummen-Objekt erstellen
    ''' </summary>
    ''' <remarks>
    ''' Erzeugt ein Objekt der Klasse Checksum. Wenn keine weitere Einstellung vorgenommen wird, so wird
    ''' zur Erstellung der Checksumme die ADLER32-Methode verwendet.
    ''' Es ist die CRC-Methode METHODADLER32 eingestellt.
    ''' </remarks>
    Public Sub New()
        MyBase.New()
        method = METHODADLER32
    End Sub

    ''' <summary>
    ''' Methode zur Berechnung der Checksumme einstellen
    ''' </summary>
    ''' <param name="method">Einstellung der Methode: METHODADLER32</param>
    ''' <remarks>
    ''' Mittels dieser Funktion kann festgelegt werden, mit welchem Algorithmus die CRC-Werte berechnet werden sollen.
    ''' Derzeit wird nur die ADLER32-Methode unterstützt, d.h. es kann nur METHODADLER32 als Parameter verwendet werden.
    ''' </remarks>
    Public Sub setCRCMethod(ByVal method As Integer)
        Select Case method
            Case METHODADLER32 'Adler32-Verfahren VERWENDEN

                'Festlegen, daß Adler32 verwendet werden soll.
                Me.method = METHODADLER32

            Case Else

                Throw New Exception(METHODUNKNOWN) 'Bisher nur ADLER32 implementiert!

        End Select
    End Sub

    ''' <summary>
    ''' Berechnung der CRC-Checksumme nach dem ADLER32-Verfahren durchführen
    ''' </summary>
    ''' <param name="buffer">Byteupffer in dem sich die Daten zur CRC-Berechnung befinden</param>
    ''' <param name="lenght">Länge des Bereichs, für der die CRC-Berechnung durchgeführt werden soll</param>
    ''' <returns>Den Integerwert der Checksumme</returns>
    ''' <remarks>Führt die eigentliche Berechnung nach dem ADLER32-Algorithmus durch</remarks>
    Private Function adler32(ByVal buffer() As Byte, Optional ByVal lenght As Integer = 0) As Integer
        'Größe des Buffers ermitteln, wenn lenght nicht gesetzt
        If lenght = 0 Then
            lenght = buffer.Length
        End If

        Dim s1 As Integer = 1
        Dim s2 As Integer

        For i As Integer = 0 To lenght - 1
            s1 = (s1 + buffer(i)) Mod ADLER32BASE
            s2 = (s1 + s2) Mod ADLER32BASE
        Next

        s2 = (s2 << 16) + s1
        adler32 = s2

    End Function

    ''' <summary>
    ''' CRC-Checksumme eines Byte-Buffers berechnen
    ''' </summary>
    ''' <param name="buffer">Byteupffer in dem sich die Daten zur CRC-Berechnung befinden</param>
    ''' <param name="lenght">Länge des Bereichs, für der die CRC-Berechnung durchgeführt werden soll</param>
    ''' <returns>Integer Wert der Checksumme</returns>
    ''' <remarks>
    ''' Diese Funktion berechnet die CRC-Checksumme des übergebenen Byte-Buffers. 
    ''' Es ist zu beachten, daß die Funktion direkt einen Integer-Wert zurückliefert.
    ''' </remarks>
    Public Function getChecksum(ByVal buffer() As Byte, Optional ByVal lenght As Integer = 0) As Integer
        Select Case method
            Case METHODADLER32

                Return adler32(buffer, lenght)

        End Select
    End Function

    ''' <summary>
    ''' CRC-Checksumme eines Strings berechnen
    ''' </summary>
    ''' <param name="str">String, dessen CRC-Checksumme berechnet werden soll</param>
    ''' <returns>Zurückgegeben wird der Integerwert der Checksumme des Strings.</returns>
    ''' <remarks> </remarks>
    Public Function getChecksum(ByVal str As String, Optional ByVal lenght As Integer = 0) As Integer

        Dim l As Integer

        'Bestimmung der CRC-Länge
        If lenght <> 0 And lenght < str.Length Then
            l = lenght
        Else
            l = str.Length
        End If

        'String in Bytearray umwandeln
        Dim buffer() As Byte
        'Nur die gewünschte Länge des Strings umwandeln
        buffer = System.Text.Encoding.Default.GetBytes(str.Substring(0, l))

        'Und nun noch die Checksumme berechnen
        Return getChecksum(buffer, buffer.Length)

    End Function

    ''' <summary>
    ''' CRC-Checksumme eines MemoryStreams mit Binärdaten berechnen
    ''' </summary>
    ''' <param name="memStream">Bezeichner des MemoryStream-Objekts mit den Eingabedaten</param>
    ''' <returns>Checksumme als Integer-Wert</returns>
    ''' <remarks>
    ''' CRC-Checksumme für alle bisherigen Daten im angegebenen MemoryStream (memStream) berechnen.
    ''' Die Daten werden von 0 bis zur aktuellen Position im Stream für die Berechnung herangezogen.
    ''' Die aktuelle Position ist der Wert MemStream.Position
    ''' </remarks>
    Public Function getChecksum(ByVal memStream As System.IO.MemoryStream) As Integer
        Return getChecksum(memStream.GetBuffer, CInt(memStream.Position))
    End Function

End Class
