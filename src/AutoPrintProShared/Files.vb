' Waits for a file to become openable before later processing, polling on the calling thread.
' WaitForFileEx probes with CanOpenNormally, a read-only open that tolerates other readers.
' WaitForFile probes with IsDone, an open that refuses all sharing, so it succeeds only once no
' other handle is held. Both read their timeout in seconds from the PauseForSeconds setting, pump
' window messages between probes, and log entry, outcome and exit through a new log object per
' message.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports ElnetoShared.CYSUtil

Namespace AutoPrintProShared
	Public Module Files


		Private Structure SECURITY_ATTRIBUTES
			Dim nLength As Integer
			Dim lpSecurityDescriptor As Integer
			Dim bInheritHandle As Integer
		End Structure
		Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
		Private Const GENERIC_READ As Integer = &H80000000
		Private Const NO_SHARING As Integer = &H0
		Private Const FILE_SHARE_READ As Integer = &H1
		Private Const OPEN_EXISTING As Short = 3
		Private Const FILE_INVALID_HANDLE As Integer = -1

		Private Declare Unicode Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
		Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
		Public Function CanOpenNormally(ByVal strPath As String) As Boolean
			Dim blnAnswer As Boolean = False
			Try
				Dim fs As FileStream
				' File.OpenRead shares the file for reading only, so this open fails while another
				' process holds the file open for writing. Any exception, including a missing
				' file, yields False.
				fs = File.OpenRead(strPath)
				fs.Close()

				blnAnswer = True
			Catch
				blnAnswer = False
			End Try
			Return blnAnswer
		End Function
		Public Function WaitForFileEx(ByRef strPath As String, ByRef section As String, ByRef friendlyName As String) As Boolean
			' Any runtime error jumps to Err_Handler, which shows a message box. The function then
			' falls out of End Function and returns the default False.
			On Error GoTo Err_Handler

			Dim blnWorked As Boolean = False
			Dim DoAgain As Boolean = True
			Dim lngElapsed As Integer
			Dim TimeStart As Date = Date.Now
			Dim isComplete As Boolean
			WriteToLog(section, "WaitForFileEx", "Entering with " & strPath)
			' The timeout is read from the registry settings under the application title and
			' m_section, and is 3 when the value is absent.
			Dim seconds As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "PauseForSeconds", 3))
			Do While DoAgain = True
				Application.DoEvents()
				System.Threading.Thread.Sleep(100)
				isComplete = CanOpenNormally(strPath)
				If isComplete = False Then
					' DateDiff counts whole seconds, so with the default of 3 the loop gives up
					' only once 4 full seconds have passed, which is about 40 probes at 100 ms
					' each. Abs keeps a clock set backwards from producing a negative span.
					lngElapsed = System.Math.Abs(DateDiff(DateInterval.Second, TimeStart, Date.Now))
					If lngElapsed > seconds Then
						DoAgain = False
						Exit Do
					End If
				Else
					WriteToLog(section, "WaitForFileEx", "File opened normally")
					DoAgain = False
					Exit Do
				End If
				Application.DoEvents()
			Loop
			If isComplete = True Then
				blnWorked = True
			Else
				WriteToLog(section, "WaitForFileEx", "File never opened: " & CStr(Err.LastDllError))
			End If
			WriteToLog(section, "WaitForFileEx", "Leaving")
			Return blnWorked
' Reached only through an error, because the normal path returns above.
Err_Handler:
			YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, section & ".WaitForFile")
		End Function

		Public Function WaitForFile(ByRef strPath As String, ByRef section As String, ByRef friendlyName As String) As Boolean
			On Error GoTo Err_Handler

			Dim blnWorked As Boolean = False
			Dim TimeStart As Date = Date.Now
			Dim lngElapsed As Integer
			WriteToLog(section, "WaitForFile", "Entering with " & strPath)
			Dim seconds As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), m_section, "PauseForSeconds", 3))

			' IsDone is tested before the first sleep, so a file that is already free returns True
			' with zero elapsed time.
			Do While Not IsDone(strPath)
				System.Threading.Thread.Sleep(200)
				Application.DoEvents()
				lngElapsed = System.Math.Abs(DateDiff(DateInterval.Second, TimeStart, Date.Now))
				If lngElapsed > seconds Then
					WriteToLog(section, "WaitForFile", "File never opened: " & CStr(Err.LastDllError))
					Exit Do
				End If
			Loop
			' Success is judged by time rather than by IsDone. An exit through the timeout branch
			' always has elapsed above seconds, which gives False.
			blnWorked = lngElapsed <= seconds
			WriteToLog(section, "WaitForFile", "Leaving elapsed time = " & lngElapsed.ToString)

			Return blnWorked

Err_Handler:
			YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, section & ".WaitForFile")
		End Function

		Public Function IsDone(ByVal ThePath As String) As Boolean
			Try
				' FileShare.None makes this open fail while any other handle to the file exists,
				' which is a stricter test than CanOpenNormally.
				Dim fs As IO.FileStream = IO.File.Open(ThePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
				fs.Close()
			Catch ioe As IO.IOException
				Return False
			Catch ex As Exception
				Return False
			End Try

			Return True
		End Function
		Private Sub WriteToLog(ByRef section As String, ByRef functionName As String, ByRef msg As String)
			' A new log object is created for each message, so no logging state is kept between
			' calls.
			Dim myLog As New ElnetoShared.CLog
			myLog.SaveMessage(section, functionName, msg)
			myLog = Nothing
		End Sub

	End Module
End Namespace
