Imports GarveTix.myShared.NH_DAL
Namespace DAL
''' <summary>Data Access class for Condiciones de Pago</summary>
Public Class CondicionPago_DAL
    Inherits DAL_Generic

    ''' <summary>Necessary for generics</summary>
    Public Sub New()
        MyBase.new()
    End Sub

#Region "Custom Methods"
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As BOs.CondicionPago
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from CondicionPago Where EmpresaID=? and CondicionID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult() 'Return the one created in the db
    End Function

    Public Function GetAllByName()
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        Dim toLs As List(Of BOs.CondicionPago) = currentSession.CreateQuery("from CondicionPago Order By Nombre").List(Of BOs.CondicionPago)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As System.Collections.Generic.List(Of BOs.CondicionPago)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As System.Collections.Generic.List(Of BOs.CondicionPago) 'new list 
        toLs = currentSession.CreateQuery("from CondicionPago where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of BOs.CondicionPago)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toVal As Object = currentSession.CreateQuery("Select Max(m.CondicionID) from CondicionPago m Where m.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        If toVal Is Nothing Then
            Return 0
        Else
            Return CInt(toVal)
        End If
    End Function

    Public Function GetCountByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toVal As Object = currentSession.CreateQuery("Select Count(met.CondicionID) from CondicionPago as met Where met.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        If toVal Is Nothing Then
            Return 0
        Else
            Return CInt(toVal)
        End If
    End Function
#End Region

End Class
End Namespace
