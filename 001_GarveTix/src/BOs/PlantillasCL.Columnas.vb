' Gives the partial PlantillasCL class a parameterless constructor and two overridable
' pass-through properties: a nullable modification time and an integer user.
Namespace BOs
    Partial Public Class PlantillasCL

#Region "Methods"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Nullable, so a record with no modification time holds Nothing instead of
        ''' DateTime.MinValue.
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
