Imports System.ServiceModel
Imports ZalsaNia.Erp.Kernel.Interface.DataProvider
Imports ZalsaNia.Erp.Kernel.Interface.Lock
Imports ZalsaNia.Erp.Kernel.Services.Lock.Client

''' <summary>
''' Plays the ERP kernel, which hosts the lock callback endpoint through its data provider, and the
''' lock server, which pings that endpoint and sends it each lock change given as entity:id:locked.
''' </summary>
Module Program

    Private Sub OnLockChanged(ByVal entityName_ As String, ByVal idEntity_ As Integer, ByVal isLocked_ As Boolean)
        Console.WriteLine("LockChanged: " + entityName_ + " " + CStr(idEntity_) + If(isLocked_, " locked", " freed"))
    End Sub

    Function Main(ByVal args_ As String()) As Integer
        If args_.Length < 2 Then
            Console.WriteLine("Usage: PROTOCOL PORT [entity:id:locked ...]")
            Return 1
        End If
        AddHandler LockClient.LockChanged, AddressOf OnLockChanged

        Dim parameters As IProviderParameters = New ProviderParameters() With {.DbName = "LockExample", .Protocol = args_(0), .Port = args_(1)}
        Dim provider As New LockServiceCallback()
        Dim ex As Exception = Nothing
        If Not provider.Connect(parameters, ex) Then
            Console.WriteLine(If(ex Is Nothing, "Protocol " + args_(0) + " is not supported.", ex.Message))
            Return 1
        End If
        Console.WriteLine("Hosted over " + provider.LockProtocol.ToString() + " on port " + CStr(provider.Port))

        Dim binding As Channels.Binding = New BasicHttpBinding()
        If provider.LockProtocol = LockProtocol.TCP Then binding = New NetTcpBinding() With {.TransferMode = TransferMode.Streamed}
        Dim factory As New ChannelFactory(Of ILockServiceCallback)(binding, CType(provider.Connection(), ServiceHost).BaseAddresses(0).ToString())
        Console.WriteLine("Ping: " + CStr(factory.CreateChannel().Ping()))
        For Each notification As String In args_.Skip(2)
            Dim parts As String() = notification.Split(":"c)
            ' Each call has its own channel: Mono fails a second call over one streamed TCP channel.
            factory.CreateChannel().NotifyLockChanged(parts(0), CInt(parts(1)), CBool(parts(2)))
        Next

        ' Closed before the host, which otherwise waits out its timeout under Mono.
        factory.Close()
        provider.Disconnect()
        Return 0
    End Function

End Module
