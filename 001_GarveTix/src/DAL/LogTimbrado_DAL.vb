' Read-only NHibernate lookups for LogTimbrado entries. There is a primary-key fetch and lists
' filtered by company, series and folio, optionally narrowed by result type, plus an unfiltered
' list. Every list is sorted by FechaHora. Each method takes its session from NHSessionManager and
' runs a single query.
Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class LogTimbrado_DAL
    Inherits DAL_Generic

#Region "Consultas"

    ''' <summary>
    ''' session.Get returns Nothing when no row has this id.
    ''' </summary>
    Public Function GetById(ByVal tnId As Integer) As LogTimbrado
        Dim session = NHSessionManager.Instance.GetSession(False)

        Return session.Get(GetType(LogTimbrado), tnId)
    End Function

    Public Function getByEmpresaSerieYFolio(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal) As List(Of LogTimbrado)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of LogTimbrado)

        ' Positional ? markers are bound by zero-based index, so the Set calls must follow the
        ' order of the markers. No ordering direction is given, so rows come oldest FechaHora
        ' first.
        categoria = sesion.CreateQuery("from LogTimbrado Where EmpresaID=? and Serie=? and Folio=? Order By FechaHora").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).List(Of LogTimbrado)()

        Return categoria
    End Function

    Public Function getByEmpresaSerieFolioYTipoResultado(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolio As Decimal, tnTipoResultado As Byte) As List(Of LogTimbrado)
        Dim sesion = NHSessionManager.Instance.GetSession(False)
        Dim categoria As List(Of LogTimbrado)

        ' The result type is bound as a Byte. For example, 2 keeps only rows whose TipoResultado
        ' is 2.
        categoria = sesion.CreateQuery("from LogTimbrado Where EmpresaID=? and Serie=? and Folio=? and TipoResultado=? Order By FechaHora").SetInt32(0, tnEmpresaID).SetString(1, tcSerie).SetDecimal(2, tnFolio).SetByte(3, tnTipoResultado).List(Of LogTimbrado)()

        Return categoria
    End Function

    ''' <summary>
    ''' No filter is applied, so this returns every log row for every company.
    ''' </summary>
    Public Function GetAllOrdered() As IList(Of LogTimbrado)
        Dim session = NHSessionManager.Instance.GetSession(False)

        Return session.CreateQuery("from LogTimbrado order by FechaHora").List(Of LogTimbrado)()
    End Function

#End Region

End Class
End Namespace
