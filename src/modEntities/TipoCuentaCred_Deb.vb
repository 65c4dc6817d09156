''' <summary>Which kind of credit/debit link a cred_deb row is.</summary>
Public Enum TipoCuentaCred_Deb
    NotasCreditoDeVenta
End Enum
