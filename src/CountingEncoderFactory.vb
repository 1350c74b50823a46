' Builds one CountingEncoder around the inner factory's encoder at construction. That same
' instance is handed out as the default encoder and for every session encoder request, while
' MessageVersion comes from the inner factory.
Option Explicit On
Option Strict On

Imports System.ServiceModel
Imports System.ServiceModel.Channels

Public Class CountingEncoderFactory
    Inherits MessageEncoderFactory

    Private m_encoder As CountingEncoder
    Private m_InnerFactory As MessageEncoderFactory
    Private m_BindingElement As CountingEncoderBindingElement = Nothing

    Public Sub New(ByVal bindingElement As CountingEncoderBindingElement, ByVal innerFactory As MessageEncoderFactory)
        MyBase.New()
        m_InnerFactory = innerFactory
        ' Because it is created here, the encoder logs once per factory, under the task id the
        ' binding element set before calling this constructor.
        Me.m_encoder = New CountingEncoder(bindingElement, innerFactory.Encoder)
        m_BindingElement = bindingElement
    End Sub

    Public Overrides Function CreateSessionEncoder() As MessageEncoder
        Return Me.m_encoder
    End Function

    Public Overrides ReadOnly Property Encoder() As MessageEncoder
        Get
            Return Me.m_encoder
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion() As MessageVersion
        Get
            Return m_InnerFactory.MessageVersion
        End Get
    End Property

End Class
