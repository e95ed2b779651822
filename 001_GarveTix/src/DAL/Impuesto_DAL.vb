' Looks up Impuesto rows by company and branch and gives counts and the highest ID. GetBySucursal
' resolves them in three levels: the branch's own rows, then the company's rows with SucursalID 0,
' then generic rows with EmpresaID and SucursalID both 0. All reads use HQL on the session from
' NHSessionManager.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand
Imports System.Collections.Generic

Namespace DAL
    Public Class Impuesto_DAL
        Inherits DAL_Generic

        Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnId As Integer) As Impuesto

            Dim loImpuesto As Impuesto

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' The three IDs form the key. With no match, UniqueResult gives Nothing and the CType
            ' keeps it as Nothing.
            loImpuesto = CType(session.CreateQuery("from Impuesto where EmpresaID=? and SucursalID=? and ImpuestoID=?") _
                            .SetInt32(0, tnEmpresaID) _
                            .SetInt32(1, tnSucursalID) _
                            .SetInt32(2, tnId) _
                            .UniqueResult(), Impuesto)

            Return loImpuesto
        End Function

        ''' <summary>
        ''' The function declares no return type, so callers receive the list typed as Object. It
        ''' holds the rows of every company, in no set order.
        ''' </summary>
        Public Function GetAllImpuestos()

            Dim loImpuestos As List(Of Impuesto)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            loImpuestos = session.CreateQuery("from Impuesto") _
                            .List(Of Impuesto)()

            Return loImpuestos
        End Function

        Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Impuesto)

            Dim loImpuesto As List(Of Impuesto)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            loImpuesto = session.CreateQuery("from Impuesto where EmpresaID=? Order By Nombre") _
                            .SetInt32(0, tnEmpresaID) _
                            .List(Of Impuesto)()

            Return loImpuesto
        End Function

        Public Function GetBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As List(Of Impuesto)

            Dim loImpuesto As List(Of Impuesto)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            loImpuesto = session.CreateQuery("from Impuesto Where EmpresaID=? and SucursalID=? Order By Nombre") _
                            .SetInt32(0, tnEmpresaID) _
                            .SetInt32(1, tnSucursalID) _
                            .List(Of Impuesto)()

            ' A level is used only when the one before it returns nothing, and levels are never
            ' merged. A branch with one Impuesto of its own gets just that one, even if the
            ' company has five at SucursalID 0.
            If loImpuesto.Count = 0 Then
                ' Busco impuestos creados a nivel de empresa

                loImpuesto = session.CreateQuery("from Impuesto Where EmpresaID=? and SucursalID=0 Order By Nombre") _
                                .SetInt32(0, tnEmpresaID) _
                                .List(Of Impuesto)()

                If loImpuesto.Count = 0 Then
                    ' Busco impuestos genericos
                    loImpuesto = session.CreateQuery("from Impuesto Where EmpresaID=0 and SucursalID=0 Order By Nombre") _
                                    .List(Of Impuesto)()
                End If

            End If

            Return loImpuesto
        End Function

        Public Function GetCountByEmpresa(ByVal tnEmpresaID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            lnCantidad = session.CreateQuery("Select Count(imp.ImpuestoID) from Impuesto as imp Where imp.EmpresaID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

        Public Function GetCountBySucursal(ByVal tnSucursalID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Filters only by SucursalID, so branches with the same number in different companies
            ' are counted together.
            lnCantidad = session.CreateQuery("Select Count(imp.ImpuestoID) from Impuesto as imp Where imp.SucursalID=?") _
                        .SetInt32(0, tnSucursalID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

        Public Function GetLastID(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Max over a branch with no rows yields null, which the implicit conversion to Integer
            ' turns into 0.
            lnCantidad = session.CreateQuery("Select Max(imp.ImpuestoID) from Impuesto as imp Where imp.EmpresaID=? and imp.SucursalID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetInt32(1, tnSucursalID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

    End Class
End Namespace
