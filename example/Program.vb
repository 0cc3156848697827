' Runs each job of SAFWEBService once, in a caller's order, against the service that App.config
' names. Usage: dotnet run --project example -- "<organisation name>" <registry code>

Module Program

	''' <summary>
	''' One client is shared by Main and Show, so Show can print the status code and body that the
	''' latest call left behind.
	''' </summary>
	Private Service As New SAFWEBService()

	Sub Main(args As String())
		' Both arguments are required, because indexing args throws when fewer than two are given.
		Dim oname = args(0), oregno = args(1)
		Dim status As String = "", session As String = "", message As String = ""

		Show("Check", Service.Check())
		' The call fills status, session and message. The session it returns is passed to the
		' notify call on the next line, so these two calls must stay in this order.
		Show("EArveldaja_Init_Contract", Service.EArveldaja_Init_Contract("example-licence", "exampledb", oname, oregno, "userhash", "user@example.com", status, session, message), status, session, message)
		Show("EArveldaja_Notify_Contract", Service.EArveldaja_Notify_Contract("example-licence", "exampledb", oname, oregno, "userhash", session, "active", "OK", "accepted"))
		Show("EArveldaja_Stats", Service.EArveldaja_Stats())
		Show("EArveldaja_Stop_Contract", Service.EArveldaja_Stop_Contract("example-licence", "exampledb", oname, oregno, "userhash", "user@example.com", oregno, status, session, message), status, session, message)
		Show("LicenseUpdate", Service.LicenseUpdate())
	End Sub

	Private Sub Show(name As String, result As Boolean, ParamArray outputs As String())
		Console.WriteLine("{0}: {1}", name, result)
		' The three outputs fill the three placeholders of the format as one array.
		If outputs.Length > 0 Then Console.WriteLine("  status={0} session={1} message={2}", outputs)
		' The status code is printed as its number, for example 403 when the licence update is
		' refused.
		Console.WriteLine("  {0} {1}", CInt(Service.ResponseStatusCode), Service.ResponseString)
	End Sub

End Module
