Option Explicit On

Imports System.IO

''' <summary>
''' Encoder-Klasse zum Verschlüsseln von Datenobjekten
''' </summary>
''' <remarks>
''' Diese Klasse enthält verschiedene statische Funktionen zum Verschlüsseln von String- und Lizenzdaten.
''' </remarks>
Public Class Encoder

    ''' <summary>
    ''' Encoderfunktion zum Erschlüsseln von Lizenzdaten
    ''' </summary>
    ''' <param name="licenceData">Objekt mit den Lizenzdaten</param>
    ''' <returns>Verschlüsselte Lizenzdaten als Textstring</returns>
    ''' <remarks>
    ''' Die Funktion erzeugt einen Verschlüsselten String auf Basis des übergebenen Lizenz-Objekts. Beim
    ''' Erzeugen der Daten wird auch ein Produktcode beachtet. Die zu verschlüsselnden Daten enthalten die 
    ''' Objekte LICENSEE und UserData. Die Funktion encode erzeugt daraus unter Verwendung eines Passwortes die
    ''' verschlüsselten Daten. 
    ''' Das Passwort wird aus dem Productcode generiert. Die Algorithmen dazu sind speziell für die 
    ''' Verwendung in der Lizenzierung vorgesehen.
    ''' </remarks>
    Public Shared Function encode(ByVal licenceData As Licence) As String
        Dim userDataText As String

        ''Alle Infos in eine Objekte kopiern''''''''''''''''''''
        userDataText = licenceData.getUserData.ToString
        Dim userKey As String
        userKey = licenceData.getUserData.getUserHardwareKey
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


        ''Checksumme zur Fehlererkennung'''''''''''''''''''''''''''''''''''''''''''
        'ChecksumObjekt instantiieren
        Dim chk As New Checksum
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        'String in den Memorystream schaufeln und eine CRC-Summe oben auf'schreiben
        Dim memStream As New System.IO.MemoryStream
        writeStringToMemStream(memStream, userDataText)

        For i As Integer = 0 To Math.Max(0, 210 - CInt(memStream.Position)) - 1
            memStream.WriteByte(CByte(Asc("0")))
        Next i

        writeIntegerToMemStream(memStream, chk.getChecksum(memStream)) 'Checksumme darstellen
        writeStringToMemStream(memStream, userKey) 'Hardwareschlüssel
        writeStringToMemStream(memStream, licenceData.getUserBuffer) 'Zwei Zeichen Software-Puffer

        'Produktinfo instantiieren
        Dim productInfo As New ProductInfo(licenceData.getProductDescription)

        ''Daten verschlüsseln'''''''''''''''''''''''''''''
        Dim password As String = generatePassword(productInfo.getProductCode, chk.getChecksum(licenceData.getLicensee.Trim.ToUpper, 0))
        Dim encryptedData() As Byte
        encryptedData = Crypt.Encrypt(memStream.ToArray, password)
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        'Daten nach der Verschlüsselung in Memorystream schreiben
        memStream.Seek(0, SeekOrigin.Begin)
        memStream.Write(encryptedData, 0, encryptedData.Length)

        'Sonstige Daten in Memorystream schreiben
        Dim rnd As New Random
        writeIntegerToMemStream(memStream, rnd.Next) 'Zufallszahl (macht Output jedesmal verschieden)
        writeIntegerToMemStream(memStream, productInfo.getProductCode) 'Produktcode
        'Checksumme über alle Daten berechnen und schreiben
        writeIntegerToMemStream(memStream, chk.getChecksum(memStream))

        'Daten als formated Hex-String liefern'''''''''
        Dim data() As Byte = memStream.GetBuffer
        ReDim Preserve data(CInt(memStream.Position) - 1)
        Return FormatedHexString.ByteArray2FormatedString(data, 16)


    End Function

    ''' <summary>
    ''' Dekodierung von verschlüsselten Lizenzdaten
    ''' </summary>
    ''' <param name="encryptedData">String mit den verschlüsselten Daten</param>
    ''' <param name="licensee">Lizenznehmer: Wird als Name für die Lizenz verwendet. Wichtig: Kleine und große Buchstaben ebenfalls beachten!</param>
    ''' <param name="productDescription">Produkt-Bezeichnung zur Bestimmung des geforderten Produkt-Codes</param>
    ''' <returns>Zurückgegeben wird ein Lizenz-Objekt falls die Verschlüsselung erfolgreich abgeschlossen werden konnte</returns>
    ''' <remarks>
    ''' Die Funktion erzeugt unter Berücksichtigung der übergebenen Parameter ein Lizenz-Objekt, falls die verschlüsselten Daten
    ''' dekodiert und geprüft werden können. Als Priorität wird innerhalb der Funktion folgendes Vorgehen gefordert:
    ''' 1. Die Checksumme der übergebenen Daten muss überprüft werden, bevor irgendwelche weiteren Operationen ausgeführt werden.
    ''' 2. Nach der Prüfung der Checksumme ist der Produktcode der übergebenen Daten abzuprüfen.
    ''' 3. Nur wenn Checksumme und Produkcode gültig sind, wird weiter mit der Dekodierung fortgefahren.
    ''' 4. Als Letzte Operation ist die interne Checksumme noch zu prüfen.
    ''' 
    ''' Die Funktion geht bei Ausführung von einer korrekt gesetzten Systemzeit aus. Wird hier Manipuliert, ist eine erfolgreiche Dekodierung nicht sichergestellt.
    ''' </remarks>
    Public Shared Function decode(ByVal encryptedData As String, ByVal licensee As String, ByVal productDescription As String) As Licence

        Dim result As Licence

        LicenceManager.iERROR = 0

        Try
            Dim strLicensee As String
            Dim licenceInfo As New UserData
            Dim chk As New Checksum()

            Dim codeNoSpaces() As Byte = FormatedHexString.FormatedString2ByteArray(encryptedData)

            Dim returnValue As Integer
            returnValue = byteArrayToInteger(codeNoSpaces, codeNoSpaces.Length - 4)
            '###########################################################
            'Checksumme prüfen
            Dim ms As New MemoryStream
            For i = 0 To codeNoSpaces.Length - 1 - 4
                ms.WriteByte(codeNoSpaces(i))
            Next

            If chk.getChecksum(ms) <> returnValue Then
                LicenceManager.iERROR = 1001
                Throw New Exception("Data: Äußere Checksum ist defekt!")
            End If
            'Prüfsumme entfernen
            ReDim Preserve codeNoSpaces(codeNoSpaces.Length - 5)
            '##########################################################
            'Produktcode prüfen

            Dim productCode As Integer

            productCode = byteArrayToInteger(codeNoSpaces, codeNoSpaces.Length - 4)

            'Produktcode richtig
            Dim productInfo As New ProductInfo(productDescription)

            If productInfo.getProductCode = 0 Then
                LicenceManager.iERROR = 1002
                Throw New Exception("Data: Ungültiger Produkt-Code!")
            End If

            'Abgleich mit productCode aus Daten
            If productCode <> productInfo.getProductCode Then
                LicenceManager.iERROR = 1003
                Throw New Exception("Data: Falscher Produkt-Code!")
            End If

            Dim seriennummerTmp As Integer
            seriennummerTmp = byteArrayToInteger(codeNoSpaces, codeNoSpaces.Length - 8)

            ReDim Preserve codeNoSpaces(codeNoSpaces.Length - 9)

            '##########################################################
            'Weitermachen wenn gültiger Produktcode

            Dim codeDecrypted() As Byte = Crypt.Decrypt(codeNoSpaces, generatePassword(productCode, chk.getChecksum(licensee.Trim.ToUpper, 0)))


            'Bis zum Terminal-Char parsen
            strLicensee = bytesToString(codeDecrypted, codeDecrypted.Length - 2, 0)
            ReDim Preserve codeDecrypted(codeDecrypted.Length - 3)

            licenceInfo.setUserHardwareKey(bytesToString(codeDecrypted, codeDecrypted.Length - 40))
            ReDim Preserve codeDecrypted(codeDecrypted.Length - 41)

            returnValue = byteArrayToInteger(codeDecrypted, codeDecrypted.Length - 4)
            ReDim Preserve codeDecrypted(codeDecrypted.Length - 5)

            '###########################################################
            'Checksumme der übergebenen Daten berechnen und prüfen
            ms = New MemoryStream
            For i = 0 To codeDecrypted.Length - 1
                ms.WriteByte(codeDecrypted(i))
            Next

            If chk.getChecksum(ms) <> returnValue Then
                LicenceManager.iERROR = 1004
                Throw New Exception("Data: Innere Checksum defekt")
            End If

            '##########################################'


            licenceInfo.setUserData(bytesToString(codeDecrypted))

            result = New Licence(licensee, licenceInfo, strLicensee, productDescription)


        Catch ex As Exception
            If LicenceManager.iERROR = 0 Then
                LicenceManager.iERROR = 1005
            End If
            Throw New Exception("Runtime-Error decode")

        End Try

        decode = result

    End Function

    ''' <summary>
    ''' Integerwert in einen MemoryStream schreiben
    ''' </summary>
    ''' <param name="memStream">Bezeichner des MemoryStream-Objekts, in welches geschrieben werden soll</param>
    ''' <param name="data">Zu schreibender Integerwert</param>
    ''' <remarks>
    ''' Die Funktion schreibt den übergebenen Integer-Wert (data) in den Memorystream (memstream). Es werden
    ''' 4 Bytes geschrieben. Vor dem Schreibvorgang wird die Position im Stream nicht verändert. Es wird der 
    ''' Wert direkt hinter dem letzten Schriebvorgang geschrieben. Der Parameter memstream wird als Referenzparameter
    ''' übergeben, so daß die aufrufende Routine den geschriebenen Stream erhält.
    ''' </remarks>
    Private Shared Sub writeIntegerToMemStream(ByRef memStream As MemoryStream, ByVal data As Integer)
        Dim buffer As Byte() = integerToByteArray(data)
        For i As Integer = 0 To 3
            memStream.WriteByte(buffer(i))
        Next i
    End Sub

    ''' <summary>
    ''' String in einen MemoryStream schreiben
    ''' </summary>
    ''' <param name="memStream">Bezeichner des MemoryStream-Objekts, in welches geschrieben werden soll</param>
    ''' <param name="data">Zu schreibender String</param>
    ''' <remarks>
    ''' Die Funktion schreibt den übergebenen String (data) in den Memorystream (memstream). Es 
    ''' werden alle Bytes des Strings (Encoding.Default) geschrieben. Vor dem Schreibvorgang wird die Position im Stream nicht verändert.
    ''' Es wird der Wert direkt hinter dem letzten Schreibvorgang geschrieben. 
    ''' Der Parameter memstream wird als Referenzparameter
    ''' übergeben, so daß die aufrufende Routine den geschriebenen Stream erhält.
    ''' </remarks>
    Private Shared Sub writeStringToMemStream(ByRef memStream As MemoryStream, ByVal data As String)
        Dim buffer() As Byte

        buffer = System.Text.Encoding.Default.GetBytes(data)

        For i = 0 To buffer.Length - 1
            memStream.WriteByte(buffer(i))
        Next

    End Sub

    ''' <summary>
    ''' Byte-Array in String konvertieren
    ''' </summary>
    ''' <param name="bytes">Byte-Array, das in einen String konvertiert werden soll</param>
    ''' <param name="offset">Offset im Byte-Array, ab dem konvertiert werden soll</param>
    ''' <param name="length">Länge, die konvertiert werden soll</param>
    ''' <returns>Liefert die konvertierten Daten als Text-String (variable Zeichenlänge, 1 Zeichen pro Byte im Byte-Array)</returns>
    ''' <remarks>
    ''' Konvertiert das übergebene Byte-Array bytes in einen (variablen) Text-String, der als Rückgabeparameter
    ''' übergeben wird. Im Standard wird das Byte-Array von vorne bis zum Ende konvertiert. Wenn die optionalen Parameter
    ''' length und offset angegeben werden, so wird abhängig von diesen Parametern konvertiert. Der Parameter offset gibt an,
    ''' ab welchem Offset die Konvertierung beginnen soll. Der Parameter length gibt die Länge der Eingangsdaten für die 
    ''' Konvertierung an.
    ''' </remarks>
    Private Shared Function bytesToString(ByVal bytes() As Byte, Optional ByVal offset As Integer = 0, Optional ByVal length As Integer = 0) As String
        If Not (length > 0 And length < bytes.Length) Then
            length = bytes.Length
        End If

        If Not (offset > 0 And offset < bytes.Length) Then
            offset = 0
        End If

        Dim tmpStr As String
        Try
            tmpStr = System.Text.Encoding.Default.GetString(bytes, offset, length - offset)
        Catch ex As Exception
            tmpStr = "".PadRight(length - offset)
        End Try

        bytesToString = tmpStr
    End Function

    ''' <summary>
    ''' Konvertierung eines Short-Wertes in ein 3-Byte Array
    ''' </summary>
    ''' <param name="value">Short-Wert (2 Bytes: -32768..32767)</param>
    ''' <returns>Den Wert als 3-Byte-Array zurückgeben (letztes Byte immer 0)</returns>
    ''' <remarks>Diese Funktion konvertiert den als Short-Wert übergebenen Parameter in ein 3-Byte Array, wobei 
    ''' das 3. Byte (Index=2) im Array mit 0 belegt wird.</remarks>
    Private Shared Function shortToByteArray(ByVal value As Short) As Byte()
        Return New Byte(2) {CByte(&HFF And value), CByte(&HFF And CShort(value >> 8)), 0}
    End Function

    ''' <summary>
    ''' Konvertierung eines 4-Byte Arrays in einen Integer
    ''' </summary>
    ''' <param name="bytes">Byte-Array, das konvertiert werden soll</param>
    ''' <param name="offset">Offset ab dem die Daten konvertiert werden sollen</param>
    ''' <returns>Integer Wert(4 Byte)</returns>
    ''' <remarks>
    ''' Die Daten im als Parameter übergebenen Byte-Array (bytes) werden ab Position Offset als 4-Byte
    ''' Integer-Wert interpretiert und als Rückgabeparameter zurückgegeben. Der Offset kann optional
    ''' übergeben werden. Wird er nicht übergeben, so erfolgt die Umwandlung im Standard ab der Position 0 des
    ''' Byte-Arrays.
    ''' 
    ''' Das höchstwertige Byte (MSB) steht vorne im Array.
    ''' </remarks>
    Private Shared Function byteArrayToInteger(ByVal bytes() As Byte, Optional ByVal offset As Integer = 0) As Integer
        byteArrayToInteger = &H0 + (CInt(bytes(offset)) << 24) + (CInt(bytes(offset + 1)) << 16) + (CInt(bytes(offset + 2)) << 8) + bytes(offset + 3)
    End Function

    ''' <summary>
    ''' Konvertierung eines Integers in ein 4-Byte-Array
    ''' </summary>
    ''' <param name="value">Integer-Wert, der konvertiert werden soll</param>
    ''' <returns>4-Byte-Array</returns>
    ''' <remarks>
    ''' 
    ''' Diese Funktion konvertiert einen Integer-Wert (4-Byte) in ein Array von 4-Bytes.
    ''' Hierzu wird ganz links im Array das MSB (MOST SIGNIFICANT BYTE) abgelegt und ganz rechts 
    ''' das LSB (LEAST SIGNIFICANT BYTE).
    ''' </remarks>
    Private Shared Function integerToByteArray(ByVal value As Integer) As Byte()
        integerToByteArray = New Byte() {CByte(&HFF And (value >> 24)), CByte(&HFF And (value >> 16)), CByte(&HFF And (value >> 8)), CByte(&HFF And value)}
    End Function

    ''' <summary>
    ''' Generierung des Passwortes zur Ver- und Entschlüsselung der Daten
    ''' </summary>
    ''' <param name="productCode">Produktcode zur Berücksichtigung innerhalb des Passwortes</param>
    ''' <param name="chkSum">CRC-Werte als Integer-Wert (wird auch berücksichtigt)</param>
    ''' <returns>Passwort als String</returns>
    ''' <remarks>
    ''' Die Funktion setzt ein Passwort auf Basis der übergebenen Parameter zusammen. Als Paramter werden
    ''' der Produktcode und ein Integer-Wert CheckSum (Checksumme über die Daten) übergegeben. Die Funktion liefert
    ''' als Rückgabewert einen String, der als Passwort für die Ent-Verschlüsselung dient. Je eine Ent- und Verschlüsselung
    ''' muss mit dem selben Passwort arbeiten. Ein Fehler in einem Parameter oder auch der Wechsel eines oder mehrerer Parameter
    ''' führt zu einer inkorrekten Dekodierung der übergebenen Daten.
    ''' </remarks>
    Private Shared Function generatePassword(ByVal productCode As Integer, ByVal chkSum As Integer) As String
        Dim res As String = "Herzlichen Glückwunsch" & FormatedHexString.ByteArray2FormatedString(integerToByteArray(productCode), 0) _
                                 & FormatedHexString.ByteArray2FormatedString(integerToByteArray(chkSum), 0)
        Return res
    End Function

    ''' <summary>
    ''' Verschlüsselung beliebiger Textdaten
    ''' </summary>
    ''' <param name="inputData">Nativer String, der verschlüsselt werden soll (wird als AES-Stream geliefert)</param>
    ''' <param name="productDescription">Produktbeschreibung für die Lizensierung (muss mit enthalten sein)</param>
    ''' <returns>Liefert die verschlüsselten Daten als String</returns>
    ''' <remarks>
    ''' Mit dieser Funktion als Parameter übergebene Daten (InputData) verschlüsseln. Es wird mit dem als Parameter
    ''' übergebenen Produktcode eine Konsistenzprüfung durchgeführt. Wenn hier ein Fehler festgestellt wird, so wird
    ''' das entstehende verschlüsselte Ergebnis vorher schon als Falsch ausgewiesen. 
    ''' Es wird ein String mit den verschlüsselten Textdaten als Rückgabeparameter geliefert, der dann weiter verwendet
    ''' bzw. abgespeichert werden kann. (Verschlüsselt im AES-128 Verfahren). Als Padding wird Blankdaten verwendet.
    ''' </remarks>
    Public Shared Function encodeString(ByVal inputData As String, ByVal productDescription As String) As String
        Dim cryptText As String

        Try
            Dim ms As New MemoryStream()
            writeStringToMemStream(ms, inputData)

            'Checken ob temp eine durch 16 teilbare Zahl ist!!! Wenn nicht Leerzeichen anhängen
            Dim uebrig As Integer
            uebrig = CInt(ms.Position) Mod 16
            uebrig = 16 - uebrig
            If uebrig <> 0 Then
                For i As Integer = 0 To uebrig - 1
                    ms.WriteByte(CByte(Asc(" ")))
                Next

            End If

            Dim productInfo As New ProductInfo(productDescription)

            Dim password As String
            password = generatePassword(productInfo.getProductCode, &H34BD5A)

            Dim encryptedData() As Byte
            encryptedData = Crypt.Encrypt(ms.ToArray, password)

            ms.Seek(0, SeekOrigin.Begin)
            ms.Write(encryptedData, 0, encryptedData.Length)
            Dim data() As Byte = ms.GetBuffer
            ReDim Preserve data(CInt(ms.Position) - 1)
            cryptText = FormatedHexString.ByteArray2FormatedString(data, 16)
        Catch ex As Exception
            cryptText = ""
        End Try

        Return cryptText

    End Function

    ''' <summary>
    ''' Entschlüsseln von Textdaten
    ''' </summary>
    ''' <param name="inputData">String mit den verschlüsselten Daten, die entschlüsselt werden sollen. (Im AES-128 Verfahren)</param>
    ''' <param name="productDescription">String zur Beschreibung des Produktes. Wird für die Dekodierung als Konsistenzwert benötigt.</param>
    ''' <returns>Gibt einen String mit den entschlüsselten Daten zurück. Im Fehlerfall wird ein leerer String zurückgegeben.</returns>
    ''' <remarks>
    ''' Die Funktion entschlüsselt die übergebenen Daten (im AES-128 Verfahren)
    ''' </remarks>
    Public Shared Function decodeString(ByVal inputData As String, ByVal productDescription As String) As String

        Dim plainText As String
        Try

            Dim data() As Byte = FormatedHexString.FormatedString2ByteArray(inputData)
            Dim productInfo As New ProductInfo(productDescription)

            plainText = bytesToString(Crypt.Decrypt(data, generatePassword(productInfo.getProductCode, &H34BD5A)), 0)

        Catch ex As Exception

            plainText = ""

        End Try

        decodeString = plainText

    End Function


End Class
