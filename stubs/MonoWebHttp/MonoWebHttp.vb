' MonoWebHttp: a fix for Mono 6.8's WCF webHttp. Mono's WCF is part of the host here (not of this
' project) and keeps the services from working; web.config's <monoWebHttp/> endpoint behavior changes only:
'  1. wrapped requests: Mono's formatter reads only the first parameter (two or more answer an empty
'     200); WrappedJsonRequestFormatter reads each part of the JSON object body by name (a part it
'     can't read is answered with a fault: any other exception of a formatter ends the process);
'  2. <webHttp/> takes no attributes on Mono: the behavior sets the JSON response format;
'  3. an empty POST body (or Content-Type) makes Mono's encoder throw on a thread-pool thread, which
'     ends the server process: EmptyBodyEncoder reads it as "{}", no parameters.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web

Public Class JsonWebHttpElement
    Inherits BehaviorExtensionElement

    Public Overrides ReadOnly Property BehaviorType As Type
        Get
            Return GetType(JsonWebHttpBehavior)
        End Get
    End Property

    Protected Overrides Function CreateBehavior() As Object
        Return New JsonWebHttpBehavior With {.DefaultOutgoingResponseFormat = WebMessageFormat.Json}
    End Function
End Class

Public Class JsonWebHttpBehavior
    Inherits WebHttpBehavior

    ' Mono validates before it builds the channel listener: the binding gets the wrapped encoder.
    Public Overrides Sub Validate(endpoint As ServiceEndpoint)
        MyBase.Validate(endpoint)
        Dim elements = endpoint.Binding.CreateBindingElements()
        Dim encoding = elements.Find(Of MessageEncodingBindingElement)()
        If TypeOf encoding Is EmptyBodyEncodingElement Then Return
        elements(elements.IndexOf(encoding)) = New EmptyBodyEncodingElement(encoding)
        endpoint.Binding = New CustomBinding(elements) With {.Name = endpoint.Binding.Name, .Namespace = endpoint.Binding.Namespace}
    End Sub

    Protected Overrides Function GetRequestDispatchFormatter(operation As OperationDescription, endpoint As ServiceEndpoint) As IDispatchMessageFormatter
        Return New WrappedJsonRequestFormatter(operation, MyBase.GetRequestDispatchFormatter(operation, endpoint))
    End Function
End Class

Friend Class WrappedJsonRequestFormatter
    Implements IDispatchMessageFormatter

    Private ReadOnly m_parts As MessagePartDescriptionCollection
    Private ReadOnly m_wrapped As Boolean
    Private ReadOnly m_mono As IDispatchMessageFormatter

    Public Sub New(operation As OperationDescription, mono As IDispatchMessageFormatter)
        m_parts = operation.Messages(0).Body.Parts
        Dim invoke = operation.Behaviors.Find(Of WebInvokeAttribute)()
        m_wrapped = invoke IsNot Nothing AndAlso invoke.BodyStyle <> WebMessageBodyStyle.Bare AndAlso invoke.BodyStyle <> WebMessageBodyStyle.WrappedResponse
        m_mono = mono
    End Sub

    Public Sub DeserializeRequest(message As Message, parameters() As Object) Implements IDispatchMessageFormatter.DeserializeRequest
        Try
            Dim format = TryCast(message.Properties(WebBodyFormatMessageProperty.Name), WebBodyFormatMessageProperty)
            If Not m_wrapped OrElse format Is Nothing OrElse format.Format <> WebContentFormat.Json Then
                m_mono.DeserializeRequest(message, parameters)
                Return
            End If
            Using reader = message.GetReaderAtBodyContents()
                reader.ReadStartElement("root", "")
                While reader.IsStartElement()
                    Dim part = m_parts.FirstOrDefault(Function(p) p.Name = reader.LocalName)
                    If part Is Nothing Then
                        reader.Skip()
                    Else
                        parameters(m_parts.IndexOf(part)) = New DataContractJsonSerializer(part.Type, part.Name).ReadObject(reader, True)
                    End If
                End While
            End Using
        Catch ex As Exception When Not TypeOf ex Is TargetInvocationException
            ' Mono answers a fault only for this exception type here.
            Throw New TargetInvocationException(ex)
        End Try
    End Sub

    Public Function SerializeReply(version As MessageVersion, parameters() As Object, result As Object) As Message Implements IDispatchMessageFormatter.SerializeReply
        Throw New NotSupportedException()
    End Function
End Class

Friend Class EmptyBodyEncodingElement
    Inherits MessageEncodingBindingElement

    Private ReadOnly m_inner As MessageEncodingBindingElement

    Public Sub New(inner As MessageEncodingBindingElement)
        m_inner = inner
    End Sub

    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return m_inner.MessageVersion
        End Get
        Set(value As MessageVersion)
            m_inner.MessageVersion = value
        End Set
    End Property

    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        Return New EmptyBodyEncoderFactory(New EmptyBodyEncoder(m_inner.CreateMessageEncoderFactory().Encoder))
    End Function

    Public Overrides Function Clone() As BindingElement
        Return New EmptyBodyEncodingElement(CType(m_inner.Clone(), MessageEncodingBindingElement))
    End Function
End Class

Friend Class EmptyBodyEncoderFactory
    Inherits MessageEncoderFactory

    Private ReadOnly m_encoder As MessageEncoder

    Public Sub New(encoder As MessageEncoder)
        m_encoder = encoder
    End Sub

    Public Overrides ReadOnly Property Encoder As MessageEncoder
        Get
            Return m_encoder
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion As MessageVersion
        Get
            Return m_encoder.MessageVersion
        End Get
    End Property
End Class

Friend Class EmptyBodyEncoder
    Inherits MessageEncoder

    Private ReadOnly m_inner As MessageEncoder

    Public Sub New(inner As MessageEncoder)
        m_inner = inner
    End Sub

    Public Overrides Function ReadMessage(stream As Stream, maxSizeOfHeaders As Integer, contentType As String) As Message
        Dim body As New MemoryStream()
        stream.CopyTo(body)
        body.Position = 0
        If String.IsNullOrWhiteSpace(Text.Encoding.UTF8.GetString(body.ToArray())) Then
            body = New MemoryStream(Text.Encoding.UTF8.GetBytes("{}"))
            contentType = "application/json"
        ElseIf String.IsNullOrEmpty(contentType) Then
            contentType = "application/json"
        End If
        Return m_inner.ReadMessage(body, maxSizeOfHeaders, contentType)
    End Function

    Public Overrides ReadOnly Property ContentType As String
        Get
            Return m_inner.ContentType
        End Get
    End Property

    Public Overrides ReadOnly Property MediaType As String
        Get
            Return m_inner.MediaType
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion As MessageVersion
        Get
            Return m_inner.MessageVersion
        End Get
    End Property

    Public Overrides Function IsContentTypeSupported(contentType As String) As Boolean
        Return m_inner.IsContentTypeSupported(contentType)
    End Function

    Public Overrides Function ReadMessage(buffer As ArraySegment(Of Byte), bufferManager As BufferManager, contentType As String) As Message
        Return m_inner.ReadMessage(buffer, bufferManager, contentType)
    End Function

    Public Overrides Sub WriteMessage(message As Message, stream As Stream)
        m_inner.WriteMessage(message, stream)
    End Sub

    Public Overrides Function WriteMessage(message As Message, maxMessageSize As Integer, bufferManager As BufferManager, messageOffset As Integer) As ArraySegment(Of Byte)
        Return m_inner.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)
    End Function
End Class
