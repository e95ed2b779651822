Imports System.IO
Imports GarveTix.myShared.NH_DAL

''' <summary>
''' The tests' database: made once per run from the schema that GarveTix ships. Each test uses its
''' own rows (its own EmpresaID), since NHSessionManager is one per process.
''' </summary>
Public Module TestDb
    Private pbReady As Boolean = False
    Private pnNextEmpresa As Integer = 0

    Public Sub Ensure()
        SyncLock GetType(TestDb)
            If pbReady Then Return
            Dim lcDir As String = AppDomain.CurrentDomain.BaseDirectory
            File.Delete(Path.Combine(lcDir, "garvetix_tests.db"))
            Using loSession = NHSessionManager.Instance.GetSession(True)
                Dim loCmd = loSession.Connection.CreateCommand()
                loCmd.CommandText = File.ReadAllText(Path.Combine(lcDir, "Schema", "GarveTix.sqlite.sql"))
                loCmd.ExecuteNonQuery()
            End Using
            pbReady = True
        End SyncLock
    End Sub

    ''' <summary>A fresh company number for the calling test.</summary>
    Public Function NuevaEmpresaID() As Integer
        Ensure()
        pnNextEmpresa += 1
        Return 1000 + pnNextEmpresa
    End Function
End Module

''' <summary>Rows the tests share the shape of: a company with its main branch and a folio range.</summary>
Public Module Datos
    Public Function NuevaEmpresa(Optional ByVal tcSerie As String = "A", Optional ByVal tnFolioFinal As Decimal = 100) As GarveTix.BOs.Empresa
        Dim loDal As New GarveTix.DAL.DAL_Generic
        Dim lnEmp = NuevaEmpresaID()
        Dim loEmp As New GarveTix.BOs.Empresa With {.EmpresaID = lnEmp, .Nombre = "Empresa " & lnEmp, .RFC = "AAA" & lnEmp & "01AAA", .Codigo = "E" & lnEmp, .Status = 1}
        loDal.Save(loEmp)
        loDal.Save(New GarveTix.BOs.Sucursal With {.EmpresaID = lnEmp, .SucursalID = 0, .Nombre = "Matriz", .Status = 1, .SerieFactura = tcSerie, .SerieNotaCredito = tcSerie, .SerieNotaDebito = tcSerie})
        loDal.Save(New GarveTix.BOs.Folios With {.EmpresaID = lnEmp, .Serie = tcSerie, .FolioInicial = 1, .FolioFinal = tnFolioFinal, .SiguienteFolio = 1, .NumeroAprobacion = 77, .AnoAprobacion = 2010, .ModalidadComprobante = 1, .nStatus = 1})
        loDal.FlushSession()
        Return loEmp
    End Function
End Module
