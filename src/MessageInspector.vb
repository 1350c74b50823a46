Option Explicit On
Option Strict On

Imports System.IO.Compression

Imports System.ServiceModel.Channels

Imports System.Xml.Serialization
Imports MELRADEXFileIOShared

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Configuration

Imports System.Xml.XPath

''' <summary>
''' Both hooks leave the message untouched. AfterReceiveRequest returns Nothing, so WCF hands
''' Nothing to BeforeSendReply as its correlationState.
''' </summary>
Public Class MessageInspector
    Implements IDispatchMessageInspector

    Public Function AfterReceiveRequest(ByRef request As System.ServiceModel.Channels.Message, channel As System.ServiceModel.IClientChannel, instanceContext As System.ServiceModel.InstanceContext) As Object Implements System.ServiceModel.Dispatcher.IDispatchMessageInspector.AfterReceiveRequest

        'Just like before, this method would allow us access to the message
        'However, creating a copy of it causes a a few problems in my code.
        'and since a lot of the logging work is done in the CountingEncoder.vb
        'I'm just going to leave this method without any code.

        '----Found a better way to leave this method referencing
        'port: https://msdn.microsoft.com/en-us/library/ms752185(v=vs.110).aspx

        Return Nothing

    End Function

    Public Sub BeforeSendReply(ByRef reply As System.ServiceModel.Channels.Message, correlationState As Object) Implements System.ServiceModel.Dispatcher.IDispatchMessageInspector.BeforeSendReply

        'I was able to get what I needed using just the reply object in the object

    End Sub

End Class
