Imports System.IO
Imports GarveTix.BOs
Imports GarveTix.DAL
Imports GarveTix.myShared.NH_DAL

''' <summary>
''' Registers a company (RFC and name from the command line) with its main branch and a folio range
''' for serie A, then takes the next folio of the serie. The database ejemplo.db is created beside
''' the program from the schema that GarveTix ships, when it is missing.
''' </summary>
Module Ejemplo
    ''' <summary>
    ''' Returns 1 for missing arguments or when no folio is obtained, and 0 after a folio is
    ''' assigned.
    ''' </summary>
    Function Main(ByVal tcArgs() As String) As Integer
        If tcArgs.Length < 2 Then
            Console.WriteLine("Uso: GarveTixEjemplo.exe RFC ""Nombre de la empresa""")
            Return 1
        End If

        Dim lcDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The file test only decides whether the schema script runs. The connection itself comes
        ' from NHibernate's configuration, so both must point at the same ejemplo.db.
        If Not File.Exists(Path.Combine(lcDir, "ejemplo.db")) Then
            ' GetSession(True) gives a session of its own that Using closes, which leaves the
            ' shared session untouched.
            Using loSession = NHSessionManager.Instance.GetSession(True)
                Dim loCmd = loSession.Connection.CreateCommand()
                loCmd.CommandText = File.ReadAllText(Path.Combine(lcDir, "Schema", "GarveTix.sqlite.sql"))
                loCmd.ExecuteNonQuery()
            End Using
            Console.WriteLine("Base de datos creada: " & Path.Combine(lcDir, "ejemplo.db"))
        End If

        Dim loEmpresaDal As New Empresa_DAL
        Dim loEmpresa As Empresa = loEmpresaDal.GetByRFC(tcArgs(0))
        If loEmpresa Is Nothing Then
            ' The new ID is the last ID plus one; with companies 1 to 4 already stored, this one
            ' gets 5.
            loEmpresa = New Empresa With {.EmpresaID = loEmpresaDal.GetLastID() + 1, .RFC = tcArgs(0), .Nombre = tcArgs(1), .Status = 1}
            loEmpresaDal.Save(loEmpresa)
            ' Branch 0 is the main branch. Its SerieFactura "A" matches the folio range saved
            ' next.
            loEmpresaDal.Save(New Sucursal With {.EmpresaID = loEmpresa.EmpresaID, .SucursalID = 0, .Nombre = "Matriz", .Status = 1,
                .Calle = "Av. Juárez", .NoExterior = "100", .Colonia = "Centro", .Municipio = "León", .Estado = "Guanajuato",
                .Pais = "México", .CP = "37000", .SerieFactura = "A"})
            loEmpresaDal.Save(New Folios With {.EmpresaID = loEmpresa.EmpresaID, .Serie = "A", .FolioInicial = 1, .FolioFinal = 1000,
                .SiguienteFolio = 1, .ModalidadComprobante = 1, .nStatus = 1})
            ' Flushing writes the three pending saves before the folio query reads them.
            loEmpresaDal.FlushSession()
            Console.WriteLine("Empresa registrada: " & loEmpresa.EmpresaID & " " & loEmpresa.RFC & " " & loEmpresa.Nombre & ", serie A del 1 al 1000")
        End If

        Dim lnAprobacion As Decimal, lnAno As Short, lcError As String = "", ldFecha As Date
        ' A return of 0 means failure, with lcError filled. Otherwise the ByRef arguments also
        ' receive the approval, year and date. The first run of a new company gets folio 1.
        Dim lnFolio As Decimal = New Folios_DAL().IncrementaFolioBySerie(loEmpresa.EmpresaID, "A", lnAprobacion, lnAno, lcError, ldFecha)
        If lnFolio = 0 Then
            Console.WriteLine(lcError)
            Return 1
        End If
        Console.WriteLine("Folio asignado de la serie A: " & lnFolio & " (" & ldFecha.ToString("yyyy-MM-dd HH:mm:ss") & ")")
        Return 0
    End Function
End Module
