Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema

<Serializable()>
Public Class DetailedResponse(Of payloadType)
	Inherits DetailedResponse

	Public Sub SetReturnObject(pReturnObject As payloadType)
		_payload = pReturnObject
	End Sub

	Public ReadOnly Property ReturnObject() As payloadType
		Get
			Return _payload
		End Get
	End Property

	Sub New()
		MyBase.New()
	End Sub

	Sub New(pInitialStatus As eStatusType, Optional pMessage As String = Nothing)
		MyBase.New(pInitialStatus, pMessage)
	End Sub

	Sub New(pPayload As payloadType, Optional pMessage As String = Nothing)
		MyBase.New(eStatusType.Ok, pMessage)
		_payload = pPayload
	End Sub

	Protected _payload As payloadType
End Class


<Serializable()>
Public Class DetailedResponse
	Implements IXmlSerializable

	''' <summary>
	''' Members are ordered by severity and AddMessage compares them, so reordering changes
	''' which status wins.
	''' </summary>
	Public Enum eStatusType
		NotSet
		Ok
		Warning
		[Error]
	End Enum

	Public Class DetailedResponseMessage
		Public Property Status As eStatusType
		Public Property Message As String
	End Class

	Sub New()
	End Sub

	Sub New(pInitialStatus As eStatusType, Optional pMessage As String = Nothing)
		_status = pInitialStatus
		If Not String.IsNullOrWhiteSpace(pMessage) Then AddMessage(pMessage)
	End Sub

	Public Overloads Sub AddMessage(pMessage As String, pStatus As eStatusType, Optional pAtTop As Boolean = False)
		' Status only escalates: after a Warning, an Ok message leaves it Warning, and NotSet
		' messages never change it.
		If pStatus > _status Then _status = pStatus
		Dim lMsg As New DetailedResponseMessage() With {.Status = pStatus, .Message = pMessage}
		If pAtTop Then
			_messages.Insert(0, lMsg)
		Else
			_messages.Add(lMsg)
		End If
	End Sub

	Public Overloads Sub AddMessage(pMessage As String)
		AddMessage(pMessage, eStatusType.NotSet)
	End Sub

	''' <summary>
	''' Unlike AddMessage, this may lower the status.
	''' </summary>
	Public Sub SetStatus(pStatus As eStatusType)
		_status = pStatus
	End Sub

	Public ReadOnly Property Status() As eStatusType
		Get
			Return _status
		End Get
	End Property

	Public ReadOnly Property MessageCount() As Integer
		Get
			Return _messages.Count
		End Get
	End Property

	'Return the list of unformatted messages
	Public ReadOnly Property Messages() As IEnumerable(Of String)
		Get
			Return (From msg In _messages Select msg.Message).ToList()
		End Get
	End Property

	'Return the formatted list of messages
	Public ReadOnly Property Message() As String
		Get
			Dim lStringBuilder As New StringBuilder()
			Dim lSeparator As String = ""
			For Each lMessage As DetailedResponseMessage In _messages
				lStringBuilder.Append(lSeparator & lMessage.Message)
				lSeparator = vbCrLf
			Next
			Return lStringBuilder.ToString()
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return Status.ToString() & vbCrLf & vbCrLf & Message
	End Function

	'Adds the messages and status from another response to this response
	'If the pHeader value is passed with a value, the pHeader is added as
	'the first message, and then indent all of the incoming messages.
	Public Sub Consume(pResponse As DetailedResponse, Optional pHeader As String = Nothing)

		'Apply the incoming status
		If pResponse._status <> eStatusType.NotSet Then
			' The incoming status replaces ours outright, then each added message can raise it
			' again; an incoming NotSet leaves ours unchanged.
			SetStatus(pResponse._status)
		End If

		'Add the incoming messages but indent them if we inserted a header.
		If pResponse.MessageCount > 0 Then
			' The header is added as NotSet so it never affects status, and only when there
			' are messages to put under it.
			If pHeader IsNot Nothing Then AddMessage(pHeader)
			For Each msgObj As DetailedResponseMessage In pResponse._messages
				AddMessage((If(pHeader Is Nothing, "", " - ")) & msgObj.Message, msgObj.Status)
			Next
		End If
	End Sub

	Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
		Return Nothing
	End Function

	''' <summary>
	''' Only StatusCode is read back; Status is ignored. The single Message that WriteXml writes
	''' with its lines joined comes back as one NotSet message. A non-numeric StatusCode throws.
	''' Reading stops past this element's end, so a parent's following elements stay for it.
	''' </summary>
	Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
		Dim lDepth As Integer = reader.Depth
		Do While reader.Read AndAlso reader.Depth > lDepth
			If reader.NodeType <> XmlNodeType.Element Then Continue Do
			If reader.Name = "StatusCode" Then _status = CType(CInt(reader.ReadInnerXml()), eStatusType)
			If reader.Name = "Message" Then AddMessage(reader.ReadInnerXml())
		Loop
		If reader.NodeType = XmlNodeType.EndElement AndAlso reader.Depth = lDepth Then reader.Read()
	End Sub

	Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
		' StatusCode holds the number ReadXml restores; Status holds the name for readers of
		' the XML.
		writer.WriteElementString("StatusCode", CInt(Status).ToString())
		writer.WriteElementString("Status", Status.ToString())
		writer.WriteElementString("Message", Message)
	End Sub

	Protected _status As eStatusType = eStatusType.NotSet
	Protected _messages As New List(Of DetailedResponseMessage)
End Class
