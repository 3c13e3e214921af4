' Hosts a WCF service on localhost so that a lock server can call back into this process. Connect
' builds a ServiceHost over net.tcp or HTTP, opens it, and records the result in _IsConnected,
' while Disconnect closes or aborts it. The class also implements the callback contract:
' lock-change notifications go on to LockClient, and pings are answered. Port and
' ProviderParameters share the port value, so when port "0" is requested, the port actually opened
' is written back into the parameters.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports ZalsaNia.Erp.Kernel.Interface.DataProvider
Imports ZalsaNia.Erp.Kernel.Interface.Lock

''' <summary>
''' A single service instance handles every call, and Prefix address filtering accepts messages
''' addressed to any URI that begins with the endpoint address.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, AddressFilterMode:=AddressFilterMode.Prefix)> _
Public Class LockServiceCallback
    Implements IDataProvider, ILockServiceCallback

    #Region "IDataProvider"

    Private _LockProtocol As [Interface].Lock.LockProtocol
    Public Property LockProtocol() As [Interface].Lock.LockProtocol Implements IDataProvider.LockProtocol
        Get
            Return Me._LockProtocol
        End Get
        Set(ByVal Value As [Interface].Lock.LockProtocol)
            Me._LockProtocol = Value
        End Set
    End Property

    Private _Port As Integer
    Public Property Port As Integer Implements IDataProvider.Port
        Get
            ' The parameters win over the field whenever they hold a numeric port. For example,
            ' Port "8080" returns 8080, while missing parameters or a non-numeric port return the
            ' last stored value.
            If Me.ProviderParameters IsNot Nothing AndAlso IsNumeric(Me.ProviderParameters.Port) Then
                Me._Port = CInt(Me.ProviderParameters.Port)
            End If
            Return Me._Port
        End Get
        Set(ByVal value As Integer)
            ' The value is mirrored into ProviderParameters as text only when it changes.
            If Me._Port <> value Then
                Me._Port = value
                If Me.ProviderParameters IsNot Nothing Then Me.ProviderParameters.Port = CStr(value)
            End If
        End Set
    End Property

    Public Property ProviderId As String Implements IDataProvider.ProviderId

    Public Property ProviderParameters As IProviderParameters Implements IDataProvider.ProviderParameters

    Public Property IsCompanyDependent As Boolean Implements IDataProvider.IsCompanyDependent

    Private _IsConnected As Boolean

    Private _Host As ServiceHost

    Public Sub Disconnect() Implements IDataProvider.Disconnect
        If _IsConnected Then
            ' Close throws on a faulted host, so that one is aborted instead.
            If _Host IsNot Nothing AndAlso _Host.State <> CommunicationState.Faulted Then
                Try
                    _Host.Close()
                Catch ex As Exception
                    Throw ex
                Finally
                    _Host = Nothing
                End Try
            ElseIf _Host IsNot Nothing Then
                _Host.Abort()
                _Host = Nothing
            End If
        End If
        ' The flag is cleared even when no host exists.
        _IsConnected = False
    End Sub

    Public Sub ApplyCompanyDependency() Implements IDataProvider.ApplyCompanyDependency
    End Sub

    Public Function Connection() As Object Implements IDataProvider.Connection
        Return _Host
    End Function

    Public Function IsConnected() As Boolean Implements IDataProvider.IsConnected
        Return _IsConnected
    End Function


    Public Function Connect(ByRef Parameters_ As IProviderParameters, ByRef ex_ As Exception) As Boolean Implements IDataProvider.Connect
        ' The parameters are stored first so that the Port getter and the parameterless Connect
        ' can use them later. DbName serves as the service path segment.
        Me.ProviderParameters = Parameters_
        Return Connect(Parameters_.DbName, Parameters_.Protocol, Parameters_.Port, ex_)
    End Function

    Public Function Connect(service_ As String, protocol_ As String, port_ As String, ByRef ex_ As Exception) As Boolean

        Try
            ' Any previous host is closed before a new one is built. A failing close is only shown
            ' while debugging and does not stop the reconnect.
            If _Host IsNot Nothing Then _Host.Close()
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Closing LockServiceCallback")
        End Try
        _IsConnected = False

        Try

            ' The protocol is matched case-insensitively. Any other value returns False without
            ' building a host and leaves ex_ untouched.
            Select Case protocol_.ToUpper()
                Case "TCP"
                    Me.LockProtocol = [Interface].Lock.LockProtocol.TCP
                    _Host = New ServiceHost(GetType(LockServiceCallback), New Uri("net.tcp://localhost" + If(String.IsNullOrEmpty(port_), "", ":" + port_) + "/" + service_ + "/"))
                    Dim endpoint As ServiceEndpoint = _Host.AddServiceEndpoint(GetType(ILockServiceCallback), New NetTcpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue, .MaxBufferPoolSize = 512 * 1024, .TransferMode = TransferMode.Streamed}, "")
                    ' With port "0", Unique mode lets the system pick a free port.
                    If port_ = "0" Then endpoint.ListenUriMode = ListenUriMode.Unique
                Case "HTTP"
                    Me.LockProtocol = [Interface].Lock.LockProtocol.HTTP
                    _Host = New ServiceHost(GetType(LockServiceCallback), New Uri("http://localhost" + If(String.IsNullOrEmpty(port_), "", ":" + port_) + "/" + service_ + "/"))
                    _Host.AddServiceEndpoint(GetType(ILockServiceCallback), New BasicHttpBinding() With {.MessageEncoding = WSMessageEncoding.Text, .TextEncoding = System.Text.Encoding.UTF8, .MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue, .MaxBufferPoolSize = 512 * 1024, .TransferMode = TransferMode.Streamed}, "")
                Case Else
                    Return False
            End Select

            ' Enable metadata publishing.
            Dim smb As ServiceMetadataBehavior = _Host.Description.Behaviors.OfType(Of ServiceMetadataBehavior).FirstOrDefault
            If smb Is Nothing Then
                smb = New ServiceMetadataBehavior
                _Host.Description.Behaviors.Add(smb)
            End If
            ' HTTP GET metadata is only offered by the HTTP host, because the TCP host has no http
            ' base address.
            Select Case Me.LockProtocol
                Case [Interface].Lock.LockProtocol.TCP
                    smb.HttpGetEnabled = False
                    smb.HttpsGetEnabled = False
                Case [Interface].Lock.LockProtocol.HTTP
                    ' HTTPS metadata needs an https base address, which this host has none of.
                    smb.HttpGetEnabled = True
                    smb.HttpsGetEnabled = False
            End Select
            _Host.Open()
            _IsConnected = True

            ' After Open, the first channel dispatcher's listener URI holds the real port. Setting
            ' it through Port also copies it into ProviderParameters.
            If port_ = "0" Then Me.Port = _Host.ChannelDispatchers.First().Listener.Uri.Port
        Catch ex As Exception
            ' Failures are reported through ex_ rather than thrown, and the method returns False.
            ex_ = ex
            _IsConnected = False
            If System.Diagnostics.Debugger.IsAttached Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Hosting LockServiceCallback")
        End Try

        Return _IsConnected
    End Function

    Public Function Connect(ByRef ex_ As Exception) As Boolean Implements IDataProvider.Connect
        ' This relies on ProviderParameters having been set, for example by an earlier Connect
        ' call with parameters.
        Return Me.Connect(Me.ProviderParameters, ex_)
    End Function

    ''' <summary>
    ''' A callback host has no transactions, so BeginTrans, Commit and RollBack always report
    ''' success.
    ''' </summary>
    Public Function BeginTrans() As Boolean Implements IDataProvider.BeginTrans
        Return True
    End Function

    Public Function Commit() As Boolean Implements IDataProvider.Commit
        Return True
    End Function

    Public Function RollBack() As Boolean Implements IDataProvider.RollBack
        Return True
    End Function

#End Region

#Region "ILockServiceCallback"

    Public Sub NotifyLockChanged(ByVal entityName As String, ByVal idEntity As Integer, ByVal isLocked As Boolean) Implements ILockServiceCallback.NotifyLockChanged
        ' The notification is passed on to LockClient unchanged.
        LockClient.NotifyLockChanged(entityName, idEntity, isLocked)
    End Sub

    Public Function Ping() As Boolean Implements ILockServiceCallback.Ping
        ' This lets the server check that the callback host is reachable.
        Return True
    End Function

#End Region

End Class
