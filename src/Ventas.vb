' Records, edits, cancels and deletes sales in SQL Server, and reads back a sale, its lines, its
' instalments, branch stock, prices and sales settings. Each write method takes a connection from
' ser.Abrir and starts one ReadCommitted transaction named Comprobanteventas, then runs every
' statement through one command bound to it. The header, lines, branch stock and FACTURACOBRAR
' rows therefore commit together or roll back together. Quantities, line amounts and instalment
' amounts are treated as text with dots for thousands and a comma for decimals, and are turned
' into dot-decimal text before being bound. The read methods either fill a DataSet and close the
' connection, or return an open SqlDataReader that owns it. The cnn and sql fields are reassigned
' by every method.
Imports System.Data.SqlClient
Public Class Ventas
    Dim sql As String
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Shared reader: insertar and Modificar use it for their stock checks and for the stored
    ''' lines, and the methods that return a reader hand this same object to their callers.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Every connection comes from Abrir on this object. drDetalle, BuscarConfiguracion, drfaccob
    ''' and Producto_Sucursal assign a new BD.ABD here before opening, and the other methods use
    ''' whatever instance the field holds at that moment.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Read only by insertar, which calls MaximoMas1 on it to get the new sale code. In Modificar a
    ''' local Integer named max hides this field.
    ''' </summary>
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim sentFuncion2 As New Funcion.Cadenas
    Dim codA As Long
    Dim costo_promedio As Decimal
    Dim ds As DataSet
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' strFecha is set at the start of insertar and Modificar. It is then spliced as a quoted
    ''' FECGRA literal into each VENTAS, PRODUCTOSUCURSAL and FACTURACOBRAR statement that those
    ''' methods run.
    ''' </summary>
    Dim strFecha As String
    ''' <summary>
    ''' Spanish (Paraguay) culture with user overrides enabled, the True argument. It is used only
    ''' to parse the current time in insertar and Modificar.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    ''' <summary>
    ''' Holds the current time after the round trip through formato. strFecha is its text form.
    ''' </summary>
    Dim ahora As Date


    ''' <summary>
    ''' Writes a new sale and returns its code, or shows a message box and returns 0 when anything
    ''' fails. detalles must carry the columns Codproducto, codmoneda, cantidad, precioventabruto,
    ''' precioventaneto, precioventalista, costopromedio, ultimocosto, poriva, pordesc and
    ''' porcencomi. detcobranza must carry cuota, vencimiento and importe. The stored code comes
    ''' from max.MaximoMas1 and overwrites whatever the caller passed as codventas.
    ''' </summary>
    Public Function insertar(ByVal codventas As Long, _
                             ByVal codigo_moneda As Long, _
                             ByVal codigo_usuario As Long, _
                             ByVal codigo_empresa As Long, _
                             ByVal codigo_sucursal As Integer, _
                             ByVal codigo_cliente As Long, _
                             ByVal codigo_comprobante As Integer, _
                             ByVal numero_venta As String, _
                             ByVal fecha_venta As Date, _
                             ByVal cotizacion1 As String, _
                             ByVal cotizacion2 As String, _
                             ByVal total_exenta As String, _
                             ByVal total_gravada As String, _
                             ByVal total_iva As String, _
                             ByVal total_descuento As String, _
                             ByVal porcendescuento As String, _
                             ByVal codvendedor As Integer, _
                             ByVal estado As Integer, _
                             ByVal tipoventa As String, _
                             ByVal detalles As DataTable, _
                             ByVal detcobranza As DataTable, _
                             ByVal modalidad As String, _
                             ByVal codigo_ip As String) As Long
        ' The connection has to be open on return from Abrir, because MaximoMas1 and
        ' BeginTransaction use it straight away. The Finally block closes it in every outcome.
        cnn = ser.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim a As Integer
        Dim cadena_valor As String
        Dim ultimocosto As String
        Dim poriva As String
        Dim precioventalista As String
        Dim costopromedio As String
        Dim precioventaneto As String
        Dim porcencomi As String
        Dim cantidad As String
        Dim precioventabruto As String
        Dim pordesc As String

        costo_promedio = 0
        'PARA SACAR EL CODIGO MAXIMO DEL COBRO.
        codventas = max.MaximoMas1("CODventa", "ventaS", cnn)

        ' A result of 0 is turned into 1, so the header never gets code 0.
        If codventas = 0 Then
            codventas = 1
        End If
        ' Now is converted to text in the current culture and then parsed back with formato. The
        ' text form in strFecha goes into the SQL as a quoted literal, so the server must be able
        ' to read that text as a date.
        ahora = Date.Parse(Microsoft.VisualBasic.Now, formato)
        strFecha = CStr(ahora)
        Dim myTrans As SqlTransaction
        ' One named transaction covers the DETPC counter, the header, the lines, the stock changes
        ' and the instalments. The Catch rolls back using the same name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The batch reads ULTIMO from DETPC for this company, branch, @ip and voucher type,
            ' and adds one. A NULL ULTIMO gives 1, and ULTIMO 41 gives 42. It stores the result as
            ' NUMventa and writes it back to ULTIMO, so the next sale for that IP continues from
            ' it. If no DETPC row matches, the subquery returns no row, @NUMERO stays NULL and the
            ' UPDATE changes nothing. fecha_venta and the numeric codes are concatenated into the
            ' text; the other values are bound.
            sql = "DECLARE @NUMERO numeric(9) " _
            & "set @NUMERO = (" _
            & "SELECT isnull(D.ULTIMO+1,1) AS ULTIMO " _
            & "FROM DETPC D " _
            & "WHERE D.codempresa = " & codigo_empresa & " " _
            & "And D.CODSUCURSAL = " & codigo_sucursal & " " _
            & "AND D.IP = @ip " _
            & "AND D.CODCOMPROBANTE = " & codigo_comprobante & ") " _
            & "INSERT INTO VENTAS(CODVENTA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODCLIENTE, CODCOMPROBANTE, NUMventa, FECHAventa, PORCENTAJEDESCUENTO, CODVENDEDOR, TIPOVENTA, COTIZACION1, COTIZACION2, MODALIDADPAGO, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, ESTADO, FECGRA) " _
            & " VALUES (" & codventas & ", " _
            & "" & codigo_moneda & ", " _
            & "" & codigo_usuario & ", " _
            & "" & codigo_empresa & ", " _
            & "" & codigo_sucursal & ", " _
            & "" & codigo_cliente & ", " _
            & "" & codigo_comprobante & ", " _
            & "@numero, '" & fecha_venta & "', " _
            & "@porcendescuento, " _
            & "" & codvendedor & ", " _
            & "@tipoventa, " _
            & "@cotizacion1, " _
            & "@cotizacion2, " _
            & "@modalidad, " _
            & "@total_exenta, " _
            & "@total_gravada, " _
            & "@total_iva, " _
            & "@total_descuento, " _
            & "" & estado & ", " _
            & "'" & strFecha & "')" _
            & " UPDATE DETPC SET ULTIMO =  @numero" _
            & " WHERE IP = @ip AND CODEMPRESA = " & codigo_empresa & " AND CODSUCURSAL = " & codigo_sucursal & " AND CODCOMPROBANTE = " & codigo_comprobante & ""
            cmd.CommandText = sql
            ' The same command object carries every statement of the transaction, so the earlier
            ' parameters must be cleared before the new ones are added.
            cmd.Parameters.Clear()
            ' @ip appears twice in the batch, once in the SELECT and once in the UPDATE, but it is
            ' bound only once.
            cmd.Parameters.AddWithValue("@ip", codigo_ip)
            ' The header's discount, exchange rates and totals are bound exactly as the caller
            ' passed them. They do not get the dot and comma conversion that the line values get
            ' below.
            cmd.Parameters.AddWithValue("@porcendescuento", porcendescuento)
            cmd.Parameters.AddWithValue("@tipoventa", tipoventa)
            cmd.Parameters.AddWithValue("@cotizacion1", cotizacion1)
            cmd.Parameters.AddWithValue("@cotizacion2", cotizacion2)
            cmd.Parameters.AddWithValue("@modalidad", modalidad)
            cmd.Parameters.AddWithValue("@total_exenta", total_exenta)
            cmd.Parameters.AddWithValue("@total_gravada", total_gravada)
            cmd.Parameters.AddWithValue("@total_iva", total_iva)
            cmd.Parameters.AddWithValue("@total_descuento", total_descuento)
            cmd.ExecuteNonQuery()
            ' This is the first of three passes over detalles. It inserts one VENTASDETALLE row
            ' per line under the new sale code, and an empty detalles writes a header with no
            ' lines.
            For a = 0 To detalles.Rows.Count - 1
                ' Assigning the cell to a String converts it. A DBNull cell throws here, which
                ' sends control to the Catch and rolls back the whole sale.
                cantidad = detalles.Rows(a).Item("cantidad")
                ' Thousands dots are removed before commas become decimal points. In this order
                ' "1.234,50" becomes "1234,50" and then "1234.50". In the reverse order the new
                ' decimal point would be removed as well, giving "123450".
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                precioventabruto = detalles.Rows(a).Item("precioventabruto")
                precioventabruto = precioventabruto.Replace(".", "")
                precioventabruto = precioventabruto.Replace(",", ".")
                precioventaneto = detalles.Rows(a).Item("precioventaneto")
                precioventaneto = precioventaneto.Replace(".", "")
                precioventaneto = precioventaneto.Replace(",", ".")
                precioventalista = detalles.Rows(a).Item("precioventalista")
                precioventalista = precioventalista.Replace(".", "")
                precioventalista = precioventalista.Replace(",", ".")
                costopromedio = detalles.Rows(a).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")
                ultimocosto = detalles.Rows(a).Item("ultimocosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")
                poriva = detalles.Rows(a).Item("poriva")
                poriva = poriva.Replace(".", "")
                poriva = poriva.Replace(",", ".")
                pordesc = detalles.Rows(a).Item("pordesc")
                pordesc = pordesc.Replace(".", "")
                pordesc = pordesc.Replace(",", ".")
                porcencomi = detalles.Rows(a).Item("porcencomi")
                porcencomi = porcencomi.Replace(".", "")
                porcencomi = porcencomi.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, COSTOULTIMO, IVA, [DESC], PORCENCOMI) " _
                    & "VALUES (@codproducto, " _
                    & "" & codventas & ", " _
                    & "@codmoneda, " _
                    & "@cantidad, " _
                    & "@precioventabruto, " _
                    & "@precioventaneto, " _
                    & "@precioventalista, " _
                    & "@costopromedio, " _
                    & "@ultimocosto, " _
                    & "@poriva, " _
                    & "@pordesc, " _
                    & "@porcencomi " _
                    & ")"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' Codproducto and codmoneda are bound as the raw cell values, so their column
                ' types decide the parameter types.
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@codmoneda", detalles.Rows(a).Item("codmoneda"))
                cmd.Parameters.AddWithValue("@cantidad", cantidad)
                cmd.Parameters.AddWithValue("@precioventabruto", precioventabruto)
                cmd.Parameters.AddWithValue("@precioventaneto", precioventaneto)
                cmd.Parameters.AddWithValue("@precioventalista", precioventalista)
                cmd.Parameters.AddWithValue("@costopromedio", costopromedio)
                cmd.Parameters.AddWithValue("@ultimocosto", ultimocosto)
                cmd.Parameters.AddWithValue("@poriva", poriva)
                cmd.Parameters.AddWithValue("@pordesc", pordesc)
                cmd.Parameters.AddWithValue("@porcencomi", porcencomi)
                cmd.ExecuteNonQuery()
            Next
            'DESCUENTO DE STOCKS

            For a = 0 To detalles.Rows.Count - 1
                sql = ""
                ' existe holds the product code when this branch already has a stock row for the
                ' product. With no such row the reader is empty.
                sql = "select isnull(codproducto,0) as existe " _
                        & "from productosucursal " _
                        & "where codsucursal = " & codigo_sucursal & " " _
                        & "and codproducto = @codproducto"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a).Item("Codproducto"))
                ' Without MARS a connection allows only one open reader. dr is therefore closed in
                ' the Finally below before the next ExecuteNonQuery runs on cnn.
                dr = cmd.ExecuteReader
                Dim resul As Integer = 0
                Try
                    ' When there is no stock row, Read returns False and reading existe throws.
                    ' The empty Catch absorbs that error and resul stays 0, which picks the INSERT
                    ' branch. A stock row whose code is 0 also leads to the INSERT.
                    dr.Read()
                    If dr.Item("existe") = 0 Then
                        resul = 0
                    Else
                        resul = 1
                    End If
                Catch ex As Exception
                Finally
                    dr.Close()
                End Try
                ' cantidad is read and converted again because the first loop left in it the value
                ' of the last line only.
                cantidad = detalles.Rows(a).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                If resul = 0 Then
                    sql = ""
                    ' For a branch with no stock row, this creates one whose quantity is the text
                    ' "-" joined to @cantidad. Selling "3,5" therefore stores -3.5.
                    sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, FECGRA) " _
                       & "VALUES (@codproducto, " _
                       & "" & codigo_sucursal & "," _
                       & "'-'+ " _
                       & "@cantidad, " _
                       & "'" & strFecha & "')"
                Else
                    sql = ""
                    ' The sale is subtracted from the existing stock without any bound in this
                    ' code. A stock of 2 minus a sale of 5 leaves -3.
                    sql = "UPDATE PRODUCTOSUCURSAL SET " _
                    & "CANTIDAD = CANTIDAD - @cantidad " _
                    & "WHERE CODSUCURSAL = " & codigo_sucursal & " " _
                    & "AND CODPRODUCTO = @codproducto"
                End If
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@cantidad", cantidad)
                cmd.ExecuteNonQuery()
            Next

            'INSERTAR LOS FACTURACOBRAR
            For a = 0 To detcobranza.Rows.Count - 1
                cadena_valor = detcobranza.Rows(a).Item("importe")
                cadena_valor = cadena_valor.Replace(".", "")
                cadena_valor = cadena_valor.Replace(",", ".")

                sql = ""
                ' IMPORTECUOTA and SALDOCUOTA both receive @importe, so each instalment starts
                ' with its whole amount still owed.
                sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " _
                      & "VALUES (" & codventas & ", " _
                      & "@cuota, " _
                      & "" & codigo_usuario & ", " _
                      & "" & "" & codigo_empresa & ", " _
                      & "@vencimiento, " _
                      & "@importe, " _
                      & "@importe, " _
                      & "" & "'" & strFecha & "')"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' cuota and vencimiento are bound as raw cell values. importe is bound after the
                ' same dot and comma conversion as the lines.
                cmd.Parameters.AddWithValue("@cuota", detcobranza.Rows(a).Item("cuota"))
                cmd.Parameters.AddWithValue("@vencimiento", detcobranza.Rows(a).Item("vencimiento"))
                cmd.Parameters.AddWithValue("@importe", cadena_valor)
                cmd.ExecuteNonQuery()
            Next
            ' Reached only when every statement has succeeded. The value returned is the code from
            ' MaximoMas1, or 1 in place of a 0.
            myTrans.Commit()
            insertar = codventas
        Catch ex As Exception
            Try
                myTrans.Rollback("Comprobanteventas")
            Catch exSql As SqlException
                ' If the rollback itself raises a SqlException while the transaction still has a
                ' connection, that message is shown instead and the function returns 0 at once.
                ' Finally still closes cnn.
                If Not myTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & exSql.Message)
                    insertar = 0
                    Exit Function
                Else
                End If
            End Try
            ' Otherwise the original error is shown and 0 is returned. Callers detect failure by
            ' the 0 rather than by an exception.
            MsgBox("Error" & vbCrLf & ex.Message)
            insertar = 0
        Finally
            ' Runs after success, after failure and after the early Exit Function alike.
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a sale outright. It returns True on commit and False on any failure, with no
    ''' message. Stock is restored from the detalles the caller passes, not from the stored lines.
    ''' detalles must therefore hold this sale's products, with Cantidad in the dot and comma text
    ''' form.
    ''' </summary>
    Public Function eliminar(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable) As Boolean
        cnn = ser.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim myTrans As SqlTransaction
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            Dim a As Integer
            'VOLVER A AUMENTAR EL STOCK DE LOS PRODUCTOS EN LA SUCURSAL
            For a = 0 To detalles.Rows.Count - 1
                sql = ""
                ' Each quantity is added back only where the branch already has a stock row.
                ' Unlike insertar, this code never creates a missing row, and in that case the
                ' UPDATE changes nothing.
                sql = "UPDATE PRODUCTOSUCURSAL SET " _
                & "CANTIDAD = CANTIDAD + @cantidad " _
                & "WHERE CODSUCURSAL = " & codigo_sucursal & " " _
                & "AND CODPRODUCTO = @codproducto"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' Funcion.Cadenas.Reemplazar is called with the same two pairs that insertar
                ' passes to Replace. Dots go first, then commas become points.
                cmd.Parameters.AddWithValue("@cantidad", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a).Item("Cantidad"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a).Item("Codproducto"))
                cmd.ExecuteNonQuery()
            Next

            'BORRAR LOS DETALLES
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            ' The lines are removed before the header. Both deletes match on CODVENTA alone, with
            ' no company or branch condition.
            sql = "DELETE FROM ventasdetalle WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ventas WHERE codventa = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("Comprobanteventas")
            Catch exSql As SqlException
                If Not myTrans.Connection Is Nothing Then
                    eliminar = False
                Else
                End If
            End Try
            ' Every failing path ends here with False, whether or not the rollback itself
            ' succeeded.
            eliminar = False
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Cancels a sale but keeps its header and lines. Stock comes back from the caller's detalles,
    ''' instalments are deleted when detcobranza has rows, and ESTADO is set to 1. Returns True on
    ''' commit and False on failure.
    ''' </summary>
    Public Function anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable) As Boolean
        cnn = ser.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim myTrans As SqlTransaction
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = myTrans


        Try
            Dim a As Integer
            Dim cantidad As String
            'VOLVER A AUMENTAR EL STOCK DE LOS PRODUCTOS EN LA SUCURSAL
            For a = 0 To detalles.Rows.Count - 1
                ' Uses the same dot-then-comma conversion as insertar, so the caller's Cantidad
                ' must be in that text form.
                cantidad = detalles.Rows(a).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                sql = "UPDATE PRODUCTOSUCURSAL SET " _
                      & "CANTIDAD = CANTIDAD + @cantidad " _
                      & "WHERE CODSUCURSAL = " & codigo_sucursal & " " _
                      & "AND CODPRODUCTO = @codproducto"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@cantidad", cantidad)
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a).Item("Codproducto"))
                cmd.ExecuteNonQuery()
            Next

            'BORRAR LOS DETALLES
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            sql = ""
            ' ESTADO 1 is the state anular leaves behind. DsRecorrerCodigo and
            ' DsRecorrerDescripcion exclude only ESTADO 5, so a sale in state 1 still appears in
            ' both.
            sql = "UPDATE VENTAS SET ESTADO = 1 WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            anular = True
        Catch ex As Exception
            Try
                myTrans.Rollback("Comprobanteventas")
            Catch exSql As SqlException
                If Not myTrans.Connection Is Nothing Then
                    anular = False
                Else
                End If
            End Try
            anular = False
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a sale's header, lines and instalments, and returns True on commit or False on
    ''' failure. Stock is first restored from the lines stored in VENTASDETALLE. It is taken again
    ''' from the new detalles only when estado is "0". A sale saved with any other estado ends with
    ''' its new lines written, no stock deducted and no instalments.
    ''' </summary>
    Public Function Modificar(ByVal cod_venta As Long, _
                               ByVal codigo_moneda As Long, _
                               ByVal codigo_usuario As Long, _
                               ByVal codigo_empresa As Long, _
                               ByVal codigo_sucursal As Integer, _
                               ByVal codigo_cliente As Long, _
                               ByVal codigo_comprobante As Integer, _
                               ByVal numero_venta As String, _
                               ByVal fecha_venta As Date, _
                               ByVal cotizacion1 As String, _
                               ByVal cotizacion2 As String, _
                               ByVal total_exenta As String, _
                               ByVal total_gravada As String, _
                               ByVal total_iva As String, _
                               ByVal total_descuento As String, _
                               ByVal porcendescuento As String, _
                               ByVal codvendedor As Integer, _
                              ByVal estado As String, _
                              ByVal tipoventa As Long, _
                              ByVal detalles As DataTable, _
                              ByVal detcobranza As DataTable, _
                              ByVal modalidad As String) As Boolean
        cnn = ser.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim myTrans As SqlTransaction
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        ahora = Date.Parse(Microsoft.VisualBasic.Now, formato)
        strFecha = CStr(ahora)


        Try
            'VOLVER A AUMENTAR EL STOCK DE LOS PRODUCTOS EN LA SUCURSAL
            Dim a As Integer
            Dim dt As DataTable
            Dim Lin As DataColumn
            Dim CodP As DataColumn
            Dim Cant As DataColumn
            ' This local hides the field of the same name. Here it is only the 1-based row count
            ' stored in Lin.
            Dim max As Integer
            Dim Fila As DataRow

            sql = ""
            ' The quantities to restore come from the stored lines, whatever ESTADO the sale had.
            ' For example, an old line of 5 and a new line of 3 for the same product leave the
            ' branch stock 2 higher than before the edit.
            sql = "select * from ventasdetalle where codventa = " & cod_venta & ""
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            dt = New DataTable("detanterior")
            Lin = New DataColumn("Lin", GetType(Long))
            CodP = New DataColumn("CodProducto", GetType(Long))
            Cant = New DataColumn("Cantidad", GetType(String))
            dt.Columns.Add(Lin)
            dt.Columns.Add(Cant)
            dt.Columns.Add(CodP)
            ' Each row is added first and then filled through dt.Rows(max - 1), which is the row
            ' just added because max equals the new count. Cantidad is a String column, so the
            ' stored number is kept as its current-culture text.
            While dr.Read
                max = dt.Rows.Count + 1
                Fila = dt.NewRow
                Fila.Item("Lin") = max
                dt.Rows.Add(Fila)
                dt.Rows(max - 1).Item("Codproducto") = dr.Item("Codproducto")
                dt.Rows(max - 1).Item("Cantidad") = dr.Item("Cantidadventa")
            End While
            ' Must be closed before the UPDATEs below, since cnn can have only one open reader.
            dr.Close()

            For a = 0 To dt.Rows.Count - 1
                sql = ""
                ' Only commas become points here, unlike the two-step form used on caller text.
                ' The source is a number read from the database, so stored 3.5 becomes "3,5" under
                ' a comma culture and then "3.5". The quoted text is added to CANTIDAD and
                ' converted by the server. A branch with no stock row gets nothing restored.
                sql = "UPDATE PRODUCTOSUCURSAL SET " _
                & "CANTIDAD = CANTIDAD + '" & Funcion.Cadenas.Reemplazar(dt.Rows(a).Item("Cantidad"), ",", ".") & "' " _
                & "WHERE CODSUCURSAL = " & codigo_sucursal & " " _
                & "AND CODPRODUCTO = " & dt.Rows(a).Item("Codproducto") & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next


            'BORRAR LOS DETALLES
            sql = ""
            ' The old lines are deleted before the new ones are inserted under the same CODVENTA.
            ' The sale therefore ends with exactly the lines in detalles.
            sql = "DELETE FROM ventasdetalle WHERE codventa = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'ACTUALIZAR LA CABECERA
            Dim a2 As Integer
            sql = ""
            ' CODVENTA, CODEMPRESA and CODVENDEDOR keep their stored values. NUMVENTA takes
            ' numero_venta as given, and DETPC is not touched, unlike in insertar. tipoventa is
            ' quoted into the text, while estado and the totals are bound.
            sql = "UPDATE VENTAS SET CODMONEDA = " & codigo_moneda & ", " _
                & "CODUSUARIO = " & codigo_usuario & ", " _
                & "CODSUCURSAL = " & codigo_sucursal & ", " _
                & "CODCLIENTE = " & codigo_cliente & ", " _
                & "CODCOMPROBANTE = " & codigo_comprobante & ", " _
                & "NUMVENTA = @numero_venta, " _
                & "PORCENTAJEDESCUENTO = @porcendescuento, " _
                & "FECHAVENTA = '" & fecha_venta & "', " _
                & "TIPOVENTA = '" & tipoventa & "', " _
                & "COTIZACION1 = @cotizacion1, " _
                & "COTIZACION2 = @cotizacion2, " _
                & "MODALIDADPAGO = @modalidad, " _
                & "ESTADO = @estado, " _
                & "TOTALEXENTA = @total_exenta, " _
                & "TOTALGRAVADA = @total_gravada, " _
                & "TOTALIVA = @total_iva, " _
                & "TOTALDESCUENTO = @total_descuento, " _
                & "FECGRA = '" & strFecha & "'" _
                & " WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@numero_venta", numero_venta)
            cmd.Parameters.AddWithValue("@porcendescuento", porcendescuento)
            ' The exchange rates get only the comma-to-point step, while the totals and the
            ' discount are bound as given.
            cmd.Parameters.AddWithValue("@cotizacion1", Funcion.Cadenas.Reemplazar(cotizacion1, ",", "."))
            cmd.Parameters.AddWithValue("@cotizacion2", Funcion.Cadenas.Reemplazar(cotizacion2, ",", "."))
            cmd.Parameters.AddWithValue("@modalidad", modalidad)
            cmd.Parameters.AddWithValue("@estado", estado)
            cmd.Parameters.AddWithValue("@total_exenta", total_exenta)
            cmd.Parameters.AddWithValue("@total_gravada", total_gravada)
            cmd.Parameters.AddWithValue("@total_iva", total_iva)
            cmd.Parameters.AddWithValue("@total_descuento", total_descuento)
            cmd.ExecuteNonQuery()


            ' Inserts the new lines the same way insertar does. Each text value goes through
            ' Reemplazar twice inline: dots are removed first, then commas become points.
            For a2 = 0 To detalles.Rows.Count - 1
                sql = ""
                sql = "INSERT INTO VENTASDETALLE(CODPRODUCTO, CODVENTA, CODMONEDA, CANTIDADVENTA, PRECIOVENTABRUTO, PRECIOVENTANETO, PRECIOVENTALISTA, COSTOPROMEDIO, COSTOULTIMO, IVA, [DESC], PORCENCOMI) " _
                    & "VALUES (@codproducto, " _
                    & "" & cod_venta & ", " _
                    & "@codmoneda, " _
                    & "@cantidad, " _
                    & "@precioventabruto, " _
                    & "@precioventaneto, " _
                    & "@precioventalista, " _
                    & "@costopromedio, " _
                    & "@ultimocosto, " _
                    & "@poriva, " _
                    & "@pordesc, " _
                    & "@porcencomi)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a2).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@codmoneda", detalles.Rows(a2).Item("codmoneda"))
                cmd.Parameters.AddWithValue("@cantidad", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("Cantidad"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@precioventabruto", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("Precioventabruto"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@precioventaneto", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("Precioventaneto"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@precioventalista", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("Precioventalista"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@costopromedio", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("costopromedio"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@ultimocosto", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("ultimocosto"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@poriva", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("poriva"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@pordesc", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("pordesc"), ".", ""), ",", "."))
                cmd.Parameters.AddWithValue("@porcencomi", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a2).Item("porcencomi"), ".", ""), ",", "."))
                cmd.ExecuteNonQuery()
            Next


            'DESCUENTO DE STOCKS
            If estado = "0" Then
                Dim a3 As Integer
                Dim res As Integer
                For a3 = 0 To detalles.Rows.Count - 1
                    sql = ""
                    sql = "select isnull(codproducto,0) as existe " _
                          & "from productosucursal " _
                          & "where codsucursal = " & codigo_sucursal & " " _
                          & "and codproducto = @codproducto"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a3).Item("Codproducto"))
                    dr = cmd.ExecuteReader
                    res = 0
                    Try
                        dr.Read()
                        ' As in insertar, an empty read throws into the empty Catch and leaves res
                        ' at 0, which picks the INSERT.
                        If dr.Item("existe") = 0 Then
                            res = 0
                        Else
                            res = 1
                        End If
                    Catch ex As Exception
                    Finally
                        dr.Close()
                    End Try
                    If res = 0 Then
                        sql = ""
                        sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, FECGRA) " _
                           & "VALUES (@codproducto, " _
                           & "" & codigo_sucursal & "," _
                           & "'-'+ " _
                           & "@cantidad, " _
                           & "'" & strFecha & "')"
                    Else
                        sql = ""
                        sql = "UPDATE PRODUCTOSUCURSAL SET " _
                        & "CANTIDAD = CANTIDAD - @cantidad " _
                        & "WHERE CODSUCURSAL = " & codigo_sucursal & " " _
                        & "AND CODPRODUCTO = @codproducto"
                    End If
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(a3).Item("Codproducto"))
                    cmd.Parameters.AddWithValue("@cantidad", Funcion.Cadenas.Reemplazar(Funcion.Cadenas.Reemplazar(detalles.Rows(a3).Item("Cantidad"), ".", ""), ",", "."))
                    cmd.ExecuteNonQuery()
                Next
            End If


            'INSERTAR LOS FACTURACOBRAR
            'BORRAR LOS DETALLES
            sql = ""
            ' All instalments of the sale are deleted unconditionally. A sale saved with an estado
            ' other than "0" is therefore left with no FACTURACOBRAR rows.
            sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The new instalments come from detcobranza with IMPORTECUOTA and SALDOCUOTA equal.
            ' Any SALDOCUOTA stored before is replaced by the full amount.
            If estado = "0" Then
                Dim a4 As Integer
                Dim cadena_valor As String
                For a4 = 0 To detcobranza.Rows.Count - 1
                    cadena_valor = detcobranza.Rows(a4).Item("importe")
                    cadena_valor = cadena_valor.Replace(".", "")
                    cadena_valor = cadena_valor.Replace(",", ".")
                    sql = ""
                    sql = "INSERT INTO FACTURACOBRAR(CODVENTA, CODNUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " _
                          & "VALUES (" & cod_venta & ", " _
                          & "@cuota, " _
                          & "" & codigo_usuario & ", " _
                          & "" & "" & codigo_empresa & ", " _
                          & "@vencimiento, " _
                          & "@importe, " _
                          & "@importe, " _
                          & "" & "'" & strFecha & "')"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@cuota", detcobranza.Rows(a4).Item("cuota"))
                    cmd.Parameters.AddWithValue("@vencimiento", detcobranza.Rows(a4).Item("vencimiento"))
                    cmd.Parameters.AddWithValue("@importe", cadena_valor)
                    cmd.ExecuteNonQuery()
                Next
            End If
            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("Comprobanteventas")
            Catch exSql As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Modificar = False
                Else
                End If
            End Try
            Modificar = False
        Finally
            cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists the codes of the company's sales whose ESTADO is not 5. With no ORDER BY, the rows
    ''' come in whatever order the server returns. If Fill throws, Finally closes the connection and
    ''' the error reaches the caller.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataSet
        cnn = ser.Abrir
        sql = ""
        sql = "select codventa from ventas V where V.codempresa = " & codigo_empresa & " and V.ESTADO <> 5 "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function


    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = ser.Abrir
        sql = ""
        ' The sale is inner-joined to its client, currency, branch, voucher type and seller, so a
        ' sale missing any one of these returns no row at all. nombrecliente is apellido, then a
        ' comma and a space, then nombre.
        sql = "select v.codventa, v.CODCLIENTE, v.codmoneda, v.codcomprobante, v.codsucursal, v.fechaventa, v.totalexenta, v.totalgravada, v.totaliva, v.totaldescuento, v.cotizacion1, v.cotizacion2, v.numventa, v.fecgra, v.tipoventa, v.modalidadpago, V.CODVENDEDOR, rtrim(vd.numvendedor) as numvendedor, rtrim(vd.desvendedor) as desvendedor, rtrim(c.numcliente) as numcliente, (rtrim(c.apellido)+', ' + rtrim(c.nombre)) as nombrecliente, rtrim(m.nummoneda) as nummoneda, rtrim(m.desmoneda) as desmoneda, rtrim(s.numsucursal) as numsucursal, rtrim(s.dessucursal) as dessucursal, rtrim(tc.numtipocompro) as numtipocompro, rtrim(tc.descomprobante) as descomprobante, V.PORCENTAJEDESCUENTO, V.ESTADO " _
        & "from ventas v, clientes c, moneda m, sucursal s, tipocomprobante tc, vendedor vd " _
        & "where(v.codventa = " & codigo_de_busqueda & " And v.codempresa = " & codigo_empresa & " And v.CODCLIENTE = c.CODCLIENTE) and v.codmoneda = m.codmoneda and v.codcomprobante = tc.codcomprobante and v.codsucursal = s.codsucursal and v.codvendedor = vd.codvendedor and V.ESTADO <> 5"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns an open reader over the sale's lines joined to productos; a line whose product is
    ''' missing from productos is left out. The caller owns the reader and must close it, which
    ''' closes the connection too.
    ''' </summary>
    Public Function drDetalle(ByVal codigo_venta As Long) As SqlDataReader
        ' A new BD.ABD replaces ser, so later calls on this instance that use ser get this one.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' A NULL costopromedio comes back as 0 and a NULL desproducto as an empty string, while
        ' the other columns keep their NULLs. The names cantidadventa, iva, desc and costoultimo
        ' differ from the cantidad, poriva, pordesc and ultimocosto columns that insertar reads
        ' from detalles.
        sql = "select v.codventa, " _
        & "v.codproducto, " _
        & "v.cantidadventa, " _
        & "isnull(v.costopromedio,0) as costopromedio, " _
        & "v.precioventabruto, " _
        & "v.precioventaneto, " _
        & "v.precioventalista, " _
        & "v.costoultimo, " _
        & "v.iva, " _
        & "v.[desc], " _
        & "v.porcencomi, " _
        & "rtrim(p.codigobarra) as codigobarra, " _
        & "isnull(rtrim(p.desproducto),'') as desproducto, " _
        & "p.codmoneda, " _
        & "p.codiva " _
        & "from ventasdetalle v, productos p " _
        & "where v.codventa = " & codigo_venta & " " _
        & "and v.codproducto = p.codproducto"


        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            drDetalle = dr
            Exit Function
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Returns the product within the company, with the codes and descriptions of its lookups and
    ''' its first-priority price for the given branch, client type and currency. The result is one
    ''' DataTable, and the connection is closed in Finally even when Fill throws.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, _
                                    ByVal codigo_sucursal As Long, ByVal codigo_tipocli As Long, _
                                    ByVal codigo_moneda As Long) As DataSet
        cnn = ser.Abrir
        ' Each lookup subquery is filtered by @EMPRE and wrapped in isnull, so an unmatched
        ' family, line, rubro, IVA, currency, unit, state, discount or account comes back as an
        ' empty string or 0. A lookup that matches more than one row makes SQL Server raise an
        ' error, and Fill then throws.
        sql = ""

        ' The codes are copied into T-SQL variables so that the many subqueries can reuse them.
        ' PRECIOVENTA takes the PRECIO row for this product, company, branch, client type and
        ' currency whose priority has ORDEN 1 in PRECIOPRIORIDAD. It falls back to 0 when there is
        ' no such row or the price is NULL.
        sql = "DECLARE @empre numeric(9), @sucu numeric(9), @tipocli numeric(9), @monedaventa numeric(9) " _
                   & "set @empre = " & codigo_empresa & " " _
                   & "set @sucu = " & codigo_sucursal & " " _
                   & "set @tipocli = " & codigo_tipocli & " " _
                   & "set @monedaventa = " & codigo_moneda & " " _
                   & "SELECT " _
                   & "P.CODPRODUCTO, " _
                   & "RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " _
                   & "P.CODFAMILIA, " _
                   & "P.CODLINEA, " _
                   & "P.CODRUBRO, " _
                   & "P.CODIVA, " _
                   & "P.CODMEDIDA, " _
                   & "P.CODMONEDA, " _
                   & "P.CODESTADOPRODUCTO, " _
                   & "isnull(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " _
                   & "isnull(P.CUENTAVENTA,0) AS CODCUENTAVENTA, " _
                   & "isnull(P.CUENTACOSTO,0) as CODCUENTACOSTO, " _
                   & "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " _
                   & "P.COSTOANTERIOR, " _
                   & "isnull(P.STOCKMINIMO,0) as STOCKMINIMO, " _
                   & "isnull(P.STOCKMAXIMO,0) AS STOCKMAXIMO , " _
                   & "P.FECHAINGRESO, " _
                   & "ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " _
                   & "isnull(P.PORCENCOMI,0) AS PORCENCOMI, " _
                   & "P.ULTIMOCOSTO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " _
                   & "isnull((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " _
                   & "isnull((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " _
                   & "isnull((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS NUMCTAMER, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS DESCTAMER, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS NUMCTAVTA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS DESCTAVTA, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS NUMCTACOSTO, " _
                   & "isnull(rtrim(cast((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) as varchar(40))),'') AS DESCTACOSTO, " _
                   & "isnull((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA " _
                   & "FROM PRECIO PR, PRECIOPRIORIDAD PP " _
                   & "WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE " _
                   & "AND PR.CODSUCURSAL = @SUCU AND PR.CODTIPOCLIENTE = @tipocli AND PR.CODMONEDA = @monedaventa " _
                   & "AND PR.CODPRIORIDAD = PP.CODPRIORIDAD AND PP.ORDEN = 1),0) AS PRECIOVENTA " _
                   & "FROM PRODUCTOS AS P " _
                   & "WHERE P.CODPRODUCTO = " & codigo_de_producto & " " _
                   & "AND P.CODEMPRESA = " & codigo_empresa & ""


        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the company's sales settings as an open reader, with unset flags read as 0. An error
    ''' while running the query is swallowed, the connection closed and Nothing returned. The caller
    ''' closes the reader, and with it the connection.
    ''' </summary>
    Public Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' A company with no VENTASCONFIG row gives an empty reader. The caller has to check what
        ' Read returns before using the columns.
        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, isnull(V.VENCIMIENTOFACTURA, 0) as VENCIMIENTOFACTURA, " _
         & " isnull(V.PORCIENTODESCUENTO, 0) as PORCIENTODESCUENTO, " _
         & " isnull(V.CONTROLLIMITE, 0) as CONTROLLIMITE, " _
         & " isnull(V.MODIFICAPRECIO, 0) as MODIFICAPRECIO, " _
         & " isnull(V.STOCKNEGATIVO, 0) as STOCKNEGATIVO " _
         & " FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            BuscarConfiguracion = dr
            Exit Function
        Catch
            cnn.Close()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader over the sale's instalments, with no ORDER BY; closing it also closes
    ''' the connection. The aliases cuota, importe and vencimiento match the columns that insertar
    ''' and Modificar read from detcobranza. importe is the original IMPORTECUOTA, not the
    ''' SALDOCUOTA still owed.
    ''' </summary>
    Public Function drfaccob(ByVal codigo_venta As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select f.codventa, f.codnumerocuota as cuota, f.importecuota as importe, f.fechavcto as vencimiento from facturacobrar f where f.codventa = " & codigo_venta & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            drfaccob = dr
            Exit Function
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Returns an open reader on the product's stock in one branch; an empty reader means the
    ''' branch has no stock row, the case in which insertar creates one. On error the connection is
    ''' closed and Nothing is returned. Closing the reader closes the connection.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Long, ByVal codigo_sucursal As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT PS.CANTIDAD " _
        & "FROM PRODUCTOSUCURSAL PS " _
        & "WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " _
        & "AND PS.CODSUCURSAL = " & codigo_sucursal & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Producto_Sucursal = dr
            Exit Function
        Catch
            cnn.Close()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns every price row of the product in the company and branch, across all client types,
    ''' priorities and currencies, with a NULL price read as 0. The connection is closed inside the
    ''' Try and again in Finally, and SqlConnection accepts the second Close. On error the Catch
    ''' leaves the return value as Nothing.
    ''' </summary>
    Public Function Producto_Precio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataSet
        cnn = ser.Abrir
        sql = ""
        sql = "DECLARE @empre numeric(9), @sucu numeric(9) " _
        & "set @empre = " & codigo_empresa & " " _
        & "set @sucu = " & codigo_sucursal & " " _
        & "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA " _
        & "FROM PRECIO PR " _
        & "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU"
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
            cnn.Close()
            Producto_Precio = ds
            Exit Function
        Catch
        Finally
            cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Builds a lookup from the table and column names passed in. It returns the code, the trimmed
    ''' number and the trimmed description of the company's rows with ORDEN 1. The names are pasted
    ''' into the SQL text unquoted, so they must be real column and table names. The aliases give
    ''' the trimmed columns back under their own names.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, _
                               ByVal campo_Des As String, ByVal nombre_tabla As String, _
                                ByVal valor_empresa As Long) As DataSet
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT  " & campo_Cod & " , rtrim(" & campo_Num & ") as " & campo_Num & " , rtrim(" & campo_Des & ") as  " & campo_Des & "  FROM " & nombre_tabla & "  WHERE CODEMPRESA = " & valor_empresa & "  AND ORDEN = 1"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function


End Class
