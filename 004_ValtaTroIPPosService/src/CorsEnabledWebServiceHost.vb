Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web

''' <summary>
''' A WebServiceHost that lets a page of another origin call the service: every reply carries
''' Access-Control-Allow-Origin, and a preflight OPTIONS request to any address is answered with
''' the allowed methods and headers.
''' </summary>
Public Class CorsEnabledWebServiceHost
    Inherits WebServiceHost

    Public Sub New(ByVal serviceType As Type, ByVal ParamArray baseAddresses As Uri())
        MyBase.New(serviceType, baseAddresses)
    End Sub

    ''' <summary>
    ''' MyBase.OnOpening runs first so that the endpoints set up while the base host opens are
    ''' already in Description.Endpoints. Each endpoint then gets its own CorsBehavior, so each
    ''' keeps its own innerSelector.
    ''' </summary>
    Protected Overrides Sub OnOpening()
        MyBase.OnOpening()
        For Each endpoint As ServiceEndpoint In Description.Endpoints
            endpoint.Behaviors.Add(New CorsBehavior())
        Next
    End Sub
End Class

''' <summary>
''' Adds the CORS headers to every reply and routes OPTIONS requests to a preflight operation.
''' </summary>
Public Class CorsBehavior
    Implements IEndpointBehavior, IDispatchMessageInspector, IDispatchOperationSelector, IOperationInvoker, IDispatchMessageFormatter

    ''' <summary>
    ''' This name is used twice: once to register the dispatch operation and once as the value
    ''' SelectOperation returns. The two uses must stay equal, or a preflight request would select
    ''' an operation that does not exist.
    ''' </summary>
    Private Const Preflight As String = "CorsPreflight"
    ''' <summary>
    ''' Holds the selector that was in place before ApplyDispatchBehavior ran. Every request that is
    ''' not OPTIONS is handed back to it.
    ''' </summary>
    Private innerSelector As IDispatchOperationSelector

    ''' <summary>
    ''' Adds a preflight operation with no action and no reply action, and makes this object its
    ''' invoker and formatter. It also puts this object in front of the existing selector and
    ''' registers it as a message inspector, so BeforeSendReply sees every reply.
    ''' </summary>
    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        Dim runtime As DispatchRuntime = endpointDispatcher.DispatchRuntime
        Dim operation As New DispatchOperation(runtime, Preflight, Nothing, Nothing)
        operation.Invoker = Me
        operation.Formatter = Me
        runtime.Operations.Add(operation)
        ' The old selector must be captured before the next line replaces it; otherwise
        ' SelectOperation would end up calling itself.
        innerSelector = runtime.OperationSelector
        runtime.OperationSelector = Me
        runtime.MessageInspectors.Add(Me)
    End Sub

    Public Function SelectOperation(ByRef message As Message) As String Implements IDispatchOperationSelector.SelectOperation
        If IsPreflight(message) Then Return Preflight
        Return innerSelector.SelectOperation(message)
    End Function

    ''' <summary>
    ''' A message without an HTTP request property yields False. The method check is an exact,
    ''' case-sensitive match on "OPTIONS".
    ''' </summary>
    Private Shared Function IsPreflight(message As Message) As Boolean
        Dim request As HttpRequestMessageProperty = Nothing
        If message.Properties.ContainsKey(HttpRequestMessageProperty.Name) Then request = message.Properties(HttpRequestMessageProperty.Name)
        Return request IsNot Nothing AndAlso request.Method = "OPTIONS"
    End Function

    ''' <summary>
    ''' The Boolean returned here comes back as correlationState in BeforeSendReply for the same
    ''' request. That is how the reply side knows it is answering a preflight.
    ''' </summary>
    Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
        Return IsPreflight(request)
    End Function

    Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
        Dim response As HttpResponseMessageProperty = Nothing
        ' If the reply has no HTTP response property yet, one is created and attached so headers
        ' can be set on it. Allow-Origin is therefore added to every reply, error replies
        ' included.
        If reply.Properties.ContainsKey(HttpResponseMessageProperty.Name) Then
            response = reply.Properties(HttpResponseMessageProperty.Name)
        Else
            response = New HttpResponseMessageProperty()
            reply.Properties.Add(HttpResponseMessageProperty.Name, response)
        End If
        response.Headers.Add("Access-Control-Allow-Origin", "*")
        If CBool(correlationState) Then
            response.StatusCode = Net.HttpStatusCode.OK
            response.Headers.Add("Access-Control-Allow-Methods", "GET, POST, OPTIONS")
            response.Headers.Add("Access-Control-Allow-Headers", "Content-Type, Accept")
            ' Access-Control-Max-Age is given in seconds, so 1728000 lets a browser cache the
            ' preflight answer for 20 days.
            response.Headers.Add("Access-Control-Max-Age", "1728000")
        End If
    End Sub

    ''' <summary>
    ''' Returns a message with an empty body in the request's message version. The parameters and
    ''' result are ignored, because Invoke returns Nothing.
    ''' </summary>
    Public Function SerializeReply(messageVersion As MessageVersion, parameters() As Object, result As Object) As Message Implements IDispatchMessageFormatter.SerializeReply
        Return Message.CreateMessage(messageVersion, Nothing)
    End Function

    ''' <summary>
    ''' There is nothing to read here: AllocateInputs hands out an empty array, and the preflight
    ''' takes no parameters.
    ''' </summary>
    Public Sub DeserializeRequest(message As Message, parameters() As Object) Implements IDispatchMessageFormatter.DeserializeRequest
    End Sub

    Public Function AllocateInputs() As Object() Implements IOperationInvoker.AllocateInputs
        Return New Object() {}
    End Function

    ''' <summary>
    ''' Does no work; the preflight reply gets its status and headers in BeforeSendReply.
    ''' </summary>
    Public Function Invoke(instance As Object, inputs() As Object, ByRef outputs() As Object) As Object Implements IOperationInvoker.Invoke
        outputs = New Object() {}
        Return Nothing
    End Function

    Public Function InvokeBegin(instance As Object, inputs() As Object, callback As AsyncCallback, state As Object) As IAsyncResult Implements IOperationInvoker.InvokeBegin
        Throw New NotSupportedException()
    End Function

    Public Function InvokeEnd(instance As Object, ByRef outputs() As Object, result As IAsyncResult) As Object Implements IOperationInvoker.InvokeEnd
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Because this is True, the dispatcher calls Invoke, and InvokeBegin and InvokeEnd are never
    ''' reached.
    ''' </summary>
    Public ReadOnly Property IsSynchronous As Boolean Implements IOperationInvoker.IsSynchronous
        Get
            Return True
        End Get
    End Property

    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub
End Class

