Imports GarveTix.myShared.NH_DAL
Namespace DAL
''' <summary>Data Access class for Certificados</summary>
Public Class Certificados_DAL
    Inherits DAL_Generic

    ''' <summary>Necessary for generics</summary>
    Public Sub New()
        MyBase.new()
    End Sub

#Region "Custom Methods"
    ''' <summary>
    ''' Looks up one certificate by its two-part key, company plus CertID. UniqueResult yields
    ''' Nothing when no row matches and throws if more than one does. The untyped result is
    ''' converted to Certificados on return.
    ''' </summary>
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnCertID As Integer) As BOs.Certificados
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Return currentSession.CreateQuery("from Certificados Where EmpresaID=? and CertID=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnCertID).UniqueResult() 'Return the one created in the db
    End Function

    Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As System.Collections.Generic.List(Of BOs.Certificados)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False) 'begin the session on the database
        Dim toLs As System.Collections.Generic.List(Of BOs.Certificados) 'new list 
        ' Returns every certificate of the company in ascending CertID order, or an empty list
        ' when it has none. Unlike GetActivesByEmpresa, no date or status filter is applied.
        toLs = currentSession.CreateQuery("from Certificados where EmpresaID=? Order By CertID").SetInt32(0, tnEmpresaID).List(Of BOs.Certificados)() 'load the list of objects
        Return toLs
    End Function

    ''' <summary>Carga los certificados activos (a la fecha y status)</summary>
    Public Function GetActivesByEmpresa(ByVal tnEmpresaID As Integer) As System.Collections.Generic.List(Of BOs.Certificados)
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        Dim tcDateCompSql As String
        ' The date test is written per database server because the expression for today is passed
        ' through to the server. SQLite needs date(CURRENT_DATE,'localtime') for the local
        ' calendar day, SQL Server uses GETDATE(), and any other server type string falls back to
        ' plain CURRENT_DATE.
        Select Case myShared.NH_DAL.NHSessionManager.Instance.getDBServerType
            Case "SQLite"
                tcDateCompSql = "from Certificados where EmpresaID=? and VigenciaInicio <= date(CURRENT_DATE,'localtime') and VigenciaFin >= date(CURRENT_DATE,'localtime') and nStatus > 0 Order By CertID"
            Case "MS SQL Server"
                tcDateCompSql = "from Certificados where EmpresaID=? and VigenciaInicio <= CONVERT(datetime, GETDATE()) and VigenciaFin >= CONVERT(datetime, GETDATE()) and nStatus > 0 Order By CertID"
            Case Else 'MySQL
                tcDateCompSql = "from Certificados where EmpresaID=? and VigenciaInicio <= CURRENT_DATE and VigenciaFin >= CURRENT_DATE and nStatus > 0 Order By CertID"
        End Select

        ' Active means VigenciaInicio <= today <= VigenciaFin, both ends inclusive, and nStatus
        ' above zero. A certificate whose VigenciaFin is today is still returned, but one with
        ' nStatus 0 is not. Only EmpresaID is bound; the date comes from the server clock.
        Dim toLs As System.Collections.Generic.List(Of BOs.Certificados) = currentSession.CreateQuery(tcDateCompSql).SetInt32(0, tnEmpresaID).List(Of BOs.Certificados)()
        Return toLs
    End Function

    ''' <summary>Regresa el CertID mas pequeño; si no hay datos, regresa 0</summary> 
    Public Function GetFirstCertIDByEmpresaID(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        ' MIN over no rows gives a null result, which becomes the 0 returned below. For example,
        ' CertIDs 3, 5 and 9 give 3, and no certificates give 0.
        Dim loValue As Object = currentSession.CreateQuery("Select Min(f.CertID) from Certificados f Where f.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        If loValue IsNot Nothing Then
            Return CInt(loValue)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Regresa el ID mas grande; si no hay datos, regresa 0</summary>
    Public Function GetLastCertIDByEmpresaID(ByVal tnEmpresaID As Integer) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        ' Works like the first-ID lookup but with MAX: CertIDs 3, 5 and 9 give 9, and a company
        ' with no certificates gives 0.
        Dim loValue As Object = currentSession.CreateQuery("Select MAX(f.CertID) from Certificados f Where f.EmpresaID=?").SetInt32(0, tnEmpresaID).UniqueResult()
        If loValue IsNot Nothing Then
            Return CInt(loValue)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Regresa el siguiente ID; si no hay un siguiente, se regresa 0</summary>
    Public Function GetNextCertIDByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tnCertID As Decimal) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        ' Finds the smallest CertID strictly above the given one. With CertIDs 3, 5 and 9, passing
        ' 5 gives 9, while passing 9 finds nothing, so 0 comes back. The Decimal argument is bound
        ' with SetDecimal.
        Dim loValue As Object = currentSession.CreateQuery("Select MIN(f.CertID) from Certificados as f Where f.EmpresaID=? and f.CertID>?").SetInt32(0, tnEmpresaID).SetDecimal(1, tnCertID).UniqueResult()
        If loValue IsNot Nothing Then
            Return CInt(loValue)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Regresa el CertID previo; si no hay datos, regresa 0</summary>
    Public Function GetPreviousByEmpresaID(ByVal tnEmpresaID As Integer, ByVal tnCertID As Decimal) As Integer
        Dim currentSession As NHibernate.ISession = NHSessionManager.Instance.GetSession(False)
        ' Finds the largest CertID strictly below the given one. With CertIDs 3, 5 and 9, passing
        ' 5 gives 3 and passing 3 gives 0. Together with the first, last and next lookups, this
        ' lets a caller step through a company's certificates in CertID order.
        Dim loValue As Object = currentSession.CreateQuery("Select MAX(f.CertID) from Certificados as f Where f.EmpresaID=? and f.CertID<?").SetInt32(0, tnEmpresaID).SetDecimal(1, tnCertID).UniqueResult()
        If loValue IsNot Nothing Then
            Return CInt(loValue)
        Else
            Return 0
        End If
    End Function

#End Region

End Class
End Namespace
