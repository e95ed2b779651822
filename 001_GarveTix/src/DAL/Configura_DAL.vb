' Stores and reads named settings at four scopes. Three scopes are Configura rows keyed by
' EmpresaID, SucursalID and Nombre, with 0 in the keys a scope does not use: general is (0, 0),
' company is (EmpresaID, 0) and branch is (EmpresaID, SucursalID). The fourth is a text file in
' this assembly's machine-wide isolated storage. Each database setter looks the row up with
' GetById, then either builds a new object and calls the inherited Save, or changes Valor on the
' loaded one and calls Update. Each getter reads only its own scope and never falls back to a
' wider one. Byte variants keep Base64 text in the same Valor field or file, so a value written by
' a Bytes setter must be read back by the matching Bytes getter.
Imports System.IO.IsolatedStorage
Imports System.IO
Imports NHibernate
Imports GarveTix.BOs
Imports GarveTix.myShared.NH_DAL

Namespace DAL
Public Class Configura_DAL
    Inherits DAL_Generic

    ''' <summary>
    ''' Prefix of every isolated-storage file name, so the setting named X lives in
    ''' Velnovia_MireRix_X.txt. Changing it leaves files written under the old prefix unread.
    ''' </summary>
    Const ISOLATED_STORAGE_APP_PREFIX = "Velnovia_MireRix_"

    ''' <summary>
    ''' Returns the one row that matches all three keys, or Nothing when there is none. UniqueResult
    ''' throws if more than one row matches, so the three keys must pick out a single row. The
    ''' setters call it with 0 for the keys they do not use.
    ''' </summary>
    Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String) As Configura
        Dim session As ISession = NHSessionManager.Instance.GetSession
        Return session.CreateQuery("from Configura Where EmpresaID=? and SucursalID=? and Nombre=?").SetInt32(0, tnEmpresaID).SetInt32(1, tnSucursalID).SetString(2, tcNombre).UniqueResult
    End Function
    ''' <summary>
    ''' Returns all rows of one company, both its company-wide rows (SucursalID 0) and its branch
    ''' rows. They are sorted by branch and then by name, so the SucursalID 0 rows come before rows
    ''' with positive branch IDs.
    ''' </summary>
    Public Function GetAllByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Configura)
        Dim session As ISession = NHSessionManager.Instance.GetSession

        Return session.CreateQuery("from Configura where EmpresaID=? Order By SucursalID,Nombre"). _
            SetInt32(0, tnEmpresaID). _
            List(Of Configura)()
    End Function
    ''' <summary>
    ''' Writes or replaces the general-scope value under the key (0, 0, tcNombre). The flag records
    ''' whether the object was created here, because a new object needs Save and an object loaded by
    ''' GetById needs Update.
    ''' </summary>
    Public Sub setParametroNivelGeneral(ByVal tcNombre As String, ByVal tcValor As String)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(0, 0, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = 0
            lBO.SucursalID = 0
            lBO.Nombre = tcNombre
        End If
        lBO.Valor = tcValor
        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If

    End Sub
    ''' <summary>
    ''' Same write-or-replace as the general setter, with SucursalID fixed at 0. A company ID of 0
    ''' therefore writes the same row as setParametroNivelGeneral.
    ''' </summary>
    Public Sub setParametroNivelEmpresa(ByVal tnEmpresaID As Integer, ByVal tcNombre As String, ByVal tcValor As String)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(tnEmpresaID, 0, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = tnEmpresaID
            lBO.SucursalID = 0
            lBO.Nombre = tcNombre
        End If
        lBO.Valor = tcValor
        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If

    End Sub

    ''' <summary>
    ''' Branch-scope write-or-replace. All scopes share one table and one key, so SucursalID 0 here
    ''' writes the company-scope row and two zero IDs write the general row.
    ''' </summary>
    Public Sub setParametroNivelSucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String, ByVal tcValor As String)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(tnEmpresaID, tnSucursalID, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = tnEmpresaID
            lBO.SucursalID = tnSucursalID
            lBO.Nombre = tcNombre
        End If
        lBO.Valor = tcValor
        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If
    End Sub
    ''' <summary>
    ''' Writes the value to a file on this computer instead of the database. FileMode.Create
    ''' truncates any existing file, so each call replaces the previous value completely.
    ''' </summary>
    Public Sub setParametroNivelEstaComputadora(ByVal tcNombre As String, ByVal tcValor As String)
        Dim lcFilename As String = ISOLATED_STORAGE_APP_PREFIX & tcNombre & ".txt"
        ' The machine store for this assembly is shared by every user account on the computer, not
        ' kept per user.
        Dim lISF As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForAssembly()
        Dim lISFS As IsolatedStorageFileStream = New IsolatedStorageFileStream(lcFilename, FileMode.Create, lISF)
        Dim lSW As StreamWriter = New StreamWriter(lISFS)

        lSW.Write(tcValor)
        ' Closing the writer flushes its buffered text into the file before the stream is closed.
        lSW.Close()
        lISFS.Close()
        lISF.Close()
    End Sub
    ''' <summary>
    ''' Binary form of the general setter; for example, the bytes 1, 2, 3 are stored as "AQID". A
    ''' Nothing array makes Convert.ToBase64String throw before anything reaches the session.
    ''' </summary>
    Public Sub setParametroNivelGeneralBytes(ByVal tcNombre As String, ByVal tabValor() As Byte)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(0, 0, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = 0
            lBO.SucursalID = 0
            lBO.Nombre = tcNombre
        End If
        'Convert the Byte array to base64String and pass it to the property
        lBO.Valor = Convert.ToBase64String(tabValor)
        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If

    End Sub
    ''' <summary>
    ''' Company-scope binary setter, with SucursalID fixed at 0 as in setParametroNivelEmpresa.
    ''' </summary>
    Public Sub setParametroNivelEmpresaBytes(ByVal tnEmpresaID As Integer, ByVal tcNombre As String, ByVal tabValor() As Byte)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(tnEmpresaID, 0, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = tnEmpresaID
            lBO.SucursalID = 0
            lBO.Nombre = tcNombre
        End If
        'Convert the Byte array to base64String and pass it to the property
        lBO.Valor = Convert.ToBase64String(tabValor)
        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If

    End Sub

    ''' <summary>
    ''' Branch-scope binary setter; it uses the same key rules as setParametroNivelSucursal.
    ''' </summary>
    Public Sub setParametroNivelSucursalBytes(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String, ByVal tabValor() As Byte)
        Dim lnewBO As Boolean = False
        Dim lBO As Configura = GetById(tnEmpresaID, tnSucursalID, tcNombre)

        If lBO Is Nothing Then
            lnewBO = True
            lBO = New Configura()
            lBO.EmpresaID = tnEmpresaID
            lBO.SucursalID = tnSucursalID
            lBO.Nombre = tcNombre
        End If
        'Convert the Byte array to base64String and pass it to the property
        lBO.Valor = Convert.ToBase64String(tabValor)

        If lnewBO Then
            Save(lBO)
        Else
            Update(lBO)
        End If
    End Sub
    ''' <summary>
    ''' The file holds Base64 text, so reading it with getParametroNivelEstaComputadora returns that
    ''' text rather than the original bytes.
    ''' </summary>
    Public Sub setParametroNivelEstaComputadoraBytes(ByVal tcNombre As String, ByVal tabValor() As Byte)
        Dim lcFilename As String = ISOLATED_STORAGE_APP_PREFIX & tcNombre & ".txt"
        Dim lISF As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForAssembly()
        Dim lISFS As IsolatedStorageFileStream = New IsolatedStorageFileStream(lcFilename, FileMode.Create, lISF)
        Dim lSW As StreamWriter = New StreamWriter(lISFS)

        lSW.Write(Convert.ToBase64String(tabValor))
        lSW.Close()
        lISFS.Close()
        lISF.Close()
    End Sub

    ''' <summary>
    ''' Reads only the general row. When no row matches, the result is the empty string, so a caller
    ''' cannot tell a missing setting from one stored as empty.
    ''' </summary>
    Public Function getParametroNivelGeneral(ByVal tcNombre As String) As String
        Dim lcHQL As String
        Dim lcValor As String = ""
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession

        lcHQL = "from Configura where EmpresaID=0 and SucursalID=0 and Nombre=?"

        loBO = session.CreateQuery(lcHQL). _
                                        SetString(0, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            lcValor = loBO.Valor
        End If

        Return lcValor

    End Function
    ''' <summary>
    ''' Reads only the company's row with SucursalID 0. If the company has no such row, the result
    ''' is empty; the general row is not consulted.
    ''' </summary>
    Public Function getParametroNivelEmpresa(ByVal tnEmpresaID As Integer, ByVal tcNombre As String) As String
        Dim lcHQL As String
        Dim lcValor As String = ""
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession


        lcHQL = "from Configura where EmpresaID=? and SucursalID=0 and Nombre=?"

        loBO = session.CreateQuery(lcHQL). _
                                        SetInt32(0, tnEmpresaID). _
                                        SetString(1, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            lcValor = loBO.Valor
        End If

        Return lcValor

    End Function
    ''' <summary>
    ''' Reads the exact branch row only, with no fallback to the company or general scope.
    ''' </summary>
    Public Function getParametroNivelSucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String) As String
        Dim lcHQL As String
        Dim lcValor As String = ""
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession


        lcHQL = "from Configura where EmpresaID=? and SucursalID=? and Nombre=?"
        loBO = session.CreateQuery(lcHQL). _
                                        SetInt32(0, tnEmpresaID). _
                                        SetInt32(1, tnSucursalID). _
                                        SetString(2, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            lcValor = loBO.Valor
        End If

        Return lcValor

    End Function

    ''' <summary>
    ''' GetFileNames serves as an existence test, with the file name used as the search pattern. An
    ''' empty result means the setting was never written on this machine, and the method then
    ''' returns the empty string.
    ''' </summary>
    Public Function getParametroNivelEstaComputadora(ByVal tcNombre As String) As String
        Dim laFilenames() As String
        Dim lcFilename As String
        Dim lcValor As String = ""

        lcFilename = ISOLATED_STORAGE_APP_PREFIX & tcNombre & ".txt"

        Dim lISF As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForAssembly()
        laFilenames = lISF.GetFileNames(lcFilename)
        If laFilenames.Count > 0 Then
            Dim lISFS As IsolatedStorageFileStream = New IsolatedStorageFileStream(lcFilename, FileMode.Open, lISF)
            Dim lSR As StreamReader = New StreamReader(lISFS)
            lcValor = lSR.ReadToEnd()
            lSR.Close()
            lISFS.Close()
        Else
            lcValor = ""
        End If
        lISF.Close()
        Return lcValor
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty array, when no row exists. A stored Valor that is not valid
    ''' Base64 makes FromBase64String throw.
    ''' </summary>
    Public Function getParametroNivelGeneralBytes(ByVal tcNombre As String) As Byte()
        Dim lcHQL As String
        Dim labValor() As Byte = Nothing
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession

        lcHQL = "from Configura where EmpresaID=0 and SucursalID=0 and Nombre=?"

        loBO = session.CreateQuery(lcHQL). _
                                        SetString(0, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            labValor = Convert.FromBase64String(loBO.Valor)
        End If

        Return labValor

    End Function
    ''' <summary>
    ''' Company-scope binary getter; it returns Nothing when the row is missing, as the general one
    ''' does.
    ''' </summary>
    Public Function getParametroNivelEmpresaBytes(ByVal tnEmpresaID As Integer, ByVal tcNombre As String) As Byte()
        Dim lcHQL As String
        Dim labValor() As Byte = Nothing
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession


        lcHQL = "from Configura where EmpresaID=? and SucursalID=0 and Nombre=?"

        loBO = session.CreateQuery(lcHQL). _
                                        SetInt32(0, tnEmpresaID). _
                                        SetString(1, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            labValor = Convert.FromBase64String(loBO.Valor)
        End If

        Return labValor

    End Function
    ''' <summary>
    ''' Branch-scope binary getter that decodes the exact branch row only.
    ''' </summary>
    Public Function getParametroNivelSucursalBytes(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, ByVal tcNombre As String) As Byte()
        Dim lcHQL As String
        Dim labValor() As Byte = Nothing
        Dim loBO As Configura

        Dim session As ISession = NHSessionManager.Instance.GetSession


        lcHQL = "from Configura where EmpresaID=? and SucursalID=? and Nombre=?"
        loBO = session.CreateQuery(lcHQL). _
                                        SetInt32(0, tnEmpresaID). _
                                        SetInt32(1, tnSucursalID). _
                                        SetString(2, tcNombre). _
                                        UniqueResult(Of Configura)()

        If Not loBO Is Nothing Then
            labValor = Convert.FromBase64String(loBO.Valor)
        End If

        Return labValor

    End Function
    ''' <summary>
    ''' Unlike the database binary getters, a missing file gives an empty array rather than Nothing.
    ''' </summary>
    Public Function getParametroNivelEstaComputadoraBytes(ByVal tcNombre As String) As Byte()
        Dim labValor() As Byte = {}
        ' A VB upper bound of 3145728 gives 3,145,729 chars. ReadBlock fills at most 3,145,728 of
        ' them; a longer file is read to its end after them.
        Dim lcBuffer(3145728) As Char
        Dim laFilenames() As String
        Dim lcFilename As String = ISOLATED_STORAGE_APP_PREFIX & tcNombre & ".txt"

        Dim lISF As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForAssembly()
        laFilenames = lISF.GetFileNames(lcFilename)
        If laFilenames.Count > 0 Then
            Dim lnCount As Integer
            Dim lISFS As IsolatedStorageFileStream = New IsolatedStorageFileStream(lcFilename, FileMode.Open, lISF)
            Dim lSR As StreamReader = New StreamReader(lISFS)
            ' ReadBlock returns how many characters it actually read, so only that many are taken
            ' from the buffer. An empty file gives 0, and decoding the empty text yields an empty
            ' array.
            lnCount = lSR.ReadBlock(lcBuffer, 0, 3145728)
            labValor = Convert.FromBase64String(New String(lcBuffer, 0, lnCount) & lSR.ReadToEnd())
            lSR.Close()
            lISFS.Close()
        End If
        lISF.Close()

        Return labValor
    End Function
End Class
End Namespace
