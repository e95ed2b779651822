Imports GarveTix.myShared.NH_DAL
Namespace DAL
''' <summary>Data Access class for Cliente</summary>
Public Class Cliente_DAL
    Inherits DAL_Generic

    ''' <summary>Necessary for generics</summary>
    Public Sub New()
        MyBase.new()
    End Sub

#Region "Custom Methods"

    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As BOs.Cliente
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from Cliente Where EmpresaID=? and ClienteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult() 'Return the one created in the db
    End Function

    Public Function GetAllClientes()
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As List(Of BOs.Cliente) 'new list of Cliente
        toLs = currentSession.CreateQuery("from Cliente Order By NombreCompleto").List(Of BOs.Cliente)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As List(Of BOs.Cliente) 'new list of Cliente
        toLs = currentSession.CreateQuery("from Cliente where EmpresaID=? Order By Apellido,Nombre").SetInt32(0, tnEmpresaID).List(Of BOs.Cliente)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetByRFC(ByVal tnEmpresaID As Integer, ByVal tcRFC As String) As List(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As List(Of BOs.Cliente) 'new list of Cliente
        toLs = currentSession.CreateQuery("from Cliente where EmpresaID=? and RFC=? Order By Apellido,Nombre").SetInt32(0, tnEmpresaID).SetString(1, tcRFC).List(Of BOs.Cliente)() 'load the list of objects
        Return toLs
    End Function

    Public Function GetCountSucursalesByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim lnCantidad As Integer
        lnCantidad = currentSession.CreateQuery("Select Count(cte.ClienteID) from Cliente as cte Where cte.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return lnCantidad
    End Function

    ''' <summary>Gets a list of Clientes, by its Apellido and Nombre is ordered</summary>
    Public Function GetAllOrdered() As System.Collections.Generic.IList(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from Cliente order by Apellido,Nombre").List(Of BOs.Cliente)()
    End Function

    ''' <summary>Gets a list of all Clientes, by nombre and apellido</summary>
    ''' <param name="tcNombre">Nombre o apellido a buscar</param>
    ''' <param name="tnEmpresaID">ID de Empresa base para buscar</param>
    ''' <param name="tnTipoPersonal">Indica el tipo de personalidad a buscar: 0-Todos; 1-Persona Fisica; 2-Persona Moral</param>
    Public Function GetAllLikeNombre(ByVal tnEmpresaID As Integer, ByVal tcNombre As String, Optional ByVal tnTipoPersonal As Byte = 0) As System.Collections.Generic.IList(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim tcWhereAddCnd As String = ""
        Select Case tnTipoPersonal
            Case 1
                tcWhereAddCnd = " and IsMoral = 0"
            Case 2
                tcWhereAddCnd = " and IsMoral = 1"
            Case Else
                tcWhereAddCnd = ""
        End Select
        Return currentSession.CreateQuery("from Cliente where EmpresaID=? " & tcWhereAddCnd & " and (Nombre like ? or Apellido like ?) order by Apellido,Nombre").SetInt32(0, tnEmpresaID).SetString(1, "%" & tcNombre & "%").SetString(2, "%" & tcNombre & "%").List(Of BOs.Cliente)() 'load the list of objects
    End Function

    Public Function GetAllLikeRFC(ByVal tnEmpresaID As Integer, ByVal tcRFC As String, Optional ByVal tnTipoPersonal As Byte = 0) As System.Collections.Generic.IList(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim tcWhereAddCnd As String = ""
        Select Case tnTipoPersonal
            Case 1
                tcWhereAddCnd = " and IsMoral = 0"
            Case 2
                tcWhereAddCnd = " and IsMoral = 1"
            Case Else
                tcWhereAddCnd = ""
        End Select
        Return currentSession.CreateQuery("from Cliente where EmpresaID=? " & tcWhereAddCnd & " and RFC like ? order by Apellido,Nombre").SetInt32(0, tnEmpresaID).SetString(1, "%" & tcRFC & "%").List(Of BOs.Cliente)() 'load the list of objects
    End Function

    Public Function GetAllByStringWhere(ByVal tcWhere As String) As System.Collections.Generic.IList(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from Cliente " & tcWhere & " order by Apellido,Nombre").SetMaxResults(100).List(Of BOs.Cliente)() 'load the list of objects
    End Function

    Public Function GetAllByEmpresa(ByVal tnEmpresaID As Integer) As System.Collections.Generic.IList(Of BOs.Cliente)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from Cliente where EmpresaID=? order by Apellido,Nombre").SetInt32(0, tnEmpresaID).List(Of BOs.Cliente)() 'load the list of objects
    End Function

    Public Function GetLastID(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim tnCliID As Integer = currentSession.CreateQuery("Select Max(p.ClienteID) from Cliente p Where p.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return tnCliID
    End Function

    Public Function GetCountByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim lnCantidad As Integer
        lnCantidad = currentSession.CreateQuery("Select Count(cte.ClienteID) from Cliente as cte Where cte.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return lnCantidad
    End Function

    ''' <summary>Valida si ya existe un cliente con el mismo eMail registrado</summary>
    Public Function ValidaEmail(ByVal tcEmail As String) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim lnCantidad As Integer = currentSession.CreateQuery("Select Count(cte.ClienteID) from Cliente as cte where cte.eMail=?").SetString(0, tcEmail).UniqueResult()
        Return lnCantidad
    End Function
#End Region

#Region "Extra"
    ''' <summary>Busca en domicilios de clientes y retorna el id de domicilio buscado; si no esta en catalogo de clientes o clientesdom se regresa 0; no se encuentra, retorna -1</summary>
    Public Function BuscaDomicilio(ByVal toCliente As BOs.Cliente, ByVal tcCalle As String, ByVal tcNumExt As String, ByVal tcNumInt As String, ByVal tcColonia As String, ByVal tcLocalidad As String, ByVal tcMunicipio As String, ByVal tcEstado As String, ByVal tcPais As String, ByVal tcCP As String, ByVal tcReferencias As String) As Integer
        Dim tnDomID As Integer = -1
        If toCliente Is Nothing Then
            Throw New Exception("toCliente es nulo en DAL.RegistraDomicilioAdicional")
        End If
        Dim lcCP1 As String = toCliente.CP
        If lcCP1.Length < 5 Then
            lcCP1 = ("00000" & lcCP1).Substring(lcCP1.Length, 5)
        End If
        Dim lcCP2 As String = tcCP
        If lcCP2.Length < 5 Then
            lcCP2 = ("00000" & lcCP2).Substring(lcCP2.Length, 5)
        End If
        If toCliente.Calle.Trim.ToUpper <> tcCalle.Trim.ToUpper Or toCliente.NoExterior.Trim.ToUpper <> tcNumExt.Trim.ToUpper Or toCliente.NoInterior.Trim.ToUpper <> tcNumInt.Trim.ToUpper Or toCliente.Colonia.Trim.ToUpper <> tcColonia.Trim.ToUpper Or toCliente.Localidad.Trim.ToUpper <> tcLocalidad.Trim.ToUpper Or toCliente.Municipio.Trim.ToUpper <> tcMunicipio.Trim.ToUpper Or toCliente.Estado.Trim.ToUpper <> tcEstado.Trim.ToUpper Or toCliente.Pais.Trim.ToUpper <> tcPais.Trim.ToUpper Or lcCP1.Trim.ToUpper <> lcCP2.Trim.ToUpper Then
            'Checar si el domicilio existe en clientedom
            Dim toDom As New DAL.ClienteDom_DAL
            Dim toLs As List(Of BOs.ClienteDom) = toDom.GetByCliente(toCliente.EmpresaID, toCliente.ClienteID)
            For Each loClienteDom As BOs.ClienteDom In toLs
                lcCP1 = loClienteDom.CP
                If lcCP1.Length < 5 Then
                    lcCP1 = ("00000" & lcCP1).Substring(lcCP1.Length, 5)
                End If
                If loClienteDom.Calle.Trim.ToUpper = tcCalle.Trim.ToUpper And loClienteDom.NoExterior.Trim.ToUpper = tcNumExt.Trim.ToUpper And loClienteDom.NoInterior.Trim.ToUpper = tcNumInt.Trim.ToUpper And loClienteDom.Colonia.Trim.ToUpper = tcColonia.Trim.ToUpper And loClienteDom.Localidad.Trim.ToUpper = tcLocalidad.Trim.ToUpper And loClienteDom.Municipio.Trim.ToUpper = tcMunicipio.Trim.ToUpper And loClienteDom.Estado.Trim.ToUpper = tcEstado.Trim.ToUpper And loClienteDom.Pais.Trim.ToUpper = tcPais.Trim.ToUpper And lcCP1.Trim.ToUpper = lcCP2.Trim.ToUpper Then
                    tnDomID = loClienteDom.DomicilioID
                    Exit For
                End If
            Next loClienteDom
        Else
            tnDomID = 0
        End If
        Return tnDomID
    End Function

    ''' <summary>Registra un domicilio adicional para el cliente; retorna el consecutivo asignado a la llave de ese domicilio</summary>
    Public Function RegistraDomicilioAdicional(ByVal toCliente As BOs.Cliente, ByVal tcCalle As String, ByVal tcNumExt As String, ByVal tcNumInt As String, ByVal tcColonia As String, ByVal tcLocalidad As String, ByVal tcMunicipio As String, ByVal tcEstado As String, ByVal tcPais As String, ByVal tcCP As String, ByVal tcReferencias As String) As Integer
        Dim tnDomID As Integer = -1
        Dim toDDom As New ClienteDom_DAL
        Dim toNewCliDom As New BOs.ClienteDom
        If toCliente Is Nothing Then
            Throw New Exception("toCliente es nulo en DAL.RegistraDomicilioAdicional")
        End If
        Using tb As New myShared.NH_DAL.TransactionBlock
            toNewCliDom = New BOs.ClienteDom
            toNewCliDom.EmpresaID = toCliente.EmpresaID
            toNewCliDom.ClienteID = toCliente.ClienteID
            toNewCliDom.DomicilioID = toDDom.GetLastID(toCliente.EmpresaID, toCliente.ClienteID) + 1
            toNewCliDom.Nombre = ""
            toNewCliDom.Calle = tcCalle
            toNewCliDom.NoExterior = tcNumExt
            toNewCliDom.NoInterior = tcNumInt
            toNewCliDom.Colonia = tcColonia
            toNewCliDom.Localidad = tcLocalidad
            toNewCliDom.Municipio = tcMunicipio
            toNewCliDom.Estado = tcEstado
            toNewCliDom.Pais = tcPais
            toNewCliDom.CP = tcCP
            toNewCliDom.Referencias = tcReferencias
            toNewCliDom.Activo = 1
            toDDom.Save(toNewCliDom)
            tb.IsValid = True
            tnDomID = toNewCliDom.DomicilioID
        End Using
        Return tnDomID
    End Function
#End Region

End Class
End Namespace
