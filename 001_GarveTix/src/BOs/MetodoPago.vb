' Holds one record under a two-part key, EmpresaID plus MetodoID, with Nombre as the only other
' value. Equals and GetHashCode read exactly those two keys, so two instances that differ only in
' Nombre are equal and hash alike.
Namespace BOs

    Partial Public Class MetodoPago

        Private pnEmpresaID As Integer = 0
        Private pnMetodoID As Integer = 0
        Private pcNombre As String = ""

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As MetodoPago
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, MetodoPago)
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.MetodoID = ov.MetodoID
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The "|" separator keeps key pairs apart in the hashed text: EmpresaID 1 with
            ' MetodoID 23 gives "MetodoPago|1|23", while 12 with 3 gives "MetodoPago|12|3".
            Return ("MetodoPago" & "|" & pnEmpresaID & "|" & pnMetodoID).GetHashCode()
        End Function


        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property MetodoID() As Integer
            Get
                Return pnMetodoID
            End Get
            Set(ByVal value As Integer)
                pnMetodoID = value
            End Set
        End Property

        Public Overridable Property Nombre() As String
            Get
                Return pcNombre
            End Get
            Set(ByVal value As String)
                pcNombre = value
            End Set
        End Property

    End Class
End Namespace
