' Holds one record keyed by five fields, EmpresaID, SucursalID, Folio, Renglon and RenglonParte,
' plus text and amount fields. Equals and GetHashCode read exactly those five keys, so the keys
' must not change while an instance is stored in a hashed collection. PrecioU, Cantidad and
' Importe are independent settable values; nothing here computes Importe from the other two or
' checks them against each other.
Namespace BOs

    ''' <summary> Descripción de partes por renglón en la comprobante fiscal </summary>
    Partial Public Class PFacturaDetParte

        Private pnEmpresaID As Integer = 0
        Private pnSucursalID As Integer = 0
        Private pnFolio As Decimal = 0
        Private pnRenglon As Integer = 0
        Private pnRenglonParte As Integer = 0
        Private pcParteID As String = ""
        Private pcUnidad As String = ""
        Private pcDescripcion As String = ""
        Private pnPrecioU As Decimal = 0
        Private pnCantidad As Decimal = 0
        Private pnImporte As Decimal = 0


        ''' <summary>
        ''' The exact runtime type must match first; then all five keys must be equal. Folio is
        ''' compared as a Decimal value, so 5.0 and 5.00 count as the same folio.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PFacturaDetParte
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, PFacturaDetParte)
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.SucursalID = ov.SucursalID _
                And Me.Folio = ov.Folio _
                And Me.Renglon = ov.Renglon _
                And Me.RenglonParte = ov.RenglonParte
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Folio is formatted with "G29", which drops trailing zeros, so 5.0 and 5.00 both
            ' become "5" and hash alike, as Equals requires; default formatting could keep the
            ' zeros and give equal objects different hashes. Example: EmpresaID 1, SucursalID 2,
            ' Folio 5.00, Renglon 3 and RenglonParte 1 hash the text "PFacturaDetParte|1|2|5|3|1".
            Return ("PFacturaDetParte" & "|" & pnEmpresaID & "|" & pnSucursalID & "|" & pnFolio.ToString("G29") & "|" & pnRenglon & "|" & pnRenglonParte).GetHashCode()
        End Function


        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property Folio() As Decimal
            Get
                Return pnFolio
            End Get
            Set(ByVal value As Decimal)
                pnFolio = value
            End Set
        End Property

        Public Overridable Property SucursalID() As Integer
            Get
                Return pnSucursalID
            End Get
            Set(ByVal value As Integer)
                pnSucursalID = value
            End Set
        End Property

        Public Overridable Property Renglon() As Integer
            Get
                Return pnRenglon
            End Get
            Set(ByVal value As Integer)
                pnRenglon = value
            End Set
        End Property

        Public Overridable Property RenglonParte() As Integer
            Get
                Return pnRenglonParte
            End Get
            Set(ByVal value As Integer)
                pnRenglonParte = value
            End Set
        End Property

        Public Overridable Property ParteID() As String
            Get
                Return pcParteID
            End Get
            Set(ByVal value As String)
                pcParteID = value
            End Set
        End Property

        Public Overridable Property Unidad() As String
            Get
                Return pcUnidad
            End Get
            Set(ByVal value As String)
                pcUnidad = value
            End Set
        End Property

        Public Overridable Property Descripcion() As String
            Get
                Return pcDescripcion
            End Get
            Set(ByVal value As String)
                pcDescripcion = value
            End Set
        End Property

        Public Overridable Property PrecioU() As Decimal
            Get
                Return pnPrecioU
            End Get
            Set(ByVal value As Decimal)
                pnPrecioU = value
            End Set
        End Property

        Public Overridable Property Cantidad() As Decimal
            Get
                Return pnCantidad
            End Get
            Set(ByVal value As Decimal)
                pnCantidad = value
            End Set
        End Property

        Public Overridable Property Importe() As Decimal
            Get
                Return pnImporte
            End Get
            Set(ByVal value As Decimal)
                pnImporte = value
            End Set
        End Property

    End Class
End Namespace
