' Holds one record keyed by EmpresaID and PlantillaID, with Nombre, Descripcion and two Byte
' values as the other fields. Equals and GetHashCode read only the two keys, so the keys must not
' change while an instance is stored in a hashed collection, and two instances that differ only in
' name or flags are equal.
Namespace BOs

    Partial Public Class PlantillasCL

        Private pnEmpresaID As Integer = 0
        Private pnPlantillaID As Integer = 0
        Private pcNombre As String = ""
        Private pcDescripcion As String = ""
        ''' <summary>
        ''' ModalidadRetenciones and Activo are Bytes, so each holds 0 to 255; nothing here narrows
        ''' that range.
        ''' </summary>
        Private pnModalidadRetenciones As Byte = 0
        Private pnActivo As Byte = 0


        ''' <summary>
        ''' The exact runtime type must match before the keys are compared, so an instance of a
        ''' derived class never equals a PlantillasCL with the same keys.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PlantillasCL
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, PlantillasCL)
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.PlantillaID = ov.PlantillaID
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The hashed text starts with "Factura", as in PlantillasCL_Det; the prefix only
            ' affects hash values, because Equals still separates the two classes by exact type.
            ' Example: EmpresaID 1 and PlantillaID 7 give "Factura|1|7".
            Return ("Factura" & "|" & pnEmpresaID & "|" & pnPlantillaID).GetHashCode()
        End Function


        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property PlantillaID() As Integer
            Get
                Return pnPlantillaID
            End Get
            Set(ByVal value As Integer)
                pnPlantillaID = value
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

        Public Overridable Property Descripcion() As String
            Get
                Return pcDescripcion
            End Get
            Set(ByVal value As String)
                pcDescripcion = value
            End Set
        End Property

        Public Overridable Property ModalidadRetenciones() As Byte
            Get
                Return pnModalidadRetenciones
            End Get
            Set(ByVal value As Byte)
                pnModalidadRetenciones = value
            End Set
        End Property

        Public Overridable Property Activo() As Byte
            Get
                Return pnActivo
            End Get
            Set(ByVal value As Byte)
                pnActivo = value
            End Set
        End Property

    End Class
End Namespace
