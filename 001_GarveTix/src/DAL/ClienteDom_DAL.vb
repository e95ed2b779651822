Imports GarveTix.myShared.NH_DAL


Namespace DAL
''' <summary>Data Access class for ClienteDom</summary>
Public Class ClienteDom_DAL
    Inherits DAL_Generic

    ''' <summary>Necessary for generics</summary>
    Public Sub New()
        MyBase.new()
    End Sub

#Region "Custom Methods"
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnClienteId As Integer, ByVal tnDomicilioId As Integer) As BOs.ClienteDom
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        ' Addresses are keyed by company, client and DomicilioID together. UniqueResult returns
        ' Nothing when that address does not exist and throws if the key matches more than one
        ' row.
        Return currentSession.CreateQuery("from ClienteDom Where EmpresaID=? and ClienteID=? and DomicilioID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteId).SetInt32(2, tnDomicilioId).UniqueResult() 'Return the one created in the db
    End Function

    Public Function GetByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteId As Integer) As System.Collections.Generic.List(Of BOs.ClienteDom)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As System.Collections.Generic.List(Of BOs.ClienteDom) 'new list 
        ' Returns all addresses of one client, ordered by DomicilioID, or an empty list when it
        ' has none. BuscaDomicilio in Cliente_DAL scans this list and takes the first address
        ' whose fields all match.
        toLs = currentSession.CreateQuery("from ClienteDom where EmpresaID=? and ClienteID=? Order By DomicilioID").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteId).List(Of BOs.ClienteDom)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetCountByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toVal As Object
        ' Counts the client's addresses. A null result is mapped to 0, and CInt narrows the count
        ' returned by the query to Integer.
        toVal = currentSession.CreateQuery("Select Count(cte.ClienteID) from ClienteDom as cte Where cte.EmpresaID=? and cte.ClienteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteID).UniqueResult()
        If toVal Is Nothing Then
            Return 0
        Else
            Return CInt(toVal)
        End If
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        ' Returns the highest DomicilioID of the client, or 0 when it has none.
        ' RegistraDomicilioAdicional adds 1 to it, so a client with addresses 1, 2 and 4 gets 5
        ' next, and one with none gets 1.
        Dim toVal As Object = currentSession.CreateQuery("Select Max(p.DomicilioID) from ClienteDom p Where p.EmpresaID=? and p.ClienteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteID).UniqueResult()
        If toVal Is Nothing Then
            Return 0
        Else
            Return CInt(toVal)
        End If
    End Function

    Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        ' Runs native SQL on the clientedom table, so it deletes without loading ClienteDom
        ' objects, and objects already in the session are not updated. The affected row count is
        ' discarded, and True is returned whenever no exception is raised.
        currentSession.CreateSQLQuery("delete from clientedom where EmpresaID=?").SetInt32(0, tnEmpresaID).ExecuteUpdate()
        Return True
    End Function

    Public Function DeleteByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Boolean
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        ' Performs the same direct delete as DeleteByEmpresa, narrowed to one client of the
        ' company. It returns True even when the client had no addresses.
        currentSession.CreateSQLQuery("delete from clientedom where EmpresaID=? and ClienteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnClienteID).ExecuteUpdate()
        Return True
    End Function

#End Region

End Class
End Namespace
