Namespace BOs
    ''' <summary>
    ''' Invoice template header, keyed by company, branch and folio as PFactura_DAL.GetById shows.
    ''' Members are Overridable so NHibernate can proxy the class.
    ''' </summary>
    Partial Public Class PFactura

#Region "Methods"

        ''' <summary>
        ''' Parameterless constructor needed by NHibernate.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Company id. Like every Integer field here, it reads 0 until assigned, so an unsaved
        ''' template reports company 0.
        ''' </summary>
        Private _Empresa As Integer
        ''' <summary>
        ''' Every property in this class is a plain get and set of its backing field, with no
        ''' validation or change tracking. Being Overridable lets an NHibernate proxy step in on
        ''' first access to load the row.
        ''' </summary>
        Public Overridable Property Empresa() As Integer
            Get
                Return _Empresa
            End Get
            Set(ByVal Value As Integer)
                _Empresa = Value
            End Set
        End Property

        ''' <summary>
        ''' Branch id. The setter accepts any Integer, including 0 and negative numbers.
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
        ''' Nullable, so an unset creation date stays Nothing instead of DateTime.MinValue.
        ''' </summary>
        Private _FechaAlta As Nullable(Of DateTime)
        ''' <summary>
        ''' Reading FechaAlta.Value while it is Nothing throws InvalidOperationException, so check
        ''' HasValue first or use GetValueOrDefault.
        ''' </summary>
        Public Overridable Property FechaAlta() As Nullable(Of DateTime)
            Get
                Return _FechaAlta
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _FechaAlta = Value
            End Set
        End Property

        ''' <summary>
        ''' Nothing here stamps this field when the template changes. It keeps whatever was last
        ''' assigned, so the code that saves the template must set it.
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
        ''' User id, stored as given and 0 until assigned.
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
        ''' Client id, filtered on by PFactura_DAL.GetByCliente and GetCountPFacturasByCliente.
        ''' </summary>
        Private _Cliente As Integer
        ''' <summary>
        ''' The setter accepts any Integer, and nothing checks that the client exists.
        ''' </summary>
        Public Overridable Property Cliente() As Integer
            Get
                Return _Cliente
            End Get
            Set(ByVal Value As Integer)
                _Cliente = Value
            End Set
        End Property

        ''' <summary>
        ''' Series of the template. Detail rows carry their own Serie, and
        ''' PFacturaDet_DAL.CotieneDetalles joins lines to parts on it.
        ''' </summary>
        Private _Serie As String
        ''' <summary>
        ''' Starts as Nothing. The setter stores the text exactly as passed, without trimming or
        ''' changing its case.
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
        ''' Nullable, so a template with no issue date keeps Nothing rather than a default date.
        ''' </summary>
        Private _FechaEmision As Nullable(Of DateTime)
        ''' <summary>
        ''' For a template never issued, FechaEmision.GetValueOrDefault() returns DateTime.MinValue,
        ''' while FechaEmision.Value throws, so test HasValue before reading Value.
        ''' </summary>
        Public Overridable Property FechaEmision() As Nullable(Of DateTime)
            Get
                Return _FechaEmision
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _FechaEmision = Value
            End Set
        End Property

        ''' <summary>
        ''' Free text stored as given, and Nothing until assigned.
        ''' </summary>
        Private _Observaciones As String
        Public Overridable Property Observaciones() As String
            Get
                Return _Observaciones
            End Get
            Set(ByVal Value As String)
                _Observaciones = Value
            End Set
        End Property

        ''' <summary>
        ''' Descripcion6 to Descripcion8 are three separate text columns. Setting one never changes
        ''' the others.
        ''' </summary>
        Private _Descripcion6 As String
        Public Overridable Property Descripcion6() As String
            Get
                Return _Descripcion6
            End Get
            Set(ByVal Value As String)
                _Descripcion6 = Value
            End Set
        End Property

        Private _Descripcion7 As String
        Public Overridable Property Descripcion7() As String
            Get
                Return _Descripcion7
            End Get
            Set(ByVal Value As String)
                _Descripcion7 = Value
            End Set
        End Property

        Private _Descripcion8 As String
        Public Overridable Property Descripcion8() As String
            Get
                Return _Descripcion8
            End Get
            Set(ByVal Value As String)
                _Descripcion8 = Value
            End Set
        End Property

        ''' <summary>
        ''' Retencion1 to Retencion4 are plain Doubles. Nothing in this class checks their range or
        ''' keeps them in step with the totals.
        ''' </summary>
        Private _Retencion1 As Double
        ''' <summary>
        ''' Starts at 0.0. A value such as 0.16 is read back as it was set, whatever the amount
        ''' fields hold.
        ''' </summary>
        Public Overridable Property Retencion1() As Double
            Get
                Return _Retencion1
            End Get
            Set(ByVal Value As Double)
                _Retencion1 = Value
            End Set
        End Property

        Private _Retencion2 As Double
        Public Overridable Property Retencion2() As Double
            Get
                Return _Retencion2
            End Get
            Set(ByVal Value As Double)
                _Retencion2 = Value
            End Set
        End Property

        Private _Retencion3 As Double
        Public Overridable Property Retencion3() As Double
            Get
                Return _Retencion3
            End Get
            Set(ByVal Value As Double)
                _Retencion3 = Value
            End Set
        End Property

        Private _Retencion4 As Double
        Public Overridable Property Retencion4() As Double
            Get
                Return _Retencion4
            End Get
            Set(ByVal Value As Double)
                _Retencion4 = Value
            End Set
        End Property

        ''' <summary>
        ''' Free text, Nothing until assigned.
        ''' </summary>
        Private _Condiciones As String
        Public Overridable Property Condiciones() As String
            Get
                Return _Condiciones
            End Get
            Set(ByVal Value As String)
                _Condiciones = Value
            End Set
        End Property

        ''' <summary>
        ''' A String rather than a number, so leading zeros in an account number such as 0012 are
        ''' kept as entered.
        ''' </summary>
        Private _NumCtaPago As String
        Public Overridable Property NumCtaPago() As String
            Get
                Return _NumCtaPago
            End Get
            Set(ByVal Value As String)
                _NumCtaPago = Value
            End Set
        End Property

        ''' <summary>
        ''' The amount fields below are independent stored values. This class does not derive
        ''' Importe, SubTotal, Descuento or the tax totals from one another, so any arithmetic
        ''' between them happens outside it.
        ''' </summary>
        Private _ImpTotal1 As Double
        ''' <summary>
        ''' ImpTotal1 and ImpTotal2, ImpTot1Imp and ImpTot2Imp, and ImpTotalD1 and ImpTotalD2 come
        ''' in pairs, but each value is set and read on its own.
        ''' </summary>
        Public Overridable Property ImpTotal1() As Double
            Get
                Return _ImpTotal1
            End Get
            Set(ByVal Value As Double)
                _ImpTotal1 = Value
            End Set
        End Property

        Private _ImpTot1Imp As Double
        Public Overridable Property ImpTot1Imp() As Double
            Get
                Return _ImpTot1Imp
            End Get
            Set(ByVal Value As Double)
                _ImpTot1Imp = Value
            End Set
        End Property

        Private _ImpTot2Imp As Double
        Public Overridable Property ImpTot2Imp() As Double
            Get
                Return _ImpTot2Imp
            End Get
            Set(ByVal Value As Double)
                _ImpTot2Imp = Value
            End Set
        End Property

        ''' <summary>
        ''' Impuesto1 and Impuesto2 are independent. Setting one does not touch ImpTot1Imp,
        ''' ImpTot2Imp or Importe.
        ''' </summary>
        Private _Impuesto1 As Double
        Public Overridable Property Impuesto1() As Double
            Get
                Return _Impuesto1
            End Get
            Set(ByVal Value As Double)
                _Impuesto1 = Value
            End Set
        End Property

        Private _Impuesto2 As Double
        Public Overridable Property Impuesto2() As Double
            Get
                Return _Impuesto2
            End Get
            Set(ByVal Value As Double)
                _Impuesto2 = Value
            End Set
        End Property

        Private _ImpTotalD1 As Double
        Public Overridable Property ImpTotalD1() As Double
            Get
                Return _ImpTotalD1
            End Get
            Set(ByVal Value As Double)
                _ImpTotalD1 = Value
            End Set
        End Property

        Private _ImpTotalD2 As Double
        Public Overridable Property ImpTotalD2() As Double
            Get
                Return _ImpTotalD2
            End Get
            Set(ByVal Value As Double)
                _ImpTotalD2 = Value
            End Set
        End Property

        Private _ImpTotal2 As Double
        Public Overridable Property ImpTotal2() As Double
            Get
                Return _ImpTotal2
            End Get
            Set(ByVal Value As Double)
                _ImpTotal2 = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 0.0. As a Double, a value such as 0.1 is held as the nearest binary fraction,
        ''' so two totals that should match may differ in their last digits when compared for
        ''' equality.
        ''' </summary>
        Private _Importe As Double
        Public Overridable Property Importe() As Double
            Get
                Return _Importe
            End Get
            Set(ByVal Value As Double)
                _Importe = Value
            End Set
        End Property

        ''' <summary>
        ''' Kept as a String, not System.Guid, and no format is checked here.
        ''' </summary>
        Private _GUID As String
        ''' <summary>
        ''' Nothing on a new instance. This class does not enforce that the value is unique.
        ''' </summary>
        Public Overridable Property GUID() As String
            Get
                Return _GUID
            End Get
            Set(ByVal Value As String)
                _GUID = Value
            End Set
        End Property

        ''' <summary>
        ''' False on a new instance until set.
        ''' </summary>
        Private _ValeTraslado As Boolean
        ''' <summary>
        ''' A plain Boolean, not Nullable, so this field can only be True or False.
        ''' </summary>
        Public Overridable Property ValeTraslado() As Boolean
            Get
                Return _ValeTraslado
            End Get
            Set(ByVal Value As Boolean)
                _ValeTraslado = Value
            End Set
        End Property

        ''' <summary>
        ''' Project id, 0 on a new instance until assigned.
        ''' </summary>
        Private _Proyecto As Integer
        ''' <summary>
        ''' A plain Integer, not Nullable, so a template with no project and one with project 0 read
        ''' the same.
        ''' </summary>
        Public Overridable Property Proyecto() As Integer
            Get
                Return _Proyecto
            End Get
            Set(ByVal Value As Integer)
                _Proyecto = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
