Imports System.Collections.Generic

Imports GarveTix.BOs

Imports GarveTix.myShared.NH_DAL

Namespace DAL
''' <summary>
''' Reads, checks and deletes the part rows of a folio's invoice lines through NHibernate. Each
''' method takes its session from NHSessionManager.Instance.GetSession(False) and binds the key
''' values to positional parameters in a fixed order: EmpresaID, SucursalID, Folio, then Renglon and
''' ParteID where used. The queries use HQL on the mapped PFacturaDetParte entity, except the
''' delete, which runs SQL against the pfacturadetparte table.
''' </summary>
Public Class PFacturaDetParte_DAL
    Inherits DAL_Generic

#Region "Consultas"

    ''' <summary>
    ''' Returns Nothing when the part is absent and throws if more than one row matches.
    ''' GetByParteID runs the same query.
    ''' </summary>
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer, ByVal tcParteID As String) As PFacturaDetParte
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Indexes 0 to 4 must follow the order of the ? placeholders. UniqueResult returns an
        ' untyped object, which is converted to PFacturaDetParte on return.
        Return session.CreateQuery("from PFacturaDetParte Where EmpresaID=? and SucursalID=? and Folio=? and Renglon=? and ParteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).SetString(4, tcParteID).UniqueResult()
    End Function

    ''' <summary>
    ''' Parts of one line, ordered by ParteID.
    ''' </summary>
    Public Function GetByRenglon(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer) As List(Of PFacturaDetParte)
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' Without ParteID the filter matches every part of the line, so the list is empty when the
        ' line has none.
        Return session.CreateQuery("from PFacturaDetParte Where EmpresaID=? and SucursalID=? and Folio=? and Renglon=? Order By ParteID").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).List(Of PFacturaDetParte)()
    End Function

    Public Function GetByParteID(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer, ByVal tcParteID As String) As PFacturaDetParte
        Dim sesion = NHSessionManager.Instance.GetSession(False)

        Return sesion.CreateQuery("from PFacturaDetParte where EmpresaID=? and SucursalID=? and Folio=? and Renglon=? and  ParteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).SetString(4, tcParteID).UniqueResult()
    End Function

    ''' <summary>
    ''' Deletes the parts of every line in the folio, with no Renglon filter. Any exception becomes
    ''' False.
    ''' </summary>
    Public Function DeleteByID(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal) As Boolean
        Dim session = NHSessionManager.Instance.GetSession(False)

        Try
            ' The delete runs as SQL rather than HQL, so no entities are loaded. The row count
            ' from ExecuteUpdate is discarded, so deleting zero rows still returns True.
            session.CreateSQLQuery("Delete from pfacturadetparte Where EmpresaID=? and SucursalID=? and Folio=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).ExecuteUpdate()
        Catch ex As Exception
            ' The exception is not rethrown, so callers get only False and none of its detail.
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Existence check by count, so no entity is loaded.
    ''' </summary>
    Public Function ExisteByClave(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tnFolio As Decimal, ByVal tnRenglon As Integer, ByVal tcParteID As String) As Boolean
        Dim nRetVal As Integer = 0
        Dim session = NHSessionManager.Instance.GetSession(False)

        ' UniqueResult returns the count as an object, which is converted to Integer on
        ' assignment.
        nRetVal = session.CreateQuery("Select Count(fd.Folio) from PFacturaDetParte as fd Where fd.EmpresaID=? and fd.SucursalID=? and fd.Folio=? and fd.Renglon=? and fd.ParteID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetDecimal(2, tnFolio).SetInt32(3, tnRenglon).SetString(4, tcParteID).UniqueResult()

        ' Any count above zero means the key exists. Two matching rows also give True.
        If nRetVal > 0 Then
            Return True
        End If

        Return False
    End Function

#End Region

End Class
End Namespace
