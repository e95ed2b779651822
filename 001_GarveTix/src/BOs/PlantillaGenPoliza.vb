' Holds a template whose Contenido text is split into named sections, keyed by EmpresaID and an
' upper-cased PlantillaGenPolizaID. getPlantillaGenPolizaSecciones parses Contenido once and keeps
' the result in poSecciones. Setting Contenido clears that cache, so the next call parses the new
' text. Equals and GetHashCode read only the two key fields.
Imports System.Collections.Specialized

Namespace BOs

    ''' <summary> Descripción de la plantilla de generación de pólizas </summary>
    Partial Public Class PlantillaGenPoliza

        Private pnEmpresaID As Integer = 0
        Private pcPlantillaGenPolizaID As String = ""
        Private pcNombre As String = ""
        Private pcContenido As String = ""
        Private pcNotas As String = ""

        Private poSecciones As NameValueCollection = Nothing


        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ov As PlantillaGenPoliza
            If Me Is obj Then Return True
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then Return False
            ov = DirectCast(obj, PlantillaGenPoliza)
            Return Not (ov Is Nothing) _
                And Me.EmpresaID = ov.EmpresaID _
                And Me.PlantillaGenPolizaID = ov.PlantillaGenPolizaID
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ("PlantillaGenPoliza|" & pnEmpresaID & "|" & pcPlantillaGenPolizaID).GetHashCode()
        End Function

        Public Overridable Function getPlantillaGenPolizaSecciones() As NameValueCollection
            Dim lcSeparadorCuenta As String = "@@"
            Dim laPlantillaGenPoliza As String()
            Dim lcSeccionActual As String
            Dim lcSeccionAnterior As String
            Dim lcContenidoSeccionActual As String
            Dim lcLineaActual As String

            getPlantillaGenPolizaSecciones = New NameValueCollection
            lcSeccionActual = ""
            lcContenidoSeccionActual = ""
            lcSeccionAnterior = ""

            If poSecciones IsNot Nothing Then
                Return poSecciones
            End If

            ' Converting CRLF to CR and then splitting on CR makes both CRLF and a lone CR end a
            ' line; a lone LF does not, so text that uses only LF stays a single line.
            laPlantillaGenPoliza = Me.Contenido.Replace(vbCrLf, vbCr).Split(Chr(13))
            For Each lcLineaActual In laPlantillaGenPoliza

                ' The length test runs first, which keeps the Substring calls in range; it also
                ' rejects "@@@@", which has no room for a name.
                If lcLineaActual.TrimEnd(Nothing).Length > (lcSeparadorCuenta.Length * 2) _
                        AndAlso lcLineaActual.Substring(0, lcSeparadorCuenta.Length) = lcSeparadorCuenta _
                        AndAlso lcLineaActual.Substring(lcLineaActual.TrimEnd(Nothing).Length - lcSeparadorCuenta.Length, lcSeparadorCuenta.Length) = lcSeparadorCuenta Then

                    lcLineaActual = lcLineaActual.TrimEnd(Nothing).Substring(lcSeparadorCuenta.Length)
                    ' A blank name such as "@@ @@" closes the open section and starts one with an
                    ' empty name, so the lines after it are dropped until the next named header.
                    lcSeccionActual = lcLineaActual.Substring(0, lcLineaActual.Length - lcSeparadorCuenta.Length).Trim()

                Else
                    lcContenidoSeccionActual = lcContenidoSeccionActual & lcLineaActual & vbCrLf

                End If

                ' Content is flushed only when the name changes, so two consecutive headers with
                ' the same name merge their lines into one section.
                If lcSeccionActual <> lcSeccionAnterior Then
                    If lcSeccionAnterior <> "" Then

                        ' Each line was appended with vbCrLf, so removing the final one leaves the
                        ' lines joined by vbCrLf with no trailing break.
                        If lcContenidoSeccionActual.Length >= 2 _
                                AndAlso lcContenidoSeccionActual.Substring(lcContenidoSeccionActual.Length - 2, 2) = vbCrLf Then
                            lcContenidoSeccionActual = lcContenidoSeccionActual.Substring(0, lcContenidoSeccionActual.Length - 2)
                        End If
                        getPlantillaGenPolizaSecciones.Set(lcSeccionAnterior, lcContenidoSeccionActual)
                    End If

                    lcContenidoSeccionActual = ""
                    lcSeccionAnterior = lcSeccionActual
                End If

            Next

            ' The last section has no following header to trigger a flush, so it is stored here.
            If lcSeccionActual <> "" Then

                If lcContenidoSeccionActual.Length >= 2 _
                        AndAlso lcContenidoSeccionActual.Substring(lcContenidoSeccionActual.Length - 2, 2) = vbCrLf Then
                    lcContenidoSeccionActual = lcContenidoSeccionActual.Substring(0, lcContenidoSeccionActual.Length - 2)
                End If
                getPlantillaGenPolizaSecciones.Set(lcSeccionAnterior, lcContenidoSeccionActual)
            End If

            poSecciones = getPlantillaGenPolizaSecciones
        End Function


        Public Overridable Property EmpresaID() As Integer
            Get
                Return pnEmpresaID
            End Get
            Set(ByVal value As Integer)
                pnEmpresaID = value
            End Set
        End Property

        Public Overridable Property PlantillaGenPolizaID() As String
            Get
                Return pcPlantillaGenPolizaID
            End Get
            Set(ByVal value As String)
                ' Upper-casing on set means IDs that differ only in letter case, such as "abc" and
                ' "ABC", produce equal objects and the same hash.
                pcPlantillaGenPolizaID = value.ToUpper()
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

        Public Overridable Property Contenido() As String
            Get
                Return pcContenido
            End Get
            Set(ByVal value As String)
                pcContenido = value
                poSecciones = Nothing
            End Set
        End Property

        Public Overridable Property Notas() As String
            Get
                Return pcNotas
            End Get
            Set(ByVal value As String)
                pcNotas = value
            End Set
        End Property

    End Class

End Namespace
