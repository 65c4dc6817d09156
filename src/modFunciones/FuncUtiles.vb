Imports System.Globalization
Imports System.IO

Public Module FuncUtiles

    ''' <summary>Pads the value to largo characters with relleno, on the left unless izquierda is False.</summary>
    Public Function CerosAIzq(valor As Object, largo As Integer, Optional relleno As String = "0", Optional izquierda As Boolean = True) As String
        Dim texto As String = CStr(valor)
        Dim c As Char = If(String.IsNullOrEmpty(relleno), "0"c, relleno(0))
        If izquierda Then Return texto.PadLeft(largo, c)
        Return texto.PadRight(largo, c)
    End Function

    ''' <summary>KeyPress filter for a numeric text box: returns the key to keep, or ChrW(0) to drop it.
    ''' soloEnteros True lets only digits through; otherwise one decimal separator (typed as "." or ",",
    ''' kept as the culture's) and at most decimales digits after it.</summary>
    Public Function contDecimal(ctrl As Object, tecla As Char, soloEnteros As Boolean, decimales As Integer) As Char
        If Char.IsControl(tecla) Then Return tecla
        Dim sep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim texto As String = If(TryCast(ctrl, Control)?.Text, "")
        Dim caja = TryCast(ctrl, TextBoxBase)
        If caja IsNot Nothing AndAlso caja.SelectionLength > 0 Then texto = texto.Remove(caja.SelectionStart, caja.SelectionLength)
        Dim pos As Integer = texto.IndexOf(sep)
        If Char.IsDigit(tecla) Then
            If soloEnteros OrElse pos < 0 Then Return tecla
            ' Digits after the separator are limited to decimales (when typing at the end).
            If caja IsNot Nothing AndAlso caja.SelectionStart <= pos Then Return tecla
            If texto.Length - pos - 1 >= decimales Then Return ChrW(0)
            Return tecla
        End If
        If Not soloEnteros AndAlso (tecla = "."c OrElse tecla = ","c) AndAlso pos < 0 AndAlso decimales > 0 Then Return sep(0)
        Return ChrW(0)
    End Function

    ''' <summary>True for an 11-digit CUIT/CUIL (dashes and spaces allowed) whose last digit is its check digit.</summary>
    Public Function CuitValido(cuit As String) As Boolean
        Dim d As String = If(cuit, "").Replace("-", "").Replace(" ", "").Trim
        If d.Length <> 11 OrElse Not d.All(Function(c) Char.IsDigit(c)) Then Return False
        Dim pesos() As Integer = {5, 4, 3, 2, 7, 6, 5, 4, 3, 2}
        Dim suma As Integer = 0
        For i = 0 To 9
            suma += (AscW(d(i)) - 48) * pesos(i)
        Next
        Dim verificador As Integer = 11 - suma Mod 11
        If verificador = 11 Then verificador = 0
        If verificador = 10 Then Return False
        Return verificador = AscW(d(10)) - 48
    End Function

    ''' <summary>The image stored in the bytes; Nothing when there are none.</summary>
    Public Function Bytes2Image(b As Byte()) As Image
        If b Is Nothing OrElse b.Length = 0 Then Return Nothing
        Using ms As New MemoryStream(b), img = Image.FromStream(ms)
            Return New Bitmap(img)
        End Using
    End Function

End Module
