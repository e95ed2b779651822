Namespace BOs
    ''' <summary>
    ''' Accounting-entry template, keyed by EmpresaID and PlantillaGenPolizaID as
    ''' PlantillaGenPoliza_DAL.GetById uses them. Overridable for NHibernate proxies.
    ''' </summary>
    Partial Public Class PlantillaGenPoliza

#Region "Methods"

        ''' <summary>
        ''' Needed by NHibernate to build instances.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Poliza, CuentaContable and Observacion1 are strings that start as Nothing and keep
        ''' exactly what was assigned.
        ''' </summary>
        Private _Poliza As String
        Public Overridable Property Poliza() As String
            Get
                Return _Poliza
            End Get
            Set(ByVal Value As String)
                _Poliza = Value
            End Set
        End Property

        Private _CuentaContable As String
        ''' <summary>
        ''' The account is kept as text, so leading zeros and separators, as in 0105-01, are
        ''' preserved.
        ''' </summary>
        Public Overridable Property CuentaContable() As String
            Get
                Return _CuentaContable
            End Get
            Set(ByVal Value As String)
                _CuentaContable = Value
            End Set
        End Property

        Private _Observacion1 As String
        Public Overridable Property Observacion1() As String
            Get
                Return _Observacion1
            End Get
            Set(ByVal Value As String)
                _Observacion1 = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as Double, and no range is checked here.
        ''' </summary>
        Private _DiaUltimoCorte As Double
        ''' <summary>
        ''' As a Double it accepts fractions such as 15.5 and keeps them unchanged. Code that treats
        ''' this as a day number must round or truncate it itself.
        ''' </summary>
        Public Overridable Property DiaUltimoCorte() As Double
            Get
                Return _DiaUltimoCorte
            End Get
            Set(ByVal Value As Double)
                _DiaUltimoCorte = Value
            End Set
        End Property

        ''' <summary>
        ''' Double with no constraint on its values in this class.
        ''' </summary>
        Private _Tipo As Double
        ''' <summary>
        ''' Accepts fractions such as 2.5 as well as whole numbers. A caller comparing it with a
        ''' whole-number code should convert it first, since 2.5 never equals 2 or 3.
        ''' </summary>
        Public Overridable Property Tipo() As Double
            Get
                Return _Tipo
            End Get
            Set(ByVal Value As Double)
                _Tipo = Value
            End Set
        End Property

        ''' <summary>
        ''' Not set automatically when the template changes. It is Nothing until assigned, and
        ''' reading Value then throws.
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
        ''' Campo0 to Campo10 are eleven separate free-text columns. Nothing here reads, orders or
        ''' validates them.
        ''' </summary>
        Private _Campo0 As String
        ''' <summary>
        ''' Campo0 is the first of the set. Every Campo field starts as Nothing, so reading one that
        ''' was never assigned returns Nothing rather than text.
        ''' </summary>
        Public Overridable Property Campo0() As String
            Get
                Return _Campo0
            End Get
            Set(ByVal Value As String)
                _Campo0 = Value
            End Set
        End Property

        Private _Campo1 As String
        Public Overridable Property Campo1() As String
            Get
                Return _Campo1
            End Get
            Set(ByVal Value As String)
                _Campo1 = Value
            End Set
        End Property

        Private _Campo2 As String
        Public Overridable Property Campo2() As String
            Get
                Return _Campo2
            End Get
            Set(ByVal Value As String)
                _Campo2 = Value
            End Set
        End Property

        Private _Campo3 As String
        Public Overridable Property Campo3() As String
            Get
                Return _Campo3
            End Get
            Set(ByVal Value As String)
                _Campo3 = Value
            End Set
        End Property

        Private _Campo4 As String
        Public Overridable Property Campo4() As String
            Get
                Return _Campo4
            End Get
            Set(ByVal Value As String)
                _Campo4 = Value
            End Set
        End Property

        ''' <summary>
        ''' Each Campo property has its own backing field, so assigning Campo5 leaves every other
        ''' Campo value as it was.
        ''' </summary>
        Private _Campo5 As String
        Public Overridable Property Campo5() As String
            Get
                Return _Campo5
            End Get
            Set(ByVal Value As String)
                _Campo5 = Value
            End Set
        End Property

        Private _Campo6 As String
        Public Overridable Property Campo6() As String
            Get
                Return _Campo6
            End Get
            Set(ByVal Value As String)
                _Campo6 = Value
            End Set
        End Property

        Private _Campo7 As String
        Public Overridable Property Campo7() As String
            Get
                Return _Campo7
            End Get
            Set(ByVal Value As String)
                _Campo7 = Value
            End Set
        End Property

        Private _Campo8 As String
        Public Overridable Property Campo8() As String
            Get
                Return _Campo8
            End Get
            Set(ByVal Value As String)
                _Campo8 = Value
            End Set
        End Property

        Private _Campo9 As String
        Public Overridable Property Campo9() As String
            Get
                Return _Campo9
            End Get
            Set(ByVal Value As String)
                _Campo9 = Value
            End Set
        End Property

        ''' <summary>
        ''' Campo10 is the last of the set. Because its number has two digits, sorting the property
        ''' names as text places it between Campo1 and Campo2, not after Campo9.
        ''' </summary>
        Private _Campo10 As String
        Public Overridable Property Campo10() As String
            Get
                Return _Campo10
            End Get
            Set(ByVal Value As String)
                _Campo10 = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
