Option Explicit On

Imports System.Text
Imports KHNetworkSecurity

Imports iwantedue.OutlookStorage

Partial Public Class clsDSElement
    Private mstrDocName As String
    Private mstrDocDisplayName As String
    Private mstrDocText As String
    ''' <summary>
    ''' Upper-case extension set only by the DocName setter; empty when the name has no dot.
    ''' </summary>
    Private mstrDocType As String
    ''' <summary>
    ''' cDocField items kept in ascending order of lower-case field name by AddDocField, with at
    ''' most one entry per name ignoring case.
    ''' </summary>
    Private mcolDocFields As New Collection
    ''' <summary>
    ''' Cache of the field names, built on the first StoreFields read.
    ''' </summary>
    Private mStoreFields As List(Of String)

    Private mdDocCreatedDate As DateTime
    Private mdDocModifiedDate As DateTime

    Private mblnDocIsFile As Boolean
    ''' <summary>
    ''' Message subject, sender, sent time and recipient names, filled by GetMSGDocText and read by
    ''' SetHTMLHeader to build the header table.
    ''' </summary>
    Private mstrSubject As String = ""
    Private mstrFrom As String = ""
    Private msSent As String = ""
    Private mstrRecipientNames() As String = Nothing

    Public ReadOnly Property StoreFields() As List(Of String)
        Get
            ' The list is built once from the fields present at the first read and is not rebuilt,
            ' so fields added by AddDocField afterwards do not appear in it.
            If mStoreFields Is Nothing Then
                mStoreFields = New List(Of String)
                For Each oField As cDocField In mcolDocFields
                    mStoreFields.Add(oField.sFieldName)
                Next
            End If
            Return mStoreFields
        End Get
    End Property

    Public Property DocCreatedDate As DateTime
        Get
            Return mdDocCreatedDate
        End Get
        Set(value As DateTime)
            mdDocCreatedDate = value
        End Set
    End Property

    Public Property DocModifiedDate As DateTime
        Get
            Return mdDocModifiedDate
        End Get
        Set(value As DateTime)
            mdDocModifiedDate = value
        End Set
    End Property

    Public Property DocName() As String
        Get
            Return mstrDocName
        End Get
        Set(ByVal Value As String)
            Dim intPosition As Long

            ' The name is stored before the extension is examined because GetMSGDocText, called
            ' below for MSG, reads mstrDocName. A Nothing value fails at LastIndexOf after it has
            ' been stored.
            mstrDocName = Value
            mstrSubject = ""
            '
            intPosition = Value.LastIndexOf(".")
            mstrDocType = ""
            If intPosition >= 0 Then
                mstrDocType = Value.Substring(intPosition + 1).ToUpper
            End If
            '
            Select Case mstrDocType
                Case "JPG", "JPEG", "GIF", "TIF", "TIFF", "BMP", "G3N", "PNG", "ZIP", "XSD", "ZAP", "RAR"
                    mblnDocIsFile = False
                Case "WAV", "MP3", "TXD", "TXR", "TPS", "WMV"
                    mblnDocIsFile = False
                Case "MSG"
                    mblnDocIsFile = False
                    ' The message is parsed here, as a side effect of the assignment, so setting
                    ' DocName on an MSG name does file I/O and fills DocText.
                    GetMSGDocText()
                Case "DOC", "DOCX", "XLS", "XLSX", "PPT", "PPTX", "PDF", "PUB", "D", "LOG", "XML", "HTM", "HTML", "TXT", "RTF", "WPD"
                    mblnDocIsFile = True
                Case "EXE", "DLL", "OCX", "APP", "RPT", "OFT", "MAI"
                    mblnDocIsFile = False
                Case "JP", "DO", "SQL"
                    mblnDocIsFile = False
                Case Else
                    mblnDocIsFile = False
            End Select
            '
        End Set
    End Property

    Public Property DocDisplayName() As String
        Get
            Return mstrDocDisplayName
        End Get
        Set(ByVal Value As String)
            mstrDocDisplayName = Value
        End Set
    End Property

    Public Property DocText() As String
        Get
            ' A Nothing text is returned as "", so callers can test the result against "" without
            ' a null check.
            If String.IsNullOrEmpty(mstrDocText) Then
                Return ""
            Else
                Return mstrDocText
            End If
        End Get
        Set(ByVal Value As String)
            mstrDocText = Value
        End Set
    End Property

    Public Function DocIsFile() As Boolean
        '
        On Error GoTo ProcError
        '
        If mblnDocIsFile Then
            DocIsFile = True
        Else
            DocIsFile = False
        End If
        '
        Exit Function
