' Holds one part, or sub-line, of an invoice line: part ID, unit, description, unit price,
' quantity, amount and customs-entry data. It carries the line's EmpresaID, Serie, Folio and
' Renglon fields and adds RenglonParte, and those five fields alone decide equality and hashing.
' Every property just stores and returns its field, so the amount is not derived from price and
' quantity here.
Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' FacturaDetParte
    ''' </summary>
    Public Class FacturaDetParte

        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolio As Decimal = 0
        Private pnRenglon As Integer = 0
        ''' <summary>
        ''' This is the position of the part within its line. It is the only field that separates
        ''' two parts of the same invoice line in Equals and GetHashCode, so two parts given the
        ''' same number compare equal.
        ''' </summary>
        Private pnRenglonParte As Integer = 0
        Private pcParteID As String = ""
        Private pcUnidad As String = ""
        Private pcDescripcion As String = ""
        Private pnPrecioU As Decimal = 0
        Private pnCantidad As Decimal = 0
        ''' <summary>
        ''' Kept as entered; no code here multiplies pnPrecioU by pnCantidad to fill it.
        ''' </summary>
        Private pnImporte As Decimal = 0
        Private pcPedimentoNumero As String = ""
        ''' <summary>
        ''' Starts at 1 January 2000 through CDate rather than at the Date type's default value.
        ''' </summary>
        Private pdPedimentoFecha As Date = CDate("2000/1/1")
        Private pcPedimentoAduana As String = ""

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal Value As Integer)
                pnEmpresaID = Value
            End Set
        End Property

        Public Overridable Property Folio() As Decimal
            Get
                Return pnFolio
            End Get
            Set(ByVal Value As Decimal)
                pnFolio = Value
            End Set
        End Property

        Public Overridable Property Serie() As String
            Get
                Return pcSerie
            End Get
            Set(ByVal Value As String)
                pcSerie = Value
            End Set
        End Property

        Public Overridable Property Renglon() As Integer
            Get
                Return pnRenglon
            End Get
            Set(ByVal Value As Integer)
                pnRenglon = Value
            End Set
        End Property

        Public Overridable Property RenglonParte() As Integer
            Get
                Return pnRenglonParte
            End Get
            Set(ByVal Value As Integer)
                pnRenglonParte = Value
            End Set
        End Property

        Public Overridable Property ParteID() As String
            Get
                Return pcParteID
            End Get
            Set(ByVal Value As String)
                pcParteID = Value
            End Set
        End Property

        Public Overridable Property Unidad() As String
            Get
                Return pcUnidad
            End Get
            Set(ByVal Value As String)
                pcUnidad = Value
            End Set
        End Property

        Public Overridable Property Descripcion() As String
            Get
                Return pcDescripcion
            End Get
            Set(ByVal Value As String)
                pcDescripcion = Value
            End Set
        End Property

        Public Overridable Property PrecioU() As Decimal
            Get
                Return pnPrecioU
            End Get
            Set(ByVal Value As Decimal)
                pnPrecioU = Value
            End Set
        End Property

        Public Overridable Property Cantidad() As Decimal
            Get
                Return pnCantidad
            End Get
            Set(ByVal Value As Decimal)
                pnCantidad = Value
            End Set
        End Property

        Public Overridable Property Importe() As Decimal
            Get
                Return pnImporte
            End Get
            Set(ByVal Value As Decimal)
                pnImporte = Value
            End Set
        End Property

        Public Overridable Property PedimentoNumero() As String
            Get
                Return pcPedimentoNumero
            End Get
            Set(ByVal Value As String)
                pcPedimentoNumero = Value
            End Set
        End Property

        Public Overridable Property PedimentoFecha() As Date
            Get
                Return pdPedimentoFecha
            End Get
            Set(ByVal Value As Date)
                pdPedimentoFecha = Value
            End Set
        End Property

        Public Overridable Property PedimentoAduana() As String
            Get
                Return pcPedimentoAduana
            End Get
            Set(ByVal Value As String)
                pcPedimentoAduana = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns True for the same reference. Returns False for Nothing or for any other runtime
        ''' type, including subclasses. Otherwise it returns True only when all five key values
        ''' match; price, quantity and text fields are ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As FacturaDetParte = CType(obj, FacturaDetParte)
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso (Me.Serie = other.Serie AndAlso (Me.Folio = other.Folio AndAlso (Me.Renglon = other.Renglon AndAlso Me.RenglonParte = other.RenglonParte))))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Joins the five key values behind a type prefix. EmpresaID 1, Serie A, Folio 12.0,
            ' Renglon 3 and RenglonParte 2 give FacturaDetParte|1|A|12|3|2. G29 turns 12.0 into
            ' 12, so folios that Equals treats as equal produce the same text.
            Return ("FacturaDetParte|" & pnEmpresaID & "|" & pcSerie & "|" & pnFolio.ToString("G29") & "|" & pnRenglon & "|" & pnRenglonParte).GetHashCode
        End Function

    End Class

End Namespace
