Imports AlertDispatcherLib

Module ConsoleMain

	''' <summary>
	''' Shared by every menu routine. It is assigned only in Main, so those routines must not run
	''' before Main has created the dispatcher.
	''' </summary>
	Dim dispatcher As AlertDispatcherLib.AlertDispatcher

	Public Sub Main()
		dispatcher = New AlertDispatcher()
		' The handlers are attached before the first menu is drawn, so dispatcher events raised by
		' any later menu action are written to the console.
		AddHandler dispatcher.DebugLog, AddressOf OnDebugLog
		AddHandler dispatcher.ConnectedServer, AddressOf OnConnectedServer
		AddHandler dispatcher.DisconnectedServer, AddressOf OnDisconnectedServer
		AddHandler dispatcher.MessageUpdate, AddressOf OnMessageUpdate
		MainMenu()
	End Sub

	''' <summary>
	''' A parameter with no As clause is typed Object, so whatever value the event supplies is
	''' passed straight to WriteLine.
	''' </summary>
	Public Sub OnDebugLog(ByVal Message)
		Console.WriteLine(Message)
	End Sub

	Public Sub OnConnectedServer()
		Console.WriteLine(">> Connected")
	End Sub

	Public Sub OnDisconnectedServer()
		Console.WriteLine(">> Disconnected")
	End Sub

	''' <summary>
	''' Of the ten values the event supplies, only PhoneNumber and Message are printed; the rest are
	''' ignored.
	''' </summary>
	Public Sub OnMessageUpdate(ByVal TrackingID, ByVal MessageStatus, ByVal InOut, ByVal PhoneNumber, ByVal Name, ByVal Message, ByVal Keyword, ByVal ErrorText, ByVal DateTime, ByVal FinishDateTime)
      Console.WriteLine(" >> Message Status | PhoneNumber = " & PhoneNumber & " | Text = " & Message)
   End Sub

	Public Sub PrintMainMenu()
		' Console.ReadKey echoes the pressed key, so this blank line moves the menu off the line
		' holding that echo.
		Console.WriteLine("")
		Console.WriteLine("-------------------------------")
		Console.WriteLine("[0] - Exit")
		Console.WriteLine("[1] - Send SMS")
		Console.WriteLine("[2] - Receive SMS")
		Console.WriteLine("[3] - Set API Paraphrase")
	End Sub

	Public Sub PrintSendSmsMenu()
		Console.WriteLine("")
		Console.WriteLine("-------------------------------")
		Console.WriteLine("[0] - Exit")
		Console.WriteLine("[1] - Check Server")
		Console.WriteLine("[2] - Send SMS")
	End Sub

	Public Sub SendSmsMenu()
		' Only [0] leaves this loop; any other unlisted key just redraws the menu.
		While (True)
			PrintSendSmsMenu()

			Dim KeyInfo As ConsoleKeyInfo = Console.ReadKey()
			If KeyInfo.KeyChar = "0" Then
				Return

			ElseIf KeyInfo.KeyChar = "1" Then
				dispatcher.CheckServer()

			ElseIf KeyInfo.KeyChar = "2" Then
				' Starts empty, is passed to SendSms, and is printed afterwards showing whatever
				' value it holds once the call returns.
				Dim TrackingID As String = ""
				Dim R As String
				Dim Number As String
				Dim Message As String

            ' Ends the line holding the echoed "2" so the prompt starts on a new line.
            Console.WriteLine("")
				Console.Write("Enter Phone Number: ")
				Number = Console.ReadLine()
				Console.Write("Enter Message Text: ")
				Message = Console.ReadLine()

            ' R is printed as returned and nothing here branches on it, so a failed send still
            ' falls through to the two output lines.
            R = dispatcher.SendSms(Number, Message, "", Date.Now, 2, 0, TrackingID)

            Console.WriteLine("Result = " & R)
				Console.WriteLine("TrackingID = " & TrackingID)

			End If
		End While
	End Sub

	Public Sub ReceiveSmsMenu()
		Console.WriteLine("Waiting for incoming messages...")
		Console.WriteLine("Press [0] to Exit")

		' Only [0] ends the wait; every other key is read and ignored.
		While (True)
			' The loop polls nothing itself; any output during the wait comes from the dispatcher
			' event handlers attached in Main.
			Dim KeyInfo As ConsoleKeyInfo = Console.ReadKey()
			If KeyInfo.KeyChar = "0" Then
				Return
			End If

		End While
	End Sub

	Public Sub EnterAPIParaphrase()
		Console.WriteLine("")
		Console.Write("Enter API Paraphrase: ")
		Dim Paraphrase As String = Console.ReadLine()
		' An empty line is assigned as-is.
		dispatcher.APIParaphrase = Paraphrase
	End Sub

	''' <summary>
	''' Each submenu returns here and the main menu is redrawn. Leaving this loop ends Main and with
	''' it the program.
	''' </summary>
	Public Sub MainMenu()
		While (True)
			PrintMainMenu()

			Dim KeyInfo As ConsoleKeyInfo = Console.ReadKey()
			If KeyInfo.KeyChar = "0" Then
				Return
			ElseIf KeyInfo.KeyChar = "1" Then
				SendSmsMenu()
			ElseIf KeyInfo.KeyChar = "2" Then
				ReceiveSmsMenu()
			ElseIf KeyInfo.KeyChar = "3" Then
				EnterAPIParaphrase()
			End If

		End While
	End Sub


End Module
