Imports GarveTix.BOs
Imports GarveTix.DAL

Public Class ClientesTests
    ''' <summary>
    ''' RFC and eMail are built from the IDs, so they differ per client and per test company. The
    ''' four-digit CP "3700" lets a later lookup test zero padding.
    ''' </summary>
    Private Function NuevoCliente(ByVal tnEmp As Integer, ByVal tnId As Integer, ByVal tcNombre As String, ByVal tcApellido As String, ByVal tnMoral As Byte) As Cliente
        Return New Cliente With {.EmpresaID = tnEmp, .ClienteID = tnId, .Nombre = tcNombre, .Apellido = tcApellido, .IsMoral = tnMoral,
            .RFC = "RFC" & tnId, .eMail = "c" & tnId & "@" & tnEmp, .Calle = "Juárez", .NoExterior = "10", .NoInterior = "", .Colonia = "Centro",
            .Localidad = "", .Municipio = "León", .Estado = "Gto", .Pais = "México", .CP = "3700", .AddendaId = 1}
    End Function

    <Fact>
    Public Sub ClientesListasBusquedasYDomicilios()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Cliente_DAL
        loDal.Save(NuevoCliente(lnEmp, 1, "Zeta", "Alba", 0))
        loDal.Save(NuevoCliente(lnEmp, 2, "Beta SA", "Zorro", 1))
        loDal.Save(New Addenda With {.EmpresaID = lnEmp, .AddendaID = "1", .Nombre = "Addenda uno"})
        ' Flushing and then closing the session makes the reads below come from the database, not
        ' from objects still held by the shared session.
        loDal.FlushSession() : loDal.CloseSession()

        ' NombreCompleto (fórmula): apellido y nombre para personas físicas, nombre para morales.
        Assert.Equal({"Alba Zeta", "Beta SA"}, CType(loDal.GetAllClientes(), List(Of Cliente)).Where(Function(c) c.EmpresaID = lnEmp).Select(Function(c) c.NombreCompleto).ToArray())
        Assert.Equal(2, loDal.GetAllByEmpresa(lnEmp).Count)
        ' "Beta SA" also contains "et", but with 1 as the third argument only Zeta comes back.
        Assert.Equal("Zeta", loDal.GetAllLikeNombre(lnEmp, "et", 1).Single().Nombre)
        ' Both RFCs start with "RFC", but with 2 as the third argument only RFC2 comes back.
        Assert.Equal("RFC2", loDal.GetAllLikeRFC(lnEmp, "RFC", 2).Single().RFC)
        Assert.Single(loDal.GetAllByStringWhere("where EmpresaID=" & lnEmp & " and IsMoral=1"))
        ' GetLastID gives the highest ClienteID of the company, here 2.
        Assert.Equal(2, loDal.GetLastID(lnEmp))
        ' An address already stored makes ValidaEmail return 1.
        Assert.Equal(1, loDal.ValidaEmail("c1@" & lnEmp))

        Dim loCli = loDal.GetById(lnEmp, 1)
        ' AddendaId 1 resolves to the addenda saved with AddendaID "1".
        Assert.Equal("Addenda uno", loCli.Addenda_Nombre)
        Assert.False(loCli.TieneDomiciliosAdicionales())
        ' El domicilio del propio cliente da 0 (CP completado con ceros); uno desconocido, -1.
        Assert.Equal(0, loDal.BuscaDomicilio(loCli, "JUÁREZ ", "10", "", "Centro", "", "León", "Gto", "México", "03700", ""))
        Assert.Equal(-1, loDal.BuscaDomicilio(loCli, "Hidalgo", "5", "", "Centro", "", "León", "Gto", "México", "37000", ""))
        ' The first additional address gets number 1, and that number is returned.
        Assert.Equal(1, loDal.RegistraDomicilioAdicional(loCli, "Hidalgo", "5", "", "Centro", "", "León", "Gto", "México", "37000", ""))
        loDal.CloseSession()
        ' After the session is closed, the lookup reads the stored address and matches "hidalgo"
        ' in lower case to address 1.
        Assert.Equal(1, loDal.BuscaDomicilio(loCli, "hidalgo", "5", "", "Centro", "", "León", "Gto", "México", "37000", ""))
        Assert.True(loCli.TieneDomiciliosAdicionales())
        Assert.Equal("Hidalgo", loCli.getDomiciliosAdicionales().Single().Calle)

        Dim loDom As New ClienteDom_DAL
        Assert.Equal(1, loDom.GetLastID(lnEmp, 1))
        Assert.Equal(1, loDom.GetCountByCliente(lnEmp, 1))
        ' DeleteByCliente removes every additional address of client 1 and returns True, so the
        ' count drops from 1 to 0.
        Assert.True(loDom.DeleteByCliente(lnEmp, 1))
        Assert.Equal(0, loDom.GetCountByCliente(lnEmp, 1))
    End Sub
End Class

