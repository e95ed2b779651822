' Reads Folios_SinFolio ranges by key, by company or by serie. It also answers two questions about
' the Folios ranges of a serie: how many other ranges it has, and which comprobante modality it
' uses. All queries run HQL on the session from NHSessionManager and change nothing.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand
Imports System.Collections.Generic

Namespace DAL
    Public Class Folios_SinFolio_DAL
        Inherits DAL_Generic

        Public Enum eTipo_CFD
            Factura
            NotaCredito
            NotaDebito
        End Enum

        Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolioInicial As Decimal) As Folios_SinFolio

            Dim myFolios_SinFolio As Folios_SinFolio

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' UniqueResult gives Nothing when no row has this company, serie and starting folio.
            myFolios_SinFolio = session.CreateQuery("from Folios_SinFolio Where EmpresaID=? and Serie=? and FolioInicial=?") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .SetDecimal(2, tnFolioInicial) _
                               .UniqueResult()

            Return myFolios_SinFolio
        End Function

        Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Folios_SinFolio)

            Dim myFolios_SinFolios As List(Of Folios_SinFolio)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Ordered by serie and then starting folio, so the ranges of each serie come out
            ' together.
            myFolios_SinFolios = session.CreateQuery("from Folios_SinFolio where EmpresaID=? Order By Serie,FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .List(Of Folios_SinFolio)()

            Return myFolios_SinFolios
        End Function

        Public Function GetBySerie(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As List(Of Folios_SinFolio)

            Dim myFolios_SinFolios As List(Of Folios_SinFolio)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            myFolios_SinFolios = session.CreateQuery("from Folios_SinFolio where EmpresaID=? and Serie=? Order By FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .List(Of Folios_SinFolio)()

            Return myFolios_SinFolios
        End Function

        Public Function getCantRangosAdicionales(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                                 ByVal tnFolioInicial As Decimal) As Integer
            Dim lcSQL As String
            Dim lnResult As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Counts Folios rows, not Folios_SinFolio rows, of the serie other than the one
            ' starting at tnFolioInicial. With ranges starting at 1, 101 and 201, passing 101
            ' gives 2; a serie with only that range gives 0.
            lcSQL = "Select Count(*) from Folios as f where f.EmpresaID=? and f.Serie=? and FolioInicial<>?"
            lnResult = session.CreateQuery(lcSQL) _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .SetDecimal(2, tnFolioInicial) _
                               .UniqueResult()

            Return lnResult

        End Function

        Public Function getModalidadBySerie(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As Byte
            Dim lcSQL As String
            Dim loResult As Object

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' When one serie holds several modalities, the smallest is returned; rows with 1 and 2
            ' give 1.
            lcSQL = "Select min(f.ModalidadComprobante) from Folios as f where f.EmpresaID=? and f.Serie=?"

            loResult = session.CreateQuery(lcSQL) _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .UniqueResult()

            ' MIN over no rows yields null, so an unknown serie maps to 255, the value
            ' Folios_DAL.IncrementaFolioBySucursalID takes as no modality filter.
            If loResult Is Nothing Then
                loResult = 255
            End If

            Return CByte(loResult)

        End Function

    End Class
End Namespace
