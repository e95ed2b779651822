' Base class for the DAL classes. Every member fetches the session from NHSessionManager.Instance,
' so all subclasses work in that shared session. Save, Update and Delete only hand objects to the
' session; FlushSession pushes pending changes to the database and CloseSession ends the session
' through the manager.
Imports NHibernate
Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class DAL_Generic
    Public Function GetAll(Of T)() As System.Collections.Generic.IList(Of T)
        Dim ls_table_name() As String
        Dim session As ISession = NHSessionManager.Instance.GetSession

        ' The entity name is taken from the type name after its last dot, so
        ' "GarveTix.BOs.Empresa" gives "from Empresa". The mapped entity name must equal the
        ' class name.
        ls_table_name = GetType(T).ToString.Split(".")

        Return session.CreateQuery("from " + ls_table_name(ls_table_name.Length - 1)).List(Of T)()
    End Function

    ''' <summary>
    ''' The argument is passed ByRef but never reassigned; the same object is handed to the session.
    ''' </summary>
    Public Sub Save(Of T)(ByRef toObj As T)
        Dim session As ISession = NHSessionManager.Instance.GetSession
        session.Save(toObj)
    End Sub

    Public Sub Update(Of T)(ByRef toObj As T)
        Dim session As ISession = NHSessionManager.Instance.GetSession
        session.Update(toObj)
    End Sub

    Public Sub Delete(Of T)(ByRef toObj As T)
        Dim session As ISession = NHSessionManager.Instance.GetSession
        session.Delete(toObj)
    End Sub

    Public Sub FlushSession()
        Dim session As ISession = NHSessionManager.Instance.GetSession
        session.Flush()
    End Sub

    Public Sub CloseSession()
        NHSessionManager.Instance.CloseSession()
    End Sub

    ''' <summary>
    ''' Passes tfJustForMe to the session manager unchanged; the manager decides what session is
    ''' returned.
    ''' </summary>
    Public Function GetSession(Optional ByVal tfJustForMe As Boolean = False) As ISession
        Return NHSessionManager.Instance.GetSession(tfJustForMe)
    End Function

End Class
End Namespace
