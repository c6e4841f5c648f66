' The library's example: records a sale of two products in two installments through Ventas, then
' reads it back.
Module Program
    Sub Main()
        ' Ventas writes dates into its SQL in the current culture, which must be day-first, 24-hour.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Dim detalles As New DataTable
        For Each columna In {"Codproducto", "codmoneda", "cantidad", "precioventabruto", "precioventaneto", "precioventalista", "costopromedio", "ultimocosto", "poriva", "pordesc", "porcencomi"}
            detalles.Columns.Add(columna)
        Next
        ' Amounts as the point of sale types them: dots between thousands, a decimal comma.
        detalles.Rows.Add(1, 1, "2", "18.500", "18.500", "18.500", "15.000", "15.200", "10", "0", "1,5")
        detalles.Rows.Add(2, 1, "1,5", "7.000", "7.000", "7.000", "5.500", "5.600", "10", "0", "1,5")
        Dim detcobranza As New DataTable
        detcobranza.Columns.Add("cuota")
        detcobranza.Columns.Add("importe")
        detcobranza.Columns.Add("vencimiento", GetType(Date))
        detcobranza.Rows.Add(1, "23.750", Today.AddMonths(1))
        detcobranza.Rows.Add(2, "23.750", Today.AddMonths(2))

        Dim ventas As New Ventas
        Dim codigo = ventas.insertar(0, 1, 1, 1, 1, 1, 1, "", Today, "1", "1", "0", "43182", "4318", "0", "0", 1, 0, "1",
                                     detalles, detcobranza, "1", "127.0.0.1")
        Console.WriteLine("Sale {0} recorded", codigo)

        Dim venta = ventas.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        Console.WriteLine("{0} {1} of {2:d}, client {3}, seller {4}, taxed {5}, VAT {6}",
                          venta("descomprobante"), venta("numventa"), venta("fechaventa"), venta("nombrecliente"),
                          venta("desvendedor"), venta("totalgravada"), venta("totaliva"))
        Dim lineas = ventas.drDetalle(codigo)
        While lineas.Read()
            Console.WriteLine("  {0} x {1} at {2}", lineas("cantidadventa"), lineas("desproducto"), lineas("precioventaneto"))
        End While
        lineas.Close()
        Dim cuotas = ventas.drfaccob(codigo)
        While cuotas.Read()
            Console.WriteLine("  installment {0}: {1}, due {2:d}", cuotas("cuota"), cuotas("importe"), cuotas("vencimiento"))
        End While
        cuotas.Close()
    End Sub
End Module
