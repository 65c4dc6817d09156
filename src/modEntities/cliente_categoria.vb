''' <summary>A client category; categories form a tree through padre_id.</summary>
Public Class cliente_categoria
    Inherits dbTABLAS

    ''' <summary>
    ''' Filled on the first read and kept for the life of the object, so a later change to padre_id
    ''' does not refresh it.
    ''' </summary>
    Private _vLstPadres As List(Of cliente_categoria)

    Public Property nombre As String = ""
    Public Property padre_id As Integer

    ''' <summary>Wholesale category: adicional MAYORISTA=SI.</summary>
    Public ReadOnly Property vEsMayoristaAdic As Boolean
        Get
            Return hasAdicional("MAYORISTA", "SI")
        End Get
    End Property

    ''' <summary>The ancestor categories, nearest first.</summary>
    Public ReadOnly Property vLstPadres As List(Of cliente_categoria)
        Get
            If _vLstPadres Is Nothing Then
                _vLstPadres = New List(Of cliente_categoria)
                Dim padreId = padre_id
                ' The walk stops at a zero parent, at a parent equal to this category, or at an id
                ' already collected, so cycles end. For example, 7→5→3→5 collects 5 and 3, then
                ' stops.
                While padreId > 0 AndAlso padreId <> id AndAlso Not _vLstPadres.Exists(Function(c) c.id = padreId)
                    Dim padre As New cliente_categoria
                    padre.Llenar(padreId)
                    ' A parent id with no row leaves padre.id at 0, which ends the walk instead of
                    ' adding an empty category.
                    If padre.id = 0 Then Exit While
                    _vLstPadres.Add(padre)
                    padreId = padre.padre_id
                End While
            End If
            Return _vLstPadres
        End Get
    End Property

End Class
