Namespace myShared.NH_DAL
    ''' <summary>
    ''' NHibernate driver for Mono's Mono.Data.Sqlite (loaded from Mono's GAC by name), used with
    ''' NHibernate.Dialect.SQLiteDialect.
    ''' </summary>
    Public Class MonoSqliteDriver
        Inherits NHibernate.Driver.ReflectionBasedDriver

        Public Sub New()
            ' The base driver loads the assembly by this full name and then creates connections
            ' and commands from the two type names through reflection. That assembly must resolve
            ' at run time with exactly this identity.
            MyBase.New("Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", _
                       "Mono.Data.Sqlite.SqliteConnection", "Mono.Data.Sqlite.SqliteCommand")
        End Sub

        Public Overrides ReadOnly Property UseNamedPrefixInSql As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property UseNamedPrefixInParameter As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property NamedPrefix As String
            Get
                Return "@"
            End Get
        End Property

        ''' <summary>
        ''' False tells NHibernate not to keep more than one data reader open on a connection at the
        ''' same time.
        ''' </summary>
        Public Overrides ReadOnly Property SupportsMultipleOpenReaders As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
