''' <summary>
''' Replaces the maker's Nad2010 library, which can't be had here. Written from its callers in
''' src/cTImpresion.vb, with only the members they call: it pads, cuts and converts the printed
''' fields.
''' </summary>
Public Class NadFormato

    Public Enum TIPO_ALINTEXTO
        Centro
        Derecha
        Izquierda
    End Enum

    ''' <summary>
    ''' Always nLargo characters: the text from nInicio (1-based, as Mid), cut to nLargo and filled
    ''' with spaces. Derecha fills on the right, Izquierda on the left, and Centro on both sides,
    ''' the odd space on the right.
    ''' </summary>
    Public Function AjustoTexto(ByVal sTexto As String, ByVal nAlineacion As TIPO_ALINTEXTO, ByVal nInicio As Integer, ByVal nLargo As Integer) As String
        Dim sResultado As String = Mid(CNullStr(sTexto), nInicio, nLargo)
        Select Case nAlineacion
            Case TIPO_ALINTEXTO.Centro
                Return (Space((nLargo - sResultado.Length) \ 2) & sResultado).PadRight(nLargo)
            Case TIPO_ALINTEXTO.Izquierda
                Return sResultado.PadLeft(nLargo)
            Case Else
                Return sResultado.PadRight(nLargo)
        End Select
    End Function

    ''' <summary>Nothing, DBNull, empty or non-numeric values give 0.</summary>
    Public Function CTDec(ByVal oValor As Object) As Decimal
        If IsNumeric(oValor) Then Return CDec(oValor)
        Return 0
    End Function

    Public Function CTInt(ByVal oValor As Object) As Integer
        If IsNumeric(oValor) Then Return CInt(oValor)
        Return 0
    End Function

    Public Function CNullStr(ByVal oValor As Object) As String
        If oValor Is Nothing OrElse IsDBNull(oValor) Then Return ""
        Return CStr(oValor)
    End Function

    ''' <summary>A format string for Format: FtoNumero(2, True) is "#,##0.00".</summary>
    Public Function FtoNumero(ByVal nDecimales As Integer, ByVal bMiles As Boolean) As String
        Dim sFormato As String = IIf(bMiles, "#,##0", "0")
        If nDecimales > 0 Then sFormato &= "." & New String("0"c, nDecimales)
        Return sFormato
    End Function

End Class
