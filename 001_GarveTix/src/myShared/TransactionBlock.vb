Imports NHibernate

Namespace myShared.NH_DAL
    ''' <summary>
    ''' Begins a transaction on the shared session, or joins the one already open and leaves it to
    ''' its owner. Dispose commits when IsValid was set, otherwise rolls back.
    ''' </summary>
    Public Class TransactionBlock
        Implements IDisposable

        Private poTransaction As ITransaction
        Public Property IsValid As Boolean = False

        Public Sub New()
            Dim loSession As ISession = NHSessionManager.Instance.GetSession
            Dim loCurrent As ITransaction = loSession.GetCurrentTransaction()
            If loCurrent Is Nothing OrElse Not loCurrent.IsActive Then poTransaction = loSession.BeginTransaction()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If poTransaction Is Nothing Then Return
            If poTransaction.IsActive Then
                If IsValid Then poTransaction.Commit() Else poTransaction.Rollback()
            End If
            poTransaction.Dispose()
            poTransaction = Nothing
        End Sub
    End Class
End Namespace
