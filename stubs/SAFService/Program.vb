' Stand-in for the remote web service that SAFWEBService calls. It holds the e-Arveldaja
' contracts in memory, keyed by dbname + oregno, and always refuses a licence update, as it
' stands in for a licence server too. It is not the real service.

Public Module Program

	Private ReadOnly Contracts As New Dictionary(Of String, JObject)
	Private ReadOnly ContractFields As String() = {"license", "dbname", "oname", "oregno", "uhash", "e_mail"}

	Sub Main(args As String())
		Dim listener = Start(If(args.Length > 0, args(0), "http://127.0.0.1:8765/teenus/liisa/"))
		Console.WriteLine("SAFService stand-in listening on " & listener.Prefixes.First())
		Serve(listener)
	End Sub

	Public Function Start(prefix As String) As HttpListener
		Dim listener As New HttpListener()
		listener.Prefixes.Add(prefix)
		listener.Start()
		Return listener
	End Function

	''' <summary>Answers the requests one at a time until the listener is stopped.</summary>
	Public Sub Serve(listener As HttpListener)
		Dim basePath = New Uri(listener.Prefixes.First()).AbsolutePath
		Do While listener.IsListening
			Dim ctx As HttpListenerContext
			Try
				ctx = listener.GetContext()
			Catch ex As HttpListenerException
				Exit Do
			End Try
			Dim path = ctx.Request.Url.AbsolutePath.Substring(basePath.Length)
			Dim code As Integer
			Dim reply As JObject = Nothing
			Try
				code = Handle(ctx.Request.HttpMethod & " " & path, ctx.Request, reply)
			Catch ex As Newtonsoft.Json.JsonException
				code = Fail("the body is not a JSON object: " & ex.Message, reply)
			End Try
			ctx.Response.StatusCode = code
			If reply IsNot Nothing AndAlso ctx.Request.HttpMethod <> "HEAD" Then
				Dim bytes = Encoding.UTF8.GetBytes(reply.ToString())
				ctx.Response.ContentType = "application/json"
				ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
			End If
			ctx.Response.Close()
		Loop
	End Sub

	Private Function Handle(route As String, request As HttpListenerRequest, ByRef reply As JObject) As Integer
		Dim body As JObject
		Dim contract As JObject = Nothing
		Select Case route
			Case "HEAD check"
				Return 200
			Case "GET license/update"
				Return 403
			Case "GET e_arveldaja/stats"
				reply = New JObject()
				For Each c In Contracts.Values
					Dim status = c("status").ToString()
					reply(status) = reply.Value(Of Integer)(status) + 1
				Next
				Return 200
			Case "POST e_arveldaja/init_contract"
				body = ReadBody(request)
				If Not HasFields(body, ContractFields, reply) Then Return 400
				contract = New JObject(body)
				contract("session") = Guid.NewGuid().ToString("N")
				contract("status") = "pending"
				Contracts(KeyOf(body)) = contract
				Return ContractReply(contract, "contract started", reply)
			Case "POST e_arveldaja/stop_contract"
				body = ReadBody(request)
				If Not HasFields(body, ContractFields.Append("cregno").ToArray(), reply) Then Return 400
				If Not Contracts.TryGetValue(KeyOf(body), contract) Then
					Return Fail("no contract for this dbname and oregno", reply)
				End If
				contract("status") = "stopped"
				Return ContractReply(contract, "contract stopped", reply)
			Case "POST e_arveldaja/notify_contract"
				body = ReadBody(request)
				If Not HasFields(body, {"session", "status"}, reply) Then Return 400
				contract = Contracts.Values.FirstOrDefault(Function(c) c("session").ToString() = body("session").ToString())
				If contract Is Nothing Then Return Fail("unknown session", reply)
				For Each key In {"status", "rik_status", "rik_message"}
					contract(key) = body(key)
				Next
				Return ContractReply(contract, "contract state kept", reply)
		End Select
		Return 404
	End Function

	Private Function ReadBody(request As HttpListenerRequest) As JObject
		Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
			Return JObject.Parse(reader.ReadToEnd())
		End Using
	End Function

	''' <summary>Contracts are held by dbname + oregno.</summary>
	Private Function KeyOf(body As JObject) As String
		Return body("dbname").ToString() & "|" & body("oregno").ToString()
	End Function

	Private Function HasFields(body As JObject, names As String(), ByRef reply As JObject) As Boolean
		For Each name In names
			If String.IsNullOrEmpty(body.Value(Of String)(name)) Then
				Fail("field " & name & " is missing or empty", reply)
				Return False
			End If
		Next
		Return True
	End Function

	Private Function ContractReply(contract As JObject, message As String, ByRef reply As JObject) As Integer
		reply = New JObject From {{"status", contract("status")}, {"session", contract("session")}, {"message", message}}
		Return 200
	End Function

	Private Function Fail(errors As String, ByRef reply As JObject) As Integer
		reply = New JObject From {{"status", "error"}, {"errors", errors}}
		Return 400
	End Function

End Module
