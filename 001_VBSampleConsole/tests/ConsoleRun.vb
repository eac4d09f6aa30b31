' Runs the built console in a terminal, which Console.ReadKey needs (script gives it one), with
' ALERTDISPATCHER_GATEWAY set to a fresh folder, and types into it as a user does.
Friend NotInheritable Class ConsoleRun
	Implements IDisposable

	Public ReadOnly Gateway As String = Directory.CreateTempSubdirectory().FullName
	Private ReadOnly Program As Process
	Private ReadOnly Output As New StringBuilder()
	Private Seen As Integer

	Public Sub New()
		Dim Info As New ProcessStartInfo("script", "-qefc ""dotnet " & Path.Combine(AppContext.BaseDirectory, "VBSampleConsole.dll") & """ /dev/null")
		Info.RedirectStandardInput = True
		Info.RedirectStandardOutput = True
		Info.Environment("ALERTDISPATCHER_GATEWAY") = Gateway
		Program = Process.Start(Info)
		Task.Run(AddressOf ReadOutput)
		WaitFor("[3] - Set API Paraphrase")
	End Sub

	Private Sub ReadOutput()
		Dim Buffer(1023) As Char
		Dim Count As Integer = Program.StandardOutput.Read(Buffer, 0, Buffer.Length)
		While Count > 0
			SyncLock Output
				Output.Append(Buffer, 0, Count)
			End SyncLock
			Count = Program.StandardOutput.Read(Buffer, 0, Buffer.Length)
		End While
	End Sub

	' Types the keys, then returns what the console prints from the last wait up to the expected text.
	Public Function Type(ByVal Keys As String, ByVal Expected As String) As String
		Program.StandardInput.Write(Keys)
		Program.StandardInput.Flush()
		Return WaitFor(Expected)
	End Function

	Public Function WaitFor(ByVal Expected As String) As String
		Dim Deadline As Date = Date.Now.AddSeconds(30)
		While Date.Now < Deadline
			SyncLock Output
				Dim Found As Integer = Output.ToString().IndexOf(Expected, Seen)
				If Found >= 0 Then
					Dim Printed As String = Output.ToString(Seen, Found + Expected.Length - Seen)
					Seen = Found + Expected.Length
					Return Printed
				End If
			End SyncLock
			Thread.Sleep(50)
		End While
		Throw New TimeoutException("""" & Expected & """ not printed in: " & Output.ToString())
	End Function

	' Types the keys that should end the program, keeping standard input open until it exits.
	Public Function Quit(ByVal Keys As String) As Integer
		Program.StandardInput.Write(Keys)
		Program.StandardInput.Flush()
		If Not Program.WaitForExit(30000) Then Return -1
		Return Program.ExitCode
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		If Not Program.HasExited Then Program.Kill(True)
		Program.Dispose()
		Directory.Delete(Gateway, True)
	End Sub
End Class
