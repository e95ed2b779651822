' Holds one tax definition for a company and branch: a type code, a name, a rate and an
' application code, all stored as given. Equals and GetHashCode identify it by EmpresaID,
' SucursalID and ImpuestoID together, so the same ImpuestoID under two branches gives two distinct
' objects.
Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' Impuesto
    ''' </summary>
    Public Class Impuesto

        Private pnImpuestoID As Integer = 0
        Private pnEmpresaID As Integer = 0
        Private pnSucursalID As Integer = 0
        ''' <summary>
        ''' pnTipo and pnTipoAplicacion are Byte codes whose values are not checked or interpreted
        ''' here.
        ''' </summary>
        Private pnTipo As Byte = 0
        Private pcNombre As String = ""
        Private pnTasa As Decimal = 0
        Private pnTipoAplicacion As Byte = 0

        Public Overridable Property ImpuestoID() As Integer
            Get
                Return pnImpuestoID
            End Get
            Set(ByVal Value As Integer)
                pnImpuestoID = Value
            End Set
        End Property

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal Value As Integer)
                pnEmpresaID = Value
            End Set
        End Property

        Public Overridable Property SucursalID() As Integer
            Get
                Return pnSucursalID
            End Get
            Set(ByVal Value As Integer)
                pnSucursalID = Value
            End Set
        End Property

        Public Overridable Property Tipo() As Byte
            Get
                Return pnTipo
            End Get
            Set(ByVal Value As Byte)
                pnTipo = Value
            End Set
        End Property

        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal Value As String)
                pcNombre = Value
            End Set
        End Property

        Public Overridable Property Tasa() As Decimal
            Get
                Return pnTasa
            End Get
            Set(ByVal Value As Decimal)
                pnTasa = Value
            End Set
        End Property

        Public Overridable Property TipoAplicacion() As Byte
            Get
                Return pnTipoAplicacion
            End Get
            Set(ByVal Value As Byte)
                pnTipoAplicacion = Value
            End Set
        End Property

        ''' <summary>
        ''' Equal only for the same exact runtime type with matching company, branch and tax ID.
        ''' Name, rate and codes are ignored, so a changed rate does not make an object unequal to
        ''' its earlier copy.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As Impuesto = CType(obj, Impuesto)
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso (Me.SucursalID = other.SucursalID AndAlso Me.ImpuestoID = other.ImpuestoID))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes the text Impuesto|EmpresaID|SucursalID|ImpuestoID, for example Impuesto|1|0|4
            ' for company 1, branch 0 and tax 4. These are the same fields Equals compares.
            Return ("Impuesto|" & pnEmpresaID & "|" & pnSucursalID & "|" & pnImpuestoID).GetHashCode
        End Function

    End Class

End Namespace
