' Reads and deletes the part rows of invoice lines, keyed by company, serie and folio, through the
' shared NHibernate session from NHSessionManager. Reads run HQL on the mapped FacturaDetParte
' entity. Deletes run native SQL on the facturadetparte table, so they go around the session's
' entity tracking.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand
Imports System.Collections.Generic

Namespace DAL
    Public Class FacturaDetParte_DAL
        Inherits DAL_Generic

        Public Function GetByFactura(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As List(Of FacturaDetParte)

            Dim myFacturaDetParte As List(Of FacturaDetParte)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Ordering by Renglon and then RenglonParte keeps each line's parts together and in
            ' sequence. An invoice with no parts gives an empty list.
            myFacturaDetParte = session.CreateQuery("from FacturaDetParte Where EmpresaID=? and Serie=? and Folio=? order by Renglon,RenglonParte") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .SetDecimal(2, tnFolio) _
                               .List(Of FacturaDetParte)()

            Return myFacturaDetParte
        End Function

        Public Function GetByFacturaDet(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                     ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As List(Of FacturaDetParte)

            Dim myFacturaDetParte As List(Of FacturaDetParte)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Uses the same key as GetByFactura plus the line number, so only the parts of one
            ' line come back, ordered by RenglonParte.
            myFacturaDetParte = session.CreateQuery("from FacturaDetParte Where EmpresaID=? and Serie=? and Folio=? and Renglon=? order by RenglonParte") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .SetDecimal(2, tnFolio) _
                               .SetInt32(3, tnRenglon) _
                               .List(Of FacturaDetParte)()

            Return myFacturaDetParte

        End Function

        Public Function DeleteByID(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As Boolean

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' This is a native SQL delete, so FacturaDetParte objects already loaded into the
            ' session stay there afterwards and no longer match the table.
            session.CreateSQLQuery("Delete from facturadetparte Where EmpresaID=? and Serie=? and Folio=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetString(1, tcSerie) _
                        .SetDecimal(2, tnFolio) _
                        .ExecuteUpdate()

            ' Returns True whatever number of rows was removed, including none. Database errors
            ' come out as exceptions instead.
            Return True
        End Function


        Public Function DeleteByEmpresa(ByVal tnEmpresaID As Integer) As Boolean

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Removes the parts of every invoice of the company in a single statement.
            session.CreateSQLQuery("delete from facturadetparte where EmpresaID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .ExecuteUpdate()
            Return True
        End Function

    End Class
End Namespace
