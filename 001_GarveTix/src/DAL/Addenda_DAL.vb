Imports NHibernate
Imports GarveTix.BOs
Imports GarveTix.myShared

Namespace DAL
''' <summary>
''' Read queries for Addenda records written as NHibernate HQL with positional parameters. Each
''' method takes a session from the shared NHSessionManager, runs a single query and returns its
''' result.
''' </summary>
Public Class Addenda_DAL
    Inherits GarveTix.DAL.DAL_Generic


#Region "Read methods"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As Addenda

        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' UniqueResult returns Nothing when no row matches and throws when more than one row does.
        Return session.CreateQuery("from Addenda Where EmpresaID=? and AddendaID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()

    End Function

    Public Function GetAllAddendas()

        Dim dpList As List(Of Addenda)
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' This query has no EmpresaID filter, so rows of every company come back ordered by
        ' Nombre. The function declares no return type, so callers receive the list typed as
        ' Object.
        dpList = session.CreateQuery("from Addenda Order By Nombre").List(Of Addenda)()

        Return dpList

    End Function


    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Addenda)
        Dim dpList As List(Of Addenda)
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        dpList = session.CreateQuery("from Addenda where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of Addenda)()

        Return dpList
    End Function

    Public Function GetByClave(ByVal tnEmpresaID As Integer, ByVal tcClave As String) As Addenda
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' Returns Nothing when the key is absent. UniqueResult throws if the pair matches more
        ' than one row.
        Return session.CreateQuery("from Addenda where EmpresaID=? and AddendaID=? Order By Nombre").SetInt32(0, tnEmpresaID).SetString(1, tcClave).UniqueResult()


    End Function


    Public Function ExisteClave(ByVal tnEmpresaID As Integer, ByVal tcClave As String) As Boolean
        Dim lnFound As Integer

        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' The count result is converted to Integer, and any value above zero means the key already
        ' exists for that company.
        lnFound = session.CreateQuery("Select Count(p.AddendaID) from Addenda as p Where p.EmpresaID=? and AddendaID=?").SetInt32(0, tnEmpresaID).SetString(1, tcClave).UniqueResult()

        If lnFound > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetCountAddendasByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim lnFound As Integer
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)
        ' Returns 0 for a company with no addendas.
        lnFound = session.CreateQuery("Select Count(pro.AddendaID) from Addenda as pro Where pro.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return lnFound

    End Function

    Public Function GetByDescriptionPartial(ByVal tnEmpresaID As Integer, ByVal tcBuscar As String) As List(Of Addenda)


        Dim dpList As System.Collections.IList
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' Wraps the term for substring matching, so "abc" becomes "%abc%". An empty term becomes
        ' "%%" and matches every non-null Nombre of the company. Any % or _ the caller passes also
        ' acts as a wildcard.
        tcBuscar = "%" & tcBuscar & "%"

        dpList = session.CreateQuery("from Addenda pro Where pro.EmpresaID=? and pro.Nombre like ?").SetInt32(0, tnEmpresaID).SetString(1, tcBuscar).List(Of Addenda)()

        ' dpList is declared as IList but holds the List(Of Addenda) the query produced, so it can
        ' be returned as that type.
        Return dpList
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer

        Dim lnMaxID As Integer
        Dim session As NHibernate.ISession = GarveTix.myShared.NH_DAL.NHSessionManager.Instance.GetSession(False)

        ' When the company has no rows, Max yields Nothing, and assigning Nothing to the Integer
        ' gives 0.
        lnMaxID = session.CreateQuery("Select Max(p.AddendaID) from Addenda p Where p.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()

        Return lnMaxID

    End Function

#End Region 'Read methods

#Region "Write methods"

#End Region 'Write methods

End Class
End Namespace
