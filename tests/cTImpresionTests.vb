''' <summary>
''' One test a job of cTImpresion, then the rules the jobs rest on. Amounts and dates are compared
''' in the invariant culture, set by each run.
''' </summary>
Public Class cTImpresionTests

    ''' <summary>
    ''' Checks the printed lines of cTImpresion jobs against fixed expected text. Voucher fills
    ''' every field a job needs and sets destination 3, and each test changes only the fields it is
    ''' about. Lineas sets the invariant culture, runs ImprimirVoucher and returns ListaImprime, so
    ''' the whole job can be searched line by line. Cierre builds a close job (operation "T") from
    ''' one totals string per pair of entries, and the close tests trace how each 16-character block
    ''' of those strings becomes printed lines.
    ''' </summary>
    Private Shared ReadOnly sRaya As New String("-"c, 40)

    Private Function Voucher(ByVal sOperacion As String) As cTImpresion
        Dim Impresion As New cTImpresion
        With Impresion
            .Comercio = "Almacen"
            .DirTel = "Rivera 1234"
            .RUC = "210000000011"
            .Operacion = sOperacion
            .Tarjeta = "PUNTOS"
            .CodComercio = "1234567"
            .IDTerminal = "T0000001"
            .Ticket = "15"
            .Lote = "3"
            .Fecha = New DateTime(2026, 12, 16)
            .Hora = "10:30"
            .NroTarjeta = "6012"
            .Monto = 1250.5D
            .Autorizacion = "004521"
            .NroDocumento = "12345"
            .TipoImpDestino = 3
        End With
        Return Impresion
    End Function

    Private Function Lineas(ByVal Impresion As cTImpresion) As String()
        ' This runs before printing, so amounts come out as "1,250.50" and dates as "01/01/0001"
        ' whatever the machine's culture is.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Impresion.ImprimirVoucher()
        Return Impresion.ListaImprime
    End Function

    Private Function Cierre(ByVal aTotales As String()) As cTImpresion
        Dim Impresion As cTImpresion = Voucher("T")
        ' UBound gives an array exactly as long as aTotales, with every entry left as Nothing.
        Impresion.TarjetaCierre = New String(UBound(aTotales)) {}
        Impresion.TotalCierre = aTotales
        Return Impresion
    End Function

    <Fact>
    Public Sub CierreImprimeCantidadesYTotalesDeCadaBloque()
        ' Each 16-character block is a 4-digit count followed by a 12-digit amount in cents. For
        ' example, "0003000000012550" gives 3 canjes for 125.50, and the next three blocks give
        ' devoluciones 1 / -10.00, anulaciones 2 / -20.00 and the total 6 / 155.50.
        Dim aLineas As String() = Lineas(Cierre(New String() {"", "0003000000012550" & "0001000000001000" & "0002000000002000" & "0006000000015550", ""}))

        Assert.Equal("CIERRE-PUNTOS", aLineas(1).Trim)
        Assert.Contains("Cant. Canjes  $ ..: 3", aLineas)
        Assert.Contains("Total Canjes  $ ..:       125.50", aLineas)
        Assert.Contains("Cant. Dev.  $ ....: 1", aLineas)
        Assert.Contains("Total Dev.  $ ....:       -10.00", aLineas)
        Assert.Contains("Cant. Anul.  $ ...: 2", aLineas)
        Assert.Contains("Total Anul.  $ ...:       -20.00", aLineas)
        Assert.Contains("Cant. Tra...... $ : 6", aLineas)
        Assert.Contains("Total Tra...... $ :       155.50", aLineas)
        ' The first and third entries are empty, so no U$S lines may appear.
        Assert.DoesNotContain(aLineas, Function(s) s.Contains("U$S"))
        Assert.Equal("Lote 3 Cerrado", aLineas(Array.IndexOf(aLineas, sRaya) - 1).Trim)
    End Sub

    <Fact>
    Public Sub CanjeImprimeCopiaComercioYDespuesCopiaCliente()
        Dim Impresion As cTImpresion = Voucher("C")
        Impresion.Copias = 2
        Impresion.Titular = "Ana Perez"
        ' Trimming removes the padding around centered lines, so they can be compared as plain
        ' text.
        Dim aLineas As List(Of String) = Lineas(Impresion).Select(Function(s) s.Trim).ToList

        Assert.Equal("Canje Puntos-PUNTOS", aLineas(1))
        Assert.Contains("Monto.......:  $  1,250.50", aLineas)
        Dim nComercio As Integer = aLineas.IndexOf("Copia Comercio")
        ' The Titular and signature lines must come before "Copia Comercio". Assert.Single on the
        ' next lines shows that the client copy repeats neither of them.
        Assert.InRange(aLineas.IndexOf("Titular: Ana Perez"), 1, nComercio)
        Assert.InRange(aLineas.IndexOf("Firma:................................"), 1, nComercio)
        Assert.True(aLineas.IndexOf("Copia Cliente") > nComercio)
        Assert.Single(aLineas, Function(s) s.StartsWith("Titular"))
        Assert.Single(aLineas, "Copia Cliente")
    End Sub

    <Fact>
    Public Sub AcreditarImprimeFacturaMontoYPuntosEnUnaCopiaCliente()
        Dim Impresion As cTImpresion = Voucher("A")
        Impresion.NroFactura = "A-1001"
        Impresion.Puntos = 125
        Impresion.Copias = 2
        Dim aLineas As String() = Lineas(Impresion)

        Assert.Equal("Acreditar Puntos-PUNTOS", aLineas(1).Trim)
        ' With Copias = 2 this operation prints a single client copy, and Puntos = 125 prints as
        ' "125.00".
        Assert.Contains("Factura: A-1001        Monto:  $  1,250.50", aLineas)
        Assert.Contains("Puntos Generados.: 125.00", aLineas)
        Assert.Single(aLineas, Function(s) s.Trim = "Copia Cliente")
        Assert.DoesNotContain(aLineas, Function(s) s.Contains("Copia Comercio") OrElse s.Contains("Titular"))
    End Sub

    <Fact>
    Public Sub DestinoUsuarioDevuelveElTextoImpreso()
        Dim Impresion As cTImpresion = Voucher("C")
        Impresion.TipoImpDestino = 2
        Impresion.ImprimirVoucher()

        ' Destination 2 returns the whole job as text, with every line ended by vbCrLf, including
        ' the last one.
        Assert.Contains(vbCrLf & "Ticket: 15                       Lote: 3" & vbCrLf, Impresion.TextoImpresion)
        Assert.EndsWith(vbCrLf, Impresion.TextoImpresion)
    End Sub

    <Fact>
    Public Sub DestinoPorDefectoImprimeEnLaImpresoraNombrada()
        Dim sArchivo As String = IO.Path.GetTempFileName
        Dim Impresion As cTImpresion = Voucher("C")
        Impresion.TipoImpDestino = 0
        Impresion.NombreImpresora = sArchivo
        Try
            Impresion.ImprimirVoucher()
            Assert.Contains("Canje Puntos-PUNTOS", IO.File.ReadAllText(sArchivo))
            ' When the job goes to the named printer, TextoImpresion stays Nothing.
            Assert.Null(Impresion.TextoImpresion)
        Finally
            IO.File.Delete(sArchivo)
        End Try
    End Sub

    <Fact>
    Public Sub ImpresoraQueNoIniciaLanzaError()
        Dim Impresion As cTImpresion = Voucher("C")
        Impresion.TipoImpDestino = 0
        ' The folder does not exist, so the printer file cannot be opened.
        Impresion.NombreImpresora = IO.Path.Combine(IO.Path.GetTempPath, "no-existe", "impresora.txt")

        Dim ex As SystemException = Assert.Throws(Of SystemException)(Function() Impresion.ImprimirVoucher())
        Assert.Equal("Error al Iniciar Impresora", ex.InnerException.Message)
    End Sub

    <Theory>
    <InlineData(4, 32, 5)>
    <InlineData(2, 40, 8)>
    Public Sub ModeloCuatroUsa32ColumnasYMenosSaltos(ByVal nModelo As Short, ByVal nColumnas As Integer, ByVal nSaltos As Integer)
        Dim Impresion As cTImpresion = Voucher("A")
        Impresion.ModImpresora = nModelo
        Dim aLineas As String() = Lineas(Impresion)
        Dim nRaya As Integer = Array.IndexOf(aLineas, New String("-"c, nColumnas))

        Assert.Equal(nColumnas, aLineas(1).Length)
        ' nSaltos counts the lines that follow the first rule of the model's width: 5 for model 4,
        ' 8 for model 2.
        Assert.Equal(nSaltos, aLineas.Length - 1 - nRaya)
    End Sub

    <Theory>
    <InlineData("C", 4)>
    <InlineData("A", 2)>
    Public Sub CopiasSeReducenALaMitadSalvoEnElCanje(ByVal sOperacion As String, ByVal nCopiasImpresas As Integer)
        Dim Impresion As cTImpresion = Voucher(sOperacion)
        Impresion.Copias = 4

        ' The job runs twice on one object. Equal counts show that the second run does not add to
        ' the lines of the first. With Copias = 4, Canje prints 4 copies and Acreditar only 2.
        Assert.Equal(nCopiasImpresas, Lineas(Impresion).Count(Function(s) s = sRaya))
        Assert.Equal(nCopiasImpresas, Lineas(Impresion).Count(Function(s) s = sRaya))
    End Sub

    <Fact>
    Public Sub CierreOmiteParesSinBloqueYBloquesSinCantidad()
        ' Empty entries, a short entry ("   12") and a block whose count is 0 print no totals.
        ' Only the devolución block, 1 for 10.00, prints its two lines.
        Dim aLineas As String() = Lineas(Cierre(New String() {"", "", "   12", "0000000000050000" & "0001000000001000", ""}))
        ' The close line expects the default date, even though Voucher sets Fecha.
        Dim nLote As Integer = Array.IndexOf(aLineas, "Cierre: 01/01/0001       Lote: 3        ")

        Assert.Equal(New String() {"", "", "Cant. Dev.  $ ....: 1", "Total Dev.  $ ....:       -10.00", "", "", "", ""},
                     aLineas.Skip(nLote + 1).Take(8).ToArray)
        Assert.Equal("Lote 3 Cerrado", aLineas(nLote + 9).Trim)
    End Sub

    <Fact>
    Public Sub TicketOLoteEnCeroYTitularEnBlancoSeImprimenConGuiones()
        Dim Impresion As cTImpresion = Voucher("C")
        Impresion.Ticket = "0"
        Impresion.Lote = ""
        Dim aLineas As String() = Lineas(Impresion)

        ' A ticket of "0" and an empty lote both print "---". A blank Titular prints a dotted line
        ' padded to 40 characters.
        Assert.Contains("Ticket: ---                    Lote: ---", aLineas)
        Assert.Contains("Titular:..............................  ", aLineas)
    End Sub

End Class
