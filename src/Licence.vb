Option Explicit On

''' <summary>
''' Lizenz-Klasse VISUAL BASIC
''' </summary>
''' <remarks></remarks>
Public Class Licence

    'Property Lizenznehmer
    Private licensee As String
    'Property UserData Objekt
    Private userData As UserData
    'Property UserBuffer: Zwei Zeichen frei zugewiesene Daten
    Private userBuffer As String
    'Stringbeschreibung Productcode
    Private productDescription As String

    ''' <summary>
    ''' Klasse zum Erstellen eines Lizenz-Objekts
    ''' </summary>
    ''' <param name="licensee">Bezeichner Lizenz (Name, Firma ...)</param>
    ''' <param name="userData">Daten eines Anwenders</param>
    ''' <param name="userBuffer">Zwei Splalten universell per String veränderbar</param>
    ''' <param name="productDescription">Produktschlüssel</param>
    ''' <remarks>
    ''' Das Lizenzobjekt beinhaltet alle Daten der Lizenz. Hierzu zählen neben 
    ''' dem Lizenznehmer (licensee) auch verschiedene Lizensierungsdaten.
    ''' Es kann optional ein zwei Zeichen großer Text in die Lizenz aufgenommen werden, der keine besondere Bedeutung hat.
    ''' Diesem String kann indivduelle Information in Version und/oder Funktion eines Produktes entsprechen.
    ''' Mit Hilfe des Objekts der Benutzerdaten (userData) werden Kundendaten (Anschrift, Name) aufgenommen und der Lizenz beigefügt.
    ''' </remarks>
    Public Sub New(ByVal licensee As String, ByVal userData As UserData, ByVal userBuffer As String, ByVal productDescription As String)
        MyBase.New()

        Me.licensee = licensee
        Me.userData = userData
        Me.userBuffer = userBuffer
        Me.productDescription = productDescription
    End Sub

    ''' <summary>
    ''' Abfrage des oder der Lizenznehmer(s)
    ''' </summary>
    ''' <returns>String mit dem Lizenznehmer</returns>
    ''' <remarks>
    ''' Als Lizenznehmer wird ein beliebiger String gewählt. Dabei wird nicht zwischen Groß- und Kleinschreibung unterschieden,
    ''' d.h. egal, ob GROSS oder klein oder klein..GROSS - es ist immer das gleiche. 
    ''' </remarks>
    Public Function getLicensee() As String
        Return licensee
    End Function

    ''' <summary>
    ''' Anwenderdaten abfragen
    ''' </summary>
    ''' <returns>Objekt mit Anwenderdaten</returns>
    ''' <remarks>Die Anwenderdaten werden als Objekt zurückgegeben.</remarks>
    Public Function getUserData() As UserData
        Return userData
    End Function

    ''' <summary>
    ''' Anwenderdaten aus oder in den 2 Zeichen großen UserBuffer (Softwarepuffer)
    ''' </summary>
    ''' <returns>Objekt mit Anwenderdaten</returns>
    ''' <remarks>Die Anwenderdaten werden als zwei Zeichen als String zurückgegeben.</remarks>
    Public Function getUserBuffer() As String
        If userBuffer Is Nothing Then
            getUserBuffer = Space(2)
            Exit Function
        End If

        If userBuffer.Length > 2 Then
            userBuffer = userBuffer.Substring(0, 2)
        End If

        userBuffer = userBuffer.PadRight(2)

        getUserBuffer = userBuffer
    End Function

    ''' <summary>
    ''' Produktbeschreibung abfragen
    ''' </summary>
    ''' <returns>Die Produktbeschreibung als String</returns>
    ''' <remarks>Über die Produktbeschreibung wird die Lizenz einem Produkt zugeordnet.</remarks>
    Public Function getProductDescription() As String
        Return productDescription
    End Function

    ''' <summary>
    ''' Liefert einen verschlüsselten String aller Lizenzdaten
    ''' </summary>
    ''' <returns>String mit den verschlüsselten Daten</returns>
    ''' <remarks>Legt die Daten in einem verschlüsselten String ab.</remarks>
    Public Function getEncryptedData() As String
        Return Encoder.encode(Me)
    End Function

End Class
