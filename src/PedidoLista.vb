''' <summary>
''' Orders returned by the service's consulta_pedido, as GravaPedido reads them.
''' </summary>
Public Class PedidoLista
    Public Property pedidos As List(Of Pedido)
End Class

Public Class Pedido
    Public Property id_ped As String
    Public Property cli As String
    Public Property ven As String
    Public Property emi As String
    Public Property fmr As String
    Public Property obsped As String
    Public Property itens As List(Of ItemPedido)
End Class

Public Class ItemPedido
    Public Property id_prod As String
    Public Property qtd As String
    Public Property vun As String
End Class
