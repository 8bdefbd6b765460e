Imports TEAM_RegCore.Checksum

''' <summary>
''' Funktionen zur Ermittlung und Überprüfung eines Hardwareschlüssels.
''' </summary>
''' <remarks></remarks>
Public Class HardwareInfo

    ''' <summary>
    ''' Firmencode: hardwareunabhängiger Schlüssel
    ''' </summary>
    ''' <remarks></remarks>
    Private Const HARDWARECODE_FIRMA As String = "0X1X2XFIRMA"
    Private Const STANDARDVOLUME As String = "C"

    ''' <summary>
    ''' Seriennummer einer Partition bestimmen.
    ''' </summary>
    ''' <param name="driveLetter">Laufwerksbuchstabe der Partition</param>
    ''' <returns>Seriennummer als String</returns>
    ''' <remarks>
    ''' Die Funktion ermittelt die Seriennummer der Standardpartition (Systempartition) und 
    ''' liefert diese als Resultat (String) zurück.
    ''' Es muß eine Partition als Parameter übergeben werden. Wenn ein leerer String übergeben wird,
    ''' so wird die Systempartition verwendet.
    ''' </remarks>
    Private Shared Function getVolumeSerial(ByVal driveLetter As String) As String

        If ((driveLetter.Equals("")) OrElse (driveLetter Is Nothing)) Then

            Try
                Dim folder As String = Environment.GetFolderPath _
                                        (Environment.SpecialFolder.System)
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(folder)

                driveLetter = folder.Substring(0, 1)

            Catch ex As Exception

                driveLetter = ""

            End Try
        End If

        If driveLetter.Equals("") Then
            'In diesem Fall irgendeine andere Partition zuweisen
            For Each d As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives()
                If d.DriveType = IO.DriveType.Fixed Then
                    driveLetter = d.Name.Substring(0, 1)
                    Exit For
                End If
            Next

        End If

        If driveLetter.Equals("") Then
            driveLetter = STANDARDVOLUME
        End If

        'Seriennummer zurückgeben.
        Dim querystring As String = "win32_logicaldisk.deviceid='" + driveLetter + ":'"
        Dim disk As New System.Management.ManagementObject(querystring)
        disk.Get()
        Dim VolumSerialtext As String = disk("VolumeSerialNumber").ToString

        Return VolumSerialtext

    End Function

    ''' <summary>
    ''' Hardwareschlüssel bestimmt den Namen des Computers
    ''' </summary>
    ''' <returns>Name des Computers</returns>
    ''' <remarks>Die Funktion setzt den Computernamen in der Funktion generateHardwareKey ein.
    ''' Damit ist die Lizenz an die Computerhardware gekoppelt.</remarks>
    Private Shared Function getComputerName() As String
        Return Environment.MachineName
    End Function


    ''' <summary>
    ''' Hardwarekey generieren
    ''' </summary>
    ''' <returns>Hardwareschlüssel als String (40 Zeichen)</returns>
    ''' <remarks>
    ''' Die Funktion generiert einen Hardwareschlüssel, der sich aus den Komponenten Seriennummer der 
    ''' Standardpartition, dem Computernamen, etc. zusammensetzt.
    ''' </remarks>
    Public Shared Function generateHardwareKey() As String
        'Erster Teil Hardwareschlüssel Seriennummer
        Dim SerienNummer As String
        SerienNummer = getVolumeSerial("")

        'Maximal 10 Zeichen der Seriennr herziehen
        If SerienNummer.Length > 10 Then
            SerienNummer = SerienNummer.Substring(0, 10)
        End If

        'zweiter Teil Hardwareschlüssel Computername
        SerienNummer = SerienNummer + getComputerName()

        If SerienNummer.Length > 16 Then
            SerienNummer = SerienNummer.Substring(0, 16)
        ElseIf SerienNummer.Length < 16 Then
            SerienNummer = SerienNummer.PadRight(16)
        End If

        'Dritter Teil Hardwareschlüssel CheckSum
        Dim iCheckSum As Integer
        iCheckSum = New Checksum().getChecksum(getVolumeSerial("") + getComputerName, 0)

        SerienNummer = SerienNummer + Chr(&HFF And iCheckSum)

        SerienNummer = SerienNummer + Chr(&HFF And (iCheckSum >> 8))

        SerienNummer = SerienNummer + Chr(&HFF And (iCheckSum >> 16))

        SerienNummer = SerienNummer + Chr(&HFF And (iCheckSum >> 24))

        ' "berüchtigte" Base64 Kodierung
        SerienNummer = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(SerienNummer))

        'Base64Kodierung auf max. 40 Zeichen
        If SerienNummer.Length > 40 Then
            SerienNummer = SerienNummer.Substring(0, 40)
        End If

        Return SerienNummer

    End Function

    ''' <summary>
    ''' Überprüfung eines Hardwareschlüssels
    ''' </summary>
    ''' <param name="userKey">Hardwareschlüssel, der überprüft werden soll</param>
    ''' <param name="strErrorInfo">Zusatzinformationen: Wird gefüllt, wenn false zurückgegeben wird.</param>
    ''' <returns>true, wenn der Schlüssel korrekt ist, ansonsten false.</returns>
    ''' <remarks>
    ''' Die Funktion überprüft den als Parameter übergebenen Schlüssel darauf, ob dieser zur Hardware passt.
    ''' Ausserdem werden sogenannte FIRMENCODES (Hardwareschlüssel) überprüft, die unabhängig von der Hardware sind.
    ''' Diese Funktion wird bei der Dekodierung von Daten für die Berechtigung geprüft.
    ''' </remarks>
    Public Shared Function checkHardwareKey(ByVal userKey As String, ByRef strErrorInfo As String) As Boolean

        'Fak. Kalk: Damit man Lizenzen nicht tauschen kann, zudem extra Firmencode.
        Dim userCode As String

        strErrorInfo = ""

        userCode = generateHardwareKey()

        Dim result As Boolean

        'FirmenCodeCheck
        If userKey.TrimEnd() = HARDWARECODE_FIRMA Then
            result = True
            Return result
        End If

        strErrorInfo = "[" + userKey + "] <> [" + userCode + "]"

        Dim j As Integer
        Dim arr1() As Byte = System.Text.Encoding.Default.GetBytes(userKey)
        Dim arr2() As Byte = System.Text.Encoding.Default.GetBytes(userCode)

        For j = 0 To arr2.GetUpperBound(0)

            If arr1(j) = 0 Or arr2(j) = 0 Then
                Exit For
            End If

            If arr1(j) <> arr2(j) Then
                strErrorInfo = strErrorInfo + vbCrLf + "Position " + (j).ToString
                result = False
                Return result
            End If
        Next

        If j < 10 And j < arr2.GetUpperBound(0) Then
            strErrorInfo = strErrorInfo + vbCrLf + "Position " + (j).ToString
            result = False
            Return result
        Else
            strErrorInfo = ""
            result = True
            Return result
        End If

    End Function

End Class
