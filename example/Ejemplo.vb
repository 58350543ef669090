''' <summary>
''' Prints a points redemption voucher, merchant and customer copy, and writes it to the console.
''' </summary>
Module Ejemplo

    Sub Main()
        Dim Impresion As New TAPuntoLImpresion.cTImpresion
        With Impresion
            .Comercio = "Almacen La Esquina"
            .DirTel = "Av. Rivera 1234 - Tel. 2600 0000"
            .RUC = "210000000011"
            .Operacion = "C"
            .Tarjeta = "PUNTOS"
            .CodComercio = "1234567"
            .IDTerminal = "T0000001"
            .Ticket = "15"
            .Lote = "3"
            .Fecha = Now
            .Hora = Format(Now, "HH:mm")
            .NroTarjeta = "6012"
            .Monto = 1250.5D
            .Autorizacion = "004521"
            .NroDocumento = "12345678"
            .Copias = 2
            .TipoImpDestino = 2
            .ImprimirVoucher()
            Console.Write(.TextoImpresion)
        End With
    End Sub

End Module
