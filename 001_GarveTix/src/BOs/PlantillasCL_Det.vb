' Holds one record keyed by three fields: EmpresaID and PlantillaID, the same two fields that form
' the PlantillasCL key, plus CampoID. Equals and GetHashCode read only those three keys, so they
' must stay fixed while an instance is stored in a hashed collection. Nombre, Etiqueta, Formula,
' TipoDato, Longitud, Decimales and the Byte fields Obligatorio, Multilinea and Activo keep
' whatever is assigned. None of them is checked against another; for example, Decimales is never
' compared with Longitud.
Namespace BOs

    ''' <summary>
    ''' Not declared Partial, unlike the other classes here, so all of its members must be in this
    ''' one declaration.
    ''' </summary>
    Public Class PlantillasCL_Det

        Private pnEmpresaID As Integer = 0
        Private pnPlantillaID As Integer = 0
        Private pnCampoID As Integer = 0
        Private pcNombre As String = ""
        Private pcEtiqueta As String = ""
        Private pcFormula As String = ""
        Private pcTipoDato As String = ""
        Private pnLongitud As Integer = 0
        ''' <summary>
        ''' Decimales and the three Byte fields below it hold values from 0 to 255; the setters
        ''' accept any such value.
        ''' </summary>
        Private pnDecimales As Byte = 0
        Private pnObligatorio As Byte = 0
        Private pnMultilinea As Byte = 0
        Private pnActivo As Byte = 0


        ''' <summary>
        ''' The exact runtime type must match; then EmpresaID, PlantillaID and CampoID must all be
        ''' equal, and every other field is ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PlantillasCL_Det
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, PlantillasCL_Det)
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.PlantillaID = ov.PlantillaID _
                And Me.CampoID = ov.CampoID
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The "|" separators keep the three keys apart: EmpresaID 1, PlantillaID 7 and CampoID
            ' 12 give "Factura|1|7|12", while PlantillaID 71 with CampoID 2 gives
            ' "Factura|1|71|2". The prefix matches PlantillasCL, but the extra segment and the
            ' exact-type check in Equals keep the two classes distinct.
            Return ("Factura" & "|" & pnEmpresaID & "|" & pnPlantillaID & "|" & pnCampoID).GetHashCode()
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

        Public Overridable Property CampoID() As Integer
            Get
                Return pnCampoID
            End Get
            Set(ByVal value As Integer)
                pnCampoID = value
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

        Public Overridable Property Etiqueta() As String
            Get
                Return pcEtiqueta
            End Get
            Set(ByVal value As String)
                pcEtiqueta = value
            End Set
        End Property

        Public Overridable Property Formula() As String
            Get
                Return pcFormula
            End Get
            Set(ByVal value As String)
                pcFormula = value
            End Set
        End Property

        Public Overridable Property TipoDato() As String
            Get
                Return pcTipoDato
            End Get
            Set(ByVal value As String)
                pcTipoDato = value
            End Set
        End Property

        Public Overridable Property Longitud() As Integer
            Get
                Return pnLongitud
            End Get
            Set(ByVal value As Integer)
                pnLongitud = value
            End Set
        End Property

        Public Overridable Property Decimales() As Byte
            Get
                Return pnDecimales
            End Get
            Set(ByVal value As Byte)
                pnDecimales = value
            End Set
        End Property

        Public Overridable Property Obligatorio() As Byte
            Get
                Return pnObligatorio
            End Get
            Set(ByVal value As Byte)
                pnObligatorio = value
            End Set
        End Property

        Public Overridable Property Multilinea() As Byte
            Get
                Return pnMultilinea
            End Get
            Set(ByVal value As Byte)
                pnMultilinea = value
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
