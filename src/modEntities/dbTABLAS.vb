Imports System.Reflection
Imports MySql.Data.MySqlClient

''' <summary>
''' Base of every entity: one class per table (table = class name, column = property name).
''' Reads and writes by reflection over the properties whose names are columns of the table.
''' </summary>
Public Class dbTABLAS

    ''' <summary>
    ''' Column names per table, in ordinal order, read once from information_schema under a lock on
    ''' this dictionary. Table names compare without regard to case.
    ''' </summary>
    Private Shared ReadOnly _columnas As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The columns per table that the server fills itself (auto_increment or a current_timestamp
    ''' default). It is written together with _columnas inside the same lock.
    ''' </summary>
    Private Shared ReadOnly _porDefecto As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' An id of 0 means the row is not saved. Insert sets the id, and InsertUpdate, Delete, Nav and
    ''' Lista all branch on it.
    ''' </summary>
    Public Property id As Integer
    ''' <summary>
    ''' N for a new object, U once it is loaded or inserted, D after Delete.
    ''' </summary>
    Public Property EstadoFila As Char = "N"c
    Public Property adicionales As String = ""
    ''' <summary>The transaction this program inserted the row in (see Lista).</summary>
    Private _trnAlta As MySqlTransaction

    ''' <summary>
    ''' Llenar, Insert, Update and Delete use this name, while the shared Listar uses
    ''' GetType(T).Name. An override therefore changes only the instance methods.
    ''' </summary>
    Protected Overridable ReadOnly Property Tabla As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

#Region "Adicionales"
    ' Stored as CLAVE=valor pairs separated by ";"; a value may be a comma list.
    Private Function Pares() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each par In If(adicionales, "").Split(";"c)
            Dim i = par.IndexOf("="c)
            ' Only the first '=' splits a pair, so a value may contain '='. Pairs with no '=' or
            ' starting with one are dropped, keys are trimmed but values are not, and a repeated
            ' key keeps its last value: "A=1;B=x=y;C" gives A→1 and B→x=y.
            If i > 0 Then d(par.Substring(0, i).Trim) = par.Substring(i + 1)
        Next
        Return d
    End Function

    Public Sub setAdicional(clave As String, valor As Object)
        Dim d = Pares()
        If TypeOf valor Is Date Then
            ' Dates are stored as yyyy-MM-dd HH:mm:ss text. Other values go through CStr, and
            ' Nothing is stored as an empty value.
            d(clave) = CDate(valor).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            d(clave) = If(valor Is Nothing, "", CStr(valor))
        End If
        ' The whole string is rebuilt from the dictionary, so malformed pairs disappear and keys
        ' differing only in case collapse into one.
        adicionales = String.Join(";", d.Select(Function(p) p.Key & "=" & p.Value))
    End Sub

    Public Function getAdicional(clave As String) As String
        Dim valor As String = Nothing
        ' A missing key reads as "", the same as a key stored with an empty value.
        If Pares().TryGetValue(clave, valor) Then Return valor
        Return ""
    End Function

    ''' <summary>True when the key holds the value, or any of a comma list of values.</summary>
    Public Function hasAdicional(clave As String, valor As String) As Boolean
        Dim guardados = getAdicional(clave).Split(","c).Select(Function(x) x.Trim.ToUpper)
        ' Both sides are trimmed and compared without case, and one match is enough: a stored "SI,
        ' NO" with valor "no" gives True. Empty entries in valor never match, so a valor of ""
        ' gives False.
        Return If(valor, "").Split(","c).Any(Function(v) v.Trim <> "" AndAlso guardados.Contains(v.Trim.ToUpper))
    End Function
#End Region

    Public Function Clone() As Object
        ' Shallow copy: the clone shares the cached navigation objects and lists and keeps the
        ' same id, so InsertUpdate on the clone writes to the same row.
        Return MemberwiseClone()
    End Function

#Region "Columnas"
    Private Shared Sub LeerColumnas(tabla As String)
        SyncLock _columnas
            ' The check sits inside the lock, so concurrent first calls query information_schema
            ' only once per table.
            If _columnas.ContainsKey(tabla) Then Return
            Dim cols As New List(Of String), defecto As New List(Of String)
            ' Runs on the session connection and transaction, limited to the current schema by
            ' DATABASE(). A table with no columns there caches an empty list.
            Using cmd = Comando("SELECT column_name, IFNULL(column_default,''), extra FROM information_schema.columns WHERE table_schema = DATABASE() AND table_name = ?t ORDER BY ordinal_position", Nothing, Nothing)
                cmd.Parameters.AddWithValue("?t", tabla)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        cols.Add(dr.GetString(0))
                        ' IFNULL turns a NULL default into "". An auto_increment id also lands in
                        ' this list, which is why misColumnas treats id on its own.
                        If dr.GetString(1).ToLower.Contains("current_timestamp") OrElse dr.GetString(2).ToLower.Contains("auto_increment") Then defecto.Add(dr.GetString(0))
                    End While
                End Using
            End Using
            ' Both caches are written only after the read ends, so a failing query caches nothing
            ' and the next call tries again.
            _columnas(tabla) = cols
            _porDefecto(tabla) = defecto
        End SyncLock
    End Sub

    ''' <summary>The table's actual columns, read from information_schema and cached.</summary>
    Public Shared Function lstColumnas(tabla As String) As List(Of String)
        LeerColumnas(tabla)
        Return _columnas(tabla)
    End Function

    ''' <summary>The insertable columns: without id unless conId; without the excluded ones; without
    ''' the columns the server fills (auto increment, current timestamp) when sinPorDefecto.</summary>
    Public Shared Function misColumnas(tabla As String, Optional conId As Boolean = False, Optional excluir As IEnumerable(Of String) = Nothing, Optional sinPorDefecto As Boolean = True) As IEnumerable(Of String)
        LeerColumnas(tabla)
        ' Example with columns id, nombre and alta (current_timestamp): defaults give nombre;
        ' conId gives id and nombre; sinPorDefecto False gives nombre and alta. excluir uses the
        ' sequence's own Contains, which matches exact case for plain lists and arrays.
        Return _columnas(tabla).Where(Function(c) (conId OrElse Not c.Equals("id", StringComparison.OrdinalIgnoreCase)) AndAlso
                                          (excluir Is Nothing OrElse Not excluir.Contains(c)) AndAlso
                                          (Not sinPorDefecto OrElse c.Equals("id", StringComparison.OrdinalIgnoreCase) OrElse Not _porDefecto(tabla).Contains(c))).ToList
    End Function

    Private Shared Function Propiedad(t As Type, nombre As String) As PropertyInfo
        ' Matches readable, non-indexed public instance properties without regard to case, and the
        ' first match wins. The property list is scanned again on every call.
        Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.Name.Equals(nombre, StringComparison.OrdinalIgnoreCase) AndAlso p.CanRead AndAlso p.GetIndexParameters.Length = 0)
    End Function

    Private Shared Function ValorColumna(obj As Object, col As String) As Object
        Dim p = Propiedad(obj.GetType, col)
        ' A column with no property goes as NULL. Insert and Update drop such columns first, but
        ' ArmarValoresInsert does not.
        If p Is Nothing Then Return DBNull.Value
        Dim v = p.GetValue(obj)
        ' An unset string is sent as "" rather than NULL. An unset Date (Date.MinValue) is sent as
        ' NULL. A Char such as EstadoFila is sent as a one-letter string.
        If v Is Nothing Then Return If(p.PropertyType Is GetType(String), CType("", Object), DBNull.Value)
        If TypeOf v Is Date AndAlso CDate(v) = Date.MinValue Then Return DBNull.Value
        If TypeOf v Is Char Then Return CStr(v)
        Return v
    End Function

    Friend Sub Asignar(dr As IDataRecord)
        For i = 0 To dr.FieldCount - 1
            ' A NULL column is skipped and the property keeps its current value, for example
            ' Date.MinValue on a fresh object.
            If dr.IsDBNull(i) Then Continue For
            Dim p = Propiedad(Me.GetType, dr.GetName(i))
            ' Read-only properties such as vDatosCargados are skipped, like columns that have no
            ' property.
            If p Is Nothing OrElse Not p.CanWrite Then Continue For
            ' Nullable properties are converted to their underlying type.
            Dim tipo = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
            Dim v = dr.GetValue(i)
            If tipo Is GetType(Boolean) Then
                ' Boolean columns arrive as integers, and any nonzero value becomes True.
                v = Convert.ToInt64(v) <> 0
            ElseIf tipo.IsPrimitive OrElse tipo Is GetType(Decimal) OrElse tipo Is GetType(String) OrElse tipo Is GetType(Date) Then
                ' Simple types go through ChangeType, for example a long to Integer. A value
                ' outside the target's range throws OverflowException.
                v = Convert.ChangeType(v, tipo)
            ElseIf Not tipo.IsInstanceOfType(v) Then
                ' Any other property type is set only when the value already is of that type;
                ' otherwise the column is ignored.
                Continue For
            End If
            p.SetValue(Me, v)
        Next
    End Sub
