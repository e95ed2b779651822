Imports System.IO
Imports System.Text
Imports System.Xml
Imports GarveTix.BOs
Imports GarveTix.DAL
Imports MireRix_XML

''' <summary>A company ready for request files, and the loop a caller runs over one.</summary>
Public Module CfdiDatos
    Public ReadOnly Cfdi As New XmlNamespaceManager(New NameTable)

    Sub New()
        Cfdi.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
    End Sub

    ''' <summary>Company with its main branch (serie A, 1 to 100), branch 1 (serie B) and addresses.</summary>
    Public Function NuevaEmpresaCFDI() As Empresa
        Dim loEmp = NuevaEmpresa("A")
        Dim loDal As New DAL_Generic
        Dim loMatriz = New Sucursal_DAL().GetById(loEmp.EmpresaID, 0)
        loMatriz.Calle = "Reforma" : loMatriz.NoExterior = "1" : loMatriz.Colonia = "Centro" : loMatriz.Municipio = "León"
        loMatriz.Estado = "Guanajuato" : loMatriz.Pais = "México" : loMatriz.CP = "37000"
        loDal.Update(loMatriz)
        loDal.Save(New Sucursal With {.EmpresaID = loEmp.EmpresaID, .SucursalID = 1, .Nombre = "Norte", .Status = 1, .Calle = "Hidalgo",
            .Municipio = "Silao", .Estado = "Guanajuato", .Pais = "México", .CP = "36100", .SerieFactura = "B"})
        loDal.Save(New Folios With {.EmpresaID = loEmp.EmpresaID, .Serie = "B", .FolioInicial = 1, .FolioFinal = 100, .SiguienteFolio = 1, .ModalidadComprobante = 1, .nStatus = 1})
        loDal.FlushSession() : loDal.CloseSession()
        Return loEmp
    End Function

    ''' <summary>Writes the lines, with {RFC} replaced, to a file named with the suffix and encoding.</summary>
    Public Function Archivo(ByVal tcLineas As String, ByVal toEmp As Empresa, Optional ByVal tcSufijo As String = "_UTF8.TXT", Optional ByVal toEncoding As Encoding = Nothing) As String
        Dim lcArchivo = Path.Combine(Path.GetTempPath(), "solicitud" & toEmp.EmpresaID & "_" & Guid.NewGuid().ToString("N") & tcSufijo)
        File.WriteAllText(lcArchivo, tcLineas.Replace("{RFC}", toEmp.RFC), If(toEncoding, New UTF8Encoding(False)))
        Return lcArchivo
    End Function

    ''' <summary>The text of the sample request file, Data/solicitud.txt.</summary>
    Public Function TextoSolicitud() As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "solicitud.txt"))
    End Function

    ''' <summary>The sample request file, with each (old, new) pair replaced in its text.</summary>
    Public Function Solicitud(ByVal toEmp As Empresa, ParamArray tcCambios() As String) As String
        Dim lcTexto = TextoSolicitud()
        For lnI = 0 To tcCambios.Length - 1 Step 2
            lcTexto = lcTexto.Replace(tcCambios(lnI), tcCambios(lnI + 1))
        Next
        Return Archivo(lcTexto, toEmp)
    End Function

    ''' <summary>Each block of the file as the import job returns it, with its errors.</summary>
    Public Function Importa(ByVal tcArchivo As String) As List(Of Tuple(Of XmlDocument, String, Specialized.NameValueCollection))
        Dim loBloques As New List(Of Tuple(Of XmlDocument, String, Specialized.NameValueCollection))
        Dim loReader As StreamReader = Nothing
        Dim lcLinea As String = Nothing
        Do
            Dim lcErrores = "", laLibres As String() = Nothing, loPares As Specialized.NameValueCollection = Nothing
            Dim loExt As List(Of ComprobanteConceptoExt_cfdv3) = Nothing, llSimple = False
            Dim loDoc = CFDIs.doImportaArchivoSolicitud(tcArchivo, laLibres, loPares, loExt, lcErrores, loReader, lcLinea, llSimple)
            loBloques.Add(Tuple.Create(loDoc, lcErrores, loPares))
        Loop While loReader IsNot Nothing AndAlso loBloques.Count < 10
        Return loBloques
    End Function

    Public Function Attr(ByVal toDoc As XmlDocument, ByVal tcXPath As String) As String
        Return toDoc.SelectSingleNode(tcXPath, Cfdi).Value
    End Function
End Module
