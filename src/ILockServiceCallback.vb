Imports System.ServiceModel

Namespace Global.ZalsaNia.Erp.Kernel.Interface.Lock

    ''' <summary>
    ''' The protocols a lock callback endpoint can be hosted on.
    ''' </summary>
    Public Enum LockProtocol
        TCP
        HTTP
    End Enum

    ''' <summary>
    ''' What the lock server calls on each lock client.
    ''' </summary>
    <ServiceContract()> _
    Public Interface ILockServiceCallback

        <OperationContract()> _
        Sub NotifyLockChanged(ByVal entityName As String, ByVal idEntity As Integer, ByVal isLocked As Boolean)

        <OperationContract()> _
        Function Ping() As Boolean

    End Interface

End Namespace
