''' <summary>
''' Prints loyalty-card point vouchers and batch-closing reports on a receipt printer through
''' Nad2010Impresion.NadImpresion, with the Nad2010.NadFormato helper doing the text layout. A
''' caller sets the printer configuration, the shop header and the transaction fields through the
''' properties, then calls ImprimirVoucher, which reads them all. The value of Operacion picks the
''' layout: T or U prints a closing report built from the TarjetaCierre and TotalCierre arrays, C, F
''' and G print a redemption voucher, and E, D and A print a points-credit voucher. When
''' TipoImpDestino is 2 or 3, the printed output is also captured afterwards in TextoImpresion or
''' ListaImprime. Field values persist between calls, so a second voucher reuses any field the
''' caller did not set again.
''' </summary>
Public Class cTImpresion
    ''' <summary>
    ''' Replaced by a new NadImpresion instance at the start of each ImprimirVoucher call, and
    ''' released with Terminar at the end of that call or in its error handler.
    ''' </summary>
    Private Imp As Nad2010Impresion.NadImpresion
    Private Fto As New Nad2010.NadFormato
    Private bImprime As Boolean = False

    ''' <summary>
    ''' The default 2 is not a MODELO_IMPRESORA member, so it reaches the Case Else mapping to TA_85
    ''' and gets the 40-column layout, the same as ESTANDAR (10).
    ''' </summary>
    Private nModImpresora As Short = 2
    Private nTipoImpresora As Short = 0
    Private nPuertoSerial As Short = 0
    ''' <summary>
    ''' Only 2 (User) and 3 (NadInterno) are passed to the printer object; any other value leaves
    ''' that object's own default destination in place and captures nothing afterwards.
    ''' </summary>
    Private nTipoImpDestino As Short = 0
    Private sNombreImpresora As String = ""

    ''' <summary>
    ''' Number of passes through the print loop; for the operations E, D, A, T and U it is halved
    ''' first.
    ''' </summary>
    Private nCopias As Short = 1

    Private sComercio As String = ""
    Private sDirTel As String = ""
    Private sRUC As String = ""

    Private sTarjeta As String = ""
    Private sVencimiento As String = ""
    Private sOperacion As String = ""
    Private sCodComercio As String = ""
    Private sIDTerminal As String = ""
    Private sLote As String = ""
    Private sTicket As String = ""
    Private dFecha As DateTime
    Private sHora As String = ""
    Private dFechaCierre As DateTime
    Private sCuotas As String
    Private sPlan As String
    Private sTipoPlan As String
    Private sAutorizacion As String
    Private sTipoCuenta As String = ""
    Private sNumeroCuenta As String = ""
    Private sPlanVenta As String = ""
    Private nMoneda As Short
    Private nMonto As Decimal = 0
    Private nPuntos As Decimal = 0
    Private nMontoAdicional As Decimal = 0
    Private sModo As String = ""
    Private bManual As Boolean = False
    Private sNroTarjeta As String = ""
    Private sTitular As String = ""
    Private sCI As String = ""
    Private sNroFactura As String = ""
    Private sTextoAdicional As String = ""
    Private sNroDocumento As String = ""

    Private sModoLecturaTexto As String

    ''' <summary>
    ''' Only its upper bound is read; it sets how far the closing report walks through aTotalCierre.
    ''' </summary>
    Private aTarjetaCierre() As String
    ''' <summary>
    ''' Read in pairs from index 1: an odd index holds the peso totals and the next index holds the
    ''' dollar totals. Each entry is a run of 16-character blocks, each made of a 4-digit count
    ''' followed by a 12-digit amount in cents.
    ''' </summary>
    Private aTotalCierre() As String

#Region "Propiedades Lectura/Escritura"

    Public Property TipoImpDestino() As Short
        Get
            Return nTipoImpDestino
        End Get
        Set(ByVal value As Short)
            nTipoImpDestino = value
        End Set
    End Property

    Public Property ModImpresora() As Short
        Get
            Return nModImpresora
        End Get
        Set(ByVal value As Short)
            nModImpresora = value
        End Set
    End Property

    Public Property TipoImpresora() As Short
        Get
            Return nTipoImpresora
        End Get
        Set(ByVal Value As Short)
            nTipoImpresora = Value
        End Set
    End Property

    Public Property PuertoSerial() As Short
        Get
            Return nPuertoSerial
        End Get
        Set(ByVal Value As Short)
            nPuertoSerial = Value
        End Set
    End Property

    Public Property NombreImpresora() As String
        Get
            Return sNombreImpresora
        End Get
        Set(ByVal Value As String)
            sNombreImpresora = Value
        End Set
    End Property

    Public Property Copias() As Short
        Get
            Return nCopias
        End Get
        Set(ByVal value As Short)
            nCopias = value
        End Set
    End Property


    Public Property Comercio() As String
        Get
            Return sComercio
        End Get
        Set(ByVal Value As String)
            sComercio = Value
        End Set
    End Property

    Public Property DirTel() As String
        Get
            Return sDirTel
        End Get
        Set(ByVal Value As String)
            sDirTel = Value
        End Set
    End Property

    Public Property RUC() As String
        Get
            Return sRUC
        End Get
        Set(ByVal Value As String)
            sRUC = Value
        End Set
    End Property

    ''' <summary>
    ''' The write-only values below are read only by ImprimirVoucher, and they stay set for later
    ''' calls until they are overwritten.
    ''' </summary>
    Public WriteOnly Property Tarjeta() As String
        Set(ByVal Value As String)
            sTarjeta = Value
        End Set
    End Property

    Public WriteOnly Property Vencimiento() As String
        Set(ByVal Value As String)
            sVencimiento = Value
        End Set
    End Property

    Public WriteOnly Property Operacion() As String
        Set(ByVal Value As String)
            sOperacion = Value
        End Set
    End Property

    Public WriteOnly Property CodComercio() As String
        Set(ByVal Value As String)
            sCodComercio = Value
        End Set
    End Property

    Public WriteOnly Property NroFactura() As String
        Set(ByVal value As String)
            sNroFactura = value
        End Set
    End Property

    Public WriteOnly Property IDTerminal() As String
        Set(ByVal Value As String)
            sIDTerminal = Value
        End Set
    End Property

    Public WriteOnly Property Lote() As String
        Set(ByVal Value As String)
            sLote = Value
        End Set
    End Property

    Public WriteOnly Property Ticket() As String
        Set(ByVal Value As String)
            sTicket = Value
        End Set
    End Property

    Public WriteOnly Property Fecha() As DateTime
        Set(ByVal Value As DateTime)
            dFecha = Value
        End Set
    End Property

    Public WriteOnly Property Hora() As String
        Set(ByVal Value As String)
            sHora = Value
        End Set
    End Property

    Public WriteOnly Property FechaCierre() As DateTime
        Set(ByVal Value As DateTime)
            dFechaCierre = Value
        End Set
    End Property

    Public WriteOnly Property Cuotas() As String
        Set(ByVal Value As String)
            sCuotas = Value
        End Set
    End Property


    Public WriteOnly Property Plan() As String
        Set(ByVal Value As String)
            sPlan = Value
        End Set
    End Property

    Public WriteOnly Property TipoPlan() As String
        Set(ByVal Value As String)
            sTipoPlan = Value
        End Set
    End Property

    Public WriteOnly Property Autorizacion() As String
        Set(ByVal Value As String)
            sAutorizacion = Value
        End Set
    End Property

    Public WriteOnly Property TipoCuenta() As String
        Set(ByVal Value As String)
            sTipoCuenta = Value
        End Set
    End Property

    Public WriteOnly Property NumeroCuenta() As String
        Set(ByVal Value As String)
            sNumeroCuenta = Value
        End Set
    End Property

    Public WriteOnly Property PlanVenta() As String
        Set(ByVal Value As String)
            sPlanVenta = Value
        End Set
    End Property

    Public WriteOnly Property Moneda() As Short
        Set(ByVal Value As Short)
            nMoneda = Value
        End Set
    End Property

    Public WriteOnly Property Monto() As Decimal
        Set(ByVal Value As Decimal)
            nMonto = Value
        End Set
    End Property

    Public WriteOnly Property MontoAdicional() As Decimal
        Set(ByVal Value As Decimal)
            nMontoAdicional = Value
        End Set
    End Property

    Public WriteOnly Property Puntos() As Decimal
        Set(ByVal Value As Decimal)
            nPuntos = Value
        End Set
    End Property

    Public WriteOnly Property Modo() As String
        Set(ByVal Value As String)
            sModo = Value
        End Set
    End Property

    Public WriteOnly Property Manual() As Boolean
        Set(ByVal Value As Boolean)
            bManual = Value
        End Set
    End Property

    Public WriteOnly Property NroTarjeta() As String
        Set(ByVal Value As String)
            sNroTarjeta = Value
        End Set
    End Property

    Public WriteOnly Property Titular() As String
        Set(ByVal Value As String)
            sTitular = Value
        End Set
    End Property

    Public WriteOnly Property CI() As String
        Set(ByVal Value As String)
            sCI = Value
        End Set
    End Property

    Public WriteOnly Property TextoAdicional() As String
        Set(ByVal Value As String)
            sTextoAdicional = Value
        End Set
    End Property


    Public WriteOnly Property NroDocumento() As String
        Set(ByVal Value As String)
            sNroDocumento = Value
        End Set
    End Property

    Public WriteOnly Property ModoLecturaTexto() As String
        Set(ByVal Value As String)
            sModoLecturaTexto = Value
        End Set
    End Property

    ''' <summary>
    ''' The assigned Array must be a String array, because it is stored in a String() field.
    ''' </summary>
    Public WriteOnly Property TarjetaCierre() As Array
        Set(ByVal Value As Array)
            aTarjetaCierre = Value
        End Set
    End Property

    Public WriteOnly Property TotalCierre() As Array
        Set(ByVal Value As Array)
            aTotalCierre = Value
        End Set
    End Property