' Any runtime error while reading the flag makes the result False rather than raising.
ProcError:
        DocIsFile = False
        Exit Function
    End Function

    ''' <summary>
    ''' Adds a field or updates the value of an existing field whose name matches ignoring case. A
    ''' Nothing or empty name, or one that becomes empty after trimming, adds nothing.
    ''' </summary>
    Public Sub AddDocField(strField As String, strValue As String)
        Dim iCount As Integer
        Dim oField As cDocField

        If String.IsNullOrEmpty(strValue) Then
            strValue = ""
        End If
        If Not String.IsNullOrEmpty(strField) Then
            ' Tabs become spaces because DocFields and DocFieldList use the tab as their
            ' delimiter, so a tab inside a name or value would shift every later pair.
            strField = strField.Replace(vbTab, " ").Trim
            strValue = strValue.Replace(vbTab, " ").Trim
            If strField <> "" Then
                ' A blank value is stored as one space, so a field added here never has the empty
                ' value that DocFields and DocFieldList skip.
                If strValue = "" Then
                    strValue = " "
                End If
                Dim cNew As New cDocField
                cNew.sFieldName = strField
                cNew.sFieldValue = strValue
                ' The Collection is 1-based. The scan stops at the first name that matches, or at
                ' the first name that sorts after the new one, which keeps the order.
                For iCount = 1 To mcolDocFields.Count
                    oField = mcolDocFields.Item(iCount)
                    ' The stored name keeps its first spelling: adding "TITLE" after "Title" only
                    ' replaces the value.
                    If oField.sFieldName.ToLower = cNew.sFieldName.ToLower Then
                        If oField.sFieldValue = cNew.sFieldValue Then
                            'Ignore local duplicates
                        Else
                            oField.sFieldValue = cNew.sFieldValue
                        End If
                        Exit Sub
                    ElseIf oField.sFieldName.ToLower > cNew.sFieldName.ToLower Then
                        mcolDocFields.Add(cNew,, iCount)
                        Exit Sub
                    End If
                Next iCount
                ' Reached only when every existing name sorts before the new one, or the
                ' collection is empty, so the field goes at the end.
                mcolDocFields.Add(cNew)
                '
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns name and value pairs in stored order, all joined by tabs. Fields "Author"=Ann and
    ''' "Title"=Q3 give "Author", tab, "Ann", tab, "Title", tab, "Q3".
    ''' </summary>
    Public Function DocFields() As String
        Dim iCount As Integer
        Dim oField As cDocField
        Dim strFields As String = ""

        For iCount = 1 To mcolDocFields.Count
            oField = mcolDocFields.Item(iCount)
            ' Fields whose value is exactly "" are left out together with their names.
            If oField.sFieldValue <> "" Then
                If strFields <> "" Then strFields = strFields & vbTab
                strFields = strFields & oField.sFieldName & vbTab & oField.sFieldValue
            End If
        Next iCount
        Return strFields
    End Function

    ''' <summary>
    ''' Returns only the names of the fields that DocFields would include, tab-joined in the same
    ''' order.
    ''' </summary>
    Public Function DocFieldList()
        Dim iCount As Long
        Dim oField As cDocField
        Dim strFields As String = ""

        For iCount = 1 To mcolDocFields.Count
            oField = mcolDocFields.Item(iCount)
            If oField.sFieldValue <> "" Then
                If strFields <> "" Then strFields = strFields & vbTab
                strFields = strFields & oField.sFieldName
            End If
        Next iCount
        Return strFields
    End Function

    ''' <summary>
    ''' Fills mstrDocText with HTML for the .msg named by mstrDocName. Each step is wrapped to
    ''' swallow its own errors, so a failure leaves the text empty or partial and never raises to
    ''' the DocName setter.
    ''' </summary>
    Private Sub GetMSGDocText()
        '
        Dim currentmsg As iwantedue.OutlookStorage.Message = Nothing

        Dim strMIRFilename As String = ""
        mstrDocText = ""
        Try
            ' The mirror name is everything before the last ".msg", matched ignoring case, plus
            ' "_mirror.mir": "C:\a\Mail.MSG" gives "C:\a\Mail_mirror.mir". If no ".msg" is found,
            ' Substring fails, the name stays "", and no mirror is written at the end.
            strMIRFilename = mstrDocName.Substring(0, mstrDocName.LastIndexOf(".msg", StringComparison.CurrentCultureIgnoreCase)) & "_mirror.mir"
            If NetworkSecurity.FileExists(strMIRFilename) Then
                ' The mirror is reused only when its last write time is at or after the message's.
                ' The mirror write at the end copies the message's time onto it, so it stays valid
                ' until the message file changes.
                If NetworkSecurity.FileGetLastWriteTimeUtc(strMIRFilename) >= NetworkSecurity.FileGetLastWriteTimeUtc(mstrDocName) Then
                    mstrDocText = NetworkSecurity.FileReadAllText(strMIRFilename, Text.Encoding.Unicode)
                    ' On this path only the cached text is loaded; subject, sender and recipients
                    ' keep their previous values.
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' Ignore any errors
        End Try

        Dim r As iwantedue.OutlookStorage.Recipient

        ' Clearing these first means a message that cannot be parsed leaves no subject, sender or
        ' recipients from an earlier document.
        mstrSubject = "" : mstrFrom = "" : mstrRecipientNames = Nothing
        '

        Dim objmsgstream As IO.Stream = Nothing
        currentmsg = Nothing
        'create a temporary copy
        Dim Tempfile As String = IO.Path.GetTempFileName()
        Try
            NetworkSecurity.FileCopy(mstrDocName, Tempfile, False, False)
        Catch ex As Exception
            ' Ignore any errors
        End Try

        Try
            If NetworkSecurity.FileExists(Tempfile) Then
                Try
                    objmsgstream = IO.File.Open(Tempfile, IO.FileMode.Open, IO.FileAccess.Read) 'network secured 
                Catch ex As Exception
                    ' Ignore any errors
                End Try
            End If
        Catch ex As Exception
            ' Ignore any errors
        End Try

        If objmsgstream IsNot Nothing Then
            Try
                ' If the copy or open failed, there is no stream and currentmsg stays Nothing. A
                ' constructor failure leaves it Nothing too, and the later steps that need the
                ' message are skipped.
                currentmsg = New iwantedue.OutlookStorage.Message(objmsgstream)
            Catch ex As Exception
                ' Ignore any errors
            End Try
            'close it
            If objmsgstream IsNot Nothing Then
                Try
                    objmsgstream.Close()
                Catch ex As Exception
                    ' Ignore any errors
                End Try
                Try
                    objmsgstream.Dispose()
                Catch ex As Exception
                    ' Ignore any errors
                End Try
                objmsgstream = Nothing
            End If
        End If
        'Delete the temp file
        Try
            If NetworkSecurity.FileExists(Tempfile) Then
                Try
                    NetworkSecurity.FileSetAttributes(Tempfile, IO.FileAttributes.Normal)
                Catch ex As Exception

                End Try
                Try
                    NetworkSecurity.DeleteFileHard(Tempfile)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            ' Ignore any errors
        End Try


        ' Each property is read in its own Try, so a failure in one, for example the sent time,
        ' still lets the others be filled.
        If Not currentmsg Is Nothing Then
            Try
                mstrSubject = currentmsg.Subject
            Catch ex As Exception
                ' Ignore any errors
            End Try
            '
            Try
                mstrFrom = currentmsg.From
            Catch ex As Exception
                ' Ignore any errors
            End Try
            Try
                msSent = currentmsg.ReceivedOrSentTime.ToString
            Catch ex As Exception
                ' Ignore any errors
            End Try
            '
            Try
                ' With zero recipients the upper bound is -1, which gives an empty array, so the
                ' header loop adds no names.
                ReDim mstrRecipientNames(currentmsg.Recipients.Count - 1)
            Catch ex As Exception
                ' Ignore any errors
            End Try
            Try
                For iCount As Integer = 0 To currentmsg.Recipients.Count - 1
                    r = currentmsg.Recipients(iCount)
                    mstrRecipientNames(iCount) = r.DisplayName
                Next iCount
            Catch ex As Exception
                ' Ignore any errors
            End Try

            ' The HTML body is taken first; the check below decides whether it is kept or replaced
            ' by a conversion.
            Try
                mstrDocText = currentmsg.BodyHTML
            Catch ex As Exception
                ' Ignore any errors
            End Try
        End If

        If String.IsNullOrEmpty(mstrDocText) Then mstrDocText = ""

        ' The HTML body is kept only when it contains "<html " with a trailing space, matched
        ' ignoring case. Otherwise the text is cleared, which makes SetHTMLBody build the HTML
        ' from the RTF or plain body.
        If InStr(mstrDocText, "<html ", CompareMethod.Text) = 0 Then mstrDocText = ""

        ' SetHTMLBody needs the open message to read its RTF or plain body, so it runs before
        ' Dispose.
        If currentmsg IsNot Nothing Then
            Try
                Call SetHTMLBody(currentmsg)
            Catch ex As Exception
                ' Ignore any errors
            End Try
            Try
                currentmsg.Dispose()
            Catch ex As Exception
                ' Ignore any errors
            End Try
        End If

        ' The mirror is rewritten whenever its name could be formed, even when the text is empty;
        ' a later load then reads back that empty text.
        If strMIRFilename <> "" Then
            Try
                NetworkSecurity.FileWriteAllText(strMIRFilename, mstrDocText, Text.Encoding.Unicode)
                NetworkSecurity.FileSetCreationTimeUtc(strMIRFilename, NetworkSecurity.FileGetCreationTimeUtc(mstrDocName))
                NetworkSecurity.FileSetLastAccessTimeUtc(strMIRFilename, NetworkSecurity.FileGetLastAccessTimeUtc(mstrDocName))
                ' Copying the message's last write time is what makes the freshness check above
                ' pass on the next load.
                NetworkSecurity.FileSetLastWriteTimeUtc(strMIRFilename, NetworkSecurity.FileGetLastWriteTimeUtc(mstrDocName))
            Catch ex As Exception
                ' Ignore any errors
            End Try
        End If
        '
    End Sub

    ''' <summary>
    ''' Runs only when no usable HTML body was kept. The RTF body is converted when present,
    ''' otherwise the plain body. A table around the Filename field marker is then removed and the
    ''' header table is added.
    ''' </summary>
    Private Sub SetHTMLBody(oMsg As iwantedue.OutlookStorage.Message)
        '
        If mstrDocText = "" Then
            Dim strTempFilename As String
            Dim strRTF As String
            Dim intPosition As Integer
            Dim intTableEnd As Integer

            ' VB string comparison treats Nothing as equal to "", so a missing RTF body also goes
            ' to the plain-text branch.
            strRTF = oMsg.BodyRTF()
            'RTF save
            If strRTF <> "" Then
                ' The suffix is appended to the reserved temp name, so the file given to the
                ' converter ends in ".rtf" and differs from the empty file GetTempFileName
                ' created.
                strTempFilename = IO.Path.GetTempFileName & ".rtf"
                Dim wrt As IO.StreamWriter = New IO.StreamWriter(strTempFilename)
                wrt.Write(strRTF)
                wrt.Dispose()
                Dim blnTempFileExists As Boolean = False
                Try
                    blnTempFileExists = NetworkSecurity.FileExists(strTempFilename) 'network secured
                Catch ex As Exception
                End Try

                If blnTempFileExists Then
                    ' Convert RTF to HTML
                    Dim objConverter As New Converter()
                    objConverter.InputFile = strTempFilename
                    objConverter.OutputFormat = dtSearch.Engine.OutputFormats.itHTML
                    objConverter.OutputToString = True
                    ' The converter writes its HTML to OutputString because OutputToString is set;
                    ' that string becomes the document text.
                    objConverter.Execute()
                    mstrDocText = objConverter.OutputString
                    Try
                        objConverter.Dispose()
                    Catch ex As Exception

                    End Try
                    objConverter = Nothing

                    'clean up temp rtf file
                    Try
                        NetworkSecurity.FileSetAttributes(strTempFilename, IO.FileAttributes.Normal) 'Turn off Read-only flag
                    Catch ex As Exception

                    End Try
                    NetworkSecurity.DeleteFileHard(strTempFilename) 'network secured
                    Try
                        ' The empty file that GetTempFileName made to reserve the name goes too.
                        NetworkSecurity.DeleteFileHard(IO.Path.ChangeExtension(strTempFilename, Nothing))
                    Catch ex As Exception

                    End Try
                Else
                    mstrDocText = ""
                End If
                ' Here the collection runs whether or not the RTF file existed; in the text branch
                ' below it runs only after a conversion.
                System.GC.Collect() 'Release reference to temp file (for garbage collector)
            Else
                ' Same steps as the RTF branch, with the plain body written to a ".txt" file as
                ' the converter input.
                strRTF = oMsg.BodyText
                strTempFilename = IO.Path.GetTempFileName & ".txt"
                Dim wrt As IO.StreamWriter = New IO.StreamWriter(strTempFilename)
                wrt.Write(strRTF)
                wrt.Dispose()
                Dim blnTempFileExists As Boolean = False
                Try
                    blnTempFileExists = NetworkSecurity.FileExists(strTempFilename) 'network secured
                Catch ex As Exception
                End Try

                If blnTempFileExists Then
                    ' Convert TEXT to HTML
                    Dim objConverter As New Converter()
                    objConverter.InputFile = strTempFilename
                    objConverter.OutputFormat = dtSearch.Engine.OutputFormats.itHTML
                    objConverter.OutputToString = True
                    objConverter.Execute()
                    mstrDocText = objConverter.OutputString
                    Try
                        objConverter.Dispose()
                    Catch ex As Exception

                    End Try
                    objConverter = Nothing

                    'clean up temp txt file
                    Try
                        NetworkSecurity.FileSetAttributes(strTempFilename, IO.FileAttributes.Normal) 'Turn off Read-only flag
                    Catch ex As Exception

                    End Try
                    NetworkSecurity.DeleteFileHard(strTempFilename) 'network secured
                    Try
                        ' The empty file that GetTempFileName made to reserve the name goes too.
                        NetworkSecurity.DeleteFileHard(IO.Path.ChangeExtension(strTempFilename, Nothing))
                    Catch ex As Exception

                    End Try
                    System.GC.Collect() 'Release reference to temp file (for garbage collector)
                Else
                    mstrDocText = ""
                End If
            End If

            ' Removes the whole table that encloses the "<!-- field: Filename -->" marker, so it
            ' is not left beside the header table added next.
            intPosition = mstrDocText.IndexOf("<!-- field: Filename -->", StringComparison.CurrentCultureIgnoreCase)
            If intPosition >= 0 Then
                ' Searching backwards from the marker finds the nearest "<table" that opens before
                ' it; the following "</table" closes that table when it is not nested.
                intPosition = mstrDocText.LastIndexOf("<table", intPosition, StringComparison.CurrentCultureIgnoreCase)
                If intPosition >= 0 Then
                    intTableEnd = mstrDocText.IndexOf("</table", intPosition, StringComparison.CurrentCultureIgnoreCase)
                    If intTableEnd >= 0 Then
                        ' The 8 skipped characters are "</table>": with "</table" at index 500 the
                        ' kept text resumes at 508, just after the ">".
                        mstrDocText = mstrDocText.Substring(0, intPosition) & mstrDocText.Substring(intTableEnd + 8)
                    End If
                End If
            End If
            'Insert local
            SetHTMLHeader(oMsg)
        End If
    End Sub

    ''' <summary>
    ''' Builds a header table of sender, subject, recipients, sent date and type, and inserts it
    ''' just after the opening BODY tag. Nothing happens when the text is empty.
    ''' </summary>
    Private Sub SetHTMLHeader(oMsg As iwantedue.OutlookStorage.Message)

        If mstrDocText <> "" Then
            'Header fields section
            Dim strHeader As String = "<!-- [[ Fields-->"
            strHeader = strHeader & vbNewLine
            strHeader = strHeader & vbNewLine & "<TABLE border=1 cellspacing=0 cellpadding=2 bgcolor=" & """" & "#ffffcc" & """" & " bordercolor=" & """" & "#eeeecc" & """" & " style=" & """" & "{margin-top: 2.53mm; margin-bottom: 2.53mm; }" & """" & ">"
            strHeader = strHeader & vbNewLine & "    <TR>"
            strHeader = strHeader & vbNewLine & "        <TD align=" & """" & "right" & """" & " valign=" & """" & "top" & """" & " width=" & """" & "20%" & """" & "><span style=" & """" & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & """" & ">Sender: </span></TD>"
            ' Every value goes through ConvertPlaintextToHTML, so markup characters in a subject
            ' or address cannot break the table.
            strHeader = strHeader & vbNewLine & "        <TD><!-- field: Sender --><span style=" & """" & "font-size: 8pt; font-family: Tahoma; " & """" & ">" & ConvertPlaintextToHTML(mstrFrom) & "<!-- field: --></span></TD>"
            strHeader = strHeader & vbNewLine & "    </TR>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "    <TR>"
            strHeader = strHeader & vbNewLine & "        <TD align=" & """" & "right" & """" & " valign=" & """" & "top" & """" & " width=" & """" & "20%" & """" & "><span style=" & """" & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & """" & ">Subject: </span></TD>"
            strHeader = strHeader & vbNewLine & "        <TD><!-- field: Subject --><span style=" & """" & "font-size: 8pt; font-family: Tahoma; " & """" & ">" & ConvertPlaintextToHTML(mstrSubject) & "<!-- field: --></span></TD>"
            strHeader = strHeader & vbNewLine & "    </TR>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "    <TR>"
            strHeader = strHeader & vbNewLine & "        <TD align=" & """" & "right" & """" & " valign=" & """" & "top" & """" & " width=" & """" & "20%" & """" & "><span style=" & """" & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & """" & ">Recipient: </span></TD>"
            strHeader = strHeader & vbNewLine & "        <TD><!-- field: Recipient --><span style=" & """" & "font-size: 8pt; font-family: Tahoma; " & """" & ">"
            Dim iCount As Integer
            ' Recipient names are separated by "<br>" with none after the last. The loop needs
            ' mstrRecipientNames to be an array, as GetMSGDocText sets it before this method is
            ' reached.
            For iCount = 0 To mstrRecipientNames.Length - 1
                strHeader = strHeader & ConvertPlaintextToHTML(mstrRecipientNames(iCount))
                If iCount < mstrRecipientNames.Length - 1 Then
                    strHeader = strHeader & "<br>"
                End If
            Next
            strHeader = strHeader & "<!-- field: --></span>" & vbNewLine & "        </TD>"
            strHeader = strHeader & vbNewLine & "    </TR>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "    <TR>"
            strHeader = strHeader & vbNewLine & "        <TD align=" & """" & "right" & """" & " valign=" & """" & "top" & """" & " width=" & """" & "20%" & """" & "><span style=" & """" & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & """" & ">Sent Date: </span></TD>"
            strHeader = strHeader & vbNewLine & "        <TD><!-- field: Sent Date --><span style=" & """" & "font-size: 8pt; font-family: Tahoma; " & """" & ">" & ConvertPlaintextToHTML(msSent) & "<!-- field: --></span></TD>"
            strHeader = strHeader & vbNewLine & "    </TR>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "    <TR>"
            strHeader = strHeader & vbNewLine & "        <TD align=" & """" & "right" & """" & " valign=" & """" & "top" & """" & " width=" & """" & "20%" & """" & "><span style=" & """" & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & """" & ">Type: </span></TD>"
            strHeader = strHeader & vbNewLine & "        <TD><!-- field: Type --><span style=" & """" & "font-size: 8pt; font-family: Tahoma; " & """" & ">" & ConvertPlaintextToHTML("IPM.Note") & "<!-- field: --></span></TD>"
            strHeader = strHeader & vbNewLine & "    </TR>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "</TABLE>"
            strHeader = strHeader & vbNewLine & ""
            strHeader = strHeader & vbNewLine & "<!-- ]] Fields-->"
            '
            Dim intPosition As Integer
            ' The header goes after the ">" that closes the first "<BODY" tag, matched ignoring
            ' case, so attributes on the tag are skipped. Text without a BODY tag gets no header.
            intPosition = mstrDocText.IndexOf("<BODY", StringComparison.CurrentCultureIgnoreCase)
            If intPosition >= 0 Then
                intPosition = mstrDocText.IndexOf(">", intPosition)
                If intPosition >= 0 Then
                    mstrDocText = mstrDocText.Insert(intPosition + 1, strHeader)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escapes text for HTML by keeping only ASCII letters, digits, spaces, CR and LF and writing
    ''' every other character as a numeric reference. Line breaks become "&lt;br&gt;". A Nothing
    ''' input has length 0 and gives "".
    ''' </summary>
    Private Function ConvertPlaintextToHTML(strOrg As String) As String
        Dim lngPosition As Long
        Dim strChar As String
        Dim strString As String
        Dim lngLength As Long

        lngLength = Len(strOrg)
        strString = ""
        For lngPosition = 1 To lngLength
            strChar = Mid(strOrg, lngPosition, 1)
            If strChar = " " Then
                strString = strString & strChar
            ElseIf strChar = vbLf Then
                strString = strString & strChar
            ElseIf strChar = vbCr Then
                strString = strString & strChar
            ElseIf strChar >= "a" And strChar <= "z" Then
                strString = strString & strChar
            ElseIf strChar >= "A" And strChar <= "Z" Then
                strString = strString & strChar
            ElseIf strChar >= "0" And strChar <= "9" Then
                strString = strString & strChar
            Else
                ' AscW gives the UTF-16 code unit, so "A&B" becomes "A&#38;B" and a non-ASCII
                ' letter becomes its decimal code.
                strString = strString & "&#" & AscW(strChar) & ";"
            End If
        Next
        ' CRLF pairs are replaced first so each pair gives one "<br>". "x" CR LF "y" becomes
        ' "x<br>y", while replacing lone CR first would give two.
        strString = Replace(strString, vbCrLf, "<br>")
        strString = Replace(strString, vbCr, "<br>")
        strString = Replace(strString, vbLf, "<br>")
        Return strString
    End Function

    ''' <summary>
    ''' Empties and releases the field collection. Call it last: afterwards the collection is
    ''' Nothing, so AddDocField, DocFields, DocFieldList and a first read of StoreFields would fail.
    ''' </summary>
    Public Sub TerminateClass()
        If mcolDocFields Is Nothing Then Exit Sub
        While mcolDocFields.Count > 0
            ' Items are always removed at index 1 because the Collection renumbers after each
            ' removal.
            mcolDocFields.Remove(1)
        End While
        mcolDocFields = Nothing
        System.GC.Collect()
    End Sub

End Class
