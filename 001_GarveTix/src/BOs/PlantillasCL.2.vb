Namespace BOs
    ''' <summary>
    ''' Template header keyed by EmpresaID and PlantillaID. Overridable so NHibernate can proxy it.
    ''' </summary>
    Public Class PlantillasCL

#Region "Methods"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        Private _empresaID As Integer
        Public Overridable Property EmpresaID() As Integer
            Get
                Return _empresaID
            End Get
            Set(ByVal value As Integer)
                _empresaID = value
            End Set
        End Property

        ''' <summary>
        ''' Assigned by the caller. PlantillasCL_DAL.GetLastID reports the current highest value per
        ''' company.
        ''' </summary>
        Private _plantillaID As Integer
        Public Overridable Property PlantillaID() As Integer
            Get
                Return _plantillaID
            End Get
            Set(ByVal value As Integer)
                _plantillaID = value
            End Set
        End Property

        Private _nombre As String
        Public Overridable Property Nombre() As String
            Get
                Return _nombre
            End Get
            Set(ByVal value As String)
                _nombre = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable, so an unset modification date stays Nothing.
        ''' </summary>
        Private _fechaMod As Nullable(Of DateTime)
        Public Overridable Property FechaMod() As Nullable(Of DateTime)
            Get
                Return _fechaMod
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                _fechaMod = value
            End Set
        End Property

        Private _usuario As Integer
        Public Overridable Property Usuario() As Integer
            Get
                Return _usuario
            End Get
            Set(ByVal value As Integer)
                _usuario = value
            End Set
        End Property

#End Region

    End Class
End Namespace
