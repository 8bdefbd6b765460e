Option Explicit On

''' <summary>
''' Klasse für die Daten eines Anwenders
''' </summary>
''' <remarks>
''' Die Anwenderdaten (Name, Firma, Anschrift ...) und der Hardwareschlüssel werden mit der Lizenz verschlüsselt.
''' </remarks>
Public Class UserData

    'Anzahl der Felder in ToString/setUserData
    Private Const FIELDCOUNT As Integer = 8
    'Länge des Hardwareschlüssels
    Private Const HARDWAREKEYLENGTH As Integer = 40

    'Interne Datenfelder
    Private userName As String
    Private userSurname As String
    Private companyName As String
    Private companyDepartment As String
    Private userAdress As String
    Private userLocation As String
    Private userEmail As String
    Private userID As String
    Private userHardwareKey As String

    ''' <summary>
    ''' Neues, leeres Anwenderdaten-Objekt erstellen
    ''' </summary>
    ''' <remarks>Alle Felder sind leer.</remarks>
    Public Sub New()
        MyBase.New()
        setUserData("")
    End Sub

    ''' <summary>Vorname des Anwenders abfragen</summary>
    Public Function getUserName() As String
        Return userName
    End Function

    ''' <summary>Vorname des Anwenders setzen</summary>
    Public Sub setUserName(ByVal userName As String)
        Me.userName = userName
    End Sub

    ''' <summary>Nachname des Anwenders abfragen</summary>
    Public Function getUserSurname() As String
        Return userSurname
    End Function

    ''' <summary>Nachname des Anwenders setzen</summary>
    Public Sub setUserSurname(ByVal userSurname As String)
        Me.userSurname = userSurname
    End Sub

    ''' <summary>Firmenname abfragen</summary>
    Public Function getCompanyName() As String
        Return companyName
    End Function

    ''' <summary>Firmenname setzen</summary>
    Public Sub setCompanyName(ByVal companyName As String)
        Me.companyName = companyName
    End Sub

    ''' <summary>Abteilung abfragen</summary>
    Public Function getCompanyDepartment() As String
        Return companyDepartment
    End Function

    ''' <summary>Abteilung setzen</summary>
    Public Sub setCompanyDepartment(ByVal companyDepartment As String)
        Me.companyDepartment = companyDepartment
    End Sub

    ''' <summary>Anschrift (Straße) abfragen</summary>
    Public Function getUserAdress() As String
        Return userAdress
    End Function

    ''' <summary>Anschrift (Straße) setzen</summary>
    Public Sub setUserAdress(ByVal userAdress As String)
        Me.userAdress = userAdress
    End Sub

    ''' <summary>Ort abfragen</summary>
    Public Function getUserLocation() As String
        Return userLocation
    End Function

    ''' <summary>Ort setzen</summary>
    Public Sub setUserLocation(ByVal userLocation As String)
        Me.userLocation = userLocation
    End Sub

    ''' <summary>E-Mail-Adresse abfragen</summary>
    Public Function getUserEmail() As String
        Return userEmail
    End Function

    ''' <summary>E-Mail-Adresse setzen</summary>
    Public Sub setUserEmail(ByVal userEmail As String)
        Me.userEmail = userEmail
    End Sub

    ''' <summary>Kundennummer abfragen</summary>
    Public Function getUserID() As String
        Return userID
    End Function

    ''' <summary>Kundennummer setzen</summary>
    Public Sub setUserID(ByVal userID As String)
        Me.userID = userID
    End Sub

    ''' <summary>
    ''' Hardwareschlüssel abfragen
    ''' </summary>
    ''' <returns>Hardwareschlüssel als String (40 Zeichen)</returns>
    ''' <remarks>Der Schlüssel wird auf 40 Zeichen gekürzt oder mit Leerzeichen aufgefüllt.</remarks>
    Public Function getUserHardwareKey() As String
        If userHardwareKey Is Nothing Then
            Return Space(HARDWAREKEYLENGTH)
        End If

        Return userHardwareKey.PadRight(HARDWAREKEYLENGTH).Substring(0, HARDWAREKEYLENGTH)
    End Function

    ''' <summary>Hardwareschlüssel setzen</summary>
    Public Sub setUserHardwareKey(ByVal userHardwareKey As String)
        Me.userHardwareKey = userHardwareKey
    End Sub

    ''' <summary>
    ''' Alle Anwenderdaten als ein String
    ''' </summary>
    ''' <returns>Die acht Felder, jedes als Länge, ":" und Text</returns>
    ''' <remarks>
    ''' Durch die Längenangaben endet der String eindeutig nach dem letzten Feld. Angehängte Zeichen
    ''' (z.B. das Auffüllen im Encoder) werden von setUserData ignoriert.
    ''' </remarks>
    Public Overrides Function ToString() As String
        Dim result As String = ""

        For Each field As String In New String() {userName, userSurname, companyName, companyDepartment, userAdress, userLocation, userEmail, userID}
            result = result & Len(field).ToString & ":" & field
        Next

        Return result
    End Function

    ''' <summary>
    ''' Anwenderdaten aus einem String übernehmen
    ''' </summary>
    ''' <param name="data">String, wie ihn ToString liefert</param>
    ''' <remarks>
    ''' Die acht Felder werden der Reihe nach gelesen; alles nach dem letzten Feld wird ignoriert.
    ''' Fehlende Felder bleiben leer.
    ''' </remarks>
    Public Sub setUserData(ByVal data As String)
        Dim fields(FIELDCOUNT - 1) As String
        Dim pos As Integer = 0

        For i As Integer = 0 To FIELDCOUNT - 1
            fields(i) = ""
            Dim separator As Integer = data.IndexOf(":", pos)
            If separator > pos Then
                Dim length As Integer = CInt(data.Substring(pos, separator - pos))
                fields(i) = data.Substring(separator + 1, length)
                pos = separator + 1 + length
            End If
        Next

        userName = fields(0)
        userSurname = fields(1)
        companyName = fields(2)
        companyDepartment = fields(3)
        userAdress = fields(4)
        userLocation = fields(5)
        userEmail = fields(6)
        userID = fields(7)
    End Sub

End Class
