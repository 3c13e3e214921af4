Imports ZalsaNia.Erp.Kernel.Interface.Lock

Namespace Global.ZalsaNia.Erp.Kernel.Interface.DataProvider

    ''' <summary>
    ''' Where a data provider connects to. Port is text, as the kernel stores it.
    ''' </summary>
    Public Interface IProviderParameters
        Property DbName As String
        Property Protocol As String
        Property Port As String
    End Interface

    ''' <summary>
    ''' The plain parameters a caller fills in before it connects a provider.
    ''' </summary>
    Public Class ProviderParameters
        Implements IProviderParameters

        Public Property DbName As String Implements IProviderParameters.DbName
        Public Property Protocol As String Implements IProviderParameters.Protocol
        Public Property Port As String Implements IProviderParameters.Port
    End Class

    ''' <summary>
    ''' What the kernel calls on every data provider.
    ''' </summary>
    Public Interface IDataProvider
        Property LockProtocol As LockProtocol
        Property Port As Integer
        Property ProviderId As String
        Property ProviderParameters As IProviderParameters
        Property IsCompanyDependent As Boolean
        Sub Disconnect()
        Sub ApplyCompanyDependency()
        Function Connection() As Object
        Function IsConnected() As Boolean
        Function Connect(ByRef Parameters_ As IProviderParameters, ByRef ex_ As Exception) As Boolean
        Function Connect(ByRef ex_ As Exception) As Boolean
        Function BeginTrans() As Boolean
        Function Commit() As Boolean
        Function RollBack() As Boolean
    End Interface

End Namespace
