''' <summary>
''' A product photo stored as raw bytes, loaded per product through producto.lst_Foto.
''' </summary>
Public Class producto_foto
    Inherits dbTABLAS

    Public Property producto_id As Integer
    Public Property foto As Byte()

End Class
