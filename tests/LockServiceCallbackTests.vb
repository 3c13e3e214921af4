Imports System.Net
Imports System.ServiceModel
Imports Xunit
Imports ZalsaNia.Erp.Kernel.Interface.DataProvider
Imports ZalsaNia.Erp.Kernel.Interface.Lock
Imports ZalsaNia.Erp.Kernel.Services.Lock.Client

''' <summary>
''' Plays the kernel, which connects the provider, and the lock server, which calls its endpoint.
''' </summary>
Public Class LockServiceCallbackTests

    Private ReadOnly _Changes As New List(Of String)

    Private Sub OnLockChanged(ByVal entityName_ As String, ByVal idEntity_ As Integer, ByVal isLocked_ As Boolean)
        Me._Changes.Add(entityName_ + ":" + CStr(idEntity_) + ":" + CStr(isLocked_))
    End Sub

    Private Shared Function Parameters(ByVal protocol_ As String, ByVal port_ As String) As IProviderParameters
        Return New ProviderParameters() With {.DbName = "LockTests", .Protocol = protocol_, .Port = port_}
    End Function

    Private Shared Function Connected(ByVal protocol_ As String, ByVal port_ As String) As LockServiceCallback
        Dim provider As New LockServiceCallback()
        Dim ex As Exception = Nothing
        Assert.True(provider.Connect(Parameters(protocol_, port_), ex), If(ex Is Nothing, "", ex.ToString()))
        Return provider
    End Function

    ''' <summary>
    ''' Calls the endpoint as the lock server does, on a factory that is closed before the host is:
    ''' under Mono, Close waits out its timeout while a client factory is open.
    ''' </summary>
    Private Shared Function Ping(ByVal binding_ As Channels.Binding, ByVal address_ As String) As Boolean
        Dim factory As New ChannelFactory(Of ILockServiceCallback)(binding_, address_)
        Try
            Return factory.CreateChannel().Ping()
        Finally
            factory.Close()
        End Try
    End Function

    <Fact>
    Public Sub TcpDeliversEachLockChangeToLockClient()
        Dim provider As LockServiceCallback = Connected("tcp", "18761")
        Assert.True(provider.IsConnected())
        Assert.Equal(LockProtocol.TCP, provider.LockProtocol)
        Dim factory As New ChannelFactory(Of ILockServiceCallback)(New NetTcpBinding() With {.TransferMode = TransferMode.Streamed}, "net.tcp://localhost:18761/LockTests/")
        AddHandler LockClient.LockChanged, AddressOf Me.OnLockChanged
        Try
            ' Mono fails a second call over one streamed TCP channel, so each call has its own.
            factory.CreateChannel().NotifyLockChanged("Customer", 42, True)
            factory.CreateChannel().NotifyLockChanged("Invoice", 7, False)
        Finally
            RemoveHandler LockClient.LockChanged, AddressOf Me.OnLockChanged
            factory.Close()
            provider.Disconnect()
        End Try
        Assert.Equal({"Customer:42:True", "Invoice:7:False"}, Me._Changes)
    End Sub

    <Fact>
    Public Sub HttpAnswersPingAndPublishesMetadata()
        Dim provider As LockServiceCallback = Connected("HTTP", "18762")
        Try
            Assert.Equal(LockProtocol.HTTP, provider.LockProtocol)
            ' .NET's Open throws when HTTPS metadata is on with no https base address.
            Assert.False(CType(provider.Connection(), ServiceHost).Description.Behaviors.Find(Of Description.ServiceMetadataBehavior)().HttpsGetEnabled)
            Assert.True(Ping(New BasicHttpBinding(), "http://localhost:18762/LockTests/"))
            Assert.Contains("ILockServiceCallback", New WebClient().DownloadString("http://localhost:18762/LockTests/?wsdl"))
        Finally
            provider.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectAndConnectAgainWithTheStoredParameters()
        Dim tcp As New NetTcpBinding() With {.TransferMode = TransferMode.Streamed}
        Dim address As String = "net.tcp://localhost:18763/LockTests/"
        Dim provider As LockServiceCallback = Connected("TCP", "18763")
        ' Under Mono a host closed soon after it opened may wait out its timeout, so each host
        ' answers a call before it is closed.
        Assert.True(Ping(tcp, address))
        provider.Disconnect()
        Assert.False(provider.IsConnected())
        Dim ex As Exception = Nothing
        Assert.True(provider.Connect(ex))
        Assert.True(Ping(tcp, address))
        ' A second Connect closes the earlier host before it opens the port again.
        Dim earlier As ServiceHost = provider.Connection()
        Assert.True(provider.Connect(ex))
        Assert.Equal(CommunicationState.Closed, earlier.State)
        Assert.True(Ping(tcp, address))
        provider.Disconnect()
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub RefusesWhatItCannotHost()
        Dim provider As New LockServiceCallback()
        Dim ex As Exception = Nothing
        Assert.False(provider.Connect(Parameters("UDP", "18764"), ex))
        Assert.Null(ex)
        Assert.False(provider.Connect(Parameters(Nothing, "18764"), ex))
        Assert.IsType(Of NullReferenceException)(ex)

        Dim holder As LockServiceCallback = Connected("TCP", "18764")
        ex = Nothing
        Try
            Assert.False(provider.Connect(Parameters("TCP", "18764"), ex))
            Assert.NotNull(ex)
            Assert.False(provider.IsConnected())
        Finally
            holder.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub NumericParameterPortWinsAndPortIsWrittenBack()
        Dim provider As New LockServiceCallback() With {.ProviderParameters = Parameters("TCP", "18765")}
        Assert.Equal(18765, provider.Port)
        provider.Port = 18766
        Assert.Equal("18766", provider.ProviderParameters.Port)
        provider.ProviderParameters.Port = ""
        Assert.Equal(18766, provider.Port)
    End Sub

    <Fact>
    Public Sub TransactionsReportSuccess()
        Dim provider As New LockServiceCallback()
        Assert.True(provider.BeginTrans() AndAlso provider.Commit() AndAlso provider.RollBack())
    End Sub

End Class
