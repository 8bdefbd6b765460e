Option Explicit On

''' <summary>
''' Beispiel: der Teil eines Produktes, der die Lizenzierung aufruft
''' </summary>
Module Example

    'Demokennwort, das die Produkte übergeben
    Private Const DEMO_PWD As String = "teamVN_1"
    'Erlaubte Demotage
    Private Const DEMODAYS As Integer = 30

    ''' <summary>
    ''' Lizenzstatus prüfen, Demo starten, Lizenz schreiben und Hardwareschlüssel prüfen
    ''' </summary>
    ''' <param name="args">Produktbeschreibung, Lizenznehmer, Pfad der Lizenzdatei</param>
    Sub Main(ByVal args() As String)
        If args.Length < 3 Then
            Console.WriteLine("Aufruf: Example.exe <Produkt> <Lizenznehmer> <Lizenzdatei>")
            Return
        End If

        Dim product As String = args(0)
        Dim licensee As String = args(1)
        Dim filename As String = args(2)

        '1. Lizenzstatus, beim ersten Start Demobetrieb starten
        Dim restTage As Integer
        Dim state As LicenceManager.enumRegState = LicenceManager.checkLicenceState(DEMO_PWD, product, DEMODAYS)
        Console.WriteLine("Status: " & state.ToString)
        If state = LicenceManager.enumRegState.FIRSTSTART Then
            LicenceManager.startDemoMode(product)
            state = LicenceManager.checkLicenceState(DEMO_PWD, product, DEMODAYS, , restTage)
            Console.WriteLine("Status: " & state.ToString & ", Demotage übrig: " & restTage)
        End If

        '2. Lizenz in Datei schreiben, zurücklesen und in die Registry schreiben
        Dim user As New UserData()
        user.setCompanyName(licensee)
        user.setUserHardwareKey(LicenceManager.HARDWAREKEY_CONST)
        LicenceManager.writeLicenceToFile(New Licence(licensee, user, "", product), filename)

        Dim licence As Licence = LicenceManager.readLicenceFromFile(filename, New UserData(), product)
        LicenceManager.writeLicenceToReg(licence, "")

        Dim returnLicensee As String = ""
        state = LicenceManager.checkLicenceState(DEMO_PWD, product, DEMODAYS, returnLicensee)
        Console.WriteLine("Status: " & state.ToString & ", Lizenznehmer: " & returnLicensee)

        '3. Hardwareschlüssel dieses Rechners
        Dim key As String = HardwareInfo.generateHardwareKey()
        Dim errorInfo As String = ""
        Console.WriteLine("Hardwareschlüssel: " & key & ", akzeptiert: " & HardwareInfo.checkHardwareKey(key, errorInfo).ToString)
    End Sub

End Module
