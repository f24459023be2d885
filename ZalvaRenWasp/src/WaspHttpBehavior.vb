Imports System.Globalization
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web
Imports System.Xml

''' <summary>
''' WebHttpBehavior with three changes that Mono 6.8 needs: NotifyEvent's wrapped JSON request
''' is read by NotifyEventFormatter (Mono cannot read a wrapped JSON request with several
''' parameters: "Type cannot be instantiated"); the catch-all {*reqdata} operations are matched
''' after the literal templates (Mono takes the first template that matches in contract order,
''' so POST /NotifyEvent would reach ProcessLogon); errors reply with a plain JSON message (Mono
''' fails writing its default fault and ends the process).
''' </summary>
Friend Class WaspHttpBehavior : Inherits WebHttpBehavior

    Protected Overrides Function GetOperationSelector(endpoint As ServiceEndpoint) As WebHttpDispatchOperationSelector
        Dim lOperations = endpoint.Contract.Operations
        For Each lOperation As OperationDescription In lOperations.ToList
            If GetUriTemplate(lOperation).StartsWith("{*") Then
                lOperations.Remove(lOperation)
                lOperations.Add(lOperation)
            End If
        Next
        Return MyBase.GetOperationSelector(endpoint)
    End Function

    ''' <summary>
    ''' The UriTemplate of the operation's WebGet or WebInvoke attribute, or "".
    ''' </summary>
    Private Shared Function GetUriTemplate(rOperation As OperationDescription) As String
        Dim lInvoke As WebInvokeAttribute = rOperation.Behaviors.Find(Of WebInvokeAttribute)()
        If lInvoke IsNot Nothing Then Return If(lInvoke.UriTemplate, "")
        Dim lGet As WebGetAttribute = rOperation.Behaviors.Find(Of WebGetAttribute)()
        If lGet IsNot Nothing Then Return If(lGet.UriTemplate, "")
        Return ""
    End Function

    Protected Overrides Sub AddServerErrorHandlers(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher)
        MyBase.AddServerErrorHandlers(endpoint, endpointDispatcher)
        endpointDispatcher.ChannelDispatcher.ErrorHandlers.Add(New WaspErrorHandler)
    End Sub

    Protected Overrides Function GetRequestDispatchFormatter(operationDescription As OperationDescription, endpoint As ServiceEndpoint) As IDispatchMessageFormatter
        If operationDescription.Name = "NotifyEvent" Then
            Return New NotifyEventFormatter(operationDescription, MyBase.GetReplyDispatchFormatter(operationDescription, endpoint))
        End If
        Return MyBase.GetRequestDispatchFormatter(operationDescription, endpoint)
    End Function

End Class

''' <summary>
''' Answers an operation's unhandled exception with status 500 and the message as a JSON string.
''' </summary>
Friend Class WaspErrorHandler : Implements IErrorHandler

    Public Function HandleError(rError As Exception) As Boolean Implements IErrorHandler.HandleError
        Console.WriteLine(rError.ToString)
        Return True
    End Function

    Public Sub ProvideFault(rError As Exception, rVersion As MessageVersion, ByRef rFault As Message) Implements IErrorHandler.ProvideFault
        rFault = Message.CreateMessage(rVersion, Nothing, rError.Message, New DataContractJsonSerializer(GetType(String)))
        rFault.Properties.Add(WebBodyFormatMessageProperty.Name, New WebBodyFormatMessageProperty(WebContentFormat.Json))
        Dim lResponse As New HttpResponseMessageProperty With {.StatusCode = HttpStatusCode.InternalServerError}
        lResponse.Headers(HttpResponseHeader.ContentType) = "application/json; charset=utf-8"
        rFault.Properties.Add(HttpResponseMessageProperty.Name, lResponse)
    End Sub

End Class

''' <summary>
''' Reads a wrapped JSON request body by element name (one child of the root element per
''' parameter) and hands replies to the inner formatter.
''' </summary>
Friend Class NotifyEventFormatter : Implements IDispatchMessageFormatter

    Private ReadOnly mOperation As OperationDescription
    Private ReadOnly mInner As IDispatchMessageFormatter

    Public Sub New(rOperation As OperationDescription, rInner As IDispatchMessageFormatter)
        mOperation = rOperation
        mInner = rInner
    End Sub

    Public Sub DeserializeRequest(message As Message, parameters() As Object) Implements IDispatchMessageFormatter.DeserializeRequest
        Dim lValues As New Dictionary(Of String, String)
        If Not message.IsEmpty Then
            Using lReader As XmlDictionaryReader = message.GetReaderAtBodyContents
                lReader.MoveToContent()
                If Not lReader.IsEmptyElement Then
                    lReader.ReadStartElement()
                    Do While lReader.MoveToContent = XmlNodeType.Element
                        Dim strName As String = lReader.LocalName
                        Dim strType As String = lReader.GetAttribute("type")
                        If strType = "null" OrElse strType = "object" OrElse strType = "array" Then
                            lReader.Skip()
                        Else
                            lValues(strName) = lReader.ReadElementContentAsString
                        End If
                    Loop
                End If
            End Using
        End If
        Dim lParts = mOperation.Messages(0).Body.Parts
        For intPart As Integer = 0 To lParts.Count - 1
            Dim strValue As String = Nothing
            lValues.TryGetValue(lParts(intPart).Name, strValue)
            parameters(intPart) = ConvertValue(strValue, lParts(intPart).Type)
        Next
    End Sub

    Public Function SerializeReply(messageVersion As MessageVersion, parameters() As Object, result As Object) As Message Implements IDispatchMessageFormatter.SerializeReply
        Return mInner.SerializeReply(messageVersion, parameters, result)
    End Function

    ''' <summary>
    ''' rValue as rType: String as is, numbers and Boolean invariant, DateTime from
    ''' "/Date(ms)/" or ISO 8601; a missing value gives the type's default.
    ''' </summary>
    Private Shared Function ConvertValue(rValue As String, rType As Type) As Object
        If rType Is GetType(String) Then Return rValue
        If String.IsNullOrEmpty(rValue) Then Return If(rType.IsValueType, Activator.CreateInstance(rType), Nothing)
        If rType Is GetType(DateTime) Then
            If rValue.StartsWith("/Date(") Then
                ' /Date(ms)/ or /Date(ms+hhmm)/: milliseconds since 1970-01-01 UTC.
                Dim strMs As String = rValue.Substring(6).TrimEnd("/"c, ")"c)
                Dim intSign As Integer = strMs.IndexOfAny({"+"c, "-"c}, 1)
                If intSign > 0 Then strMs = strMs.Substring(0, intSign)
                Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(Double.Parse(strMs, CultureInfo.InvariantCulture))
            End If
            Return DateTime.Parse(rValue, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End If
        Return Convert.ChangeType(rValue, rType, CultureInfo.InvariantCulture)
    End Function

End Class
