' Holds one customs-entry record attached to an invoice line. It is keyed by the line's EmpresaID,
' Serie, Folio and Renglon plus the entry's Pedimento, Aduana, Seccion and Patente. Properties are
' plain pass-throughs with no checks. Equals and GetHashCode both use those eight fields, so one
' invoice line can carry several of these records that differ only in their customs data, while
' Fecha and AduanaNombre never affect identity.
Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' FacturaDetAduanera
    ''' </summary>
    Public Class FacturaDetAduanera
        Private pnEmpresaID As Integer = 0
        Private pcSerie As String = ""
        Private pnFolio As Decimal = 0
        Private pnRenglon As Integer = 0
        Private pcPedimento As String = ""
        ''' <summary>
        ''' Aduana, Seccion and Patente all belong to the key, so their default of zero is itself a
        ''' value that can match.
        ''' </summary>
        Private pnAduana As Short = 0
        Private pnSeccion As Short = 0
        Private pnPatente As Integer = 0
        ''' <summary>
        ''' Starts at 1 January 1900 through CDate rather than at the Date type's default value.
        ''' Fecha is not part of equality.
        ''' </summary>
        Private pdFecha As Date = CDate("01/01/1900")
        Private pcAduanaNombre As String = ""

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

        Public Overridable Property Pedimento() As String
            Get
                Return pcPedimento
            End Get
            Set(ByVal Value As String)
                pcPedimento = Value
            End Set
        End Property

        Public Overridable Property Aduana() As Short
            Get
                Return pnAduana
            End Get
            Set(ByVal Value As Short)
                pnAduana = Value
            End Set
        End Property

        Public Overridable Property Seccion() As Short
            Get
                Return pnSeccion
            End Get
            Set(ByVal Value As Short)
                pnSeccion = Value
            End Set
        End Property

        Public Overridable Property Patente() As Integer
            Get
                Return pnPatente
            End Get
            Set(ByVal Value As Integer)
                pnPatente = Value
            End Set
        End Property

        Public Overridable Property Fecha() As Date
            Get
                Return pdFecha
            End Get
            Set(ByVal Value As Date)
                pdFecha = Value
            End Set
        End Property

        Public Overridable Property AduanaNombre() As String
            Get
                Return pcAduanaNombre
            End Get
            Set(ByVal Value As String)
                pcAduanaNombre = Value
            End Set
        End Property

        ''' <summary>
        ''' Equality needs the same exact runtime type and equal values in all eight key fields.
        ''' Fecha and AduanaNombre are ignored, so two records that differ only in those collapse to
        ''' one entry in a set.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As FacturaDetAduanera = CType(obj, FacturaDetAduanera)
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso (Me.Serie = other.Serie AndAlso (Me.Folio = other.Folio AndAlso (Me.Renglon = other.Renglon AndAlso Me.Pedimento = other.Pedimento AndAlso Me.Aduana = other.Aduana AndAlso Me.Seccion = other.Seccion AndAlso Me.Patente = other.Patente))))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Joins the same eight fields into one pipe-separated string behind a type prefix, so
            ' it agrees with Equals. G29 removes trailing zeros, so folio 7.00 and folio 7 hash
            ' alike. EmpresaID 1, Serie A, Folio 7.00, Renglon 2, Pedimento X, Aduana 1, Seccion 0
            ' and Patente 5 give FacturaDetAduanera|1|A|7|2|X|1|0|5.
            Return ("FacturaDetAduanera|" & pnEmpresaID & "|" & pcSerie & "|" & pnFolio.ToString("G29") & "|" & pnRenglon & "|" & pcPedimento & "|" & pnAduana & "|" & pnSeccion & "|" & pnPatente).GetHashCode
        End Function
    End Class

End Namespace
