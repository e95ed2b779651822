Namespace BOs


''' <summary>
''' Product record for a company, identified by EmpresaID plus ProductoID. The price, tax and
''' accounting fields are carried for callers, and Equals and GetHashCode ignore them.
''' </summary>
Public Class Producto

#Region " Fields "

#Region " Private fields "

    Private pnEmpresaID As Integer
    Private pcProductoID As String
    Private pcUnidad As String
    Private pcDescripcion As String
    Private pnPrecioU As Decimal
    ''' <summary>
    ''' CalculoIVA is kept as a raw Byte, and nothing in this class gives its values a meaning.
    ''' </summary>
    Private pnCalculoIVA As Byte
    Private pnTasaIVA As Decimal
    Private pnPorcentajeIEPS As Decimal
    Private pnImporteFijoIEPS As Decimal
    Private pfRetencionIVA4Porciento As Boolean
    Private pcCuentaPredial As String
    Private pfAcumulable As Boolean
    Private pcCuentaContable As String
    Private pfIgnorarCuentaMayor As Boolean

#End Region 'Private fields

#End Region 'Fields

#Region " Constructor ------------------------------------"

    ''' <summary>
    ''' Strings start empty and numbers at zero. Acumulable is the only flag that starts True, so a
    ''' new product is accumulable until a caller clears it.
    ''' </summary>
    Public Sub New()

        pnEmpresaID = 0
        pcProductoID = ""
        pcUnidad = ""
        pcDescripcion = ""
        pnPrecioU = 0
        pnCalculoIVA = 0
        pnTasaIVA = 0
        pnPorcentajeIEPS = 0
        pnImporteFijoIEPS = 0
        pfRetencionIVA4Porciento = False
        pcCuentaPredial = ""
        pfAcumulable = True
        pcCuentaContable = ""
        pfIgnorarCuentaMayor = False

    End Sub


#End Region '"Constructor"

#Region " Properties "

    Public Overridable Property EmpresaID() As Integer
        Get
            Return pnEmpresaID
        End Get
        Set(ByVal Value As Integer)
            pnEmpresaID = Value
        End Set
    End Property

    Public Overridable Property ProductoID() As String
        Get
            Return pcProductoID
        End Get
        Set(ByVal Value As String)
            ' The key is stored upper-cased, so equality and hashing ignore the case the caller
            ' typed. A Nothing value throws from ToUpper.
            pcProductoID = Value.ToUpper()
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

    Public Overridable Property CalculoIVA() As Byte
        Get
            Return pnCalculoIVA
        End Get
        Set(ByVal Value As Byte)
            pnCalculoIVA = Value
        End Set
    End Property

    Public Overridable Property TasaIVA() As Decimal
        Get
            Return pnTasaIVA
        End Get
        Set(ByVal Value As Decimal)
            pnTasaIVA = Value
        End Set
    End Property

    Public Overridable Property PorcentajeIEPS() As Decimal
        Get
            Return pnPorcentajeIEPS
        End Get
        Set(ByVal Value As Decimal)
            pnPorcentajeIEPS = Value
        End Set
    End Property

    Public Overridable Property ImporteFijoIEPS() As Decimal
        Get
            Return pnImporteFijoIEPS
        End Get
        Set(ByVal Value As Decimal)
            pnImporteFijoIEPS = Value
        End Set
    End Property

    Public Overridable Property RetencionIVA4Porciento() As Boolean
        Get
            Return pfRetencionIVA4Porciento
        End Get
        Set(ByVal Value As Boolean)
            pfRetencionIVA4Porciento = Value
        End Set
    End Property

    Public Overridable Property CuentaPredial() As String
        Get
            Return pcCuentaPredial
        End Get
        Set(ByVal Value As String)
            pcCuentaPredial = Value
        End Set
    End Property

    Public Overridable Property Acumulable() As Boolean
        Get
            Return pfAcumulable
        End Get
        Set(ByVal Value As Boolean)
            pfAcumulable = Value
        End Set
    End Property

    Public Overridable Property CuentaContable() As String
        Get
            Return pcCuentaContable
        End Get
        Set(ByVal Value As String)
            pcCuentaContable = Value
        End Set
    End Property

    Public Overridable Property IgnorarCuentaMayor() As Boolean
        Get
            Return pfIgnorarCuentaMayor
        End Get
        Set(ByVal Value As Boolean)
            pfIgnorarCuentaMayor = Value
        End Set
    End Property

#End Region 'Properties

#Region " Non-database properties "

    ''' <summary>
    ''' Derived on each read from the key and the description. For example, ProductoID "P01" and
    ''' Descripcion "X" give "P01 - X". With both fields empty the result is " - ".
    ''' </summary>
    Public Overridable ReadOnly Property ProductoClave() As String
        Get
            Return pcProductoID & " - " & pcDescripcion
        End Get
    End Property

#End Region 'Non-database properties

#Region " Overrides "

    'Returns a value that indicates whether the values of two Producto objects are equal.
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        ' A shared reference returns True before any field is compared.
        If Me Is obj Then Return True

        ' The exact runtime type is required, so a derived instance never equals a plain Producto.
        If (obj Is Nothing) OrElse (Not obj.GetType() Is Me.GetType()) Then Return False

        Dim t As Producto = DirectCast(obj, Producto)
        ' The non-short-circuit And evaluates every operand. This causes no error because t cannot
        ' be Nothing once the type check above has passed. Both ids went through the upper-casing
        ' setter, so case differences do not matter here.
        Return (Not t Is Nothing) And ((Me.EmpresaID = t.EmpresaID) And (Me.ProductoID = t.ProductoID))

    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        ' Uses the same fields as Equals, so equal products get equal hashes. For example,
        ' EmpresaID 2 and ProductoID "P01" give the key "Producto|2|P01".
        Dim cKey As String = "Producto|" & pnEmpresaID & "|" & pcProductoID
        Dim nHashCode As Integer = cKey.GetHashCode()

        Return nHashCode

    End Function

#End Region 'Overrides

End Class
End Namespace
