''' <summary>A banknote handed over in a foreign-currency cash payment (element of pago.v_lst_Billete;
''' kept in memory only).</summary>
Public Class billete

    Public Property denominacion As Decimal

End Class
