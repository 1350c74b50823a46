''' <summary>
''' A caller's part: hosts an echo service and calls it, both through the counting encoder, then
''' prints the replies and the counts. The log's trace lines go to standard error.
''' </summary>
Module Program

    <ServiceContract>
    Public Interface IEcho
        <OperationContract>
        Function Echo(Text As String) As String
    End Interface

    Public Class EchoService
        Implements IEcho

        Public Function Echo(Text As String) As String Implements IEcho.Echo
            ' The reply is the request text unchanged, so each reply length printed in Main equals
            ' the length of the text sent.
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' Puts a MessageInspector on the service endpoint.
    ''' </summary>
    Private Class InspectorBehavior
        Implements IEndpointBehavior

        Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
        End Sub

        ''' <summary>
        ''' Only the dispatch side gets a MessageInspector, one new instance for each endpoint this
        ''' behavior is applied to. The client channel gets none, since ApplyClientBehavior is
        ''' empty.
        ''' </summary>
        Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
            endpointDispatcher.DispatchRuntime.MessageInspectors.Add(New MessageInspector)
        End Sub

        Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
        End Sub
    End Class

    ''' <summary>
    ''' Each call builds a fresh stack in which the counting element wraps a text encoder above HTTP
    ''' transport. Host and client each call it, so they get separate encoder elements that share
    ''' one Base and Address.
    ''' </summary>
    Private Function NewBinding(Base As MELRADEXBase, Address As String) As Binding
        Return New CustomBinding(New CountingEncoderBindingElement(Base, New TextMessageEncodingBindingElement(), Address, "EchoService", 1000000),
                                 New HttpTransportBindingElement())
    End Function

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 8733)
        Dim Address As String = $"http://127.0.0.1:{Port}/Echo"

        Trace.Listeners.Add(New ConsoleTraceListener(True))
        Dim Base As New MELRADEXBase With {.LogTaskId = "Example"}
        ' The flags combine to &H40 Or &H200 = &H240. Detail9 (&H100) is not set, so MELRADEXEnter
        ' returns 0 and no enter or exit lines are written.
        Base.cMELRADEXLog.DetailLevel = MELRADEXEnums.LogDetailLevels.Detail7 Or MELRADEXEnums.LogDetailLevels.WcfEncoderTrace
        ' The log must start before the host opens, because InsertMsg drops every line while
        ' LogIsActive is False. It writes a header and keeps the last 1000 lines.
        Base.cMELRADEXLog.LogStart(True, True, 1000)

        Dim Host As New ServiceHost(GetType(EchoService))
        Host.AddServiceEndpoint(GetType(IEcho), NewBinding(Base, Address), Address).EndpointBehaviors.Add(New InspectorBehavior)
        Host.Open()

        ' 2 bytes/ms (16 Kbps) for the job, so that its calls are delayed.
        Dim JobId As Guid = Guid.NewGuid(), TaskId As Guid = Guid.NewGuid()
        ' The job is saved before any message carries its JobId; "ExampleJob" then shows as
        ' JobDisplayId in the job statistics printed below.
        MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(JobId, "ExampleJob", 2, 0)
        MELRADEXThrottle.cMELRADEXThrottle.InitializePerformanceCounters()

        Dim Factory As New ChannelFactory(Of IEcho)(NewBinding(Base, Address), New EndpointAddress(Address))
        Dim Client As IEcho = Factory.CreateChannel()

        ' Payloads grow with i: "call 1: " is 8 characters, so the texts are 1,008, 2,008, 3,008
        ' and 4,008 characters long.
        For i As Integer = 1 To 4
            Dim Watch As Stopwatch = Stopwatch.StartNew()
            Dim Reply As String

            ' The scope ties OperationContext.Current to this channel for one call, so the three
            ' headers go only on this request and are dropped when the scope is disposed.
            Using New OperationContextScope(CType(Client, IContextChannel))
                With OperationContext.Current.OutgoingMessageHeaders
                    .Add(MessageHeader.CreateHeader("JobId", "MELRADEX", JobId))
                    .Add(MessageHeader.CreateHeader("TaskId", "MELRADEX", TaskId))
                    .Add(MessageHeader.CreateHeader("DestMachine", "MELRADEX", "127.0.0.1"))
                End With
                Reply = Client.Echo($"call {i}: " & New String("x"c, 1000 * i))
            End Using

            ' Substring(0, 7) gives "call 1:" through "call 4:", which holds only while i has a
            ' single digit.
            Console.WriteLine($"Reply {i}: {Reply.Substring(0, 7)} ({Reply.Length:n0} characters) in {Watch.ElapsedMilliseconds:n0} ms")
        Next

        Dim CurrentBytesPerMS, MaxBytesPerMS As Double
        Console.WriteLine("Job:      " & MELRADEXThrottle.cMELRADEXThrottle.StatisticsForJob(JobId).ToString)
        Console.WriteLine("Task:     " & MELRADEXThrottle.cMELRADEXThrottle.StatisticsForTask(TaskId, JobId).ToString)
        Console.WriteLine("Endpoint: " & MELRADEXThrottle.cMELRADEXThrottle.StatisticsForEndpoint("127.0.0.1", CurrentBytesPerMS, MaxBytesPerMS).ToString)
        Console.WriteLine("Agent:    " & MELRADEXThrottle.cMELRADEXThrottle.StatisticsForJob(Guid.Empty).ToString)

        CType(Client, IClientChannel).Close()
        Host.Close()
    End Sub

End Module
