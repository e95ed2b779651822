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
