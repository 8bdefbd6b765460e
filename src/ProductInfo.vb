Option Explicit On

''' <summary>
''' Produktinformationen zur Lizensierung
''' </summary>
''' <remarks>
''' Bestimmt aus der Produktbeschreibung den Produktcode, mit dem eine Lizenz einem Produkt zugeordnet wird.
''' </remarks>
Public Class ProductInfo

    'Produktbeschreibung im Klartext
    Private productDescription As String

    ''' <summary>
    ''' Produktinformation zu einer Produktbeschreibung erstellen
    ''' </summary>
    ''' <param name="productDescription">Produkt-Bezeichnung</param>
    Public Sub New(ByVal productDescription As String)
        MyBase.New()
        Me.productDescription = productDescription
    End Sub

    ''' <summary>
    ''' Produktcode abfragen
    ''' </summary>
    ''' <returns>Checksumme der Produktbeschreibung; 0 (ungültig) bei leerer Beschreibung</returns>
    ''' <remarks>Die gleiche Produktbeschreibung liefert immer den gleichen Produktcode.</remarks>
    Public Function getProductCode() As Integer
        If String.IsNullOrEmpty(productDescription) Then
            Return 0
        End If

        Return New Checksum().getChecksum(productDescription, 0)
    End Function

End Class