#End Region

#Region "Propiedades de Solo Lectura"

    ''' <summary>
    ''' Holds the printed text from the last successful call with TipoImpDestino 2; other calls
    ''' leave it unchanged.
    ''' </summary>
    Public ReadOnly Property TextoImpresion() As String
        Get
            Return sTextoImpresion
        End Get
    End Property

    ''' <summary>
    ''' Holds the printed lines from the last successful call with TipoImpDestino 3; other calls
    ''' leave it unchanged.
    ''' </summary>
    Public ReadOnly Property ListaImprime() As String()
        Get
            Return aListaImpresion
        End Get
    End Property

#End Region

    Private sTextoImpresion As String
    Private aListaImpresion As String()

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds and prints one document per copy, using the layout chosen by sOperacion. It returns
    ''' True when printing completes; every failure is rethrown as a SystemException, so False never
    ''' reaches the caller.
    ''' </summary>
    Public Function ImprimirVoucher() As Boolean
        Dim bResultado As Boolean
        Dim bInicioImpresora As Boolean = False
        Dim ColComercio As Integer
        Dim ColComercioDoble As Integer
        Try
            bResultado = False
            ' ColComercio is the line width in the large font, and ColComercioDoble is the width
            ' used for the shop name in double size: 32 and 30 on the compressed single-roll
            ' model, 40 and 32 on all others.
            If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                ColComercio = 32
                ColComercioDoble = 30
            Else
                ColComercio = 40
                ColComercioDoble = 32
            End If

            Imp = New Nad2010Impresion.NadImpresion

            With Imp
                If nTipoImpDestino = 2 Then .TipoImpDestino = Nad2010Impresion.NadImpresion.TIPO_IMP_DESTINO.User
                If nTipoImpDestino = 3 Then .TipoImpDestino = Nad2010Impresion.NadImpresion.TIPO_IMP_DESTINO.NadInterno

                ' The single-roll and compressed single-roll models both map to TA_55_R. Any value
                ' that is not listed, such as the default 2 or ESTANDAR (10), maps to TA_85.
                Select Case nModImpresora
                    Case MODELO_IMPRESORA.ESPUnROYO
                        .TipoImpresora = Nad2010Impresion.NadImpresion.TIPO_IMPRESORA.TA_55_R
                    Case MODELO_IMPRESORA.ESPDosROYOS
                        .TipoImpresora = Nad2010Impresion.NadImpresion.TIPO_IMPRESORA.TA_55
                    Case MODELO_IMPRESORA.ESPUnROYOComprimido
                        .TipoImpresora = Nad2010Impresion.NadImpresion.TIPO_IMPRESORA.TA_55_R
                    Case Else
                        .TipoImpresora = Nad2010Impresion.NadImpresion.TIPO_IMPRESORA.TA_85
                End Select

                ' If Iniciar fails, the exception is thrown before bInicioImpresora is set, so the
                ' handler does not call Terminar on a printer that never started.
                If Not .Iniciar(sNombreImpresora, "TA-PuntoCliente") Then Throw New System.SystemException("Error al Iniciar Impresora")

                ' From here on, any exception makes the handler call Terminar before rethrowing.
                bInicioImpresora = True

                ' Each code is matched whole, so an empty sOperacion matches none. The halved count
                ' is kept in nCopiasImpresas, so nCopias keeps the value set for later calls. 2
                ' becomes 1; 3 becomes 2, because 1.5 rounds to even on the Short conversion; 5
                ' becomes 2; and 1 becomes 0, then is raised to 1.
                Dim nCopiasImpresas As Short = nCopias
                If Split("E|D|A|T|U", "|").Contains(sOperacion) Then
                    nCopiasImpresas = nCopias / 2
                    If nCopiasImpresas < 1 Then nCopiasImpresas = 1
                End If

                ' nCopia is also used to label the copies: in the redemption layout an odd pass is
                ' the shop copy and an even pass is the customer copy.
                For nCopia As Short = 1 To nCopiasImpresas

                    ' T and U print the closing report. Every other code goes to the Else branch,
                    ' where a code outside C, F, G, E, D and A still prints the header, separator
                    ' and paper feed, but no title or body.
                    If sOperacion = "T" Or sOperacion = "U" Then
                        .SaltoLineas(1)
                        .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.Grande)
                        .Imprimir(Fto.AjustoTexto("CIERRE-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)

                        ' Model 10 prints the shop name in the normal large font at full width.
                        ' The other models switch to double size and use the narrower
                        ' ColComercioDoble.
                        If nModImpresora = MODELO_IMPRESORA.ESTANDAR Then
                            .Imprimir(Fto.AjustoTexto(sComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        Else
                            .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.GrandeDoble)
                            .Imprimir(Fto.AjustoTexto(sComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercioDoble), True)
                        End If

                        .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.Grande)
                        .Imprimir(Fto.AjustoTexto(sDirTel, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .Imprimir(Fto.AjustoTexto("R.U.T " & sRUC, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .Imprimir(Fto.AjustoTexto(Format(dFecha, "dd/MM/yyyy") & "  " & sHora, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .SaltoLineas(1)
                        .SaltoLineas(1)
                        ' The compressed layout drops the "Term.:" label so the terminal ID fits
                        ' in 9 columns. Each Imprimir call passing False is followed by one
                        ' passing True, and the paired widths sum to the line width: 23 + 9 and 18
                        ' + 14 make 32, while 23 + 17 and 25 + 15 make 40.
                        If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                            .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                            .Imprimir(Fto.AjustoTexto(sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 9), True)
                            .Imprimir(Fto.AjustoTexto("Cierre: " & Format(dFechaCierre, "dd/MM/yyyy"), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 18), False)
                            .Imprimir(Fto.AjustoTexto("Lote: " & sLote, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 14), True)
                        Else
                            .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                            .Imprimir(Fto.AjustoTexto("Term.: " & sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 17), True)
                            .Imprimir(Fto.AjustoTexto("Cierre: " & Format(dFechaCierre, "dd/MM/yyyy"), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 25), False)
                            .Imprimir(Fto.AjustoTexto("Lote: " & sLote, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 15), True)
                        End If


                        ' nContador takes the values 1, 3, 5 and so on, up to
                        ' UBound(aTarjetaCierre), so aTotalCierre needs index nContador + 1 for
                        ' each of them; index 0 is never read.
                        For nContador As Integer = 1 To UBound(aTarjetaCierre, 1) Step 2
                            Dim bHayTotales As Boolean = False
                            For i As Integer = 0 To 1
                                ' A pair is printed only if its peso or dollar entry, trimmed,
                                ' holds at least one full 16-character block; otherwise nothing is
                                ' printed for it, not even the blank line.
                                If Len(Trim(aTotalCierre(nContador + i))) >= 16 Then
                                    bHayTotales = True
                                    Exit For
                                End If
                            Next

                            If bHayTotales Then
                                Dim nCantidad As Integer
                                Dim nTotal As Decimal
                                Dim sMoneda As String
                                Dim sTextoTotal As String

                                .SaltoLineas(1)

                                ' i = 0 reads the peso entry and i = 1 reads the dollar entry, so
                                ' sTextoTotal and sMoneda are always assigned before use.
                                For i As Integer = 0 To 1

                                    If i = 0 Then
                                        sTextoTotal = aTotalCierre(nContador + i)
                                        sMoneda = " $ "
                                    ElseIf i = 1 Then
                                        sTextoTotal = aTotalCierre(nContador + i)
                                        sMoneda = "U$S"
                                    End If

                                    ' This check uses the untrimmed length, unlike the pair check
                                    ' above, so leading or trailing spaces count toward the 16
                                    ' characters here.
                                    If Len(sTextoTotal) >= 16 Then .SaltoLineas(1)

                                    nTotal = 0

                                    ' First block: redemptions. For "0003000000012550",
                                    ' Val("0003") gives a count of 3 and Val("000000012550") / 100
                                    ' gives 125.50. A count of 0 prints nothing for this block.
                                    If Len(sTextoTotal) >= 16 Then
                                        nCantidad = Val(Mid(sTextoTotal, 1, 4))
                                        nTotal = Fto.CTDec(Val(Mid(sTextoTotal, 5, 12)) / 100)

                                        If nCantidad > 0 Then
                                            .Imprimir("Cant. Canjes " & sMoneda & "..: " & nCantidad, True)
                                            .Imprimir("Total Canjes " & sMoneda & "..: " & Fto.AjustoTexto(Format(nTotal, Fto.FtoNumero(2, True)), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 12), True)
                                        End If
                                    End If

                                    ' Second block, characters 17 to 32: refunds, printed with a
                                    ' leading minus sign. It is read only when the entry is at
                                    ' least 32 characters long.
                                    If Len(sTextoTotal) >= 32 Then
                                        nCantidad = Val(Mid(sTextoTotal, 17, 4))
                                        nTotal = Fto.CTDec(Val(Mid(sTextoTotal, 21, 12)) / 100)

                                        If nCantidad > 0 Then
                                            .Imprimir("Cant. Dev. " & sMoneda & "....: " & nCantidad, True)
                                            .Imprimir("Total Dev. " & sMoneda & "....: " & Fto.AjustoTexto("-" & Format(nTotal, Fto.FtoNumero(2, True)), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 12), True)
                                        End If
                                    End If

                                    ' Third block, characters 33 to 48: cancellations, also
                                    ' printed as negative amounts.
                                    If Len(sTextoTotal) >= 48 Then
                                        nCantidad = Val(Mid(sTextoTotal, 33, 4))
                                        nTotal = Fto.CTDec(Val(Mid(sTextoTotal, 37, 12)) / 100)
                                        If nCantidad > 0 Then
                                            .Imprimir("Cant. Anul. " & sMoneda & "...: " & nCantidad, True)
                                            .Imprimir("Total Anul. " & sMoneda & "...: " & Fto.AjustoTexto("-" & Format(nTotal, Fto.FtoNumero(2, True)), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 12), True)
                                        End If
                                    End If

                                    ' Fourth block, characters 49 to 64: printed after a blank
                                    ' line, as a positive amount with the "Tra" labels.
                                    If Len(sTextoTotal) >= 64 Then
                                        nCantidad = Val(Mid(sTextoTotal, 49, 4))
                                        nTotal = Fto.CTDec(Val(Mid(sTextoTotal, 53, 12)) / 100)
                                        If nCantidad > 0 Then
                                            .SaltoLineas(1)
                                            .Imprimir("Cant. Tra......" & sMoneda & ": " & nCantidad, True)
                                            .Imprimir("Total Tra......" & sMoneda & ": " & Fto.AjustoTexto(Format(nTotal, Fto.FtoNumero(2, True)), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 12), True)
                                        End If
                                    End If

                                Next
                            End If
                        Next

                        ' Closes the report with the batch number and a separator line.
                        .SaltoLineas(4)
                        .Imprimir(Fto.AjustoTexto("Lote " & sLote & " Cerrado", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .Imprimir(Fto.AjustoTexto("----------------------------------------", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)

                        ' The compressed model only feeds 5 lines. Every other model feeds 8 lines
                        ' and then cuts the paper, and the voucher layout below ends the same way.
                        If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                            .SaltoLineas(5)
                        Else
                            .SaltoLineas(8)
                            .CortaPapel()
                        End If
                    Else

                        .SaltoLineas(1)
                        .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.Grande)

                        ' Only the title depends on the operation. T and U never reach this
                        ' branch, and any code not listed prints no title line.
                        Select Case sOperacion
                            Case "C"
                                .Imprimir(Fto.AjustoTexto("Canje Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Case "F"
                                .Imprimir(Fto.AjustoTexto("Anulacion Canje Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Case "G"
                                .Imprimir(Fto.AjustoTexto("Devolucion Canje Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Case "E"
                                .Imprimir(Fto.AjustoTexto("Anulacion Acreditar Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Case "D"
                                .Imprimir(Fto.AjustoTexto("Devolucion Acreditar Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Case "A"
                                .Imprimir(Fto.AjustoTexto("Acreditar Puntos-" & sTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        End Select


                        ' The same shop-name rule as in the closing report: full width on model
                        ' 10, double size at ColComercioDoble on the others.
                        If nModImpresora = MODELO_IMPRESORA.ESTANDAR Then
                            .Imprimir(Fto.AjustoTexto(sComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        Else
                            .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.GrandeDoble)
                            .Imprimir(Fto.AjustoTexto(sComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercioDoble), True)
                        End If

                        .LetraTipo(Nad2010Impresion.NadImpresion.TIPO_LETRA.Grande)
                        .Imprimir(Fto.AjustoTexto(sDirTel, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .Imprimir(Fto.AjustoTexto("R.U.T " & sRUC, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .Imprimir(Fto.AjustoTexto(Format(dFecha, "dd/MM/yyyy") & "  " & sHora, Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                        .SaltoLineas(1)

                        ' Redemption layout. C, F and G are not in the halving list, so with
                        ' Copias = 2 both passes print: a shop copy first, then a customer copy.
                        If Split("C|F|G", "|").Contains(sOperacion) Then

                            If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                                .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                                .Imprimir(Fto.AjustoTexto(sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 9), True)
                                ' The ticket and batch numbers show "---" whenever Fto.CTInt
                                ' returns 0 for them.
                                .Imprimir(Fto.AjustoTexto("Ticket: " & IIf(Fto.CTInt(sTicket) = 0, "---", sTicket), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 18), False)
                            Else
                                .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                                .Imprimir(Fto.AjustoTexto("Term.: " & sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 17), True)
                                .Imprimir(Fto.AjustoTexto("Ticket: " & IIf(Fto.CTInt(sTicket) = 0, "---", sTicket), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 14), False)
                            End If

                            .Imprimir(Fto.AjustoTexto("Lote: " & IIf(Fto.CTInt(sLote) = 0, "---", sLote), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 26), True)

                            .Imprimir("Tarjeta.....: " & Fto.AjustoTexto(sNroTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 4), True)

                            ' A Moneda of 0 labels the amount in pesos; any other value labels it
                            ' "U$S".
                            .Imprimir("Monto.......: " & IIf(nMoneda = 0, " $ ", "U$S") & " " & Format(nMonto, Fto.FtoNumero(2, True)), True)

                            ' 21 + 19 columns, which fills the 40-column line.
                            .Imprimir(Fto.AjustoTexto("Autorizacion: " & sAutorizacion, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 21), False)
                            .Imprimir(Fto.AjustoTexto("Documento...: " & sNroDocumento, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 19), True)

                            If Fto.CNullStr(sTextoAdicional).Trim <> "" Then
                                ' Text no longer than ColComercio prints on one line; for example,
                                ' exactly 40 characters on a 40-column model fits in one line.
                                If sTextoAdicional.Length > ColComercio Then
                                    ' nLetra += ColComercio - 1 plus the loop's own step of 1
                                    ' advances one full line per chunk. On 40 columns a
                                    ' 95-character text prints as characters 1-40, 41-80 and
                                    ' 81-95.
                                    For nLetra As Integer = 1 To sTextoAdicional.Length
                                        .Imprimir(Fto.AjustoTexto(Mid(sTextoAdicional, nLetra, ColComercio), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                        nLetra += ColComercio - 1
                                    Next
                                Else
                                    .Imprimir(Fto.AjustoTexto(sTextoAdicional, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                End If

                            End If

                            ' Odd passes add the holder name, or a dotted line when sTitular is
                            ' blank, plus a signature line and the "Copia Comercio" label. Even
                            ' passes print only "Copia Cliente".
                            If nCopia Mod 2 <> 0 Then
                                .SaltoLineas(1)

                                If sTitular.Trim <> "" Then
                                    .Imprimir(Fto.AjustoTexto("Titular: " & sTitular, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                Else
                                    .Imprimir(Fto.AjustoTexto("Titular:..............................", Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                End If

                                .SaltoLineas(1)
                                .Imprimir(Fto.AjustoTexto("Firma:................................", Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                .SaltoLineas(1)
                                .Imprimir(Fto.AjustoTexto("Copia Comercio", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            Else
                                .Imprimir(Fto.AjustoTexto("Copia Cliente", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)
                            End If
                        End If

                        ' Points-credit layout. Because E, D and A halve the copy count, Copias =
                        ' 2 prints one voucher, and it is always labelled as the customer copy.
                        If Split("E|D|A", "|").Contains(sOperacion) Then

                            If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                                .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                                .Imprimir(Fto.AjustoTexto(sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 9), True)
                                .Imprimir(Fto.AjustoTexto("Ticket: " & IIf(Fto.CTInt(sTicket) = 0, "---", sTicket), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 18), False)
                            Else
                                .Imprimir(Fto.AjustoTexto("Comercio: " & sCodComercio, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23), False)
                                .Imprimir(Fto.AjustoTexto("Term.: " & sIDTerminal, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 17), True)
                                ' This ticket field is 19 wide instead of 14, so together with the
                                ' 21-wide card field on the next line it makes 40 columns.
                                .Imprimir(Fto.AjustoTexto("Ticket: " & IIf(Fto.CTInt(sTicket) = 0, "---", sTicket), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 19), False)
                            End If

                            .Imprimir(Fto.AjustoTexto("Tarjeta: " & Fto.AjustoTexto(sNroTarjeta, Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 4), Nad2010.NadFormato.TIPO_ALINTEXTO.Izquierda, 1, 21), True)

                            ' A blank invoice number prints as "------". The amount is joined onto
                            ' the same line after the invoice field, which is padded to 23.
                            .Imprimir(Fto.AjustoTexto("Factura: " & IIf(sNroFactura.Trim = "", "------", sNroFactura), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 23) & "Monto: " & IIf(nMoneda = 0, " $ ", "U$S") & " " & Format(nMonto, Fto.FtoNumero(2, True)), True)

                            ' The points value is formatted with the same two-decimal pattern used
                            ' for the amounts.
                            .Imprimir("Puntos Generados.: " & Format(nPuntos, Fto.FtoNumero(2, True)), True)

                            .Imprimir(Fto.AjustoTexto("Documento...: " & sNroDocumento, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, 19), True)

                            If Fto.CNullStr(sTextoAdicional).Trim <> "" Then
                                If sTextoAdicional.Length > ColComercio Then
                                    ' The text is split into ColComercio-wide chunks in the same
                                    ' way as in the redemption layout.
                                    For nLetra As Integer = 1 To sTextoAdicional.Length
                                        .Imprimir(Fto.AjustoTexto(Mid(sTextoAdicional, nLetra, ColComercio), Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                        nLetra += ColComercio - 1
                                    Next
                                Else
                                    .Imprimir(Fto.AjustoTexto(sTextoAdicional, Nad2010.NadFormato.TIPO_ALINTEXTO.Derecha, 1, ColComercio), True)
                                End If

                            End If

                            .Imprimir(Fto.AjustoTexto("Copia Cliente", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)

                        End If
                        ' Every voucher layout ends with this separator, even for an unlisted
                        ' operation code.
                        .Imprimir(Fto.AjustoTexto("----------------------------------------", Nad2010.NadFormato.TIPO_ALINTEXTO.Centro, 1, ColComercio), True)

                        If nModImpresora = MODELO_IMPRESORA.ESPUnROYOComprimido Then
                            .SaltoLineas(5)
                        Else
                            .SaltoLineas(8)
                            .CortaPapel()
                        End If

                    End If
                Next

                ' Terminar runs before the captured text or list is read, and only after all
                ' copies have been printed.
                .Terminar()

                If nTipoImpDestino = 2 Then
                    sTextoImpresion = .TextoImpresa
                ElseIf nTipoImpDestino = 3 Then
                    ' The captured lines are turned into a String array for ListaImprime.
                    aListaImpresion = .ListaImpresion.ToArray(GetType(String))
                End If

            End With

            bResultado = True
        Catch ex As Exception
            If bInicioImpresora Then Imp.Terminar()
            ' The original error is kept as the InnerException of a SystemException with an empty
            ' message, so callers must look there for the cause.
            Throw New System.SystemException("", ex)
        End Try


        ' Only reached after the Try block has set bResultado to True.
        Return bResultado
    End Function

    ''' <summary>
    ''' The values stored in the TipoImpresora property; ImprimirVoucher picks the library printer
    ''' type from ModImpresora instead.
    ''' </summary>
    Public Enum TIPO_IMPRESORA As Integer
        Serial = 0
        Paralela = 1
        Windows = 2
    End Enum

    ''' <summary>
    ''' Printer models recognised by ImprimirVoucher. Model 4 is the only one given the 32-column
    ''' layout and the paper feed without a cut.
    ''' </summary>
    Public Enum MODELO_IMPRESORA As Integer
        ESPUnROYO = 1
        ESPDosROYOS = 3
        ESPUnROYOComprimido = 4
        ESTANDAR = 10
    End Enum


End Class
