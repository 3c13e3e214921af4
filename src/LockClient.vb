''' <summary>
''' Tells the application of each lock change that the lock server sends to this client.
''' </summary>
Public Class LockClient

    Public Shared Event LockChanged(ByVal entityName As String, ByVal idEntity As Integer, ByVal isLocked As Boolean)

    Public Shared Sub NotifyLockChanged(ByVal entityName_ As String, ByVal idEntity_ As Integer, ByVal isLocked_ As Boolean)
        RaiseEvent LockChanged(entityName_, idEntity_, isLocked_)
    End Sub

End Class
