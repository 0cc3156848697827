' Client for an HTTP web service whose base address comes from application settings. Each public
' call builds a relative path, and the contract calls also build a JSON body, then hand these to
' SendRequest, which performs the request and stores the response text and status code in two
' fields. Every request overwrites those fields, so ResponseString and ResponseStatusCode reflect
' only the latest call. Public methods return True only when the request completed with status OK,
' and the contract methods also copy fields from the JSON reply into ByRef arguments.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class SAFWEBService

	''' <summary>
	''' The base address is joined directly to relative paths such as "check", so it must end with a
	''' separator for the final URL to be well formed.
	''' </summary>
	Private URL As String = My.Settings.URL


	''' <summary>
	''' SendRequest sends member names verbatim as the HTTP verb through ToString; GET is bracketed
	''' because it is a reserved word in Visual Basic.
	''' </summary>
	Private Enum eMethod
		HEAD
		POST
		[GET]
		DELETE
	End Enum

	''' <summary>
	''' SendRequest resets this and then fills it with either the reply body or an exception
	''' message, so after a failure it may not be JSON.
	''' </summary>
	Private tResponseString As String
	''' <summary>
	''' Zero means no HTTP response was received, because SendRequest resets it and sets it only
	''' from an actual response.
	''' </summary>
	Private tResponseStatusCode As HttpStatusCode

	Public ReadOnly Property ResponseString As String
		Get
			Return tResponseString
		End Get
	End Property
	Public ReadOnly Property ResponseStatusCode As HttpStatusCode
		Get
			Return tResponseStatusCode
		End Get
	End Property

	Public Sub New()
		' This sets the protocol process-wide for ServicePointManager connections, not just for
		' this instance, forcing TLS 1.2 before any request is made.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
	End Sub

	Public Function Check() As Boolean
		' AndAlso short-circuits, so the status is tested only when SendRequest reached a
		' response; a HEAD reply carries no body.
		Return SendRequest("check", eMethod.HEAD) AndAlso ResponseStatusCode = HttpStatusCode.OK
	End Function

	Public Function LicenseUpdate() As Boolean
		Return SendRequest("license/update", eMethod.[GET]) AndAlso ResponseStatusCode = HttpStatusCode.OK
	End Function

	''' <summary>
	''' On an OK reply the ByRef outputs are filled from the JSON keys status, session and message,
	''' and a missing key leaves the caller's value unchanged. On failure with text, such as a 400
	''' body or an exception message, the same keys are parsed plus errors, which replaces message
	''' when present. Text that is not a JSON object sets only the message output to a fixed error
	''' text. A non-OK success status returns False without touching the outputs.
	''' </summary>
	Public Function EArveldaja_Init_Contract(pLicKey As String, pDBName As String, pOName As String, pORegNo As String, pUHash As String, pEMail As String, ByRef pStatusOUT As String, ByRef pSessionOUT As String, ByRef pMessageOUT As String) As Boolean
		Dim Result As Boolean
		Dim obj As JObject
		Dim t As JToken

1:		obj = New JObject
2:		With obj
3:			.Add("license", pLicKey)
4:			.Add("dbname", pDBName)
5:			.Add("oname", pOName)
6:			.Add("oregno", pORegNo)
7:			.Add("uhash", pUHash)
8:			.Add("e_mail", pEMail)
9:		End With

10:		Result = SendRequest("e_arveldaja/init_contract", eMethod.POST, obj.ToString, "application/json")
11:		If Result Then
12:			If ResponseStatusCode <> HttpStatusCode.OK Then
13:				Result = False
14:			Else
15:				Try
16:					obj = JObject.Parse(ResponseString)
17:					If obj.TryGetValue("status", t) Then
18:						pStatusOUT = t.ToString
19:					End If
20:					If obj.TryGetValue("session", t) Then
21:						pSessionOUT = t.ToString
22:					End If
23:					If obj.TryGetValue("message", t) Then
24:						pMessageOUT = t.ToString
25:					End If
26:				Catch ex As Exception
27:					pMessageOUT = "Viga JSON vastuse lugemisel"
28:				End Try
29:			End If
30:		Else
31:			If tResponseString <> "" Then
32:				Try
33:					obj = JObject.Parse(ResponseString)
34:					If obj.TryGetValue("status", t) Then
35:						pStatusOUT = t.ToString
36:					End If
37:					If obj.TryGetValue("session", t) Then
38:						pSessionOUT = t.ToString
39:					End If
40:					If obj.TryGetValue("message", t) Then
41:						pMessageOUT = t.ToString
42:					End If
43:					If obj.TryGetValue("errors", t) Then
44:						pMessageOUT = t.ToString
45:					End If
46:				Catch ex As Exception
47:					pMessageOUT = "Viga JSON vastuse lugemisel"
48:				End Try
49:			End If
50:		End If
		' A JSON parse failure does not change Result, so True still means a completed request
		' with status OK.
		Return Result
	End Function

	''' <summary>
	''' Follows the same flow and output rules as EArveldaja_Init_Contract, with an extra cregno
	''' field and a different path.
	''' </summary>
	Public Function EArveldaja_Stop_Contract(pLicKey As String, pDBName As String, pOName As String, pORegNo As String, pUHash As String, pEMail As String, pCRegNo As String, ByRef pStatusOUT As String, ByRef pSessionOUT As String, ByRef pMessageOUT As String) As Boolean
		Dim Result As Boolean
		Dim obj As JObject
		Dim t As JToken

1:		obj = New JObject
2:		With obj
3:			.Add("license", pLicKey)
4:			.Add("dbname", pDBName)
5:			.Add("oname", pOName)
6:			.Add("oregno", pORegNo)
7:			.Add("uhash", pUHash)
8:			.Add("e_mail", pEMail)
9:			.Add("cregno", pCRegNo)
10:		End With

11:		Result = SendRequest("e_arveldaja/stop_contract", eMethod.POST, obj.ToString, "application/json")
12:		If Result Then
13:			If ResponseStatusCode <> HttpStatusCode.OK Then
14:				Result = False
15:			Else
16:				Try
17:					obj = JObject.Parse(ResponseString)
18:					If obj.TryGetValue("status", t) Then
19:						pStatusOUT = t.ToString
20:					End If
21:					If obj.TryGetValue("session", t) Then
22:						pSessionOUT = t.ToString
23:					End If
24:					If obj.TryGetValue("message", t) Then
25:						pMessageOUT = t.ToString
26:					End If
27:				Catch ex As Exception
28:					pMessageOUT = "Viga JSON vastuse lugemisel"
29:				End Try
30:			End If
31:		Else
32:			If tResponseString <> "" Then
33:				Try
34:					obj = JObject.Parse(ResponseString)
35:					If obj.TryGetValue("status", t) Then
36:						pStatusOUT = t.ToString
37:					End If
38:					If obj.TryGetValue("session", t) Then
39:						pSessionOUT = t.ToString
40:					End If
41:					If obj.TryGetValue("message", t) Then
42:						pMessageOUT = t.ToString
43:					End If
44:					If obj.TryGetValue("errors", t) Then
45:						pMessageOUT = t.ToString
46:					End If
47:				Catch ex As Exception
48:					pMessageOUT = "Viga JSON vastuse lugemisel"
49:				End Try
50:			End If
51:		End If
		Return Result
	End Function

	''' <summary>
	''' The reply is not parsed; only request completion and an OK status decide the result, and
	''' ResponseString still holds the body afterwards.
	''' </summary>
	Public Function EArveldaja_Notify_Contract(pLicKey As String, pDBName As String, pOName As String, pORegNo As String, pUHash As String, pSession As String, pStatus As String, pRIKStatus As String, pRIKMessage As String) As Boolean
		Dim Result As Boolean
		Dim obj As JObject

		obj = New JObject
		With obj
			.Add("license", pLicKey)
			.Add("dbname", pDBName)
			.Add("oname", pOName)
			.Add("oregno", pORegNo)
			.Add("uhash", pUHash)
			.Add("session", pSession)
			.Add("status", pStatus)
			.Add("rik_status", pRIKStatus)
			.Add("rik_message", pRIKMessage)
		End With

		Result = SendRequest("e_arveldaja/notify_contract", eMethod.POST, obj.ToString, "application/json")
		If Result Then
			If ResponseStatusCode <> HttpStatusCode.OK Then
				Result = False
			End If
		End If
		Return Result
	End Function

	''' <summary>
	''' The reply body is left in ResponseString for the caller to read.
	''' </summary>
	Public Function EArveldaja_Stats() As Boolean
		Return SendRequest("e_arveldaja/stats", eMethod.[GET]) AndAlso ResponseStatusCode = HttpStatusCode.OK
	End Function

	''' <summary>
	''' AcceptOrContentType becomes Content-Type for POST and Accept for other verbs. HttpWebRequest
	''' throws on non-success statuses, so True means a success-range response arrived, and callers
	''' still check for OK themselves.
	''' </summary>
	Private Function SendRequest(sRequestString As String, Method As eMethod, Optional postData As String = "", Optional AcceptOrContentType As String = "application/json") As Boolean
		Dim uWebRequest As HttpWebRequest
		' Option Strict Off lets the WebResponse values from GetResponse and WebException.Response
		' be assigned here without a cast.
		Dim uWebResponse As HttpWebResponse
		Dim Result As Boolean
		Dim byteArray() As Byte

1:		tResponseStatusCode = 0
2:		tResponseString = ""
3:		uWebRequest = WebRequest.CreateHttp(URL & sRequestString)
4:		If Method = eMethod.POST Then
5:			uWebRequest.ContentType = AcceptOrContentType
6:		Else
7:			uWebRequest.Accept = AcceptOrContentType
8:		End If
9:		uWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("SERVICE_USER:SERVICE_PASSWORD")))
10:		uWebRequest.PreAuthenticate = True
11:		uWebRequest.Method = Method.ToString
12:		uWebRequest.ContentLength = 0
		' ContentLength stays zero unless a POST with a non-empty body follows. The UTF-8 byte
		' count is used rather than the string length, because a character like "ä" takes two
		' bytes.
		Try
13:			If postData.Length > 0 AndAlso Method = eMethod.POST Then
14:				byteArray = Encoding.UTF8.GetBytes(postData)
15:				uWebRequest.ContentLength = byteArray.Length
16:				Using dataStream As Stream = uWebRequest.GetRequestStream()
17:					dataStream.Write(byteArray, 0, byteArray.Length)
18:				End Using
19:			End If
20:			tResponseStatusCode = 0
22:			Result = False
23:			uWebResponse = uWebRequest.GetResponse()
24:			Using Reader As New StreamReader(uWebResponse.GetResponseStream())
25:				tResponseString = Reader.ReadToEnd
26:				Reader.Close()
27:			End Using
28:			tResponseStatusCode = uWebResponse.StatusCode
29:			uWebResponse.Close()
30:			Result = True
31:		Catch w As WebException
32:			uWebResponse = w.Response
33:			tResponseString = w.Message
34:			If Not uWebResponse Is Nothing Then
35:				tResponseStatusCode = uWebResponse.StatusCode
36:				If tResponseStatusCode = HttpStatusCode.BadRequest Then
37:					Using r As New StreamReader(uWebResponse.GetResponseStream())
38:						tResponseString = r.ReadToEnd
39:						r.Close()
40:					End Using
41:				End If
				' For error statuses other than 400 the body is not read, so ResponseString keeps
				' the exception message while ResponseStatusCode holds the server's code.
				uWebResponse.Close()
42:			End If
43:			Result = False
44:		Catch p As ProtocolViolationException
45:			tResponseString = p.Message
46:			Result = False
47:		Catch o As InvalidOperationException
48:			tResponseString = o.Message
49:			Result = False
50:		Catch n As NotSupportedException
51:			tResponseString = n.Message
52:			Result = False
53:		Catch e As Exception
54:			tResponseString = e.Message
55:			Result = False
		End Try
		' Both fields have been set on every path, including the general Exception catch, so
		' callers can inspect them whatever is returned.
		Return Result
	End Function

End Class
