' Reads companies through the shared NHibernate session, either as single rows by key or as lists
' ordered by Nombre. It also runs two scalar queries and a server-clock query whose SQL depends on
' the database type. Writes go through the inherited DAL_Generic methods.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate


Namespace DAL
Public Class Empresa_DAL
    Inherits DAL_Generic

    ''' <summary>
    ''' session.Get returns Nothing when no company has that ID.
    ''' </summary>
    Public Function GetById(ByVal tnId As Integer) As Empresa
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Return session.Get(GetType(Empresa), tnId)
    End Function
    Public Function GetAllEmpresa()
        Dim lEmpresa As List(Of Empresa)
        Dim session As ISession = NHSessionManager.Instance.GetSession

        lEmpresa = session.CreateQuery("from Empresa Order By Nombre").List(Of Empresa)

        Return lEmpresa

    End Function
    ''' <summary>
    ''' UniqueResult throws if two companies share the RFC and returns Nothing if none has it.
    ''' </summary>
    Public Function GetByRFC(ByVal tcRFC As String) As Empresa
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Return session.CreateQuery("from Empresa Where RFC=?").SetString(0, tcRFC).UniqueResult()
    End Function
    Public Function GetByCodigo(ByVal tcCodigo As String) As Empresa
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Return session.CreateQuery("from Empresa Where Codigo=? ").SetString(0, tcCodigo).UniqueResult
    End Function
    Public Function GetAllOrdered() As IList(Of Empresa)
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Dim list As IList(Of Empresa)
        list = session.CreateQuery("from Empresa order by Nombre").List(Of Empresa)

        Return list

    End Function

    ''' <summary>
    ''' Wraps the text in % so it matches anywhere in Nombre: "sa" becomes "%sa%". An empty argument
    ''' becomes "%%", which matches every non-null name.
    ''' </summary>
    Public Function GetAllLikeNombre(ByVal tcNombre As String) As IList(Of Empresa)
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Dim list As IList(Of Empresa)

        list = session.CreateQuery("from Empresa where Nombre like ? order by Nombre").SetString(0, "%" & tcNombre & "%").List(Of Empresa)

        Return list

    End Function
    ''' <summary>
    ''' On an empty table Max yields null, which converts to 0 when the method returns Integer.
    ''' </summary>
    Public Function GetLastID() As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession

        Return session.CreateQuery("Select Max(e.EmpresaID) from Empresa e").UniqueResult()
    End Function
    ''' <summary>
    ''' A missing company makes UniqueResult return Nothing, which converts to 0.
    ''' </summary>
    Public Function ModalidadRetenciones(ByVal tnEmpresaID As Integer) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Dim lnReturnModal As Integer = 0

        lnReturnModal = session.CreateQuery("Select e.ModalidadRetenciones from Empresa e where e.EmpresaID=?"). _
                            SetInt32(0, tnEmpresaID).UniqueResult

        Return lnReturnModal
    End Function
    ''' <summary>
    ''' Takes the time from the database server, not from the local clock. The server type must
    ''' equal "SQLite" or "MS SQL Server" exactly; any other value uses plain CURRENT_TIMESTAMP.
    ''' </summary>
    Public Function GetServerDateTime() As DateTime
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Dim lcQuery As String

        Select Case GarveTix.myShared.NH_DAL.NHSessionManager.Instance.getDBServerType
            Case "SQLite"
                lcQuery = "Select datetime(CURRENT_TIMESTAMP,'localtime') as Fecha"
            Case "MS SQL Server"
                lcQuery = "Select CONVERT(datetime, CURRENT_TIMESTAMP) as Fecha"
            Case Else
                lcQuery = "Select CURRENT_TIMESTAMP as Fecha"
        End Select

        ' AddScalar types the Fecha column as DateTime, so the single value can be cast to
        ' DateTime.
        Return CType(session.CreateSQLQuery(lcQuery). _
                AddScalar("Fecha", NHibernate.NHibernateUtil.DateTime).
                UniqueResult(), DateTime)

    End Function
End Class
End Namespace
