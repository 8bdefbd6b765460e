Option Explicit On

Imports Microsoft.Win32
Imports System.Text


''' <summary>
''' Verwaltungsklasse für Lizenzmanagement
''' </summary>
''' <remarks>
''' Diese Klasse beinhaltet die Verwaltung aller Lizenzdaten. Hierzu gehört:
''' - Verwaltung der Lizenzdaten in der Registry
''' - Verwaltung der Lizenzdaten in ein Datanfile (User-File)
''' - Anlegen und Löschen von Lizenzdaten
''' </remarks>
Public Class LicenceManager
    ''' <summary>
    ''' Privates Demokennwort: Wird nicht nach aussen weitergegeben. GroSS und kleinschreibung gehen nicht!
    ''' </summary>
    ''' <remarks></remarks>
    Private Const GENERAL_PWD As String = "teamVN_1"

    ''' <summary>
    ''' Statischer Hardware-Schlüssel.
    ''' </summary>
    ''' <remarks>
    ''' Es gibt Firmencode-Schlüssel. Diese sind Produkt bezogen. Firmenschlüssel sind
    ''' ESSENTIELL kurz und effizient.
    ''' </remarks>
    Public Const HARDWAREKEY_CONST As String = "BBBEA002-1A1F-49CB-AA1F-7A5634C184EA-EF4"

    ''' <summary>
    ''' Registry-Schlüssel, unter dem die Lizenzdaten abgelegt werden.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const REGKEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\WelriLia\NetworkEmulator"

    ''' <summary>
    ''' Registry-Value in dem der verschlüsselte Lizenznehmer gespeichert wird.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const REG_VALUENAME_LICENSEE As String = "LicAddress"

    ''' <summary>
    ''' Registry-Value in dem die verschlüsselten Lizenzdaten gespeichert werden.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const REG_VALUENAME_USERDATA As String = "InfAddress"

    ''' <summary>
    ''' Konstante: Wird gesetzt, wenn noch keine Lizenz vorhanden ist.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const DEMOLICENCE As String = "8AD5B6BD-2A75-4E27-A903-D95397F07305"

    ''' <summary>
    ''' Fehlercode der letzten Dekodierung.
    ''' </summary>
    ''' <remarks>
    ''' Erweiterung der Fehlerlistung um iERROR.
    ''' Bei verschiedenen Bedingungen wird ein entsprechender Fehlerwert gesetzt. Somit ist bei Fehlern der Fehlerzustand
    ''' exakt angegeben.
    ''' </remarks>
    Public Shared iERROR As Integer = 0

    Private Shared TeamValue() As Byte = {&H0, &H0, &H0, &H0}


    ''' <summary>
    ''' Enumerationen zur Prüfung des Lizenzstatus.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enumRegState As Integer
        FIRSTSTART = 0
        VALID_DEMOMODE = 1
        INVALID_DEMOMODE = 2
        VALID_REGISTRATION = 3
        INVALID_REGISTRATION = 4
    End Enum

    ''' <summary>
    ''' Speichert die übergebenen Lizenzdaten in einen User-File.
    ''' </summary>
    ''' <param name="licence">Bezeichner einer Lizenz </param>
    ''' <param name="filename">Name der Datei</param>
    ''' <remarks>
    ''' Die Funktion speichert die Daten eines Lizenz-Objekts (licence) unter Berücksichtigung des 
    ''' als Parameter übergebenen Dateinamens (filename) ab.
    ''' </remarks>
    Public Shared Sub writeLicenceToFile(ByVal licence As Licence, ByVal filename As String)
        Dim sw As New IO.StreamWriter(filename, False, Encoding.UTF8)

        sw.WriteLine(licence.getLicensee)
        sw.WriteLine(licence.getUserData.getUserName)
        sw.WriteLine(licence.getUserData.getUserSurname)
        sw.WriteLine(licence.getUserData.getCompanyName)
        sw.WriteLine(licence.getUserData.getCompanyDepartment)
        sw.WriteLine(licence.getUserData.getUserAdress)
        sw.WriteLine(licence.getUserData.getUserLocation)
        sw.WriteLine(licence.getUserData.getUserEmail)
        sw.WriteLine(licence.getUserData.getUserID)

        sw.Write(Encoder.encode(licence))

        sw.Close()

    End Sub

    ''' <summary>
    ''' Ausgabe des Lizenz-Licencees
    ''' </summary>
    ''' <param name="filename">Bezeichner der Userdatei</param>
    ''' <param name="userDataPlain">Objekt für Userdatei die in einen neuem UserData geöffnet und damit 
    ''' als Referenz übergeben wird. (Plain = unverschlüsselt)</param>
    ''' <returns>returnValue als Licence Daten.</returns>
    ''' <remarks>
    ''' Die Funktion ermittelt die Userdaten und Daten des aktuellen Lizenznehmers aus einem als Parameter 
    ''' übergebenen Userdatei-Namen (<paramref name="filename"/>). Es ist zu beachten, dass der als Parameter
    ''' übergebene UserData Datentyp eine Referenz auf die Userdaten der Datei liefert. Der als
    ''' übergebene UserData-Parameter <paramref name="userDataPlain"/> wird durch diese Funktion und mit Inhalten aus der
    ''' Userdatei aufgefüllt. Da es sich um einen Unverschlüsselten Datentyp handelt, kann sowohl der Lizenznehmer 
    ''' als auch die Userdaten als unverschlüsselt Klartexte erhalten werden. Das Verschlüsselte Lizenzobjekt
    ''' wird als Returnvalue zurückgegeben.
    ''' </remarks>
    Public Shared Function readLicenceFromFile(ByVal filename As String, ByRef userDataPlain As UserData, ByVal productDescription As String) As Licence
        Try

            Dim sr As New IO.StreamReader(filename, Encoding.UTF8)
            Dim licensee As String

            licensee = sr.ReadLine
            userDataPlain.setUserName(sr.ReadLine)
            userDataPlain.setUserSurname(sr.ReadLine)
            userDataPlain.setCompanyName(sr.ReadLine)
            userDataPlain.setCompanyDepartment(sr.ReadLine)
            userDataPlain.setUserAdress(sr.ReadLine)
            userDataPlain.setUserLocation(sr.ReadLine)
            userDataPlain.setUserEmail(sr.ReadLine)
            userDataPlain.setUserID(sr.ReadLine)

            Dim data As String = sr.ReadToEnd
            data = data.Replace(vbCrLf, " ")
            data = data.Replace(vbLf, " ")

            Do While (data.IndexOf("  ") >= 0)
                data = data.Replace("  ", " ")
            Loop

            data = data.Trim()

            Dim result As Licence = Encoder.decode(data, licensee, productDescription)


            sr.Close()

            readLicenceFromFile = result

        Catch ex As Exception
            readLicenceFromFile = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lizenzdaten aus der Registry lesen
    ''' </summary>
    ''' <param name="productDescription">Produktstring für die Lizensierung</param>
    ''' <returns>Vollständig verschlüsselte Daten in einem Lizenz-Objekt</returns>
    ''' <remarks>
    ''' Die Funktion liest die verschlüsselte Lizenz aus der Registry und gibt diese als Lizenz-Objekt zurück. Der
    ''' Fuktionsaufruf führt das Dekodieren (Entschlüsseln) automatisch durch.
    ''' </remarks>
    Public Shared Function readLicenceFromReg(ByVal productDescription As String) As Licence

        ' Check der Registry nach Seriennummer
        Dim lizenz As String
        Dim seriennummer, licensee As String


        lizenz = encodeProductDescription(productDescription)

        licensee = CStr(Registry.GetValue(REGKEY + "\" + lizenz, REG_VALUENAME_LICENSEE, ""))
        licensee = Encoder.decodeString(licensee, productDescription)

        seriennummer = CStr(Registry.GetValue(REGKEY + "\" + lizenz, REG_VALUENAME_USERDATA, ""))

        Return Encoder.decode(seriennummer, licensee, productDescription)

    End Function

    ''' <summary>
    ''' Daten in die Registry schreiben
    ''' </summary>
    ''' <param name="licence">Lizenz-Objekt, das geschrieben werden soll</param>
    ''' <param name="internInfoValueName">Interner Wert des Registrykeys der für das Produkt
    ''' für die Verschlüsselung verwendet wird.</param>
    ''' <returns>true, wenn erfolgreich geschrieben, ansonsten false</returns>
    ''' <remarks>
    ''' Es wird die als Parameter übergebene Lizenz in die Registry geschrieben.
    ''' Das Einschreiben erfolgt als verschlüsselte Daten. Die Verschlüsselung wird
    ''' innerhalb der Funktion durchgeführt. 
    ''' </remarks>
    Public Shared Function writeLicenceToReg(ByVal licence As Licence, ByVal internInfoValueName As String) As Boolean
        Try
            Dim lizenz As String
            lizenz = encodeProductDescription(licence.getProductDescription)

            ' Codieren der User-Daten
            Dim lizenzPlain As String
            lizenzPlain = Encoder.encode(licence)

            Registry.SetValue(REGKEY + "\" + lizenz, REG_VALUENAME_USERDATA, lizenzPlain)

            lizenzPlain = Encoder.encodeString(licence.getLicensee, licence.getProductDescription)

            Registry.SetValue(REGKEY + "\" + lizenz, REG_VALUENAME_LICENSEE, lizenzPlain)

            writeLicenceToReg = True

        Catch ex As Exception
            writeLicenceToReg = False
        End Try

    End Function

    ''' <summary>
    ''' Abchecken ob Lizenz vorhanden
    ''' </summary>
    ''' <param name="generalPwd">Passwort für die Demo-Lizenz</param>
    ''' <param name="productDescription">Bezeichner des Produktes (Key) im Klartext zur Lizensierung.</param>
    ''' <param name="demoDays">Anzahl erlaubter Demotage</param>
    ''' <param name="returnLicensee">(Optional) Klartextbezeichner des Licensee (auch für Demo)</param>
    ''' <param name="demoRestTage">(Optional) Anzahl der Rest-Demotage (maximal demoDays)</param>
    ''' <param name="returnLizenz">(Optional) Liefert verschlüsselte Daten zurück. Nur gültige Lizenz. </param>
    ''' <returns>enumRegState (Integer Wert)
    '''          Es gibt: FIRSTSTART, VALID_DEMOMODE, INVALID_DEMOMODE, VALID_REGISTRATION, INVALID_REGISTRATION </returns>
    ''' <remarks>
    ''' Die Funktion checkt mit den als Parameter übergebenen Daten, ob eine Lizenz vorliegt oder
    ''' die Demozeit abgelaufen ist.
    ''' Die Funktion prüft in der angegebenen Reihenfolge:
    ''' 1. Wenn kein Schlüssel/Lizenz-Info für Applikation vorliegt, wird ein Rückgabewert <c>FIRSTSTART</c>
    ''' 2  Wenn eine Demolizenz vorliegt, so wird geprüft, ob die Demozeit überschritten wurde.
    ''' 3. Wenn eine gültige Lizenz vorhanden ist, so wird diese dekodiert und auf Korrektheit geprüft.
    ''' Das Passwort bezieht sich auf die Verschlüsselung der Daten des Produktes.
    ''' 
    ''' WICHTIG:
    ''' >>> Diese Funktion setzt eine korrekt eingestellte Systemzeit voraus!&lt;&lt;&lt;
    ''' 
    ''' (Eine falsch eingestellte Systemzeit kann zu falschen Lizenzdatenprüfungen führen.)
    ''' </remarks>
    Public Shared Function checkLicenceState(ByVal generalPwd As String, ByVal productDescription As String, ByVal demoDays As Integer, Optional ByRef returnLicensee As String = "", Optional ByRef demoRestTage As Integer = 0, Optional ByRef returnLizenz As Licence = Nothing) As enumRegState


        Dim lizenz As String
        Dim seriennummer As String
        Dim licensee As String
        Dim demoTime As DateTime
        Dim nowTime As DateTime


        Try
            'Nur zulässiges Demopasswort annehmen
            If generalPwd <> GENERAL_PWD Then
                Return enumRegState.INVALID_DEMOMODE
            End If

            demoRestTage = 0
            returnLicensee = "-------"

            'Hier das Produkt einchecken!
            'Hier abchecken, daß es sich um ein gültiges Produkt handelt
            Dim productInfo As New ProductInfo(productDescription)


            'Check auf Lizenz oder DemoLizenz 
            lizenz = encodeProductDescription(productDescription)

            licensee = CStr(Registry.GetValue(REGKEY + "\" + lizenz, REG_VALUENAME_LICENSEE, Nothing))
            seriennummer = CStr(Registry.GetValue(REGKEY + "\" + lizenz, REG_VALUENAME_USERDATA, ""))

            'prüft ob Schlüssel X noch gar nicht registriert wurde
            If licensee Is Nothing Then
                Return enumRegState.FIRSTSTART
            End If

            'Keyinfo in der Registry prüfen, dekodieren und auswerten
            If licensee.CompareTo("") = 0 Or seriennummer.CompareTo("") = 0 Then
                Return enumRegState.INVALID_DEMOMODE 'Fehler bei lesen!!
            End If

            If licensee.CompareTo(DEMOLICENCE) = 0 Then
                ' handelt sich um Demolizenz

                demoTime = New DateTime(CLng(Crypt.Decrypt(seriennummer, productDescription)))
                nowTime = DateTime.Now

                'Rest-DemoTage rechnen und ausgeben
                demoRestTage = demoDays - CInt(nowTime.Subtract(demoTime).TotalDays)

                ' falls Demozeit überschritten
                If nowTime.Subtract(demoTime).TotalDays > demoDays Then
                    checkLicenceState = enumRegState.INVALID_DEMOMODE
                    ' ist noch im Testzeitlimit
                Else
                    checkLicenceState = enumRegState.VALID_DEMOMODE
                End If

                ' Extrem Sicherheitscheck für Zeit//Datumsmanipulation
                If demoTime > nowTime Then
                    If (demoTime - nowTime).TotalDays >= 1.2 Then

                        checkLicenceState = enumRegState.INVALID_DEMOMODE
                    End If
                End If

                returnLicensee = ""

            Else
                'andernfalls handelt es sich um eine echte Lizenz
                licensee = Encoder.decodeString(licensee, productDescription)

                Dim licence As Licence
                licence = Encoder.decode(seriennummer, licensee, productDescription)

                'Versuch die Serial zu entschlüsseln, im Fehlerfall Fehlermeldung.
                If licence.getUserData.getUserHardwareKey <> HARDWAREKEY_CONST Then
                    Return enumRegState.INVALID_REGISTRATION
                Else
                    'Incomming Productprüfung!
                    If productDescription.CompareTo(licence.getProductDescription) <> 0 Then
                        Return enumRegState.INVALID_REGISTRATION
                    Else
                        returnLizenz = licence
                        returnLicensee = licensee.TrimEnd()
                        Return enumRegState.VALID_REGISTRATION
                    End If
                End If
            End If

        Catch ex As Exception
            Return enumRegState.INVALID_REGISTRATION
        End Try

    End Function

    ''' <summary>
    ''' Funktion zum Kodieren (Verschlüsseln) des übergebenen Productpaketes.
    ''' </summary>
    ''' <param name="productDescription">Bezeichner des Produktes (Klartext)</param>
    ''' <returns>Verschlüsselter String. Es kann direkt als Registry-Bezeichner verwendet werden.</returns>
    ''' <remarks>
    ''' Diese Funktion verschlüsselt den als Parameter übergebenen Produktkey. Daduch entsteht ein als Registry
    ''' verwendbarer Bezeichner (Keyname).
    ''' 
    ''' HARDWAREKEY_CONST wird als ENCODEKEY verwendet !!!
    ''' 
    ''' </remarks>
    Private Shared Function encodeProductDescription(ByVal productDescription As String) As String
        ' HARDKEY ist nicht laenger der Inhalt sondern das encodeKey
        Return Crypt.Encrypt(productDescription, HARDWAREKEY_CONST).Replace("==", "")

    End Function

    Private Shared Function CodeChar(ByVal Index As Integer, ByVal Zeichen As Byte) As Byte
        Return Zeichen Xor TeamValue(Index)
    End Function


    ''' <summary>
    ''' Mit General Demo Key in Demo mode gehen
    ''' </summary>
    ''' <param name="productDescription">Bezeichner des Produktes</param>
    ''' <returns>true, wenn erfolgreich durchgeführt, ansonsten false.</returns>
    ''' <remarks>
    ''' Die Funktion startet innerhalb eines Produktes den Demobetrieb.
    ''' Der Demobetrieb wird grundsätzlich über ein globales Passwort (GENERAL_PWD) gestartet.
    ''' Das Passwort ist bei der Kodierung und Dekodierung von Daten mit zu berücksichtigen. 
    ''' </remarks>
    Public Shared Function startDemoMode(ByVal productDescription As String) As Boolean

        ' Schreiben in die Registry
        Dim lizenz As String

        Try
            lizenz = encodeProductDescription(productDescription)

            Registry.SetValue(REGKEY + "\" + lizenz, REG_VALUENAME_LICENSEE, DEMOLICENCE)

            Registry.SetValue(REGKEY + "\" + lizenz, REG_VALUENAME_USERDATA, Crypt.Encrypt(DateTime.Now.Ticks.ToString, productDescription))

            startDemoMode = True
        Catch ex As Exception
            startDemoMode = False
        End Try

    End Function

    ''' <summary>
    ''' Objekt der Lizenzdaten zurückliefen
    ''' </summary>
    ''' <param name="encryptedData">Verschlüsselte Lizenzdaten</param>
    ''' <param name="licensee">Kodierungs-Passwort: Licensee/Lizenzempfänger</param>
    ''' <param name="productDescription">Key der für die Entschlüsselung genommen wird</param>
    ''' <returns>Objekt mit den Lizenzdaten (dekodiert)</returns>
    ''' <remarks></remarks>
    Public Shared Function getLicenceFromEncryptedData(ByVal encryptedData As String, ByVal licensee As String, ByVal productDescription As String) As Licence

        Return Encoder.decode(encryptedData, licensee, productDescription)

    End Function

    ''' <summary>
    ''' Registry-Zugriffspermission überprüfen
    ''' </summary>
    ''' <returns>true, wenn Schreibzugriff vorhanden, sonst false</returns>
    ''' <remarks>
    ''' Die Funktion überprüft die Berechtigung schreibend, ob in der Registry geschriebr werden kann. Dies muss
    ''' durchgeführt werden, um schreibend auf die Regsitry zugreifen zu können. 
    ''' </remarks>
    Public Shared Function isRegistryWritePermission() As Boolean

        Dim regKey As RegistryKey
        isRegistryWritePermission = False

        Try
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)

            If regKey IsNot Nothing Then

                regKey.Close()
                isRegistryWritePermission = True
            Else
                isRegistryWritePermission = False
            End If

        Catch ex As Exception

            isRegistryWritePermission = False

        End Try


    End Function

End Class
