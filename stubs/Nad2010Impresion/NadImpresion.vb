''' <summary>
''' Stands in for NadImpresion, the maker's receipt-printer driver (Nad2010Impresion), a device that
''' is not rebuilt here. Written from the calls in src/cTImpresion.vb: the printer is the text file
''' named in Iniciar, User and NadInterno only capture the lines, and the font size and the paper
''' cut print nothing.
''' </summary>
Public Class NadImpresion

    Public Enum TIPO_IMP_DESTINO
        Impresora
        User
        NadInterno
    End Enum

    Public Enum TIPO_IMPRESORA
        TA_55_R
        TA_55
        TA_85
    End Enum

    Public Enum TIPO_LETRA
        Grande
        GrandeDoble
    End Enum

    Private Archivo As IO.StreamWriter
    Private sLinea As String = ""

    Public Property TipoImpDestino As TIPO_IMP_DESTINO = TIPO_IMP_DESTINO.Impresora
    Public Property TipoImpresora As TIPO_IMPRESORA
    Public ReadOnly Property ListaImpresion As New ArrayList

    ''' <summary>Every line of the job, each ended by vbCrLf.</summary>
    Public ReadOnly Property TextoImpresa() As String
        Get
            Dim sTexto As String = ""
            For Each sRenglon As String In ListaImpresion
                sTexto &= sRenglon & vbCrLf
            Next
            Return sTexto
        End Get
    End Property

    ''' <summary>
    ''' Starts a job with empty output. For the printer it opens sNombreImpresora for appending and
    ''' returns False when it can't.
    ''' </summary>
    Public Function Iniciar(ByVal sNombreImpresora As String, ByVal sDocumento As String) As Boolean
        ListaImpresion.Clear()
        sLinea = ""
        If TipoImpDestino <> TIPO_IMP_DESTINO.Impresora Then Return True
        Try
            Archivo = New IO.StreamWriter(sNombreImpresora, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Adds sTexto to the current line; bSalto ends the line.</summary>
    Public Sub Imprimir(ByVal sTexto As String, ByVal bSalto As Boolean)
        sLinea &= sTexto
        If bSalto Then
            ListaImpresion.Add(sLinea)
            sLinea = ""
        End If
    End Sub

    Public Sub SaltoLineas(ByVal nLineas As Integer)
        For nLinea As Integer = 1 To nLineas
            Imprimir("", True)
        Next
    End Sub

    Public Sub LetraTipo(ByVal nLetra As TIPO_LETRA)
    End Sub

    Public Sub CortaPapel()
    End Sub

    ''' <summary>Ends the job: the printer's file gets every line and is closed.</summary>
    Public Sub Terminar()
        If Archivo IsNot Nothing Then
            Archivo.Write(TextoImpresa)
            Archivo.Close()
            Archivo = Nothing
        End If
    End Sub

End Class
