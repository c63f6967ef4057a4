''' <summary>
''' Order received, sent back to the service with atualiza_status_pedidos.
''' </summary>
Public Class ClassPedidoID
    Public Property cod_empresa As String
    Public Property id_pedido As String
    Public Property codigo_vendedor As String
    Public Property items As List(Of ItemPedidoID)
End Class

Public Class ItemPedidoID
    Public Property id_item As String
End Class
