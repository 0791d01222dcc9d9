' Wraps an Engine.FileConverter, which is created on first use, so callers can set conversion
' inputs and options, run Execute, and read back the output and errors. Each wrapper property and
' Execute forwards to the converter, can log each call to a per-instance text file, and swallows
' exceptions by logging them and returning "", 0 or False. The callers set inputs and options
' first, then call Execute, then read OutputString, ErrorCount or Errors. When OutputStringMaxSize
' is above zero, HTML output is trimmed to that size by CorrectTruncatedHTML, which closes off
' unfinished tables and appends a truncation notice. Setting LogProcess before any other member
' also records the converter's creation.
Imports KHNetworkSecurity
Imports dtSearch

''' <summary>
''' Owns a single converter instance, which Dispose releases. Any member used after Dispose creates
''' a fresh converter through CheckConverter.
''' </summary>
Public Class Converter
	Implements IDisposable

	''' <summary>
	''' Gates every log write in the class. Only the LogProcess setter changes it.
	''' </summary>
	Private mbLog As Boolean = False
	''' <summary>
	''' Full path of the current log file while logging is on, and "" otherwise. The LogProcess
	''' setter builds it in three steps: base folder, then the day's subfolder, then the file name.
	''' </summary>
	Private msLogFile As String = ""

	''' <summary>
	''' Created lazily by CheckConverter, then disposed and reset to Nothing by Dispose.
	''' </summary>
	Private moDTConverter As Engine.FileConverter

	''' <summary>
	''' Turning logging on prepares a dated folder under the temp path and picks a new log file
	''' name. Turning it off only clears the path, so no log files are deleted.
	''' </summary>
	Public Property LogProcess As Boolean
		Get
			Return mbLog
		End Get
		Set(value As Boolean)
			Dim sFolder As String
			If value Then
				msLogFile = System.IO.Path.GetTempPath() & "KHFConverterLogs"
				If Not System.IO.Directory.Exists(msLogFile) Then
					System.IO.Directory.CreateDirectory(msLogFile)
				End If
				' Any subfolder whose name is not today's yyyyMMdd string is removed along with
				' its contents, so only the current day's logs are kept.
				Dim asDirs() As String = System.IO.Directory.GetDirectories(msLogFile)
				For Each sDir As String In asDirs
					sFolder = System.IO.Path.GetFileName(sDir)
					If sFolder <> DateTime.Today.ToString("yyyyMMdd") Then
						' Deletion failures, such as a folder still in use, are ignored so that
						' one stale folder cannot stop logging from being enabled.
						Try
							System.IO.Directory.Delete(sDir, True)
						Catch
						End Try
					End If
				Next
				msLogFile = msLogFile & "\" & DateTime.Today.ToString("yyyyMMdd")
				If Not System.IO.Directory.Exists(msLogFile) Then
					System.IO.Directory.CreateDirectory(msLogFile)
				End If
				' A GUID in "N" format, meaning 32 hex digits, gives each enable call its own
				' file. Setting True twice therefore starts a second log file.
				msLogFile = msLogFile & "\DTSearchConverterLog" & Guid.NewGuid().ToString("N") & ".txt"
				mbLog = True
			Else
				msLogFile = ""
				mbLog = False
			End If
		End Set
	End Property

	''' <summary>
	''' Write-only pass-through to the converter. A failed set leaves the converter's value
	''' unchanged and is reported only in the log.
	''' </summary>
	Public WriteOnly Property BeforeHit As String
		Set(value As String)
			' CheckConverter runs outside the Try in every member, so an exception while creating
			' the converter reaches the caller instead of being swallowed.
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set BeforeHit" & vbCrLf)
				End If
				moDTConverter.BeforeHit = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set BeforeHit: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	Public WriteOnly Property AfterHit As String
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set AfterHit" & vbCrLf)
				End If
				moDTConverter.AfterHit = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set AfterHit: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' The getter returns "" if the converter throws, so a read failure looks the same as an unset
	''' value.
	''' </summary>
	Public Property InputFile As String
		Get
			CheckConverter()
			Dim sResult As String = ""
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get InputFile" & vbCrLf)
				End If
				sResult = moDTConverter.InputFile
				If mbLog Then
					If String.IsNullOrEmpty(sResult) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputFile: (empty)" & vbCrLf)
					Else
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputFile: " & sResult & vbCrLf)
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get InputFile: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try
		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputFile" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputFile to: " & value & vbCrLf)
				End If
				' The path is handed over before the existence check. A missing file is only noted
				' in the log and is not rejected.
				moDTConverter.InputFile = value
				If mbLog Then
					Try
						If Not NetworkSecurity.FileExists(value) Then
							NetworkSecurity.FileAppendAllText(msLogFile, "    !!!   Set InputFile to: " & value & vbCrLf & " == file does not exist" & vbCrLf)
						End If
					Catch ex As Exception
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "error in Set InputFile check File Existence: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
						End If
					End Try
				End If
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set InputFile: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Same forwarding and logging pattern as InputFile, without any file check.
	''' </summary>
	Public Property InputFields As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get InputFields" & vbCrLf)
				End If
				Dim sResult As String = moDTConverter.InputFields
				If mbLog Then
					If String.IsNullOrEmpty(sResult) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputFields: (empty)" & vbCrLf)
					Else
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputFields: " & sResult & vbCrLf)
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get InputFields: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try
		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputFields" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputFields to: " & value & vbCrLf)
				End If
				moDTConverter.InputFields = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set InputFields: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Same pattern as InputFields. When logging is on, the full text value is written to the log.
	''' </summary>
	Public Property InputText As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get InputText" & vbCrLf)
				End If
				Dim sResult As String = moDTConverter.InputText
				If mbLog Then
					If String.IsNullOrEmpty(sResult) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputText: (empty)" & vbCrLf)
					Else
						NetworkSecurity.FileAppendAllText(msLogFile, "Got InputText: " & sResult & vbCrLf)
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get InputText: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try
		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputText" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set InputText to: " & value & vbCrLf)
				End If
				moDTConverter.InputText = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set InputText: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Hit positions are exposed as one space-separated string, while the converter itself holds an
	''' Integer array.
	''' </summary>
	Public Property Hits As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get Hits" & vbCrLf)
				End If
				Dim aHits() As Integer = moDTConverter.Hits
				Dim iHit As Integer
				Dim sResult As String = ""
				' The values are joined with single spaces and no trailing space. For example, {3,
				' 17, 42} gives "3 17 42", and an empty array gives "".
				For iHit = 0 To aHits.Length - 1
					If sResult <> "" Then
						sResult = sResult & " "
					End If
					sResult = sResult & aHits(iHit).ToString
				Next
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got Hits: " & sResult & vbCrLf)
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get Hits: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try

		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set Hits" & vbCrLf)
					If Not String.IsNullOrEmpty(value) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Set Hits to: " & value & vbCrLf)
					End If
				End If
				Dim asVals() As String
				Dim aHits(-1) As Integer
				' A Nothing value throws here. The exception is caught below, and the converter's
				' hits stay as they were.
				asVals = value.Split(" "c)
				Dim iVal As Integer
				Dim iChk As Integer
				For iVal = 0 To asVals.Length - 1
					' Consecutive spaces produce empty tokens, and these are skipped. For example,
					' "3  x 17" splits into "3", "", "x", "17".
					If Not String.IsNullOrEmpty(asVals(iVal)) AndAlso asVals(iVal) <> "" Then
						iChk = -1
						Try
							iChk = Convert.ToInt32(asVals(iVal))
						Catch ex As Exception
						End Try
						' -1 marks a token that failed to convert, so "x" is dropped and "3  x 17"
						' yields {3, 17}. A literal "-1" token is dropped in the same way.
						If iChk <> -1 Then
							Array.Resize(aHits, aHits.Length + 1)
							aHits(aHits.Length - 1) = iChk
						End If
					End If
				Next
				' The whole array is replaced, so any earlier hits are discarded rather than
				' merged.
				moDTConverter.Hits = aHits
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set Hits: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Plain pass-through with the same logging and exception handling as the other string
	''' properties.
	''' </summary>
	Public Property AlphabetLocation As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get AlphabetLocation" & vbCrLf)
				End If
				Dim sResult As String = moDTConverter.AlphabetLocation
				If mbLog Then
					If String.IsNullOrEmpty(sResult) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Got AlphabetLocation: (empty)" & vbCrLf)
					Else
						NetworkSecurity.FileAppendAllText(msLogFile, "Got AlphabetLocation: " & sResult & vbCrLf)
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get AlphabetLocation: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try

		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set AlphabetLocation" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set AlphabetLocation to: " & value & vbCrLf)
				End If
				moDTConverter.AlphabetLocation = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set AlphabetLocation: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Execute may switch the converter to True after a cancelled file conversion, so this getter
	''' can report True afterwards even if the caller set False.
	''' </summary>
	Public Property OutputToString As Boolean
		Get
			CheckConverter()
			Dim bResult As Boolean = False
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputToString" & vbCrLf)
				End If
				bResult = moDTConverter.OutputToString
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputToString: " & bResult.ToString & vbCrLf)
				End If
				Return bResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get OutputToString: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return False
			End Try

		End Get
		Set(value As Boolean)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputToString" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputToString to: " & value.ToString & vbCrLf)
				End If
				moDTConverter.OutputToString = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set OutputToString: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' When logging is on, the getter also notes whether the target file already exists. That check
	''' has its own Try, so a failure there still returns the path.
	''' </summary>
	Public Property OutputFile As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputFile" & vbCrLf)
				End If
				Dim sResult As String = moDTConverter.OutputFile
				If mbLog Then
					If String.IsNullOrEmpty(sResult) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputFile: (empty)" & vbCrLf)
					Else
						NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputFile: " & sResult & vbCrLf)
						Try
							If NetworkSecurity.FileExists(sResult) Then
								NetworkSecurity.FileAppendAllText(msLogFile, "   === File already exists" & vbCrLf)
							End If
						Catch ex As Exception
							NetworkSecurity.FileAppendAllText(msLogFile, "   === error checking existence in Get OutputFile: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
						End Try
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get OutputFile: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try
		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputFile" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputFile to: " & value & vbCrLf)
				End If
				' The existence check that follows is informational only: an existing file is not
				' removed or protected here.
				moDTConverter.OutputFile = value
				Try
					If NetworkSecurity.FileExists(value) Then
						NetworkSecurity.FileAppendAllText(msLogFile, "   === File already exists" & vbCrLf)
					End If
				Catch ex2 As Exception
					NetworkSecurity.FileAppendAllText(msLogFile, "   === error checking existence in Set OutputFile: " & ex2.Message & vbCrLf & ex2.ToString & vbCrLf)
				End Try
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set OutputFile: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' The raw converter output is normalised and, for HTML output with a size limit, passed
	''' through CorrectTruncatedHTML before being returned.
	''' </summary>
	Public Property OutputString As String
		Get
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString" & vbCrLf)
				End If
				Dim sResult As String = moDTConverter.OutputString
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputString" & vbCrLf)
				End If
				' A Nothing result becomes "", because CorrectTruncatedHTML reads the string's
				' Length and would otherwise throw.
				If String.IsNullOrEmpty(sResult) Then
					If mbLog Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString - Empty String Returned" & vbCrLf)
					End If
					sResult = ""
				End If
				' With no size limit (0 or below), the output is returned exactly as the converter
				' produced it.
				If moDTConverter.OutputStringMaxSize > 0 Then
					If mbLog Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString - check output format" & vbCrLf)
					End If
					Dim eFormat As Engine.OutputFormats = moDTConverter.OutputFormat
					' Only itHTML, or the numeric format value 256, is corrected. Other formats
					' keep their raw, possibly cut-off text.
					If eFormat = Engine.OutputFormats.itHTML OrElse eFormat = 256 Then
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString - correct truncated HTML start" & vbCrLf)
						End If
						' Output that already contains "</body>" comes back unchanged. Otherwise
						' it is trimmed and gets the truncation notice appended.
						sResult = CorrectTruncatedHTML(sResult)
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString - correct truncated HTML end" & vbCrLf)
						End If
					End If
				Else
					If mbLog Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputString - max size is 0" & vbCrLf)
					End If
				End If
				Return sResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get OutputString: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try

		End Get
		Set(value As String)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputString" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputString to: " & value & vbCrLf)
				End If
				moDTConverter.OutputString = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set OutputString: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Exposes the converter's enum as a plain Integer, and 0 is also what a failed read returns.
	''' </summary>
	Public Property OutputFormat As Integer
		Get
			CheckConverter()
			Dim iResult As Integer = 0
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputFormat" & vbCrLf)
				End If
				iResult = moDTConverter.OutputFormat
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputFormat: " & iResult.ToString & vbCrLf)
				End If
				Return iResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get OutputFormat: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return 0
			End Try

		End Get
		Set(value As Integer)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputFormat" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputFormat to: " & value.ToString & vbCrLf)
				End If
				' The Integer is cast without range checking, so any value reaches the converter,
				' and rejection is left to it.
				moDTConverter.OutputFormat = CType(value, Engine.OutputFormats)
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set OutputFormat: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Execute may overwrite this with 0 when it retries a cancelled file conversion.
	''' </summary>
	Public Property TimeoutSeconds As Integer
		Get
			CheckConverter()

			Dim iResult As Integer = 0
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get TimeoutSeconds" & vbCrLf)
				End If
				iResult = moDTConverter.TimeoutSeconds
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got TimeoutSeconds: " & iResult.ToString & vbCrLf)
				End If
				Return iResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get TimeoutSeconds: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return 0
			End Try
		End Get
		Set(value As Integer)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set TimeoutSeconds" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set TimeoutSeconds to: " & value.ToString & vbCrLf)
				End If
				moDTConverter.TimeoutSeconds = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set TimeoutSeconds: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Maps to the converter's OutputStringMaxSize. Above zero, it enables trimming in both the
	''' OutputString getter and Execute.
	''' </summary>
	Public Property MaxSize As Integer
		Get
			CheckConverter()

			Dim iResult As Integer = 0
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Get OutputStringMaxSize" & vbCrLf)
				End If
				iResult = moDTConverter.OutputStringMaxSize
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Got OutputStringMaxSize: " & iResult.ToString & vbCrLf)
				End If
				Return iResult
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Get OutputStringMaxSize: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return 0
			End Try
		End Get
		Set(value As Integer)
			CheckConverter()
			Try
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputStringMaxSize" & vbCrLf)
					NetworkSecurity.FileAppendAllText(msLogFile, "Set OutputStringMaxSize to: " & value.ToString & vbCrLf)
				End If
				moDTConverter.OutputStringMaxSize = value
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Set OutputStringMaxSize: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Runs the conversion. For file output with a size limit, it then makes sure the written file
	''' ends as trimmed, closed-off HTML.
	''' </summary>
	Public Sub Execute()
		CheckConverter()
		Try
			If mbLog Then
				NetworkSecurity.FileAppendAllText(msLogFile, "Execute start" & vbCrLf)
			End If
			moDTConverter.Execute()
			If mbLog Then
				NetworkSecurity.FileAppendAllText(msLogFile, "Execute call complete" & vbCrLf)
			End If

			' String output needs no work here, because the OutputString getter applies the
			' correction when it is read.
			If Not moDTConverter.OutputToString Then
				'output to file
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - not to String start" & vbCrLf)
				End If
				' Without a size limit, the file is left exactly as the converter wrote it.
				If moDTConverter.OutputStringMaxSize > 0 Then
					If mbLog Then
						NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - check maxsize" & vbCrLf)
					End If
					'need to check if file was cancelled and try to write file truncated if it was
					Dim sFileOutput As String
					Dim bCancel As Boolean = False
					' Every error is logged, but only the code noted below decides which branch
					' follows.
					If moDTConverter.Errors.Count > 0 Then
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - errors found" & vbCrLf)
						End If
						Dim iError As Integer
						For iError = 0 To moDTConverter.Errors.Count - 1
							If mbLog Then
								Try
									' Reading an individual error entry may throw. This inner Try
									' keeps logging from aborting the scan, but the code check
									' below is outside it.
									NetworkSecurity.FileAppendAllText(msLogFile, "    === error: " & moDTConverter.Errors.Code(iError).ToString & " - " & moDTConverter.Errors.Message(iError) & vbCrLf)
								Catch ex As Exception
									NetworkSecurity.FileAppendAllText(msLogFile, "    === error: (Unable to read error number " & iError.ToString & ")" & vbCrLf)
								End Try
							End If
							If moDTConverter.Errors.Code(iError) = 10 Then ' 10 - cancelled
								bCancel = True
							End If
						Next
					End If
					' A cancelled file run is rebuilt from string output and written to the output
					' file directly.
					If bCancel Then
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Try string" & vbCrLf)
						End If
						'try to call to get the output as string

						moDTConverter.OutputToString = True
						' The converter keeps both changes after Execute returns, so later reads
						' of OutputToString and TimeoutSeconds show True and 0.
						moDTConverter.TimeoutSeconds = 0
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Try string start" & vbCrLf)
						End If
						' Errors from this second run are not inspected again. Any exception,
						' including one from a Nothing OutputString in CorrectTruncatedHTML, goes
						' to the outer catch.
						moDTConverter.Execute()
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Try string call done" & vbCrLf)
						End If
						sFileOutput = moDTConverter.OutputString
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. got string" & vbCrLf)
						End If
						' The corrected text then replaces the whole output file, overwriting
						' whatever the cancelled run left behind.
						sFileOutput = CorrectTruncatedHTML(sFileOutput)
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Truncated" & vbCrLf)
						End If
						'write to the file
						NetworkSecurity.FileWriteAllText(moDTConverter.OutputFile, sFileOutput)
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Write to File" & vbCrLf)
						End If
					Else
						'just need to correct the file if the file is longer than max by correcting
						If mbLog Then
							NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Read File" & vbCrLf)
						End If
						' When no error was flagged as cancelled, the file is corrected only if it
						' exists and is larger than the limit.
						If NetworkSecurity.FileExists(moDTConverter.OutputFile) Then
							' FileInfo.Length is the size on disk in bytes, and it is compared
							' directly with OutputStringMaxSize.
							Dim oFI As System.IO.FileInfo = FileIO.FileSystem.GetFileInfo(moDTConverter.OutputFile)
							If mbLog Then
								NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Read File done" & vbCrLf)
							End If
							If oFI.Length > moDTConverter.OutputStringMaxSize Then
								'need to correct file
								If mbLog Then
									NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Correct File length start" & vbCrLf)
								End If
								If mbLog Then
									NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Correct File length read all text" & vbCrLf)
								End If
								' The whole file is read into memory, trimmed by
								' CorrectTruncatedHTML, and written back in place.
								sFileOutput = NetworkSecurity.FileReadAllText(moDTConverter.OutputFile)
								If mbLog Then
									NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Correct File length - truncate" & vbCrLf)
								End If
								sFileOutput = CorrectTruncatedHTML(sFileOutput)
								If mbLog Then
									NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Correct File length write all text" & vbCrLf)
								End If
								NetworkSecurity.FileWriteAllText(moDTConverter.OutputFile, sFileOutput)
								If mbLog Then
									NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - output to file Cancelled. Correct File length write all text - done" & vbCrLf)
								End If
							End If
						End If
					End If
				End If
			End If
			If mbLog Then
				NetworkSecurity.FileAppendAllText(msLogFile, "Execute call - finished" & vbCrLf)
			End If

		Catch ex As Exception
			' Exceptions raised during Execute are only logged, not rethrown. Callers therefore
			' learn about problems only through ErrorCount and Errors, which hold the converter's
			' own error list.
			If mbLog Then
				NetworkSecurity.FileAppendAllText(msLogFile, "error in Execute: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
			End If
		End Try
	End Sub

	''' <summary>
	''' Returns 0 when the count cannot be read, which looks the same as a run without errors.
	''' </summary>
	Public ReadOnly Property ErrorCount As Integer
		Get
			CheckConverter()
			Try
				Return moDTConverter.Errors.Count
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in ErrorCount: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return 0
			End Try
		End Get
	End Property

	''' <summary>
	''' Each entry is formatted as "code - message", with CRLF between entries and no trailing
	''' break. For example, two errors give "10 - msgA" &amp; vbCrLf &amp; "5 - msgB".
	''' </summary>
	Public ReadOnly Property Errors As String
		Get
			CheckConverter()
			Try
				Dim sResults As String = ""
				Dim iError As Integer
				For iError = 0 To moDTConverter.Errors.Count - 1
					If sResults <> "" Then
						sResults = sResults & vbCrLf
					End If
					sResults = sResults & moDTConverter.Errors.Code(iError).ToString & " - " & moDTConverter.Errors.Message(iError)
				Next
				Return sResults
			Catch ex As Exception
				If mbLog Then
					NetworkSecurity.FileAppendAllText(msLogFile, "error in Errors: " & ex.Message & vbCrLf & ex.ToString & vbCrLf)
				End If
				Return ""
			End Try
		End Get
	End Property

	''' <summary>
	''' Trims HTML to OutputStringMaxSize characters and cuts back to before any table left
	''' unclosed. It then appends a notice that closes the body and html elements. Text that already
	''' contains "&lt;/body&gt;", or that has no "&lt;body", is returned without the notice.
	''' </summary>
	Private Function CorrectTruncatedHTML(ByVal sOriginal As String) As String
		CheckConverter()
		' A result already within the limit is not shortened, but the table repair and notice
		' below can still apply.
		If moDTConverter.OutputStringMaxSize > 0 AndAlso sOriginal.Length > moDTConverter.OutputStringMaxSize Then
			sOriginal = sOriginal.Substring(0, moDTConverter.OutputStringMaxSize)
		End If
		Dim iTableFind As Integer
		Dim bFound As Boolean
		Dim iEndTable As Integer
		Dim iNextTable As Integer
		Dim iCheck As Integer

		' The search covers the text as cut to the limit. A "</body>" beyond the limit no longer
		' counts.
		iCheck = sOriginal.LastIndexOf("</body>", StringComparison.CurrentCultureIgnoreCase)
		If iCheck >= 0 Then
			'everything above reached - must just not be output at for some strange reason
			Return sOriginal
		End If

		iCheck = sOriginal.IndexOf("<body", StringComparison.CurrentCultureIgnoreCase)
		If iCheck < 0 Then
			'no body - weird but try anyway
			Return sOriginal
		End If
		' Finds the last tag opener. If no ">" follows it, the text ends mid-tag. For example,
		' "...<td cla" is cut back to "...".
		iCheck = sOriginal.LastIndexOf("<")
		If iCheck < 0 Then
			'no tags - weird but not correctable
			Return sOriginal
		End If
		iEndTable = sOriginal.IndexOf(">", iCheck)
		If iEndTable < 0 Then
			'ending with a tag partially written
			sOriginal = sOriginal.Substring(0, iCheck)
		End If
		' Walks the tables from first to last. The first table whose closing tag cannot be found,
		' counting nested tables, is removed together with everything after it.
		iTableFind = sOriginal.IndexOf("<table", StringComparison.CurrentCultureIgnoreCase)
		Do Until iTableFind < 0
			bFound = False
			' The search starts at the table's own start, so it finds the first "</table>" after
			' it, which may belong to a nested table.
			iEndTable = sOriginal.IndexOf("</table>", iTableFind, StringComparison.CurrentCultureIgnoreCase)
			If iEndTable < 0 Then
				sOriginal = sOriginal.Substring(0, iTableFind)
				Exit Do
			Else
				' With no later table, this one is known to be closed, and the walk stops.
				iNextTable = sOriginal.IndexOf("<table", iTableFind + 1, StringComparison.CurrentCultureIgnoreCase)
				If iNextTable < 0 Then
					'no further table exists, everything above
					'should be fine.
					Exit Do
				Else
					' The next table starts after this one closed, so it is a sibling. For
					' example, "<body><table>a</table><table>b" moves to the second table at index
					' 22, finds no closer, and cuts there, leaving "<body><table>a</table>".
					If iNextTable > iEndTable Then
						iTableFind = iNextTable
					Else
						'need to find the end of the next table after the start of the next table
						bFound = True
						' The next table opened before the first "</table>", so that closer
						' belongs to the nested table, and another closer must be found for each
						' further nested opener.
						Do Until bFound = False
							' Looks for the next closer after the one already counted. For
							' "<body><table><table>x</table>" none exists, so the text is cut back
							' to "<body>".
							iCheck = sOriginal.IndexOf("</table>", iEndTable + 1, StringComparison.CurrentCultureIgnoreCase)
							If iCheck < 0 Then
								sOriginal = sOriginal.Substring(0, iTableFind)
								bFound = False
								' The outer loop runs again over the shortened text, from its first
								' table.
								iTableFind = sOriginal.IndexOf("<table", StringComparison.CurrentCultureIgnoreCase)
							Else
								bFound = False

								'Now see if second table end is before third table start
								iEndTable = iCheck
								' Checks whether yet another table opens before the newly found
								' closer. If it does, the inner loop must find one more closer.
								iNextTable = sOriginal.IndexOf("<table", iNextTable + 1, StringComparison.CurrentCultureIgnoreCase)
								If iNextTable < 0 Then
									' Setting -1 ends the outer loop, since no unmatched opener
									' remains after the last closer found.
									iTableFind = -1
								Else
									If iNextTable > iEndTable Then
										iTableFind = iNextTable
									Else
										bFound = True
									End If
								End If
							End If
						Loop
					End If
				End If
			End If
		Loop

		' Reached by every input that passed the "</body>" and "<body" checks, even when nothing
		' was cut, so the notice is always added on this path.
		sOriginal = sOriginal & "<br><br>Please note: the output was truncated due to the size of the document. To see the full content of the document you must open the actual document.</body></html>"
		Return sOriginal
	End Function

	''' <summary>
	''' Lazily creates the converter. When LogProcess is already on, the creation is logged, which
	''' is why enabling logging first is needed to capture it.
	''' </summary>
	Private Sub CheckConverter()
		If moDTConverter Is Nothing Then
			If mbLog Then
				NetworkSecurity.FileAppendAllText(msLogFile, "Creating Converter" & vbCrLf)
			End If

			moDTConverter = New Engine.FileConverter
		End If
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	''' <summary>
	''' Only the managed converter is released, and only when disposing is True. Errors from the
	''' converter's own Dispose are ignored.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If moDTConverter IsNot Nothing Then
					Try
						moDTConverter.Dispose()
					Catch
					End Try
					' Clearing the field means any later member call builds a new converter
					' instead of using the disposed one.
					moDTConverter = Nothing
				End If
			End If
		End If
		' This flag is set even when disposing is False, so a later Dispose(True) would skip
		' releasing the converter.
		Me.disposedValue = True
	End Sub

	''' <summary>
	''' Public entry point that performs the full managed cleanup.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
