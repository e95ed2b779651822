' Manages folio ranges per company and serie and hands out the next document number from them.
' IncrementaFolioBySucursalID picks the serie set on the branch for the document type, or the
' first active range when that serie is "*". It then hands over to IncrementaFolioBySerie, which
' bumps SiguienteFolio in the database and rereads the row to learn the number taken, its approval
' data and the server time. A range is active when nStatus>0 and SiguienteFolio<=FolioFinal, the
' filter shared by the getActive queries and the increment. The Verifica functions use Factura_DAL
' to check that a new or edited range does not collide with other ranges or leave issued invoices
' uncovered.
Imports GarveTix.myShared.NH_DAL
Imports GarveTix.BOs
Imports NHibernate
Imports NHibernate.Criterion
Imports NHibernate.SqlCommand
Imports System.Collections.Generic

Namespace DAL
    Public Class Folios_DAL
        Inherits DAL_Generic

        ''' <summary>
        ''' Chooses which serie field of the branch IncrementaFolioBySucursalID reads.
        ''' </summary>
        Public Enum eTipo_CFD
            Factura
            NotaCredito
            NotaDebito
        End Enum

        ''' <summary>
        ''' The members have values 0 to 4 and are passed as a Byte to getActiveByEmpresaYModalidad.
        ''' The value 255, which no member uses, means no modality filter.
        ''' </summary>
        Public Enum ModalidadComprobante
            CFD
            CFDI
            Remision
            ImpresorAutorizado
            ImpresionCodigoBarras
        End Enum


        Public Function GetById(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, ByVal tnFolioInicial As Decimal) As Folios

            Dim myFolios As Folios

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' UniqueResult gives Nothing when no range starts at tnFolioInicial, and NHibernate
            ' throws if several rows match the key.
            myFolios = session.CreateQuery("from Folios Where EmpresaID=? and Serie=? and FolioInicial=?") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .SetDecimal(2, tnFolioInicial) _
                               .UniqueResult()

            Return myFolios
        End Function

        Public Function GetByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Folios)

            Dim myFoliosColl As List(Of Folios)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Returns every range of the company, including exhausted and inactive ones, ordered
            ' by serie and then starting folio.
            myFoliosColl = session.CreateQuery("from Folios where EmpresaID=? Order By Serie,FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .List(Of Folios)()

            Return myFoliosColl
        End Function

        Public Function getActiveByEmpresa(ByVal tnEmpresaID As Integer) As List(Of Folios)

            Dim myFoliosColl As List(Of Folios)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Keeps only ranges with a folio left. With FolioFinal 100, a range at SiguienteFolio
            ' 100 stays and one at 101 drops out. The Serie, FolioInicial order decides which
            ' range a "*" serie ends up using.
            myFoliosColl = session.CreateQuery("from Folios where EmpresaID=? and nStatus>0 and SiguienteFolio<=FolioFinal Order By Serie,FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .List(Of Folios)()

            Return myFoliosColl
        End Function

        Public Function getActiveByEmpresaYModalidad(ByVal tnEmpresaID As Integer, ByVal tnModalidadComprobante As Byte) As List(Of Folios)

            Dim myFoliosColl As List(Of Folios)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Same filter and order as getActiveByEmpresa, narrowed to one ModalidadComprobante
            ' value.
            myFoliosColl = session.CreateQuery("from Folios where EmpresaID=? and ModalidadComprobante=? and nStatus>0 and SiguienteFolio<=FolioFinal Order By Serie,FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetByte(1, tnModalidadComprobante) _
                               .List(Of Folios)()

            Return myFoliosColl
        End Function

        Public Function GetBySerie(ByVal tnEmpresaID As Integer, ByVal tcSerie As String) As List(Of Folios)

            Dim myFoliosColl As List(Of Folios)

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Returns all ranges of one serie, active or not, in starting-folio order.
            myFoliosColl = session.CreateQuery("from Folios where EmpresaID=? and Serie=? Order By FolioInicial") _
                               .SetInt32(0, tnEmpresaID) _
                               .SetString(1, tcSerie) _
                               .List(Of Folios)()

            Return myFoliosColl

        End Function

        ''' <summary>
        ''' Counts ranges of the serie that overlap the given range. Example: existing 1-100 and
        ''' new 50-150 gives 1, because 50 lies inside 1-100; so does 0-150, which encloses it.
        ''' </summary>
        Public Function VerificaFolios(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                       ByVal tnFolioInicial As Decimal, ByVal tnFolioFinal As Decimal) As Integer

            Dim lcSQL As String
            Dim lnRegistros As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)


            ' Both bounds are inclusive, so ranges that only touch also count: existing 1-100
            ' against a new 100-150 gives 1. When an existing range is rechecked, its own row
            ' matches as well, so 1-100 checked against itself gives 1.
            lcSQL = "Select count(f.Serie) from Folios as f where f.EmpresaID=? and f.Serie=? and (" + _
                    "? <= f.FolioFinal and " + _
                    "? >= f.FolioInicial) "
            ' UniqueResult returns an Object, which is converted implicitly to Integer on
            ' assignment.
            lnRegistros = session.CreateQuery(lcSQL) _
                .SetInt32(0, tnEmpresaID) _
                .SetString(1, tcSerie) _
                .SetDecimal(2, tnFolioInicial) _
                .SetDecimal(3, tnFolioFinal) _
                .UniqueResult()

            Return lnRegistros

        End Function


        ''' <summary>
        ''' Asks Factura_DAL how many invoices of tcAntSerie fall between the two folios. The count
        ''' comes back through tnCantDescobijados, and the result is True when it is above zero. The
        ''' logic is the same as in VerificaDescobijoFoliosEnRango.
        ''' </summary>
        Public Function VerificaDescobijoFoliosBySerie(ByVal tnEmpresaID As Integer, ByVal tcAntSerie As String, _
                                                       ByVal tnFolioInicial As Decimal, ByVal tnFolioFinal As Decimal, _
                                                       ByRef tnCantDescobijados As Integer) As Boolean

            Dim llResultado As Boolean = False
            Dim loFactura_DAL As Factura_DAL

            loFactura_DAL = New Factura_DAL

            tnCantDescobijados = loFactura_DAL.GetCantFoliosInRango(tnEmpresaID, tcAntSerie, tnFolioInicial, tnFolioFinal)

            If tnCantDescobijados > 0 Then
                llResultado = True
            Else
                llResultado = False
            End If

            Return llResultado

        End Function

        ''' <summary>
        ''' Reports whether any invoice of tcSerie already uses a folio between tnFolioInicial and
        ''' tnFolioFinal. The count comes back through tnCantDescobijados.
        ''' </summary>
        Public Function VerificaDescobijoFoliosEnRango(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                                       ByVal tnFolioInicial As Decimal, ByVal tnFolioFinal As Decimal, _
                                                       ByRef tnCantDescobijados As Integer) As Boolean

            Dim llResultado As Boolean = False
            Dim loFactura_DAL As Factura_DAL

            loFactura_DAL = New Factura_DAL

            tnCantDescobijados = loFactura_DAL.GetCantFoliosInRango(tnEmpresaID, tcSerie, tnFolioInicial, tnFolioFinal)

            If tnCantDescobijados > 0 Then
                llResultado = True
            Else
                llResultado = False
            End If

            Return llResultado

        End Function

        ''' <summary>
        ''' Counts the invoices issued under the old range that the new range would no longer cover.
        ''' Example: old 1-100, new 1-50 and invoices 10, 60 and 70 give True with
        ''' tnCantDescobijados 2, since 10 stays covered.
        ''' </summary>
        Public Function VerificaDescobijoFoliosEnNuevoRango(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                                       ByVal tnAnteriorFolioInicial As Decimal, ByVal tnAnteriorFolioFinal As Decimal, _
                                                       ByVal tnNewFolioInicial As Decimal, ByVal tnNewFolioFinal As Decimal, _
                                                       ByRef tnCantDescobijados As Integer) As Boolean

            Dim llResultado As Boolean = False
            Dim loFactura_DAL As Factura_DAL
            Dim loFacturas As List(Of Factura)

            loFactura_DAL = New Factura_DAL

            ' Reset first, so the ByRef count is 0 on the path with no invoices, where the loop
            ' never runs.
            tnCantDescobijados = 0

            ' Determina si existen folios descobijados
            loFacturas = loFactura_DAL.VerificaFoliosInRango( _
                tnEmpresaID, tcSerie, tnAnteriorFolioInicial, tnAnteriorFolioFinal)

            If loFacturas.Count > 0 Then
                ' si hay folios verifico si estan dentro del rango
                For Each loFactura As Factura In loFacturas
                    ' Either end can uncover an invoice: narrowing to 20-100 leaves folio 10 out,
                    ' just as narrowing to 1-50 leaves 60 out.
                    If loFactura.Folio < tnNewFolioInicial OrElse _
                            loFactura.Folio > tnNewFolioFinal Then
                        llResultado = True
                        tnCantDescobijados = tnCantDescobijados + 1
                    End If
                Next
            Else
                llResultado = False
            End If

            Return llResultado

        End Function

        ''' <summary>
        ''' Returns the folio issued, or 0 with a message appended to tcError. tcSerie receives the
        ''' serie actually used, which differs from the branch setting when that setting is "*".
        ''' tnModalidadComprobante defaults to 255, meaning no modality filter; it is ByRef but only
        ''' read here.
        ''' </summary>
        Public Function IncrementaFolioBySucursalID(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer, _
                                                    ByVal tnTipoDocto As eTipo_CFD, ByRef tcSerie As String, _
                                                    ByRef tnNumeroAprobacion As Decimal, ByRef tnAnoAprobacion As Short, _
                                                    ByRef tcError As String, ByRef tdFechaServer As Date, _
                                                    Optional ByRef tnModalidadComprobante As Byte = 255) As Decimal

            Dim lcSerie As String
            Dim loFolioColl As List(Of Folios)

            ' Busco la serie de Folios a utilizar
            lcSerie = ""


            Dim loSucursal_DAL As New Sucursal_DAL
            Dim loSucursal As Sucursal

            ' When no branch matches the company and branch ID, no serie is chosen and the
            ' function returns 0.
            loSucursal = loSucursal_DAL.GetById(tnEmpresaID, tnSucursalID)

            If Not loSucursal Is Nothing Then
                Select Case tnTipoDocto
                    Case Folios_DAL.eTipo_CFD.Factura
                        lcSerie = loSucursal.SerieFactura
                    Case Folios_DAL.eTipo_CFD.NotaCredito
                        lcSerie = loSucursal.SerieNotaCredito
                    Case Folios_DAL.eTipo_CFD.NotaDebito
                        lcSerie = loSucursal.SerieNotaDebito
                    Case Else
                        tcError = tcError + "Tipo de Operación inválido" & vbCrLf
                End Select

                ' Elimino información de control que pudiera traer la serie
                lcSerie = lcSerie.Split(New Char() {","c}, 2)(0)
                ' The split above keeps only the text before the first comma, so "A,extra" becomes
                ' "A" and a value with no comma stays whole. After trimming, "*" lets any active
                ' range of the company be used.
                If lcSerie.Trim = "*" Then
                    ' La serie está de forma Genérica, entonces cualquier serie puede funcionar.
                    ' Busco la primera que se encuentre activa en donde el Siguiente Folio se encuentre
                    ' dentro del rango

                    If tnModalidadComprobante = 255 Then
                        ' With the default 255 no modality filter applies; any other value limits
                        ' the choice to ranges of that ModalidadComprobante.
                        loFolioColl = getActiveByEmpresa(tnEmpresaID)
                    Else
                        loFolioColl = getActiveByEmpresaYModalidad(tnEmpresaID, tnModalidadComprobante)
                    End If

                    If loFolioColl.Count > 0 Then
                        ' The first range in Serie, FolioInicial order wins. With active series
                        ' "A" and "B", folios come from "A" for as long as it stays active.
                        lcSerie = loFolioColl(0).Serie
                    Else
                        tcError = tcError & "No existen series activas para la sucursal [" & CStr(tnSucursalID) & _
                                  "] de la empresa [" & tnEmpresaID.ToString & "]. Modalidad:[" & _
                                  tnModalidadComprobante & "]"
                        Return 0
                    End If
                End If
            Else
                tcError = tcError & "No existe la sucursal [" & CStr(tnSucursalID) & _
                          "] de la empresa [" & tnEmpresaID.ToString & "]"
                Return 0
            End If

            ' Set before the increment, so the caller gets the serie even when
            ' IncrementaFolioBySerie then fails.
            tcSerie = lcSerie

            Return IncrementaFolioBySerie(tnEmpresaID, lcSerie, tnNumeroAprobacion, tnAnoAprobacion, tcError, tdFechaServer)

        End Function

        ''' <summary>
        ''' Takes the next folio from the lowest active range of the serie and returns it, or 0 with
        ''' the reason appended to tcError. tnNumeroAprobacion and tnAnoAprobacion receive that
        ''' range's approval data, and tdFechaServer the database server's current time.
        ''' </summary>
        Public Function IncrementaFolioBySerie(ByVal tnEmpresaID As Integer, ByVal tcSerie As String, _
                                       ByRef tnNumeroAprobacion As Decimal, ByRef tnAnoAprobacion As Short, _
                                       ByRef tcError As String, ByRef tdFechaServer As Date) As Decimal

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)
            Dim lnFolio As Decimal
            Dim loFolios As List(Of Folios)
            Dim lnFolioID As Decimal
            Dim lcDBServerType As String
            Dim loFechaServer As Object

            lnFolio = 0D

            ' Asegurando que no encuentro cosas raras en la Session
            session.Flush()
            session.Clear()

            ' Zeroed first, so each early exit below leaves them at 0.
            tnNumeroAprobacion = 0
            tnAnoAprobacion = 0

            Try

                Using oTransaction As New TransactionBlock

                    ' Uses the same active filter as getActiveByEmpresa, limited to one serie and
                    ' ordered by FolioInicial only.
                    loFolios = session.CreateQuery("from Folios where EmpresaID=? and Serie=? and SiguienteFolio<=FolioFinal and nStatus>0 Order By FolioInicial") _
                            .SetInt32(0, tnEmpresaID) _
                            .SetString(1, tcSerie) _
                            .List(Of Folios)()

                    If loFolios.Count > 0 Then
                        ' The lowest range with folios left is used. Its FolioInicial, together
                        ' with company and serie, identifies the row for the update and the
                        ' reread.
                        lnFolioID = loFolios(0).FolioInicial
                    Else
                        tcError = tcError & "Se presentó un problema al intentar incrementar un folio: " & _
                                  "No existen folios activos para la serie [" & tcSerie & "]."
                        ' Assigning to the function name sets the value that Exit Function
                        ' returns. The Using block is left here without IsValid being set.
                        IncrementaFolioBySerie = 0
                        Exit Function

                    End If

                    ' Libero la condicion de lectura
                    For Each loFolios1 As Folios In loFolios
                        ' Evicting lets the reread below build fresh objects from the updated row.
                        ' Otherwise NHibernate would hand back the instances already in the
                        ' session, still holding the old SiguienteFolio.
                        session.Evict(loFolios1)
                    Next

                    ' The +1 is done in SQL rather than on the object, so the database applies it
                    ' to whatever value the row holds at that moment.
                    session.CreateSQLQuery("Update folios Set SiguienteFolio=SiguienteFolio+1 where EmpresaID=? and Serie=? and FolioInicial=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetString(1, tcSerie) _
                        .SetDecimal(2, lnFolioID) _
                        .ExecuteUpdate()

                    ' Obtengo el NumeroAprobacion y AnoAprobacion
                    loFolios = session.CreateQuery("from Folios where EmpresaID=? and Serie=? and FolioInicial=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetString(1, tcSerie) _
                        .SetDecimal(2, lnFolioID) _
                        .List(Of Folios)()

                    If loFolios.Count > 0 Then
                        ' The update moved SiguienteFolio past the number taken, so one less is
                        ' the folio issued. If it was 42 before, the row now holds 43 and 42 is
                        ' returned.
                        lnFolio = loFolios(0).SiguienteFolio - 1

                        ' Verificando si el Siguiente folio está dentro del rango
                        If lnFolio >= loFolios(0).FolioInicial And lnFolio <= loFolios(0).FolioFinal Then

                            tnNumeroAprobacion = loFolios(0).NumeroAprobacion
                            tnAnoAprobacion = loFolios(0).AnoAprobacion

                            ' SQLite's CURRENT_TIMESTAMP is UTC, so it is converted to local time
                            ' there. Other servers' CURRENT_TIMESTAMP is taken as returned.
                            lcDBServerType = NHSessionManager.Instance.getDBServerType()
                            If lcDBServerType = "SQLite" Then
                                loFechaServer = session.CreateSQLQuery("Select datetime(CURRENT_TIMESTAMP,'localtime') as FechaServer") _
                                    .AddScalar("FechaServer", NHibernateUtil.DateTime) _
                                    .UniqueResult(Of Date)()
                            Else
                                loFechaServer = session.CreateSQLQuery("Select CURRENT_TIMESTAMP as FechaServer") _
                                    .AddScalar("FechaServer", NHibernateUtil.DateTime) _
                                    .UniqueResult(Of Date)()
                            End If
                            If Not loFechaServer Is Nothing Then
                                tdFechaServer = CType(loFechaServer, Date)
                            Else
                                tdFechaServer = Nothing
                            End If

                            ' Set only here, after the folio, approval data and server date are
                            ' all in hand. Every earlier exit leaves the block without it.
                            oTransaction.IsValid = True
                        Else
                            tcError = tcError & "Se presentó un problema al intentar incrementar un folio: " & _
                                      "Se intentó asignar un folio fuera del rango permitido [" & tcSerie & "]."
                            IncrementaFolioBySerie = 0
                            Exit Function
                        End If


                    Else
                        tcError = tcError & "Se presentó un problema al intentar incrementar un folio (1): " & _
                                  "No existe la serie [" & tcSerie & "]."
                        IncrementaFolioBySerie = 0
                        Exit Function
                    End If

                    ' Libero la condicion de lectura
                    For Each loFolios1 As Folios In loFolios
                        ' Evicted again so later calls on the same session do not get this
                        ' instance back from the cache.
                        session.Evict(loFolios1)
                    Next

                End Using

            Catch ex As Exception
                tcError = tcError & "Se presentó un problema al intentar incrementar un folio :" & vbCrLf & _
                          myUtil.GetExceptionMessage(ex)
                ' The increment was rolled back, so neither the folio nor its approval is issued.
                lnFolio = 0
                tnNumeroAprobacion = 0
                tnAnoAprobacion = 0
                ' CloseSession, inherited from DAL_Generic, runs only on this exception path.
                CloseSession()
            End Try

            Return lnFolio

        End Function

        Public Function GetCountFacturasByEmpresa(ByVal tnEmpresaID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Counts the Factura rows of the company. The Object from UniqueResult is converted
            ' implicitly to Integer.
            lnCantidad = session.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

        Public Function GetCountFacturasBySucursal(ByVal tnEmpresaID As Integer, ByVal tnSucursalID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Same count, narrowed to one branch of the company.
            lnCantidad = session.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.SucursalID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetInt32(1, tnSucursalID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

        Public Function GetCountFacturasByCliente(ByVal tnEmpresaID As Integer, ByVal tnClienteID As Integer) As Integer

            Dim lnCantidad As Integer

            Dim session As ISession = NHSessionManager.Instance.GetSession(False)

            ' Same count, narrowed to one customer of the company.
            lnCantidad = session.CreateQuery("Select Count(fac.Folio) from Factura as fac Where fac.EmpresaID=? and fac.ClienteID=?") _
                        .SetInt32(0, tnEmpresaID) _
                        .SetInt32(1, tnClienteID) _
                        .UniqueResult()

            Return lnCantidad

        End Function

    End Class
End Namespace
