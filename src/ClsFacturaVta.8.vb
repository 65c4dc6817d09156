Partial Public Class ClsFacturaVta
    Inherits modVentas.ClsFacturaVta

End Class
