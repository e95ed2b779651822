Namespace BOs
    ''' <summary>
    ''' One line of a template, keyed by company, branch, folio and Renglon as in
    ''' PFacturaDet_DAL.GetById. Overridable members let NHibernate proxy it.
    ''' </summary>
    Partial Public Class PFacturaDet

#Region "Methods"

        ''' <summary>
        ''' Needed by NHibernate to build instances.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Company id, 0 until assigned, like every Integer field in this class.
        ''' </summary>
        Private _Empresa As Integer
        Public Overridable Property Empresa() As Integer
            Get
                Return _Empresa
            End Get
            Set(ByVal Value As Integer)
                _Empresa = Value
            End Set
        End Property

        ''' <summary>
        ''' Branch id. The setter accepts any Integer without checking it.
        ''' </summary>
        Private _Sucursal As Integer
        Public Overridable Property Sucursal() As Integer
            Get
                Return _Sucursal
            End Get
            Set(ByVal Value As Integer)
                _Sucursal = Value
            End Set
        End Property

        ''' <summary>
        ''' CotieneDetalles joins parts and customs rows on Serie as well as folio, company and
        ''' line. A row with a different series is not counted.
        ''' </summary>
        Private _Serie As String
        ''' <summary>
        ''' Stored without trimming or changing case, so the text set here is exactly what that join
        ''' compares.
        ''' </summary>
        Public Overridable Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(ByVal Value As String)
                _Serie = Value
            End Set
        End Property

        ''' <summary>
        ''' Reading FechaMod.Value while it is Nothing throws InvalidOperationException, so test
        ''' HasValue first.
        ''' </summary>
        Private _FechaMod As Nullable(Of DateTime)
        Public Overridable Property FechaMod() As Nullable(Of DateTime)
            Get
                Return _FechaMod
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _FechaMod = Value
            End Set
        End Property

        ''' <summary>
        ''' User id, 0 until assigned.
        ''' </summary>
        Private _Usuario As Integer
        Public Overridable Property Usuario() As Integer
            Get
                Return _Usuario
            End Get
            Set(ByVal Value As Integer)
                _Usuario = Value
            End Set
        End Property

        ''' <summary>
        ''' Five discount percentages are stored separately. This class does not combine them or
        ''' check their range.
        ''' </summary>
        Private _PorcDescuento1 As Double
        ''' <summary>
        ''' Each percentage is kept apart. For example, applying 10 then 5 one after the other gives
        ''' 14.5 percent off in total, while adding them gives 15, and this class does neither.
        ''' </summary>
        Public Overridable Property PorcDescuento1() As Double
            Get
                Return _PorcDescuento1
            End Get
            Set(ByVal Value As Double)
                _PorcDescuento1 = Value
            End Set
        End Property

        Private _PorcDescuento2 As Double
        Public Overridable Property PorcDescuento2() As Double
            Get
                Return _PorcDescuento2
            End Get
            Set(ByVal Value As Double)
                _PorcDescuento2 = Value
            End Set
        End Property

        Private _PorcDescuento3 As Double
        Public Overridable Property PorcDescuento3() As Double
            Get
                Return _PorcDescuento3
            End Get
            Set(ByVal Value As Double)
                _PorcDescuento3 = Value
            End Set
        End Property

        Private _PorcDescuento4 As Double
        Public Overridable Property PorcDescuento4() As Double
            Get
                Return _PorcDescuento4
            End Get
            Set(ByVal Value As Double)
                _PorcDescuento4 = Value
            End Set
        End Property

        Private _PorcDescuento5 As Double
        Public Overridable Property PorcDescuento5() As Double
            Get
                Return _PorcDescuento5
            End Get
            Set(ByVal Value As Double)
                _PorcDescuento5 = Value
            End Set
        End Property

        ''' <summary>
        ''' Precio, IvaTotal and CostoTot are independent stored values. Setting Precio does not
        ''' recompute IvaTotal or CostoTot.
        ''' </summary>
        Private _Precio As Double
        Public Overridable Property Precio() As Double
            Get
                Return _Precio
            End Get
            Set(ByVal Value As Double)
                _Precio = Value
            End Set
        End Property

        Private _IvaTotal As Double
        Public Overridable Property IvaTotal() As Double
            Get
                Return _IvaTotal
            End Get
            Set(ByVal Value As Double)
                _IvaTotal = Value
            End Set
        End Property

        Private _CostoTot As Double
        Public Overridable Property CostoTot() As Double
            Get
                Return _CostoTot
            End Get
            Set(ByVal Value As Double)
                _CostoTot = Value
            End Set
        End Property

        ''' <summary>
        ''' Currency code as free text, Nothing until assigned, and not tied to TipoCambio in this
        ''' class.
        ''' </summary>
        Private _Moneda As String
        Public Overridable Property Moneda() As String
            Get
                Return _Moneda
            End Get
            Set(ByVal Value As String)
                _Moneda = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0.0, so a line never given a rate turns any amount multiplied by it into 0
        ''' (100 × 0.0 = 0).
        ''' </summary>
        Private _TipoCambio As Double
        Public Overridable Property TipoCambio() As Double
            Get
                Return _TipoCambio
            End Get
            Set(ByVal Value As Double)
                _TipoCambio = Value
            End Set
        End Property

        ''' <summary>
        ''' Free-form string, not validated here.
        ''' </summary>
        Private _ClaveSAT As String
        ''' <summary>
        ''' The setter accepts any string, Nothing included.
        ''' </summary>
        Public Overridable Property ClaveSAT() As String
            Get
                Return _ClaveSAT
            End Get
            Set(ByVal Value As String)
                _ClaveSAT = Value
            End Set
        End Property

        ''' <summary>
        ''' Free text, Nothing until assigned.
        ''' </summary>
        Private _Comentario As String
        Public Overridable Property Comentario() As String
            Get
                Return _Comentario
            End Get
            Set(ByVal Value As String)
                _Comentario = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
