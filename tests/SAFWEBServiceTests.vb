''' <summary>Starts the stand-in service at the URL that App.config gives the library.</summary>
Public Class StandIn
	Implements IDisposable

	''' <summary>
	''' The listener is started while the field is initialised, so the port is already bound when
	''' the constructor hands the listener to Serve.
	''' </summary>
	Private ReadOnly Listener As HttpListener = SAFService.Program.Start("http://127.0.0.1:8766/teenus/liisa/")

	Public Sub New()
		Task.Run(Sub() SAFService.Program.Serve(Listener))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Stopping the listener makes the waiting GetContext throw HttpListenerException, which
		' ends the loop in Serve.
		Listener.Stop()
	End Sub
End Class

Public Class SAFWEBServiceTests
	Implements IClassFixture(Of StandIn)

	Private ReadOnly Service As New SAFWEBService()
	''' <summary>
	''' The contract calls write their outputs into these fields, and the asserts read them
	''' afterwards.
	''' </summary>
	Private Status As String, Session As String, Message As String

	Private Function Init(oregno As String, Optional email As String = "user@example.com") As Boolean
		Return Service.EArveldaja_Init_Contract("lic", "testdb", "Test OÜ", oregno, "hash", email, Status, Session, Message)
	End Function

	Private Function StopContract(oregno As String) As Boolean
		Return Service.EArveldaja_Stop_Contract("lic", "testdb", "Test OÜ", oregno, "hash", "user@example.com", "c1", Status, Session, Message)
	End Function

	<Fact>
	Public Sub Check_IsTrueWhenTheServiceAnswers()
		Assert.True(Service.Check())
	End Sub

	<Fact>
	Public Sub InitContract_GivesPendingStatusAndSession()
		Assert.True(Init("1001"))
		Assert.Equal("pending", Status)
		Assert.False(String.IsNullOrEmpty(Session))
		Assert.Equal("contract started", Message)
	End Sub

	<Fact>
	Public Sub StopContract_StopsTheStartedContract()
		Init("1002")
		Dim started = Session
		Assert.True(StopContract("1002"))
		Assert.Equal("stopped", Status)
		Assert.Equal(started, Session)
	End Sub

	<Fact>
	Public Sub NotifyContract_SetsTheStatusSent()
		Init("1003")
		Assert.True(Service.EArveldaja_Notify_Contract("lic", "testdb", "Test OÜ", "1003", "hash", Session, "active", "OK", ""))
		Assert.Equal("active", JObject.Parse(Service.ResponseString)("status").ToString())
	End Sub

	<Fact>
	Public Sub Stats_CountsContractsByStatus()
		Assert.True(Service.EArveldaja_Stats())
		Dim before = JObject.Parse(Service.ResponseString)
		Init("1004")
		Init("1005")
		StopContract("1005")
		Assert.True(Service.EArveldaja_Stats())
		Dim after = JObject.Parse(Service.ResponseString)
		Assert.Equal(before.Value(Of Integer)("pending") + 1, after.Value(Of Integer)("pending"))
		Assert.Equal(before.Value(Of Integer)("stopped") + 1, after.Value(Of Integer)("stopped"))
	End Sub

	<Fact>
	Public Sub LicenseUpdate_IsRefused()
		Assert.False(Service.LicenseUpdate())
		Assert.Equal(HttpStatusCode.Forbidden, Service.ResponseStatusCode)
	End Sub

	<Fact>
	Public Sub InitContract_EmptyField_GivesTheServiceErrorAndKeepsTheSession()
		' This value is set beforehand so the test can show that a refused init leaves the session
		' untouched while status and message carry the service's error.
		Session = "caller's"
		Assert.False(Init("1006", email:=""))
		Assert.Equal("error", Status)
		Assert.Equal("field e_mail is missing or empty", Message)
		Assert.Equal("caller's", Session)
	End Sub

	<Fact>
	Public Sub UnknownContractOrSession_GivesFalse()
		Assert.False(StopContract("never-started"))
		Assert.Equal("no contract for this dbname and oregno", Message)
		Assert.False(Service.EArveldaja_Notify_Contract("lic", "testdb", "Test OÜ", "1007", "hash", "no-such-session", "active", "", ""))
		Assert.Equal(HttpStatusCode.BadRequest, Service.ResponseStatusCode)
	End Sub

	<Fact>
	Public Sub InitContract_NothingListening_GivesTheFixedText()
		' Reflection points the private URL field at port 1, where nothing listens, so the call
		' fails before any JSON comes back.
		GetType(SAFWEBService).GetField("URL", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Service, "http://127.0.0.1:1/")
		Assert.False(Init("1008"))
		Assert.Equal("Viga JSON vastuse lugemisel", Message)
	End Sub

End Class
