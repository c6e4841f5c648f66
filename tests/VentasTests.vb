<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each job of Ventas as a caller runs it, against the SQL Server stand-in loaded with the schema,
''' the example's rows and Datos.sql. The tests share one database, so each reads what it checks
''' before and after.
''' </summary>
Public Class VentasTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own Ventas,
    ''' while all tests share the one database.
    ''' </summary>
    Private ReadOnly ventas As New Ventas

    Public Sub New()
        ' Ventas reads the text amounts under this culture, so "1,5" is 1.5 and "1.234,5" is
        ' 1234.5, as ModificarGivesBackTheStoredQuantitiesAndRewritesTheSale asserts. Setting it
        ' in the constructor covers every test.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
    End Sub

    ''' <summary>Sale lines from pairs of product and quantity, amounts as the point of sale types them.</summary>
    Private Shared Function Detalles(ParamArray lineas As Object()) As DataTable
        Dim tabla As New DataTable
        For Each columna In {"Codproducto", "codmoneda", "cantidad", "precioventabruto", "precioventaneto", "precioventalista", "costopromedio", "ultimocosto", "poriva", "pordesc", "porcencomi"}
            tabla.Columns.Add(columna)
        Next
        ' Arguments are read in pairs (product, quantity), so Detalles(1, "2", 3, "1,5") gives two
        ' rows: product 1 with quantity 2 and product 3 with 1.5. An odd count makes lineas(i + 1)
        ' run past the end and throw.
        For i = 0 To lineas.Length - 1 Step 2
            tabla.Rows.Add(lineas(i), 1, lineas(i + 1), "10.000", "10.000", "10.000", "8.000", "8.500", "10", "0", "0")
        Next
        Return tabla
    End Function

    ''' <summary>
    ''' Rows 1 to cantidad, each of "10.000" (10000) and due i months from today. Cuotas(0) gives
    ''' the columns with no rows.
    ''' </summary>
    Private Shared Function Cuotas(cantidad As Integer) As DataTable
        Dim tabla As New DataTable
        tabla.Columns.Add("cuota")
        tabla.Columns.Add("importe")
        tabla.Columns.Add("vencimiento", GetType(Date))
        For i = 1 To cantidad
            tabla.Rows.Add(i, "10.000", Today.AddMonths(i))
        Next
        Return tabla
    End Function

    Private Function Vender(detalles As DataTable) As Long
        ' The header totals "20000" and "2000" are what the tests read back as TOTALGRAVADA and
        ' totaliva. Every sale here gets two installments.
        Return ventas.insertar(0, 1, 1, 1, 1, 1, 1, "", Today, "1", "1", "0", "20000", "2000", "0", "0", 1, 0, "1", detalles, Cuotas(2), "1", "127.0.0.1")
    End Function

    Private Function Modificar(codigo As Long, estado As String, detalles As DataTable) As Boolean
        ' The voucher number "500" and the single installment are what
        ' ModificarGivesBackTheStoredQuantitiesAndRewritesTheSale checks afterwards.
        Return ventas.Modificar(codigo, 1, 1, 1, 1, 1, 1, "500", Today, "1", "1", "0", "30000", "3000", "0", "0", 1, estado, 1, detalles, Cuotas(1), "1")
    End Function

    Private Shared Function Valor(sql As String, ParamArray valores As Object()) As Object
        ' Each read opens its own connection through BD.ABD, so it sees only what Ventas has
        ' committed. Values bind by position as @p0, @p1 and so on. ExecuteScalar gives Nothing
        ' when the query returns no row, which Assert.Null relies on.
        Using cnn = New BD.ABD().Abrir(), cmd As New SqlClient.SqlCommand(sql, cnn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Stock(producto As Long) As Decimal
        Return CDec(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND CODSUCURSAL = 1", producto))
    End Function

    Private Shared Function Filas(tabla As String, codigo As Long) As Long
        ' tabla is spliced into the SQL, so only the fixed table names from these tests are
        ' passed.
        Return CLng(Valor("SELECT COUNT(*) FROM " & tabla & " WHERE CODVENTA = @p0", codigo))
    End Function

    Private Shared Function Estado(codigo As Long) As Object
        ' Nothing once the header row has been deleted, otherwise the stored ESTADO.
        Return Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = @p0", codigo)
    End Function

    <Fact>
    Public Sub InsertarRecordsHeaderLinesAndInstallments()
        Dim codigo = Vender(Detalles(1, "2", 3, "1,5"))
        ' Comparing with MAX(CODVENTA) holds only because no other test can insert in between,
        ' which the assembly attribute ensures.
        Assert.Equal(CLng(Valor("SELECT MAX(CODVENTA) FROM VENTAS")), codigo)
        Assert.Equal(20000D, CDec(Valor("SELECT TOTALGRAVADA FROM VENTAS WHERE CODVENTA = @p0", codigo)))
        Assert.Equal(1.5D, CDec(Valor("SELECT CANTIDADVENTA FROM VENTASDETALLE WHERE CODVENTA = @p0 AND CODPRODUCTO = 3", codigo)))
        ' Two installments of 10000 each sum to 20000, and halving gives 10000 per installment.
        Assert.Equal(10000D, CDec(Valor("SELECT SUM(SALDOCUOTA) / 2 FROM FACTURACOBRAR WHERE CODVENTA = @p0", codigo)))
        Assert.Equal(2L, Filas("VENTASDETALLE", codigo))
    End Sub

    <Fact>
    Public Sub EachSaleTakesTheNextVoucherNumber()
        ' ULTIMO is read first because earlier tests have already moved it. Two sales must then
        ' take ultimo + 1 and ultimo + 2, and leave ULTIMO at ultimo + 2.
        Dim ultimo = CLng(Valor("SELECT ULTIMO FROM DETPC WHERE CODSUCURSAL = 1 AND IP = @p0", "127.0.0.1"))
        Dim primera = Vender(Detalles(1, "1"))
        Dim segunda = Vender(Detalles(1, "1"))
        Assert.Equal(primera + 1, segunda)
        Assert.Equal(ultimo + 1, CLng(Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", primera)))
        Assert.Equal(ultimo + 2, CLng(Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", segunda)))
        Assert.Equal(ultimo + 2, CLng(Valor("SELECT ULTIMO FROM DETPC WHERE CODSUCURSAL = 1 AND IP = @p0", "127.0.0.1")))
    End Sub

    <Fact>
    Public Sub StockStartsAtMinusTheQuantityOrGoesDownByIt()
        Dim antes = Stock(1)
        ' Product 4 starts with no stock row. After a sale of 2,5 the row must hold 0 − 2.5 =
        ' −2.5, while product 1 drops by 3 from its earlier value.
        Assert.Null(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 4"))
        Vender(Detalles(4, "2,5", 1, "3"))
        Assert.Equal(-2.5D, Stock(4))
        Assert.Equal(antes - 3, Stock(1))
    End Sub

    <Fact>
    Public Sub ModificarGivesBackTheStoredQuantitiesAndRewritesTheSale()
        Dim codigo = Vender(Detalles(1, "2"))
        ' The stock is read after the first sale of 2. Modificar must give those 2 back and take
        ' 1234.5, so with antes = 10 it ends at 10 + 2 − 1234.5 = −1222.5.
        Dim antes = Stock(1)
        Assert.True(Modificar(codigo, "0", Detalles(1, "1.234,5", 3, "1")))
        Assert.Equal(antes + 2 - 1234.5D, Stock(1))
        ' The new line for product 3 takes the "10.000" net price from Detalles, and the rewritten
        ' sale has the new two lines and the one installment passed by Modificar.
        Assert.Equal(10000D, CDec(Valor("SELECT PRECIOVENTANETO FROM VENTASDETALLE WHERE CODVENTA = @p0 AND CODPRODUCTO = 3", codigo)))
        Assert.Equal(500D, CDec(Valor("SELECT NUMVENTA FROM VENTAS WHERE CODVENTA = @p0", codigo)))
        Assert.Equal(2L, Filas("VENTASDETALLE", codigo))
        Assert.Equal(1L, Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub ModificarWithAnotherEstadoLeavesStockAloneAndDropsTheInstallments()
        ' The stock is read before the sale. With estado "1" it must return to that value, so the
        ' sale's 2 are given back and the new 5 are not taken.
        Dim antes = Stock(1)
        Dim codigo = Vender(Detalles(1, "2"))
        Assert.True(Modificar(codigo, "1", Detalles(1, "5")))
        Assert.Equal(antes, Stock(1))
        Assert.Equal(0L, Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub AnularKeepsHeaderAndLinesAndRemovesTheInstallments()
        Dim antes = Stock(1)
        Dim codigo = Vender(Detalles(1, "2"))
        ' Anular must restore the stock and set ESTADO to 1. The single line stays, and the two
        ' installments written by Vender are removed.
        Assert.True(ventas.anular(codigo, 1, Detalles(1, "2"), Cuotas(2)))
        Assert.Equal(antes, Stock(1))
        Assert.Equal(1D, CDec(Estado(codigo)))
        Assert.Equal(1L, Filas("VENTASDETALLE", codigo))
        Assert.Equal(0L, Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub EliminarDeletesTheSaleAndGivesTheStockBack()
        Dim antes = Stock(1)
        Dim codigo = Vender(Detalles(1, "2"))
        ' After eliminar the header is gone, so Estado gives Nothing, and the line and installment
        ' counts add up to 0.
        Assert.True(ventas.eliminar(codigo, 1, Detalles(1, "2"), Cuotas(2)))
        Assert.Equal(antes, Stock(1))
        Assert.Null(Estado(codigo))
        Assert.Equal(0L, Filas("VENTASDETALLE", codigo) + Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub EliminarWithAnEmptyDetcobranzaKeepsTheInstallments()
        Dim codigo = Vender(Detalles(1, "2"))
        ' An empty installment table leaves both installments in FACTURACOBRAR even though the
        ' header row is deleted.
        Assert.True(ventas.eliminar(codigo, 1, Detalles(1, "2"), Cuotas(0)))
        Assert.Null(Estado(codigo))
        Assert.Equal(2L, Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub AFailedStatementRollsEverythingBack()
        Dim codigo = Vender(Detalles(1, "2"))
        Dim antes = Stock(1)
        ' The second line's quantity "dos" is not a number. Each of the three calls must return
        ' False and leave the sale as Vender wrote it: same stock, ESTADO 0, one line, two
        ' installments.
        Dim malas = Detalles(1, "2", 1, "dos")
        Assert.False(Modificar(codigo, "0", malas))
        Assert.False(ventas.anular(codigo, 1, malas, Cuotas(2)))
        Assert.False(ventas.eliminar(codigo, 1, malas, Cuotas(2)))
        Assert.Equal(antes, Stock(1))
        Assert.Equal(0D, CDec(Estado(codigo)))
        Assert.Equal(1L, Filas("VENTASDETALLE", codigo))
        Assert.Equal(2L, Filas("FACTURACOBRAR", codigo))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoListsTheCompanysSales()
        Dim codigo = Vender(Detalles(1, "1"))
        ' The new sale must appear once under company 1, while company 2 has no sales at all.
        Assert.Single(ventas.DsRecorrerCodigo(1).Tables(0).Select("codventa = " & codigo))
        Assert.Empty(ventas.DsRecorrerCodigo(2).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionGivesTheSaleWithItsNames()
        Dim codigo = Vender(Detalles(1, "1"))
        ' Client and seller names come from Datos.sql and are joined to the sale. totaliva is the
        ' "2000" passed by Vender.
        Dim venta = ventas.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        Assert.Equal("BENITEZ, ANA", venta("nombrecliente"))
        Assert.Equal("CARLOS ROJAS", venta("desvendedor"))
        Assert.Equal(Today, CDate(venta("fechaventa")))
        Assert.Equal(2000D, CDec(venta("totaliva")))
    End Sub

    <Fact>
    Public Sub Estado5IsLeftOutOfTheListings()
        Dim codigo = Vender(Detalles(1, "1"))
        ' After Modificar sets estado "5", the sale drops out of both the company listing and the
        ' lookup by code.
        Assert.True(Modificar(codigo, "5", Detalles(1, "1")))
        Assert.Empty(ventas.DsRecorrerCodigo(1).Tables(0).Select("codventa = " & codigo))
        Assert.Empty(ventas.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub DrDetalleReadsTheLinesWithTheirProducts()
        Dim codigo = Vender(Detalles(1, "2", 3, "1,5"))
        ' Keyed by product description, so the check does not depend on the order in which the
        ' lines come back.
        Dim lineas As New Dictionary(Of String, Decimal)
        Dim lector = ventas.drDetalle(codigo)
        While lector.Read()
            lineas(lector("desproducto")) = lector("cantidadventa")
        End While
        lector.Close()
        Assert.Equal(2D, lineas("YERBA MATE 1 KG"))
        Assert.Equal(1.5D, lineas("CAFE 500 G"))
    End Sub

    <Fact>
    Public Sub DrfaccobReadsTheInstallments()
        Dim codigo = Vender(Detalles(1, "1"))
        Dim lector = ventas.drfaccob(codigo)
        ' The first row read is installment 1: 10000, due one month from today, as Cuotas(2) built
        ' it.
        Assert.True(lector.Read())
        Assert.Equal(1D, CDec(lector("cuota")))
        Assert.Equal(10000D, CDec(lector("importe")))
        Assert.Equal(Today.AddMonths(1), CDate(lector("vencimiento")))
        lector.Close()
    End Sub

    <Fact>
    Public Sub ClosingAReaderReleasesItsConnection()
        Dim codigo = Vender(Detalles(1, "1"))
        ' More readers than the connection pool's default 100 connections.
        For vez = 1 To 101
            ventas.drDetalle(codigo).Close()
            ventas.drfaccob(codigo).Close()
            ventas.Producto_Sucursal(3, 2).Close()
            ventas.BuscarConfiguracion(1).Close()
        Next
    End Sub

    <Fact>
    Public Sub ProductosDatosLooksUpEveryCode()
        ' Product 3 has every code set, so its family, account, VAT coefficient 11 and price 12500
        ' are found. Product 1 has none, and its lookups give an empty description and a price of
        ' 0.
        Dim producto = ventas.Productos_Datos(3, 1, 1, 1, 1).Tables(0).Rows(0)
        Assert.Equal("CAFE 500 G", producto("DESPRODUCTO"))
        Assert.Equal("ALMACEN", producto("DESFAMILIA"))
        Assert.Equal("MERCADERIAS", producto("DESCTAMER"))
        Assert.Equal(11D, CDec(producto("COHEFICIENTEIVA")))
        Assert.Equal(12500D, CDec(producto("PRECIOVENTA")))
        Dim sinCodigos = ventas.Productos_Datos(1, 1, 1, 1, 1).Tables(0).Rows(0)
        Assert.Equal("", sinCodigos("DESFAMILIA"))
        Assert.Equal(0D, CDec(sinCodigos("PRECIOVENTA")))
    End Sub

    <Fact>
    Public Sub ProductoSucursalReadsTheStockAtTheBranch()
        ' Branch 2 holds 7.5 of product 3. Product 4 has no row there, so Read gives False.
        Dim lector = ventas.Producto_Sucursal(3, 2)
        Assert.True(lector.Read())
        Assert.Equal(7.5D, CDec(lector("CANTIDAD")))
        lector.Close()
        Assert.False(ventas.Producto_Sucursal(4, 2).Read())
    End Sub

    <Fact>
    Public Sub ProductoPrecioGivesEveryPriceOfTheProduct()
        Dim precios = ventas.Producto_Precio(3, 1, 1).Tables(0)
        ' Sorted by CODPRIORIDAD, product 3's prices come back as 12500 and then 11000.
        Assert.Equal({12500D, 11000D}, precios.Select("", "CODPRIORIDAD").Select(Function(fila) CDec(fila("PRECIOVENTA"))))
    End Sub

    <Fact>
    Public Sub BuscarConfiguracionReadsUnsetFlagsAsZero()
        Dim lector = ventas.BuscarConfiguracion(1)
        Assert.True(lector.Read())
        ' CONTROLLIMITE reads 0 where the flag is unset, alongside 30 days for VENCIMIENTOFACTURA
        ' and 1 for MODIFICAPRECIO.
        Assert.Equal(30D, CDec(lector("VENCIMIENTOFACTURA")))
        Assert.Equal(0D, CDec(lector("CONTROLLIMITE")))
        Assert.Equal(1D, CDec(lector("MODIFICAPRECIO")))
        lector.Close()
    End Sub

    <Fact>
    Public Sub OrdenPrioridadGivesTheFirstPriority()
        ' The method takes the column names to return. Exactly one row is expected, and it holds
        ' the first priority.
        Dim fila = Assert.Single(ventas.OrdenPrioridad("CODPRIORIDAD", "NUMPRIORIDAD", "DESPRIORIDAD", "PRECIOPRIORIDAD", 1).Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal("P1", fila("NUMPRIORIDAD"))
        Assert.Equal("LISTA", fila("DESPRIORIDAD"))
    End Sub
End Class
