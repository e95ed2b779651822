Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion

Namespace DAL
''' <summary>
''' Data access for Producto rows, scoped by EmpresaID except in GetAllProductos. Parameters are
''' positional and zero-based.
''' </summary>
Public Class Producto_DAL
    Inherits DAL_Generic

    ''' <summary>
    ''' Returns Nothing when no product has this pair of ids, and throws if several match.
    ''' </summary>
    Public Overloads Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As Producto
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("from Producto Where EmpresaID=? and ProductoID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnId).UniqueResult()
    End Function

    ''' <summary>
    ''' No EmpresaID filter: products of every empresa are returned, sorted by Descripcion. With no
    ''' declared return type, callers receive the list as Object.
    ''' </summary>
    Public Function GetAllProductos()
        Dim lo_prods As List(Of Producto)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_prods = session.CreateQuery("from Producto Order By Descripcion").List(Of Producto)()
        Return lo_prods
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Producto)
        Dim lo_prods As List(Of Producto)
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        lo_prods = session.CreateQuery("from Producto where EmpresaID=? Order By Descripcion").SetInt32(0, tnEmpresaID).List(Of Producto)()
        Return lo_prods
    End Function

    Public Overloads Function GetByClave(ByVal tnEmpresaID As Integer, ByVal tcClave As String) As Producto
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Return session.CreateQuery("from Producto where EmpresaID=? and ProductoID=? Order By Descripcion").SetInt32(0, tnEmpresaID).SetString(1, tcClave).UniqueResult()
    End Function

    Public Function ExisteClave(ByVal tnEmpresaID As Integer, ByVal tcClave As String) As Boolean
        Dim li_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' The HQL count comes back as a long and is narrowed to Integer. Any positive count means
        ' the clave is already in use.
        li_count = session.CreateQuery("Select Count(p.ProductoID) from Producto as p Where p.EmpresaID=? and ProductoID=?").SetInt32(0, tnEmpresaID).SetString(1, tcClave).UniqueResult()
        If li_count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function GetCountProductosByEmpresa(ByVal tnEmpresaID As Integer) As Integer
        Dim ln_count As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        ' Counts every product of the empresa. An empresa with no products gives 0.
        ln_count = session.CreateQuery("Select Count(pro.ProductoID) from Producto as pro Where pro.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        Return ln_count
    End Function

    ''' <summary>
    ''' Wraps the text in % on both sides, so it matches anywhere in Descripcion. For example,
    ''' "caja" becomes "%caja%", and an empty string matches every product of the empresa.
    ''' </summary>
    Public Function GetByDescriptionPartial(ByVal tnEmpresaID As Integer, ByVal tcBuscar As String) As List(Of Producto)
        Dim lo_prod As IList
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        tcBuscar = "%" & tcBuscar & "%"
        lo_prod = session.CreateQuery("from Producto pro Where pro.EmpresaID=? and pro.Descripcion like ?").SetInt32(0, tnEmpresaID).SetString(1, tcBuscar).List(Of Producto)()
        Return lo_prod
    End Function

    ''' <summary>
    ''' Builds one LIKE condition per word, joined by "and" when tfTodasLasPalabras is set and by
    ''' "or" otherwise. At most the first 7 non-empty words are used. Because arrays are reference
    ''' types, the trimming, shifting and % wrapping also change the caller's array elements, while
    ''' Array.Resize replaces only the local reference.
    ''' </summary>
    Public Function GetByDescriptionPartialMultiple(ByVal tnEmpresaID As Integer, ByVal tacBuscar() As String, ByVal tfTodasLasPalabras As Boolean) As List(Of Producto)
        Dim lcSql As String
        Dim lo_prods As IList
        Dim lnI As Integer
        Dim session As ISession = NHSessionManager.Instance.GetSession(False)
        Dim lo_query As IQuery

        lcSql = "from Producto pro Where pro.EmpresaID=? and ("

        lnI = 0
        ' The loop stops at 7 conditions or at the end of the array, and lnI counts only the words
        ' that were kept.
        While lnI <= tacBuscar.Length - 1 And lnI < 7
            tacBuscar(lnI) = tacBuscar(lnI).Trim
            ' When an entry is blank after trimming, the later entries shift down one place and
            ' the array shrinks. lnI is not advanced, so the entry that moved into this slot is
            ' checked next.
            If tacBuscar(lnI).Length = 0 Then
                'Si el elemento actual del query esta vacio (Depurando doble espacios) lo quitamos del array.
                Dim lnJ As Integer
                For lnJ = lnI To tacBuscar.Length - 2
                    tacBuscar(lnJ) = tacBuscar(lnJ + 1)
                Next
                Array.Resize(tacBuscar, tacBuscar.Length - 1)
            Else
                tacBuscar(lnI) = "%" & tacBuscar(lnI) & "%"
                ' The first kept word gets no connector. Example: {"caja", "", "roja"} with
                ' all-words mode gives "( pro.Descripcion like ? and pro.Descripcion like ?)",
                ' with "%caja%" and "%roja%" as the word parameters.
                lcSql &= IIf(lnI > 0, _
                        IIf(tfTodasLasPalabras, " and", " or"), "") _
                        & " pro.Descripcion like ?"
                lnI += 1
            End If
        End While

        lcSql &= ") order by pro.Descripcion"

        ' If every entry was blank or the array was empty, the text ends in "()" and is never run.
        ' An empty list is returned instead.
        If tacBuscar.Length > 0 Then
            lo_query = session.CreateQuery(lcSql).SetInt32(0, tnEmpresaID)
            lnI = 0
            ' Parameter 0 is EmpresaID, so word i goes to index i+1. The same cap of 7 keeps the
            ' bound values in step with the "?" marks that were appended.
            While lnI < 7 AndAlso lnI < tacBuscar.Length
                lo_query.SetString(lnI + 1, tacBuscar(lnI))
                lnI += 1
            End While
            lo_prods = lo_query.List(Of Producto)()
        Else
            lo_prods = New List(Of Producto)
        End If

        Return lo_prods
    End Function

End Class
End Namespace