Public Class CatalogosTests
    <Fact>
    Public Sub ProductosProveedoresImpuestosYPagos()
        Dim lnEmp = NuevaEmpresaID()
        ' DAL_Generic saves objects of any of these types through the same session.
        Dim loDal As New DAL_Generic
        loDal.Save(New Producto With {.EmpresaID = lnEmp, .ProductoID = "P1", .Descripcion = "Tornillo de acero", .Unidad = "pza", .PrecioU = 1.5D})
        loDal.Save(New Producto With {.EmpresaID = lnEmp, .ProductoID = "P2", .Descripcion = "Tuerca de acero", .Unidad = "pza", .PrecioU = 0.5D})
        loDal.Save(New Proveedor With {.EmpresaID = lnEmp, .ProvID = 1, .Nombre = "Ana", .Apellido = "Ruiz", .RFC = "RUAA", .eMail = "p@" & lnEmp})
        loDal.Save(New Proveedor With {.EmpresaID = lnEmp, .ProvID = 2, .Nombre = "Aceros SA", .Apellido = "", .IsMoral = 1, .RFC = "ACE"})
        loDal.Save(New Impuesto With {.EmpresaID = lnEmp, .SucursalID = 0, .ImpuestoID = 1, .Nombre = "IVA", .Tasa = 16})
        loDal.Save(New MetodoPago With {.EmpresaID = lnEmp, .MetodoID = 1, .Nombre = "Efectivo"})
        loDal.Save(New CondicionPago With {.EmpresaID = lnEmp, .CondicionID = 4, .Nombre = "30 días"})
        loDal.Save(New Addenda With {.EmpresaID = lnEmp, .AddendaID = "7", .Nombre = "Liverpool"})
        loDal.FlushSession() : loDal.CloseSession()

        Dim loProd As New Producto_DAL
        Assert.Equal(1.5D, loProd.GetByClave(lnEmp, "P1").PrecioU)
        Assert.True(loProd.ExisteClave(lnEmp, "P2"))
        Assert.False(loProd.ExisteClave(lnEmp, "P3"))
        ' The caller supplies the LIKE wildcards; "%acero%" matches both descriptions.
        Assert.Equal(2, loProd.GetByDescriptionPartial(lnEmp, "%acero%").Count)
        ' With True, only the product containing every word is kept, P1, and the blank entry does
        ' not exclude it. Matching ignores case, since "tornillo" finds "Tornillo".
        Assert.Equal({"P1"}, loProd.GetByDescriptionPartialMultiple(lnEmp, {"acero", " ", "tornillo"}, True).Select(Function(p) p.ProductoID).ToArray())
        ' With False, a product matching either word counts, so both are returned.
        Assert.Equal(2, loProd.GetByDescriptionPartialMultiple(lnEmp, {"tuerca", "tornillo"}, False).Count)

        Dim loProv As New Proveedor_DAL
        ' A company (IsMoral 1) shows its Nombre alone; a person shows apellido and then nombre,
        ' as in "Ruiz Ana".
        Assert.Equal({"Aceros SA", "Ruiz Ana"}, CType(loProv.GetAllProvs(), List(Of Proveedor)).Where(Function(p) p.EmpresaID = lnEmp).Select(Function(p) p.NombreCompleto).ToArray())
        ' The test expects GetAllByEmpresa to list provider 2 before provider 1.
        Assert.Equal({2, 1}, loProv.GetAllByEmpresa(lnEmp).Select(Function(p) p.ProvID).ToArray())
        Assert.Single(loProv.GetAllByStringWhere("where EmpresaID=" & lnEmp & " and IsMoral=0"))
        Assert.Equal(2, loProv.GetLastID(lnEmp))
        Assert.Equal(1, loProv.ValidaEmail("p@" & lnEmp))

        Dim loImp As New Impuesto_DAL
        ' Taxes are keyed by company, branch and tax ID; branch 0 holds the company-wide IVA at
        ' 16.
        Assert.Equal(16D, loImp.GetById(lnEmp, 0, 1).Tasa)
        ' Una sucursal sin impuestos propios toma los de la empresa.
        Assert.Equal("IVA", loImp.GetBySucursal(lnEmp, 7).Single().Nombre)
        Assert.Equal(1, loImp.GetLastID(lnEmp, 0))

        Assert.Equal("Efectivo", New MetodoPago_DAL().GetById(lnEmp, 1).Nombre)
        Assert.Equal(1, New MetodoPago_DAL().GetCountMetodosPagoByEmpresa(lnEmp))
        ' GetLastID returns the highest CondicionID, 4, not the count of conditions, which is 1.
        Assert.Equal(4, New CondicionPago_DAL().GetLastID(lnEmp))
        Dim loAdd As New Addenda_DAL
        Assert.True(loAdd.ExisteClave(lnEmp, "7"))
        Assert.Equal("7", loAdd.GetByDescriptionPartial(lnEmp, "Liver%").Single().AddendaID)
    End Sub

    <Fact>
    Public Sub UsuariosYContrasena()
        Dim lnEmp = NuevaEmpresaID()
        Dim loDal As New Usuario_DAL
        Dim loUsr As New Usuario With {.EmpresaID = lnEmp, .UserID = 1, .UserName = "ana", .Nombre = "Ana", .Apellidos = "Ruiz", .eMail = "ana@" & lnEmp, .Activo = 1}
        ' SetPassword stores something other than the plain text. Surrounding spaces are ignored,
        ' so " clave " gives the same value as "clave", while "otra" gives a different one.
        loUsr.SetPassword("clave")
        Dim lcHash = loUsr.Password
        Assert.NotEqual("clave", lcHash)
        loUsr.SetPassword(" clave ")
        Assert.Equal(lcHash, loUsr.Password)
        loUsr.SetPassword("otra")
        Assert.NotEqual(lcHash, loUsr.Password)
        loDal.Save(loUsr) : loDal.FlushSession() : loDal.CloseSession()

        ' The stored value survives saving and reloading, so it can be compared directly with the
        ' one in memory.
        Assert.Equal(loUsr.Password, loDal.GetByUserName(lnEmp, "ana").Password)
        Assert.True(loDal.ExisteUserName(lnEmp, "ana"))
        Assert.False(loDal.ExisteUserName(lnEmp, "beto"))
        Assert.True(loDal.ExisteEmail("ana@" & lnEmp))
        Assert.False(loDal.ExisteEmail("nadie@" & lnEmp))
        Assert.Equal(1, loDal.GetLastID(lnEmp))
    End Sub
End Class
