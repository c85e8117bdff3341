Imports System.Text
Imports System.IO.Pipes
Imports System.Windows.Forms


Public Class PipeServer
	Public Shared owner As GoogleCalendar_Service
	Public Shared pipeName As String
	Private Shared pipeServer As NamedPipeServerStream
	Private Shared ReadOnly BufferSize As Integer = 256

    ''' <summary>
    ''' Only these exact labels change the interval, in milliseconds (e.g. "2 Minuten" = 2 × 60 ×
    ''' 1000 = 120000); any other text leaves TimerIntervall unchanged. The new interval goes to the
    ''' registry value ServiceIntervall, which the worker reads before each pause.
    ''' </summary>
    Private Shared Sub SetTimer(text As String)
		With owner.thisTimer
			Select Case text
				Case "5 Sekunden"
					owner.TimerIntervall = 5000
				Case "15 Sekunden"
					owner.TimerIntervall = 15000
				Case "30 Sekunden"
					owner.TimerIntervall = 30000
				Case "1 Minute"
					owner.TimerIntervall = 60000
				Case "2 Minuten"
					owner.TimerIntervall = 120000
				Case "3 Minuten"
					owner.TimerIntervall = 180000
				Case "5 Minuten"
					owner.TimerIntervall = 300000
				Case Else
					Exit Sub
			End Select
			My.Computer.Registry.SetValue("HKEY_USERS\.DEFAULT\Software\JalviTra\PN_Google_Service", "ServiceIntervall", owner.TimerIntervall)
		End With

	End Sub


	Public Shared Sub createPipeServer()
		Dim decoder As Decoder = Encoding.Default.GetDecoder()
		' A VB array bound is the last index, so these arrays hold BufferSize + 1 elements; reads
		' fill at most BufferSize.
		Dim bytes(BufferSize) As Byte
		Dim chars(BufferSize) As Char
		Dim numBytes As Integer = 0
		Dim stringBuilder As New StringBuilder()

		Try
			' Message mode lets IsMessageComplete mark the end of one command.
			pipeServer = New NamedPipeServerStream(pipeName, PipeDirection.In, 1, PipeTransmissionMode.Message, PipeOptions.Asynchronous)


			While True
				pipeServer.WaitForConnection()

				Try
				Do
					stringBuilder.Length = 0
					Do
						numBytes = pipeServer.Read(bytes, 0, BufferSize)
						If numBytes > 0 Then
							Dim charCount = decoder.GetCharCount(bytes, 0, numBytes)
							decoder.GetChars(bytes, 0, numBytes, chars, 0, False)
							stringBuilder.Append(chars, 0, charCount)
						End If

					Loop Until numBytes = 0 Or pipeServer.IsMessageComplete


					' Drops any incomplete character left from this message so it cannot leak into
					' the next one.
					decoder.Reset()
					If numBytes > 0 Then
						SetTimer(stringBuilder.ToString())
					End If

				Loop Until numBytes = 0
				Catch ex As IO.IOException
					' The client broke the connection off; its unfinished text is dropped.
					decoder.Reset()
				End Try


				' Read returned 0 because the client closed, or the connection broke, so the single
				' instance is freed for the next client.
				pipeServer.Disconnect()

			End While
		Catch ex As Exception
			' Any other exception ends the loop, and the pipe is not created again. A service shows
			' no dialog, so the error goes to its error log.
			owner.WriteErrorLog(ex.Message)
		Finally
			If pipeServer IsNot Nothing Then pipeServer.Dispose()
		End Try

	End Sub


End Class
