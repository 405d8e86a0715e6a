''' <summary>
''' Exercises the typed order-detail data set's one table: its shape and key, adding rows from a
''' value list or a prepared row, key and not-null checks, lookup by Id, the nullable send date,
''' typed row events, clone and copy, and round trips through XmlSerializer and BinaryFormatter in
''' both schema serialization modes. Shared helpers build rows with fixed values and a committed
''' two-row set. The helpers compare tables row by row through key lookup, so row order never
''' matters.
''' </summary>
Public Class PedidosDetalleDataSetTests

    ''' <summary>
    ''' Values go in column order: Id, PedidoId, ProveedorId, mail, EstadoEnvio, FechaEnviado,
    ''' FechaAlta, SucursalAltaId, OperadorAltaId, FechaModificacion, SucursalModificacionId,
    ''' OperadorModificacionId. Fresh Guids on each call keep the Id keys unique.
    ''' </summary>
    Private Shared Function AgregarFila(ByVal tabla As PedidosDetalleDataSet.PedidosDetalleDataTable, ByVal mail As String) As PedidosDetalleDataSet.PedidosDetalleRow
        Return tabla.AddPedidosDetalleRow(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), mail, True, #12/1/2026 10:30:00 AM#, #11/30/2026 9:00:00 AM#, 3, Guid.NewGuid(), #12/2/2026 8:15:00 AM#, 4, Guid.NewGuid())
    End Function

    Private Shared Function DataSetConDosFilas() As PedidosDetalleDataSet
        Dim ds As New PedidosDetalleDataSet()
        AgregarFila(ds.PedidosDetalle, "ventas@ferreteria.example")
        Dim fila = AgregarFila(ds.PedidosDetalle, "compras@maderas.example")
        ' Nulling the second row's send date gives the copy and serialization tests one row with a
        ' null optional column.
        fila.SetFechaEnviadoNull()
        ' Commits both added rows so they are Unchanged before the set is cloned, copied or
        ' serialized.
        ds.AcceptChanges()
        Return ds
    End Function

    ''' <summary>
    ''' Counts must match first. Then each expected row is looked up by Id, so a row missing from
    ''' tabla yields Nothing and the ItemArray access fails the test.
    ''' </summary>
    Private Shared Sub AssertMismasFilas(ByVal esperado As DataTable, ByVal tabla As PedidosDetalleDataSet.PedidosDetalleDataTable)
        Assert.Equal(esperado.Rows.Count, tabla.Count)
        For Each fila As DataRow In esperado.Rows
            Dim leida = tabla.FindById(CType(fila("Id"), Guid))
            ' ItemArray compares every column value in column order, including DBNull for the
            ' nulled send date.
            Assert.Equal(fila.ItemArray, leida.ItemArray)
            ' Also checks that the typed PrvMailPedido property reads the same column as the raw
            ' indexer.
            Assert.Equal(CStr(fila("PrvMailPedido")), leida.PrvMailPedido)
        Next
    End Sub

    <Fact>
    Public Sub Create_ExposesTypedTableWithIdAsKey()
        Dim ds As New PedidosDetalleDataSet()

        Assert.Same(ds.Tables("PedidosDetalle"), ds.PedidosDetalle)
        Assert.Equal(12, ds.PedidosDetalle.Columns.Count)
        ' The key must be exactly the Id column, which is why a duplicate Id below is refused.
        Assert.Equal(New DataColumn() {ds.PedidosDetalle.IdColumn}, ds.PedidosDetalle.PrimaryKey)
    End Sub

    <Fact>
    Public Sub Add_BothWays_AndRefusesDuplicateIdAndMissingKeys()
        Dim tabla = New PedidosDetalleDataSet().PedidosDetalle
        Dim primera = AgregarFila(tabla, "ventas@ferreteria.example")
        Dim segunda = tabla.NewPedidosDetalleRow()
        segunda.Id = Guid.NewGuid()
        segunda.PedidoId = primera.PedidoId
        segunda.ProveedorId = Guid.NewGuid()
        ' Only Id, PedidoId and ProveedorId are set, and the add still succeeds, so the remaining
        ' nine columns accept nulls.
        tabla.AddPedidosDetalleRow(segunda)

        Assert.Equal(2, tabla.Count)
        Assert.Same(primera, tabla(0))
        Assert.Same(segunda, tabla(1))

        Dim repetida = tabla.NewPedidosDetalleRow()
        repetida.Id = primera.Id
        repetida.PedidoId = primera.PedidoId
        repetida.ProveedorId = Guid.NewGuid()
        ' Reusing the first row's Id breaks the primary key, so the add throws
        ' ConstraintException.
        Assert.Throws(Of ConstraintException)(Sub() tabla.AddPedidosDetalleRow(repetida))

        Dim sinProveedor = tabla.NewPedidosDetalleRow()
        sinProveedor.Id = Guid.NewGuid()
        sinProveedor.PedidoId = primera.PedidoId
        ' Leaving ProveedorId unset throws NoNullAllowedException; leaving PedidoId unset does the
        ' same below.
        Assert.Throws(Of NoNullAllowedException)(Sub() tabla.AddPedidosDetalleRow(sinProveedor))

        Dim sinPedido = tabla.NewPedidosDetalleRow()
        sinPedido.Id = Guid.NewGuid()
        sinPedido.ProveedorId = Guid.NewGuid()
        Assert.Throws(Of NoNullAllowedException)(Sub() tabla.AddPedidosDetalleRow(sinPedido))
        ' None of the three refused rows were added, so the count stays at 2.
        Assert.Equal(2, tabla.Count)
    End Sub

    <Fact>
    Public Sub FindById_ReturnsKnownRowAndNothingForUnknownId()
        Dim tabla = New PedidosDetalleDataSet().PedidosDetalle
        AgregarFila(tabla, "ventas@ferreteria.example")
        Dim fila = AgregarFila(tabla, "compras@maderas.example")

        Assert.Same(fila, tabla.FindById(fila.Id))
        ' An unknown key returns Nothing rather than throwing.
        Assert.Null(tabla.FindById(Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub Fields_ReadBackWhatWasSet_AndNullOptionalColumnThrowsNamingIt()
        Dim tabla = New PedidosDetalleDataSet().PedidosDetalle
        Dim id = Guid.NewGuid(), pedido = Guid.NewGuid(), proveedor = Guid.NewGuid(), alta = Guid.NewGuid(), modificacion = Guid.NewGuid()
        Dim fila = tabla.AddPedidosDetalleRow(id, pedido, proveedor, "ventas@ferreteria.example", True, #12/1/2026 10:30:00 AM#, #11/30/2026 9:00:00 AM#, 3, alta, #12/2/2026 8:15:00 AM#, 4, modificacion)

        Assert.Equal(id, fila.Id)
        Assert.Equal(pedido, fila.PedidoId)
        Assert.Equal(proveedor, fila.ProveedorId)
        Assert.Equal("ventas@ferreteria.example", fila.PrvMailPedido)
        Assert.True(fila.EstadoEnvio)
        Assert.Equal(#12/1/2026 10:30:00 AM#, fila.FechaEnviado)
        Assert.Equal(#11/30/2026 9:00:00 AM#, fila.FechaAlta)
        Assert.Equal(3, fila.SucursalAltaId)
        Assert.Equal(alta, fila.OperadorAltaId)
        Assert.Equal(#12/2/2026 8:15:00 AM#, fila.FechaModificacion)
        Assert.Equal(4, fila.SucursalModificacionId)
        Assert.Equal(modificacion, fila.OperadorModificacionId)

        Assert.False(fila.IsFechaEnviadoNull())
        fila.SetFechaEnviadoNull()
        Assert.True(fila.IsFechaEnviadoNull())
        ' Once the column holds DBNull, the typed getter throws StrongTypingException instead of
        ' returning a value. Its message quotes the column name.
        Dim ex = Assert.Throws(Of StrongTypingException)(Function() fila.FechaEnviado)
        Assert.Contains("'FechaEnviado'", ex.Message)
    End Sub

    <Fact>
    Public Sub RemoveAndEvents_RaiseTypedEventsAndTakeRowOut()
        Dim tabla = New PedidosDetalleDataSet().PedidosDetalle
        Dim eventos As New List(Of String)
        Dim filas As New List(Of PedidosDetalleDataSet.PedidosDetalleRow)
        AddHandler tabla.PedidosDetalleRowChanging, Sub(s, e) eventos.Add("Changing " & e.Action.ToString())
        AddHandler tabla.PedidosDetalleRowChanged, Sub(s, e)
                                                        eventos.Add("Changed " & e.Action.ToString())
                                                        filas.Add(e.Row)
                                                    End Sub
        AddHandler tabla.PedidosDetalleRowDeleting, Sub(s, e)
                                                         eventos.Add("Deleting " & e.Action.ToString())
                                                         filas.Add(e.Row)
                                                     End Sub
        AddHandler tabla.PedidosDetalleRowDeleted, Sub(s, e) eventos.Add("Deleted " & e.Action.ToString())

        Dim fila = AgregarFila(tabla, "ventas@ferreteria.example")
        ' Removing the row raises Deleting and Deleted after the Changing and Changed pair from
        ' the add. It also takes the row out of the table, which leaves a count of 0.
        tabla.RemovePedidosDetalleRow(fila)

        Assert.Equal({"Changing Add", "Changed Add", "Deleting Delete", "Deleted Delete"}, eventos)
        ' The typed Changed and Deleting arguments hand back the very row object that was added.
        Assert.Equal({fila, fila}, filas)
        Assert.Equal(0, tabla.Count)
    End Sub

    <Fact>
    Public Sub CloneAndCopy_KeepTypedTable()
        Dim ds = DataSetConDosFilas()

        Dim clon = Assert.IsType(Of PedidosDetalleDataSet)(ds.Clone())
        Assert.Same(clon.Tables("PedidosDetalle"), clon.PedidosDetalle)
        ' Clone copies the schema but no rows, and it keeps the typed table reachable both by name
        ' and by property.
        Assert.Equal(0, clon.PedidosDetalle.Count)
        AgregarFila(clon.PedidosDetalle, "ventas@ferreteria.example")
        ' Rows added to the clone leave the source set at its two rows.
        Assert.Equal(2, ds.PedidosDetalle.Count)

        Dim copia = Assert.IsType(Of PedidosDetalleDataSet.PedidosDetalleDataTable)(ds.PedidosDetalle.Copy())
        AssertMismasFilas(ds.PedidosDetalle, copia)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub XmlSerializer_RoundTripKeepsRows(ByVal modo As SchemaSerializationMode)
        Dim ds = DataSetConDosFilas()
        ds.SchemaSerializationMode = modo
        Dim serializador As New XmlSerializer(GetType(PedidosDetalleDataSet))
        Dim texto As New StringWriter()
        serializador.Serialize(texto, ds)

        Dim leido = CType(serializador.Deserialize(New StringReader(texto.ToString())), PedidosDetalleDataSet)

        AssertMismasFilas(ds.PedidosDetalle, leido.PedidosDetalle)
        ' The nulled send date of the second row must come back as null, not as a default date.
        Assert.True(leido.PedidosDetalle.FindById(ds.PedidosDetalle(1).Id).IsFechaEnviadoNull())
    End Sub

    <Fact>
    Public Sub GetTypedDataSetSchema_AddsSchemaOnce()
        Dim xs As New XmlSchemaSet()

        ' The call adds the data set's schema to xs. It returns a type whose sequence starts with
        ' an any element in the data set's namespace.
        Dim tipo = PedidosDetalleDataSet.GetTypedDataSetSchema(xs)
        Assert.Equal(1, xs.Count)
        Dim texto As New StringWriter()
        For Each esquema As XmlSchema In xs.Schemas()
            esquema.Write(texto)
        Next
        Assert.Contains("name=""PedidosDetalle""", texto.ToString())
        Assert.Equal(New PedidosDetalleDataSet().Namespace, CType(CType(tipo.Particle, XmlSchemaSequence).Items(0), XmlSchemaAny).Namespace)

        PedidosDetalleDataSet.GetTypedDataSetSchema(xs)
        ' A second call finds the schema already present and leaves the set at one schema.
        Assert.Equal(1, xs.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub BinaryFormatter_RoundTripsDataSet(ByVal modo As SchemaSerializationMode)
        Dim ds = DataSetConDosFilas()
        ds.SchemaSerializationMode = modo

        Dim leido = Assert.IsType(Of PedidosDetalleDataSet)(RoundTripBinario(ds))

        AssertMismasFilas(ds.PedidosDetalle, leido.PedidosDetalle)
    End Sub

    <Fact>
    Public Sub BinaryFormatter_RoundTripsTableAlone()
        Dim ds = DataSetConDosFilas()

        ' The table is copied first so it is serialized on its own, without its data set, and must
        ' come back as the typed table.
        Dim tabla = Assert.IsType(Of PedidosDetalleDataSet.PedidosDetalleDataTable)(RoundTripBinario(ds.PedidosDetalle.Copy()))

        AssertMismasFilas(ds.PedidosDetalle, tabla)
    End Sub

    Private Shared Function RoundTripBinario(ByVal grafo As Object) As Object
        Dim formateador As New BinaryFormatter()
        Dim flujo As New MemoryStream()
        formateador.Serialize(flujo, grafo)
        ' Serialize leaves the stream at its end, so it is rewound for Deserialize to read from
        ' the first byte.
        flujo.Position = 0
        Return formateador.Deserialize(flujo)
    End Function
End Class
