Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion

Namespace DAL
''' <summary>
''' Data access for Proveedor rows. Most queries filter by EmpresaID, while GetAllProvs,
''' GetAllOrdered, GetAllByStringWhere and ValidaEmail do not. Parameters are positional and
''' zero-based.
''' </summary>
Public Class Proveedor_DAL
    Inherits DAL_Generic

    Public Overloads Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As Proveedor
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Returns Nothing when no supplier has this EmpresaID and ProvID, and throws on more than
        ' one match.
        Return session.CreateQuery("from Proveedor Where EmpresaID=? and ProvID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()
    End Function

    ''' <summary>
    ''' Returns suppliers of every empresa, sorted by NombreCompleto, as an untyped Object.
    ''' </summary>
    Public Overloads Function GetAllProvs()
        Dim lo_prov As List(Of Proveedor)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_prov = session.CreateQuery("from Proveedor Order By NombreCompleto").List(Of Proveedor)()
        Return lo_prov
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Proveedor)
        Dim lo_prov As List(Of Proveedor)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Sorted by Nombre, while GetAllByEmpresa returns the same rows sorted by Apellido.
        lo_prov = session.CreateQuery("from Proveedor where EmpresaID=? Order By Nombre").SetInt32(0, tnEmpresaID).List(Of Proveedor)()
        Return lo_prov
    End Function

    Public Function GetAllOrdered() As IList(Of Proveedor)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Includes every empresa.
        Return session.CreateQuery("from Proveedor order by Nombre").List(Of Proveedor)()
    End Function

    Public Function GetAllLikeNombre(ByVal tnEmpresaID As Integer, ByVal tcNombre As String, Optional ByVal tnTipoPersonal As Byte = 0) As IList(Of Proveedor)
        Dim lcSelect As String
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lcSelect = ""
        ' tnTipoPersonal 1 keeps rows with IsMoral = 0, and 2 keeps rows with IsMoral = 1. Any
        ' other value, including the default 0, adds no filter.
        Select Case tnTipoPersonal
            Case 1
                lcSelect = " and IsMoral = 0"
            Case 2
                lcSelect = " and IsMoral = 1"
            Case Else
                lcSelect = ""
        End Select
        ' The IsMoral fragment is literal text with no "?" mark, so the parameter indexes stay 0,
        ' 1 and 2 in every case. Both Nombre and Apellido are tested against the same %-wrapped
        ' text.
        Return session.CreateQuery("from Proveedor where EmpresaID=? " & lcSelect & " and (Nombre like ? or Apellido like ?) order by Nombre") _
                                    .SetInt32(0, tnEmpresaID).SetString(1, "%" & tcNombre & "%").SetString(2, "%" & tcNombre & "%").List(Of Proveedor)()
    End Function

    Public Function GetAllLikeRFC(ByVal tnEmpresaID As Integer, ByVal tcRFC As String, Optional ByVal tnTipoPersonal As Byte = 0) As IList(Of Proveedor)
        Dim lcSelect As String
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lcSelect = ""
        Select Case tnTipoPersonal
            Case 1
                lcSelect = " and IsMoral = 0"
            Case 2
                lcSelect = " and IsMoral = 1"
            Case Else
                lcSelect = ""
        End Select
        ' Uses the same IsMoral filter as GetAllLikeNombre. The RFC text is matched as a
        ' substring.
        Return session.CreateQuery("from Proveedor where EmpresaID=? " & lcSelect & " and RFC like ? order by Nombre").SetInt32(0, tnEmpresaID).SetString(1, "%" & tcRFC & "%").List(Of Proveedor)()
    End Function

    Public Function GetAllByStringWhere(ByVal tcWhere As String) As IList(Of Proveedor)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' tcWhere is placed into the HQL verbatim, so it must be empty or a complete clause that
        ' starts with "where". SetMaxResults caps the result at 100 rows.
        Return session.CreateQuery("from Proveedor " + tcWhere + " order by Apellido").SetMaxResults(100).List(Of Proveedor)()
    End Function

    Public Function GetAllByEmpresa(ByVal tnEmpresaID As Integer) As IList(Of Proveedor)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("from Proveedor where EmpresaID=? order by Apellido").SetInt32(0, tnEmpresaID).List(Of Proveedor)()
    End Function

    Public Overloads Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' With no suppliers in the empresa, the null Max converts to 0.
        Return session.CreateQuery("Select Max(p.ProvID) from Proveedor p Where p.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
    End Function

    Public Function GetCountByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Counts the suppliers of one empresa. GetCountProveedoresByEmpresa runs the same count.
        ln_count = session.CreateQuery("Select Count(p.ProvID) from Proveedor as p Where p.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return ln_count
    End Function

    ''' <summary>
    ''' Returns the number of suppliers with exactly this e-mail across all empresas, not a yes or
    ''' no answer.
    ''' </summary>
    Public Function ValidaEmail(ByVal tcEmail As String) As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("Select Count(p.ProvID) from Proveedor as p where p.eMail=?").SetString(0, tcEmail).UniqueResult()
    End Function

    Public Function GetCountProveedoresByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Same result as GetCountByEmpresa.
        ln_count = session.CreateQuery("Select Count(pro.ProvID) from Proveedor as pro Where pro.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return ln_count
    End Function
End Class
End Namespace
