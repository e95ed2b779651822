' Gives the partial MetodoPago class a public parameterless constructor.
Namespace BOs
    Partial Public Class MetodoPago

#Region "Methods"

        Public Sub New()

        End Sub

#End Region

    End Class
End Namespace
