' Wraps another message encoding binding element so WCF builds CountingEncoder instances around
' the inner encoder. The constructor stores the shared cMELRADEX object, captures the current
' LogTaskId, records the service details, classifies the service by name and creates the throttle.
' The encoder factory, the encoder and the streams later read these values. Each method here that
' logs first swaps the global LogTaskId for the captured one and then puts the caller's id back.
Option Explicit On
Option Strict On

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration

Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib


Imports System.Diagnostics

Public Class CountingEncoderBindingElement
    Inherits MessageEncodingBindingElement

    ''' <summary>
    ''' Does the actual encoding, and MessageVersion, GetProperty and CreateMessageEncoderFactory
    ''' all defer to it. Clone gives each copy its own instance.
    ''' </summary>
    Private m_InnerBindingElement As MessageEncodingBindingElement = Nothing
    Private m_EndPoint As EndpointAddress = Nothing

    Private m_EndpointAddress As String

    Friend Enum ServiceTypes
        FileIOService
        JournalService
        StatusService
        HubService
        JobProcService
    End Enum

    Friend Property ServiceType As ServiceTypes

    Public ReadOnly Property EndpointAddress As String
        Get
            Return m_EndpointAddress
        End Get
    End Property

    Public ReadOnly Property ServiceName As String

    ''' <summary>
    ''' Every CountingEncoder write hands this value to SaveWriteStatistics, separate from the
    ''' maxMessageSize argument WCF passes to that write.
    ''' </summary>
    Public ReadOnly Property MaxMessageSize As Integer

    'all trace output from the Read/Write calls run on a separate thread. Therefore, 
    'we need to store away the LogTaskId when the CountingEncoder is constructed so we can
    'assign this when trace output occurs
    Friend ReadOnly Property LogTaskId As String

    ''' <summary>
    ''' Must run before any CountingEncoder or CountingStream is created, since they all use the
    ''' cMELRADEX object assigned here. LogTaskId is read right after that assignment, so the id
    ''' current at construction is the one later encoder traces use.
    ''' </summary>
    Public Sub New(clsMELRADEX As MELRADEXStdBaseLib.MELRADEXBase, ByVal innerBindingElement As MessageEncodingBindingElement,
                   ByVal EndpointAddress As String, ByVal ServiceName As String, ByVal MaxMessageSize As Integer)
        MyBase.New()

        cMELRADEX = clsMELRADEX

        m_EndpointAddress = EndpointAddress
        Me.ServiceName = ServiceName
        LogTaskId = cMELRADEX.LogTaskId

        Me.MaxMessageSize = MaxMessageSize

        m_InnerBindingElement = innerBindingElement

        'Added 2/21/2017
        If ServiceName.Contains("MELRADEXFileJrnl") Then
            ' Case-sensitive substring checks run in this order and the first match wins. A name
            ' holding both MELRADEXFileJrnl and MELRADEXHub becomes JournalService, and a name
            ' matching none becomes FileIOService.
            ServiceType = ServiceTypes.JournalService
        ElseIf ServiceName.Contains("MELRADEXStatus") Then
            ServiceType = ServiceTypes.StatusService
        ElseIf ServiceName.Contains("MELRADEXHub") Then
            ServiceType = ServiceTypes.HubService
        Else
            ' Default
            ServiceType = ServiceTypes.FileIOService
        End If

        ' After this call MELRADEXThrottle.cMELRADEXThrottle must be set, or InitForClient
        ' below throws. The encoders and streams still skip statistics whenever it is Nothing.
        MELRADEXThrottle.CreateThrottleClass(cMELRADEX)
        MELRADEXThrottle.cMELRADEXThrottle.InitForClient()

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CountingEncoderBindingElement created for Service={0}, EndpointAddress={1}, innerBindingElement={2}",
                                                 ServiceName, EndpointAddress, innerBindingElement.GetType.ToString()),
                                   True, True)
        End If

    End Sub

    ''' <summary>
    ''' Both accessors go straight to the inner element, so setting the version here changes the
    ''' inner element and nothing is stored locally.
    ''' </summary>
    Public Overrides Property MessageVersion() As MessageVersion
        Get
            Return m_InnerBindingElement.MessageVersion
        End Get
        Set(ByVal value As MessageVersion)
            m_InnerBindingElement.MessageVersion = value
        End Set
    End Property

    Public Overrides Function BuildChannelFactory(Of TChannel)(ByVal context As BindingContext) As IChannelFactory(Of TChannel)
        ' Adding this element to the binding parameters lets the transport below find it as the
        ' message encoding element and ask it for an encoder factory.
        context.BindingParameters.Add(Me)

        Return MyBase.BuildChannelFactory(Of TChannel)(context)
    End Function

    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(ByVal context As BindingContext) As IChannelListener(Of TChannel)
        context.BindingParameters.Add(Me)

        Return MyBase.BuildChannelListener(Of TChannel)(context)
    End Function

    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        ' The CountingEncoder constructor logs under whatever LogTaskId is current, so the
        ' captured id is set for that call and the caller's id is restored afterwards.
        cMELRADEX.LogTaskId = LogTaskId

        Dim cef As CountingEncoderFactory = New CountingEncoderFactory(Me, m_InnerBindingElement.CreateMessageEncoderFactory())

        cMELRADEX.LogTaskId = saveLogTaskId

        Return cef

    End Function

    Public Overrides Function Clone() As BindingElement

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        cMELRADEX.LogTaskId = LogTaskId

        ' MemberwiseClone copies fields shallowly, so the clone shares the endpoint, names and
        ' task id. Only the inner element is replaced with its own clone, which keeps a later
        ' MessageVersion change on one copy from reaching the other.
        Dim result As CountingEncoderBindingElement = CType(Me.MemberwiseClone, CountingEncoderBindingElement)

        result.m_InnerBindingElement = CType(m_InnerBindingElement.Clone, MessageEncodingBindingElement)

        cMELRADEX.LogTaskId = saveLogTaskId

        Return result

    End Function

    Public Overrides Function GetProperty(Of T As Class)(ByVal context As BindingContext) As T
        ' The inner element's answer wins. Only when it has none is the request passed down to the
        ' next element in the binding context.
        If m_InnerBindingElement.GetProperty(Of T)(context) Is Nothing Then
            Return context.GetInnerProperty(Of T)()
        End If
        Return m_InnerBindingElement.GetProperty(Of T)(context)
    End Function

    Public Property Endpoint As EndpointAddress
        Set(value As EndpointAddress)
            ' Compared by reference, so assigning the same instance again neither stores nor logs.
            ' Assigning Nothing after a value is stored and logged as EndPoint=Nothing.
            If Not value Is m_EndPoint Then
                m_EndPoint = value
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    Dim saveLogTaskId As String = cMELRADEX.LogTaskId
                    cMELRADEX.LogTaskId = LogTaskId

                    If m_EndPoint Is Nothing Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EndPoint=Nothing for EndPointAddress={0}",
                                                             Me.EndpointAddress), True, True)
                    Else
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EndPoint URI={0} for EndPointAddress={1}",
                                                             m_EndPoint.Uri, Me.EndpointAddress), True, True)
                    End If

                    cMELRADEX.LogTaskId = saveLogTaskId
                End If
            End If
        End Set
        Get
            Return m_EndPoint
        End Get
    End Property

End Class
