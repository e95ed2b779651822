''' <summary>
''' A concept of the request file with what the CFDI leaves out: whether it is acumulable, its IVA
''' and IEPS rates and amounts, and the sin-IVA flag. ImporteIVA takes the prorated difference.
''' </summary>
Public Class ComprobanteConceptoExt_cfdv3
    Public Property ComprobanteConcepto As Cfdv3.ComprobanteConcepto
    Public Property Acumulable As Boolean
    Public Property TasaIVA As Decimal
    Public Property TasaIEPS As Decimal
    Public Property ImporteIVA As Decimal
    Public Property ImporteIEPS As Decimal
    Public Property SinIVA As Boolean

    Public Sub New(ByVal toConcepto As Cfdv3.ComprobanteConcepto, ByVal tfAcumulable As Boolean, ByVal tnTasaIVA As Decimal, ByVal tnTasaIEPS As Decimal, ByVal tnImporteIVA As Decimal, ByVal tnImporteIEPS As Decimal, ByVal tfSinIVA As Boolean)
        ComprobanteConcepto = toConcepto
        Acumulable = tfAcumulable
        TasaIVA = tnTasaIVA
        TasaIEPS = tnTasaIEPS
        ImporteIVA = tnImporteIVA
        ImporteIEPS = tnImporteIEPS
        SinIVA = tfSinIVA
    End Sub
End Class
