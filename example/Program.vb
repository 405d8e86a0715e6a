''' <summary>
''' Builds an in-memory order-detail data set from the command line and prints it as XML. Each
''' argument becomes one unsent detail row for the same order, with a new supplier id, that argument
''' as the mail and creation stamps. The first row is then found again by its key and marked as sent
''' with send and modification stamps.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim pedidoId As Guid = Guid.NewGuid()
        Dim operadorId As Guid = Guid.NewGuid()
        Dim ds As New PedidosDetalleDataSet()

        For Each mail As String In args
            Dim fila As PedidosDetalleDataSet.PedidosDetalleRow = ds.PedidosDetalle.NewPedidosDetalleRow()
            fila.Id = Guid.NewGuid()
            fila.PedidoId = pedidoId
            fila.ProveedorId = Guid.NewGuid()
            fila.PrvMailPedido = mail
            fila.EstadoEnvio = False
            fila.FechaAlta = Date.Now
            fila.SucursalAltaId = 1
            fila.OperadorAltaId = operadorId
            ds.PedidosDetalle.AddPedidosDetalleRow(fila)
        Next

        ' Row 0 exists only if at least one argument was given. FindById returns that same row
        ' object, so the edits below change the row that WriteXml prints.
        Dim enviada As PedidosDetalleDataSet.PedidosDetalleRow = ds.PedidosDetalle.FindById(ds.PedidosDetalle(0).Id)
        enviada.EstadoEnvio = True
        enviada.FechaEnviado = Date.Now
        enviada.FechaModificacion = Date.Now
        enviada.SucursalModificacionId = 1
        enviada.OperadorModificacionId = operadorId

        ds.WriteXml(Console.Out)
    End Sub

End Module