#End Region

#Region "Comandos"
    ''' <summary>A command on the given connection, or on the session's, inside the session's open transaction.</summary>
    Public Shared Function Comando(sql As String, cn As MySqlConnection, tr As MySqlTransaction, ParamArray valores() As Object) As MySqlCommand
        Dim ses = ClsVariablesSesion.Instancia
        If cn Is Nothing Then cn = ses.getConn
        ' The session transaction is attached only when the command runs on the session
        ' connection. A caller's own connection with no tr runs outside any transaction.
        If tr Is Nothing AndAlso cn Is ses.getConn Then tr = ses.getTrn
        Dim cmd As New MySqlCommand(sql, cn, tr)
        For i = 0 To valores.Length - 1
            ' Values bind by position to ?p0, ?p1 and so on, and Nothing is sent as NULL.
            cmd.Parameters.AddWithValue("?p" & i, If(valores(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Rows of T's table that match the condition (parameters ?p0, ?p1, ...).</summary>
    Public Shared Function Listar(Of T As {dbTABLAS, New})(condicion As String, ParamArray valores() As Object) As List(Of T)
        Dim lista As New List(Of T)
        ' The condition text becomes the WHERE clause as given, with its values bound as ?pN. An
        ' empty condition reads the whole table.
        Dim sql = "SELECT * FROM " & GetType(T).Name & If(condicion <> "", " WHERE " & condicion, "")
        Using cmd = Comando(sql, Nothing, Nothing, valores)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    Dim o As New T
                    o.Asignar(dr)
                    ' Marked U, the same as after Llenar and Insert.
                    o.EstadoFila = "U"c
                    lista.Add(o)
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>"?pN,?pN+1,..." for the list's items, which it adds to valores (N = their count before).</summary>
    Public Shared Function Marcadores(Of T)(lista As IEnumerable(Of T), valores As List(Of Object)) As String
        Dim n = valores.Count
        valores.AddRange(lista.Cast(Of Object))
        ' Numbering starts after the values already present, so several lists can share one
        ' parameter array. With valores {"NOTA DE CREDITO"} and ids {4, 9}, it returns "?p1,?p2"
        ' and valores becomes {"NOTA DE CREDITO", 4, 9}.
        Return String.Join(",", lista.Select(Function(x, i) "?p" & (n + i)))
    End Function

    ''' <summary>Rows of T's table whose column (id by default) is in the list.</summary>
    Public Shared Function ListarPorIds(Of T As {dbTABLAS, New})(ids As IEnumerable(Of Integer), Optional columna As String = "id") As List(Of T)
        ' Empty input returns at once, which also avoids sending an empty "IN ()".
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of T)
        Dim valores As New List(Of Object)
        ' Distinct sends each id once, and the column name is put into the SQL as given.
        Return Listar(Of T)(columna & " IN (" & Marcadores(ids.Distinct, valores) & ")", valores.ToArray)
    End Function

    ''' <summary>Loads the row with this id into the object (FillBy&lt;tabla&gt;).</summary>
    Public Sub Llenar(id As Integer, Optional cn As MySqlConnection = Nothing)
        Using cmd = Comando("SELECT * FROM " & Tabla & " WHERE id = ?p0", cn, Nothing, id)
            Using dr = cmd.ExecuteReader
                ' When no row matches, nothing is assigned and the object keeps its id. vLstPadres
                ' checks for id 0 after Llenar to detect a missing row.
                If dr.Read Then
                    Asignar(dr)
                    EstadoFila = "U"c
                End If
            End Using
        End Using
    End Sub

    Public Sub Insert(cn As MySqlConnection, tr As MySqlTransaction)
        ' Sends every table column that has a property, including server-filled ones, but leaves
        ' out id. A Date.MinValue goes as NULL.
        Dim cols = misColumnas(Tabla, False, Nothing, False).Where(Function(c) Propiedad(Me.GetType, c) IsNot Nothing).ToList
        Using cmd = Comando("INSERT INTO " & Tabla & " (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", cols.Select(Function(c) "?" & c)) & ")", cn, tr)
            For Each c In cols
                cmd.Parameters.AddWithValue("?" & c, ValorColumna(Me, c))
            Next
            cmd.ExecuteNonQuery()
            ' The id becomes the key the server generated for this insert.
            id = CInt(cmd.LastInsertedId)
            ' Holds the transaction actually used: the session's when tr was Nothing on the
            ' session connection, otherwise the one given, or Nothing.
            _trnAlta = cmd.Transaction
        End Using
        EstadoFila = "U"c
    End Sub

    Public Sub Update(cn As MySqlConnection, tr As MySqlTransaction)
        Dim cols = misColumnas(Tabla, False, Nothing, False).Where(Function(c) Propiedad(Me.GetType, c) IsNot Nothing).ToList
        ' Rewrites every mapped column, not just the changed ones, and matches the row by id. An
        ' id of 0 updates no row and raises no error.
        Using cmd = Comando("UPDATE " & Tabla & " SET " & String.Join(",", cols.Select(Function(c) c & "=?" & c)) & " WHERE id=?id", cn, tr)
            For Each c In cols
                cmd.Parameters.AddWithValue("?" & c, ValorColumna(Me, c))
            Next
            cmd.Parameters.AddWithValue("?id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Delete(cn As MySqlConnection, tr As MySqlTransaction)
        ' An object that was never saved does nothing here and keeps its state.
        If id = 0 Then Return
        Using cmd = Comando("DELETE FROM " & Tabla & " WHERE id=?p0", cn, tr, id)
            cmd.ExecuteNonQuery()
        End Using
        ' Marked D even when no row had that id.
        EstadoFila = "D"c
    End Sub

    Public Sub InsertUpdate(cn As MySqlConnection, tr As MySqlTransaction)
        ' A positive id updates; zero or a negative id inserts. A deleted object keeps its id, so
        ' calling this afterwards runs an UPDATE that matches nothing.
        If id > 0 Then Update(cn, tr) Else Insert(cn, tr)
    End Sub
#End Region

#Region "Lazy navigation"
    ''' <summary>The related row loaded by its id; an empty object when the id is 0. Never Nothing.</summary>
    Protected Shared Function Nav(Of T As {dbTABLAS, New})(ByRef campo As T, id As Integer) As T
        ' The cached object is reused while its id matches, or whenever the wanted id is 0, and a
        ' changed foreign key loads the new row. A missing row leaves the object at id 0, so each
        ' later read queries again.
        If campo Is Nothing OrElse (id > 0 AndAlso campo.id <> id) Then
            campo = New T
            If id > 0 Then campo.Llenar(id)
        End If
        Return campo
    End Function

    ''' <summary>The rows of T whose column holds this object's id, loaded on first read. A row inserted
    ''' in the transaction still open had none: a list read there starts with what the code puts in it.</summary>
    Protected Function Lista(Of T As {dbTABLAS, New})(ByRef campo As List(Of T), columna As String) As List(Of T)
        ' AndAlso binds tighter than OrElse, so the list starts empty when id is 0 or when the row
        ' was inserted in the session's current transaction. Otherwise the rows are queried once
        ' and cached, and children inserted later do not appear until the list is set again.
        If campo Is Nothing Then campo = If(id = 0 OrElse _trnAlta IsNot Nothing AndAlso _trnAlta Is ClsVariablesSesion.Instancia.getTrn, New List(Of T), Listar(Of T)(columna & " = ?p0", id))
        Return campo
    End Function
