' Holds one license record: a company, a license number, a token, an RFC, a series and a block of
' folios given as a starting folio and a count. Descripcion builds a display label from these
' fields. Equals and GetHashCode identify a record by EmpresaID and LicenciaID.
Imports System.Security.Cryptography

Namespace BOs

    ''' <summary>
    ''' Licencias
    ''' </summary>
    Public Class Licencias

        Private pnEmpresaID As Integer = 0
        Private pnLicenciaID As Integer = 0
        Private pcToken As String = ""
        Private pcRFC As String = ""
        Private pcSerie As String = ""
        Private pnFolioInicial As Decimal = 0
        Private pnFolios As Integer = 0
        ''' <summary>
        ''' Has no initializer, so it starts at the Date type's default value, midnight on 1 January
        ''' of year 1.
        ''' </summary>
        Private pdFechaEmision As Date

        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal Value As Integer)
                pnEmpresaID = Value
            End Set
        End Property

        Public Overridable Property LicenciaID() As Integer
            Get
                Return pnLicenciaID
            End Get
            Set(ByVal Value As Integer)
                pnLicenciaID = Value
            End Set
        End Property

        Public Overridable Property Token() As String
            Get
                Return pcToken
            End Get
            Set(ByVal Value As String)
                pcToken = Value
            End Set
        End Property

        Public Overridable Property RFC() As String
            Get
                Return pcRFC
            End Get
            Set(ByVal Value As String)
                pcRFC = Value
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

        Public Overridable Property FolioInicial() As Decimal
            Get
                Return pnFolioInicial
            End Get
            Set(ByVal Value As Decimal)
                pnFolioInicial = Value
            End Set
        End Property

        Public Overridable Property Folios() As Integer
            Get
                Return pnFolios
            End Get
            Set(ByVal Value As Integer)
                pnFolios = Value
            End Set
        End Property

        Public Overridable Property FechaEmision() As Date
            Get
                Return pdFechaEmision
            End Get
            Set(ByVal Value As Date)
                pdFechaEmision = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the label "LicenciaID - RFC | Serie first-last", where last is FolioInicial plus
        ''' Folios minus one and both numbers get group separators from the current culture. For
        ''' LicenciaID 7, RFC ABC, Serie A, FolioInicial 1001 and Folios 500 it gives 7 - ABC | A
        ''' 1,001-1,500 under a comma-grouping culture. With Folios 0, the last folio is one below
        ''' the first.
        ''' </summary>
        Public Overridable ReadOnly Property Descripcion() As String
            Get
                Return pnLicenciaID & " - " & pcRFC & " | " & pcSerie & " " & pnFolioInicial.ToString("###,###,###,###,###,###,##0") & "-" & (pnFolioInicial + pnFolios - 1).ToString("###,###,###,###,###,###,##0")
            End Get
        End Property

        ''' <summary>
        ''' Requires the same exact runtime type and matching EmpresaID and LicenciaID. Token, RFC,
        ''' series and folio block are ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            Dim other As Licencias = CType(obj, Licencias)
            Return (Not other Is Nothing) AndAlso (Me.EmpresaID = other.EmpresaID AndAlso Me.LicenciaID = other.LicenciaID)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim result As Integer
            ' The prefix is the singular Licencia, and the text uses only the two fields Equals
            ' compares.
            result = ("Licencia|" & pnEmpresaID & "|" & pnLicenciaID).GetHashCode
            Return result
        End Function

    End Class

End Namespace
