Option Explicit On

''' <summary>
''' Ver- und Entschlüsselung im AES-128 Verfahren
''' </summary>
''' <remarks>
''' Schlüssel und Initialisierungsvektor werden aus dem Passwort abgeleitet (SHA-256: die ersten 16 Bytes
''' sind der Schlüssel, die letzten 16 Bytes der Vektor). Gleiche Daten und gleiches Passwort liefern
''' somit immer das gleiche Ergebnis.
''' </remarks>
Public Class Crypt

    ''' <summary>
    ''' AES-Objekt mit aus dem Passwort abgeleitetem Schlüssel erzeugen
    ''' </summary>
    Private Shared Function createAes(ByVal password As String) As Aes
        Dim hash() As Byte
        Using sha As SHA256 = SHA256.Create()
            hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password))
        End Using

        Dim key(15) As Byte
        Dim iv(15) As Byte
        Array.Copy(hash, 0, key, 0, 16)
        Array.Copy(hash, 16, iv, 0, 16)

        Dim aes As Aes = Aes.Create()
        aes.KeySize = 128
        aes.Key = key
        aes.IV = iv
        aes.Mode = CipherMode.CBC
        aes.Padding = PaddingMode.PKCS7
        Return aes
    End Function

    ''' <summary>
    ''' Daten verschlüsseln
    ''' </summary>
    ''' <param name="data">Zu verschlüsselnde Daten</param>
    ''' <param name="password">Passwort</param>
    ''' <returns>Verschlüsselte Daten</returns>
    Public Shared Function Encrypt(ByVal data() As Byte, ByVal password As String) As Byte()
        Using aes As Aes = createAes(password), encryptor As ICryptoTransform = aes.CreateEncryptor()
            Return encryptor.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    ''' <summary>
    ''' Daten entschlüsseln
    ''' </summary>
    ''' <param name="data">Verschlüsselte Daten</param>
    ''' <param name="password">Passwort</param>
    ''' <returns>Entschlüsselte Daten; bei falschem Passwort eine Ausnahme oder andere Daten</returns>
    Public Shared Function Decrypt(ByVal data() As Byte, ByVal password As String) As Byte()
        Using aes As Aes = createAes(password), decryptor As ICryptoTransform = aes.CreateDecryptor()
            Return decryptor.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    ''' <summary>
    ''' Text verschlüsseln
    ''' </summary>
    ''' <param name="text">Zu verschlüsselnder Text</param>
    ''' <param name="password">Passwort</param>
    ''' <returns>Verschlüsselte Daten als Base64-String</returns>
    Public Shared Function Encrypt(ByVal text As String, ByVal password As String) As String
        Return Convert.ToBase64String(Encrypt(System.Text.Encoding.UTF8.GetBytes(text), password))
    End Function

    ''' <summary>
    ''' Text entschlüsseln
    ''' </summary>
    ''' <param name="text">Verschlüsselte Daten als Base64-String</param>
    ''' <param name="password">Passwort</param>
    ''' <returns>Der entschlüsselte Text</returns>
    Public Shared Function Decrypt(ByVal text As String, ByVal password As String) As String
        Return System.Text.Encoding.UTF8.GetString(Decrypt(Convert.FromBase64String(text), password))
    End Function

End Class
