Imports modEntities

''' <summary>Rows a test needs, written through the program's entities.</summary>
Public Module Datos

    ''' <summary>A product with its price row and one stock unit that entered depot 1.</summary>
    Public Function NuevoProductoStk(precio As Decimal, Optional iva As Decimal = 21D) As producto_stk
        Sesion.Abrir()
        Dim prd As New producto With {.descripcion = "PRODUCTO " & Guid.NewGuid.ToString("N").Substring(0, 8), .cod_bar = CStr(Environment.TickCount), .es_producto_stk = True}
        prd.Insert(Nothing, Nothing)
        Dim calc As New producto_calculo With {.producto_id = prd.id, .empresa_id = 1, .fecha = Date.Today.AddDays(-1), .precio_vta = precio, .iva = iva}
        calc.Insert(Nothing, Nothing)
        Dim ps As New producto_stk With {.producto_id = prd.id, .precio = precio, .iva = iva, .costo = precio / 2}
        ps.Insert(Nothing, Nothing)
        Dim mov As New movimiento With {.producto_stk_id = ps.id, .deposito_id = 1, .usuario_id = 1, .fechahora = Now.AddMinutes(-5),
                                        .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")}
        mov.Insert(Nothing, Nothing)
        Return ps
    End Function

    ''' <summary>A customer: its entidad row and the cliente with the same id, in category 1.</summary>
    Public Function NuevoCliente(Optional iva As String = "CONSUMIDOR FINAL", Optional cuil As String = "") As cliente
        Sesion.Abrir()
        Dim ent As New entidad With {.ApeyNom = "CLIENTE " & Guid.NewGuid.ToString("N").Substring(0, 8), .iva = iva, .cuil = cuil}
        ent.Insert(Nothing, Nothing)
        Using cmd = dbTABLAS.Comando("INSERT INTO cliente (id, entidad_id) VALUES (?p0, ?p0); INSERT INTO cliente_cliente_cat (cliente_id, cliente_cat_id) VALUES (?p0, 1)", Nothing, Nothing, ent.id)
            cmd.ExecuteNonQuery()
        End Using
        Dim cli As New cliente
        cli.FillBycliente(ent.id, Nothing)
        Return cli
    End Function

    ''' <summary>The id of a service of this tipo, made when the database has none.</summary>
    Public Function ServicioId(tipo As String) As Integer
        Dim s = dbTABLAS.Listar(Of servicio)("tipo = ?p0", tipo).FirstOrDefault
        If s Is Nothing Then
            s = New servicio With {.tipo = tipo, .descripcion = tipo}
            s.Insert(Nothing, Nothing)
        End If
        Return s.id
    End Function

End Module
