Option Explicit On
Option Strict On

Namespace Global.Galtario.RegisterProduct
''' <summary>
''' Reads the edition and the key out of a product code. The layout is the one RCode uses for
''' the start of a registration code: with the dashes removed, digits 0-2 are the product and
''' digits 3-12 the key.
''' </summary>
Friend NotInheritable Class PCode

    ''' <summary>
    ''' The edition code, compared with the edition codes of RegConfiguration, which keep it in a
    ''' Byte. 0 when the product code cannot be read.
    ''' </summary>
    Friend ReadOnly Property Product As Byte

    ''' <summary>
    ''' The key number, whose four bytes RCode spreads over the two numbers of a registration
    ''' code. 0 when the product code cannot be read.
    ''' </summary>
    Friend ReadOnly Property Key As UInteger

    ''' <summary>
    ''' Reads the product code. A code that is empty, too short or not made of digits gives 0 for
    ''' both parts, so RCode.Verify gets no exception of a kind it does not catch.
    ''' </summary>
    ''' <param name="productCode">The product code, with or without dashes.</param>
    Friend Sub New(productCode As String)
        If String.IsNullOrEmpty(productCode) Then Return

        Dim digits As String = productCode.Replace("-", "")
        If digits.Length < 13 Then Return

        Dim product As Byte
        Dim key As UInteger
        If Byte.TryParse(digits.Substring(0, 3), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, product) AndAlso
            UInteger.TryParse(digits.Substring(3, 10), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, key) Then
            Me.Product = product
            Me.Key = key
        End If
    End Sub

End Class
End Namespace
