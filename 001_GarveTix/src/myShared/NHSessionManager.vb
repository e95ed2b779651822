Imports NHibernate
Imports NHibernate.Cfg

Namespace myShared.NH_DAL
    ''' <summary>
    ''' One per process. The session factory comes from NHibernate's standard configuration of the
    ''' program that uses the library (its .config or hibernate.cfg.xml) plus the mappings embedded
    ''' in GarveTix. GetSession hands out one shared session, opened on demand.
    ''' </summary>
    Public NotInheritable Class NHSessionManager
        Private Shared ReadOnly poInstance As New NHSessionManager
        Private poFactory As ISessionFactory
        Private poSession As ISession
        Private pcDialect As String = ""

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As NHSessionManager
            Get
                Return poInstance
            End Get
        End Property

        Private Function GetFactory() As ISessionFactory
            SyncLock Me
                If poFactory Is Nothing Then
                    Dim loCfg As New Configuration
                    loCfg.Configure()
                    loCfg.AddAssembly(GetType(NHSessionManager).Assembly)
                    pcDialect = loCfg.GetProperty(NHibernate.Cfg.Environment.Dialect)
                    poFactory = loCfg.BuildSessionFactory()
                End If
            End SyncLock
            Return poFactory
        End Function

        ''' <summary>
        ''' The shared session, opened again after it was closed; with tfJustForMe a new session
        ''' that the caller closes.
        ''' </summary>
        Public Function GetSession(Optional ByVal tfJustForMe As Boolean = False) As ISession
            If tfJustForMe Then Return GetFactory().OpenSession()
            If poSession Is Nothing OrElse Not poSession.IsOpen Then poSession = GetFactory().OpenSession()
            Return poSession
        End Function

        Public Sub CloseSession()
            If poSession IsNot Nothing AndAlso poSession.IsOpen Then poSession.Close()
            poSession = Nothing
        End Sub

        ''' <summary>"SQLite", "MS SQL Server" or "MySQL", from the configured dialect.</summary>
        Public Function getDBServerType() As String
            GetFactory()
            If pcDialect.Contains("SQLite") Then Return "SQLite"
            If pcDialect.Contains("MsSql") Then Return "MS SQL Server"
            Return "MySQL"
        End Function
    End Class
End Namespace
