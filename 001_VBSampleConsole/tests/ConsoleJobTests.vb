' Each menu job of the console, typed into the program that Sub Main starts.
Public Class ConsoleJobTests

	''' <summary>
	''' From the main menu, [3] and the key "secret" ending in a carriage return, as Enter sends it;
	''' the wait ends when the main menu is printed again.
	''' </summary>
	Private Shared Sub SetParaphrase(ByVal Run As ConsoleRun)
		Run.Type("3", "Enter API Paraphrase: ")
		Run.Type("secret" & vbCr, "[3] - Set API Paraphrase")
	End Sub

	' From the Send SMS menu: [2], a number and a text; returns what is printed up to the menu again.
	Private Shared Function SendSms(ByVal Run As ConsoleRun) As String
		Run.Type("2", "Enter Phone Number: ")
		Run.Type("5551234" & vbCr, "Enter Message Text: ")
		Return Run.Type("Hello there" & vbCr, "[2] - Send SMS")
	End Function

	<Fact>
	Public Sub SetParaphraseThenCheckServerConnects()
		Using Run As New ConsoleRun()
			SetParaphrase(Run)
			' Option 1 opens a menu that lists [2] - Send SMS, and every test starts from there.
			Run.Type("1", "[2] - Send SMS")
			' With a key set, option 1 of that menu prints >> Connected.
			Run.Type("1", ">> Connected")
			' Both zeros go in one write, and the run must end with exit code 0.
			Assert.Equal(0, Run.Quit("00"))
		End Using
	End Sub

	<Fact>
	Public Sub SendSmsWritesTheMessageToTheOutbox()
		Using Run As New ConsoleRun()
			SetParaphrase(Run)
			Run.Type("1", "[2] - Send SMS")
			Dim Printed As String = SendSms(Run)
			Assert.Contains(" >> Message Status | PhoneNumber = 5551234 | Text = Hello there", Printed)
			Assert.Contains("Result = OK", Printed)
			' The capture is empty when no tracking ID is printed, which NotEmpty rejects.
			Dim TrackingID As String = Regex.Match(Printed, "TrackingID = (\S*)").Groups(1).Value
			Assert.NotEmpty(TrackingID)
			' The outbox file is named after the tracking ID and holds the number, a line feed and
			' the text, with no newline at the end.
			Assert.Equal("5551234" & vbLf & "Hello there", File.ReadAllText(Path.Combine(Run.Gateway, "outbox", TrackingID & ".txt")))
			Assert.Equal(0, Run.Quit("00"))
		End Using
	End Sub

	<Fact>
	Public Sub ReceiveSmsPrintsIncomingMessagesUntilZero()
		Using Run As New ConsoleRun()
			Directory.CreateDirectory(Path.Combine(Run.Gateway, "inbox"))
			SetParaphrase(Run)
			Run.Type("2", "Press [0] to Exit")
			Dim Message As String = Path.Combine(Run.Gateway, "message.tmp")
			' The message is written under another name and then moved, so the inbox never shows a
			' half-written file.
			File.WriteAllText(Message, "5557654" & vbLf & "Incoming text" & vbLf)
			File.Move(Message, Path.Combine(Run.Gateway, "inbox", "message.txt"))
			Run.WaitFor(" >> Message Status | PhoneNumber = 5557654 | Text = Incoming text")
			Assert.Equal(0, Run.Quit("00"))
		End Using
	End Sub

	<Fact>
	Public Sub EmptyParaphraseIsRefused()
		Using Run As New ConsoleRun()
			' No key has been set in this run.
			Run.Type("1", "[2] - Send SMS")
			Run.Type("1", ">> Disconnected")
			Dim Printed As String = SendSms(Run)
			' Trim drops the carriage return that the terminal adds at the end of the line.
			Dim Result As String = Regex.Match(Printed, "Result = (.*)").Groups(1).Value.Trim()
			Assert.NotEmpty(Result)
			Assert.NotEqual("OK", Result)
			Assert.Equal("", Regex.Match(Printed, "TrackingID = (\S*)").Groups(1).Value)
			Assert.False(Directory.Exists(Path.Combine(Run.Gateway, "outbox")))
			Assert.Equal(0, Run.Quit("00"))
		End Using
	End Sub
End Class