#End Region

#Region "Batch"
    Public Shared Function EncabezadoInsert(tabla As String) As String
        ' Uses the same column set as ArmarValoresInsert, without server-filled columns, so every
        ' values group lines up with this header.
        Return "INSERT INTO " & tabla & " (" & String.Join(",", misColumnas(tabla, False, Nothing, True)) & ") VALUES "
    End Function

    Public Shared Function ArmarValoresInsert(obj As Object, tabla As String, suf As String, cmd As MySqlCommand) As String
        Dim cols = misColumnas(tabla, False, Nothing, True)
        For Each c In cols
            ' The suffix keeps the names of rows in one statement apart, for example ?nombre_0 and
            ' ?nombre_1. A column with no property goes as NULL here.
            cmd.Parameters.AddWithValue("?" & c & suf, ValorColumna(obj, c))
        Next
        Return "(" & String.Join(",", cols.Select(Function(c) "?" & c & suf)) & ")"
    End Function

    ''' <summary>Inserts the items tamLote rows a statement and returns their new ids in insertion order.</summary>
    Public Shared Function InsertarMultiFila(Of T)(lista As List(Of T), tabla As String, encabezado As String, armar As Func(Of T, String, MySqlCommand, String),
                                                 cn As MySqlConnection, tr As MySqlTransaction, filtroIds As String, tamLote As Integer) As List(Of Long)
        Dim ids As New List(Of Long)
        For i = 0 To lista.Count - 1 Step tamLote
            ' Items go in groups of tamLote, with a shorter last group: 250 items at 100 give 100,
            ' 100 and 50. tamLote must be at least 1, or the loop never advances.
            Dim lote = lista.GetRange(i, Math.Min(tamLote, lista.Count - i))
            Using cmd = Comando("", cn, tr)
                ' The suffix uses the position in the whole list (i + j), so names are unique
                ' within the command.
                cmd.CommandText = encabezado & String.Join(",", lote.Select(Function(x, j) armar(x, "_" & (i + j), cmd)))
                cmd.ExecuteNonQuery()
                ' For a multi-row INSERT, MySQL reports the id of the first row of the batch.
                Dim primero = cmd.LastInsertedId
                If filtroIds <> "" Then
                    ' With a filter, the ids read back are the lote.Count lowest matching ids at
                    ' or above the first one, which tolerates gaps in the sequence. filtroIds is
                    ' put into the SQL as given.
                    Using c2 = Comando("SELECT id FROM " & tabla & " WHERE " & filtroIds & " AND id >= ?p0 ORDER BY id LIMIT ?p1", cn, tr, primero, lote.Count)
                        Using dr = c2.ExecuteReader
                            While dr.Read
                                ids.Add(Convert.ToInt64(dr(0)))
                            End While
                        End Using
                    End Using
                Else
                    ' Without a filter, the ids are taken as consecutive from the first one: first
                    ' id 40 and 3 rows give 40, 41 and 42.
                    ids.AddRange(Enumerable.Range(0, lote.Count).Select(Function(k) primero + k))
                End If
            End Using
        Next
        Return ids
    End Function

    ''' <summary>Runs the statement each item builds, tamLote statements at a time.</summary>
    Public Shared Sub EjecutarEnLote(Of T)(lista As List(Of T), armar As Func(Of T, String, MySqlCommand, String), enTransaccionPropia As Boolean,
                                          cn As MySqlConnection, tr As MySqlTransaction, tamLote As Integer)
        For i = 0 To lista.Count - 1 Step tamLote
            Dim lote = lista.GetRange(i, Math.Min(tamLote, lista.Count - i))
            Using cmd = Comando("", cn, tr)
                ' A whole batch goes as one command of ';'-separated statements, which needs a
                ' connection that accepts several statements per command.
                cmd.CommandText = String.Join(";", lote.Select(Function(x, j) armar(x, "_" & (i + j), cmd)))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub
#End Region

End Class
