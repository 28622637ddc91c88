' Uses the library as a caller does: builds a sample sale with the Venta, Recibo and Nota classes
' of src/Tests, prints its schedule, then applies a receipt, a capital payment and a credit note
' as of a date and prints what each instalment still owes and what the sale has paid.
' Run: dotnet run --project example [yyyy-MM-dd]   (the date defaults to 2007-01-20)
Imports CuentaCorriente
Imports CuentaCorriente.Tests

Module Ejemplo

    Sub Main(ByVal args As String())
        Dim fecha As Date = #1/20/2007#
        If args.Length > 0 Then fecha = Date.ParseExact(args(0), "yyyy-MM-dd", Nothing)

        Dim venta As New Venta()
        With venta
            .precio = 11000
            .enganche = 1000
            .cantidad_cuotas_enganche = 2
            .fecha_primera_cuota_enganche = #8/15/2006#
            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025
            .dias_gracia = 15
            .cantidad_cuotas = 10
            .fecha_primera_cuota = #10/15/2006#
            .gastos_diluidos = True
            .gastos.Add(New Gasto(Gasto.IVA, 1000, 1))
            .gastos.Add(New Gasto(Gasto.AGUA, 500, 2))
            .calcular_tabla()
        End With

        Console.WriteLine("Tabla de cuotas")
        Console.WriteLine("{0,3} {1,-10} {2,-8} {3,10} {4,9} {5,9} {6,9} {7,11}", "No", "Fecha", "Tipo", "Capital", "Interes", "Manejo", "Gastos", "Saldo")
        For Each c As Cuota In venta
            Console.WriteLine("{0,3} {1:yyyy-MM-dd} {2,-8} {3,10:N2} {4,9:N2} {5,9:N2} {6,9:N2} {7,11:N2}", c.numero, c.fecha, c.tipo, c.capital, c.interes, c.manejo, c(""), c.saldo_capital)
        Next
        Console.WriteLine("Cuota nivelada: {0:N2}", venta.cuota_nivelada)

        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("1", 1000, #9/15/2006#, TipoPago.Cuota))
        pagos.Add(New Recibo("2", 1228.58D, #10/15/2006#, TipoPago.Cuota))
        pagos.Add(New Recibo("3", 2000, #11/10/2006#, TipoPago.Capital))
        pagos.Add(New Nota("N1", 50, #11/10/2006#, TipoPago.NotaAbono, 6, Gasto.IVA))
        venta.calcular_tabla(fecha, pagos)

        Console.WriteLine()
        Console.WriteLine("Saldos al {0:yyyy-MM-dd}", fecha)
        Console.WriteLine("{0,3} {1,-8} {2,-10} {3,12} {4,9}", "No", "Tipo", "Fecha", "Por pagar", "Mora")
        For Each c As Cuota In venta
            Console.WriteLine("{0,3} {1,-8} {2:yyyy-MM-dd} {3,12:N2} {4,9:N2}", c.numero, c.tipo, c.fecha, c.saldo_por_pagar_sin_mora, c.mora_por_pagar)
        Next

        Console.WriteLine()
        Console.WriteLine("Pagado: capital {0:N2}, interes {1:N2}, manejo {2:N2}, mora {3:N2}", venta.capital_pagado, venta.interes_pagado, venta.manejo_pagado, venta.mora_pagado)
        For Each g As Gasto In venta.gastos
            Console.WriteLine("Pagado de {0}: {1:N2}", g.concepto, venta.gastos_pagado(g.concepto))
        Next
        Console.WriteLine("Total pagado: {0:N2}", venta.total_pagado)
    End Sub

End Module
