' Defines the LogTimbrado entity's result-type enumeration, an empty constructor and two plain
' properties, Empresa and Descripcion, each reading and writing its own private field with no
' checks.
Namespace BOs
    Partial Public Class LogTimbrado

#Region "Enumerations"

        ''' <summary>
        ''' Each member has an explicit number, so stored values keep their meaning if members are
        ''' reordered.
        ''' </summary>
        Public Enum eTipoResultado
            Exito = 0
            [Error] = 1
            Warning = 2
        End Enum

#End Region

#Region "Methods"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The properties are overridable because NHibernate proxies for this entity need virtual
        ''' members.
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

        Private _Descripcion As String
        Public Overridable Property Descripcion() As String
            Get
                Return _Descripcion
            End Get
            Set(ByVal Value As String)
                _Descripcion = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
