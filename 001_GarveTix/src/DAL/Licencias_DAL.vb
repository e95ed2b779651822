' Reads Licencias rows by company and ID and lists them sorted by RFC, serie and starting folio.
' It also finds the highest LicenciaID of a company. Every query runs HQL on the shared session
' from NHSessionManager.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand
Imports System.Collections.Generic

Namespace DAL
    Public Class Licencias_DAL
        Inherits DAL_Generic

        Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnId As Integer) As Licencias

            Dim loLicencias As Licencias

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Company and LicenciaID form the key. With no match the result is Nothing.
            loLicencias = CType(session.CreateQuery("from Licencias Where EmpresaID=? and LicenciaID=?") _
                            .SetInt32(0, tnEmpresaID) _
                            .SetInt32(1, tnId) _
                            .UniqueResult(), Licencias)

            Return loLicencias
        End Function

        ''' <summary>
        ''' The function declares no return type, so callers receive the list as Object. It covers
        ''' every company.
        ''' </summary>
        Public Function GetAllLicencias()

            Dim loLicenciass As List(Of Licencias)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            loLicenciass = session.CreateQuery("from Licencias Order By RFC,Serie,FolioInicial") _
                            .List(Of Licencias)()

            Return loLicenciass
        End Function

        Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Licencias)

            Dim loLicencias As List(Of Licencias)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            loLicencias = session.CreateQuery("from Licencias where EmpresaID=? Order By RFC,Serie,FolioInicial") _
                            .SetInt32(0, tnEmpresaID) _
                            .List(Of Licencias)()

            Return loLicencias
        End Function

        Public Function GetLastIDByEmpresaID(ByVal tnEmpresaID As Integer) As Integer

            Dim loResult As Object
            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' MAX over a company with no licences returns null. That case is mapped to 0 below, so
            ' the result is never Nothing.
            loResult = session.CreateQuery("Select MAX(f.LicenciaID) from Licencias f Where f.EmpresaID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .UniqueResult()
            If loResult IsNot Nothing Then
                Return CInt(loResult)
            Else
                Return 0
            End If
        End Function

    End Class
End Namespace
