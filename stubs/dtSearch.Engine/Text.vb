' Part of the search engine replacement (see Server.vb): how documents are read and split into
' words. The indexer and FileConverter share it, so that a word offset that a search returns
' marks the same word when the document is converted.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace dtSearch.Engine

    ''' <summary>
    ''' A word: where it stands in the text, and its letters.
    ''' </summary>
    Friend Structure WordSpan
        Public Start As Integer
        Public Length As Integer
        Public Text As String
    End Structure

    Friend Module DocumentText

        Private ReadOnly moBlockTag As New Regex("^</?(br|p|div|tr|li|h\d|table|title)\b", RegexOptions.IgnoreCase)
        Private ReadOnly moSkippedBlock As New Regex("\G<(style|script)\b", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Reads a file by its extension: plain text, HTML (and XML, read the same way) or RTF,
        ''' which RtfPipe turns into HTML. Throws for a missing file or one of another kind.
        ''' </summary>
        Public Function ReadDocument(sFile As String, ByRef bHtml As Boolean) As String
            If Not File.Exists(sFile) Then Throw New FileNotFoundException("File not found: " & sFile)
            Select Case Path.GetExtension(sFile).ToLowerInvariant()
                Case ".txt", ".text", ".log", ".csv"
                    bHtml = False
                    Return File.ReadAllText(sFile)
                Case ".htm", ".html", ".xml"
                    bHtml = True
                    Return File.ReadAllText(sFile)
                Case ".rtf"
                    bHtml = True
                    Return RtfPipe.Rtf.ToHtml(File.ReadAllText(sFile))
                Case Else
                    Throw New NotSupportedException("Cannot read files of this kind: " & sFile)
            End Select
        End Function

        Public Function LooksLikeHtml(sText As String) As Boolean
            Return sText.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                sText.IndexOf("<body", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Words are runs of letters and digits. In HTML a tag, a comment or a style or script
        ''' block parts words, and an entity counts as the character it stands for.
        ''' </summary>
        Public Function Words(sText As String, bHtml As Boolean) As List(Of WordSpan)
            Dim aWords As New List(Of WordSpan)
            Dim oWord As New StringBuilder()
            Dim nStart As Integer = -1
            Dim nPos As Integer = 0
            Do While nPos <= sText.Length
                Dim nNext As Integer = nPos + 1
                Dim sChar As String = If(nPos < sText.Length, Piece(sText, bHtml, nPos, nNext), " ")
                If sChar.Length = 1 AndAlso Char.IsLetterOrDigit(sChar(0)) Then
                    If nStart < 0 Then nStart = nPos
                    oWord.Append(sChar)
                ElseIf nStart >= 0 Then
                    aWords.Add(New WordSpan With {.Start = nStart, .Length = nPos - nStart, .Text = oWord.ToString()})
                    oWord.Clear()
                    nStart = -1
                End If
                nPos = nNext
            Loop
            Return aWords
        End Function

        ''' <summary>
        ''' The text of an HTML document: tags become spaces, or line breaks where they end a
        ''' block, and entities the characters they stand for.
        ''' </summary>
        Public Function PlainText(sHtml As String) As String
            Dim oText As New StringBuilder()
            Dim nPos As Integer = 0
            Do While nPos < sHtml.Length
                Dim nNext As Integer = nPos + 1
                Dim sChar As String = Piece(sHtml, True, nPos, nNext)
                If sChar = "" Then
                    oText.Append(If(moBlockTag.IsMatch(sHtml.Substring(nPos, nNext - nPos)), vbLf, " "))
                ElseIf Char.IsWhiteSpace(sChar(0)) Then
                    oText.Append(" ")
                Else
                    oText.Append(sChar)
                End If
                nPos = nNext
            Loop
            Dim sText As String = Regex.Replace(oText.ToString(), " *\n[\s]*", vbCrLf)
            Return Regex.Replace(sText, " {2,}", " ").Trim()
        End Function

        ''' <summary>
        ''' The piece of text at nPos, with nNext set past it: one character, or in HTML "" for a
        ''' whole tag and the decoded character of an entity.
        ''' </summary>
        Private Function Piece(sText As String, bHtml As Boolean, nPos As Integer, ByRef nNext As Integer) As String
            If Not bHtml Then Return sText(nPos)
            If sText(nPos) = "<"c Then
                nNext = TagEnd(sText, nPos)
                Return ""
            End If
            If sText(nPos) = "&"c Then
                Dim nEnd As Integer = sText.IndexOf(";"c, nPos)
                If nEnd > nPos AndAlso nEnd - nPos <= 10 Then
                    Dim sDecoded As String = WebUtility.HtmlDecode(sText.Substring(nPos, nEnd + 1 - nPos))
                    ' An entity that does not stand for one character is read as plain text.
                    If sDecoded.Length = 1 Then
                        nNext = nEnd + 1
                        Return sDecoded
                    End If
                End If
            End If
            Return sText(nPos)
        End Function

        Private Function TagEnd(sText As String, nPos As Integer) As Integer
            Dim sClose As String = ">"
            If String.CompareOrdinal(sText, nPos, "<!--", 0, 4) = 0 Then
                sClose = "-->"
            Else
                Dim oBlock As Match = moSkippedBlock.Match(sText, nPos)
                If oBlock.Success Then sClose = "</" & oBlock.Groups(1).Value & ">"
            End If
            Dim nEnd As Integer = sText.IndexOf(sClose, nPos + 1, StringComparison.OrdinalIgnoreCase)
            Return If(nEnd < 0, sText.Length, nEnd + sClose.Length)
        End Function

        ''' <summary>
        ''' The index words of a document: its text, then the values of its tab-separated fields.
        ''' </summary>
        Public Function IndexWords(sText As String, bHtml As Boolean, sFields As String) As List(Of String)
            Dim aWords As List(Of String) = Words(sText, bHtml).Select(Function(oWord) oWord.Text.ToLowerInvariant()).ToList()
            For Each oField As KeyValuePair(Of String, String) In FieldPairs(sFields)
                aWords.AddRange(Words(oField.Value, False).Select(Function(oWord) oWord.Text.ToLowerInvariant()))
            Next
            Return aWords
        End Function

        ''' <summary>
        ''' The name, value pairs of tab-separated fields: name, value, name, value.
        ''' </summary>
        Public Iterator Function FieldPairs(sFields As String) As IEnumerable(Of KeyValuePair(Of String, String))
            Dim asFields As String() = If(sFields, "").Split(ControlChars.Tab)
            For nField As Integer = 1 To asFields.Length - 1 Step 2
                Yield New KeyValuePair(Of String, String)(asFields(nField - 1), asFields(nField))
            Next
        End Function

        ''' <summary>
        ''' A pattern with * and ? as wildcards, matched against a whole word without case.
        ''' </summary>
        Public Function Wildcard(sPattern As String) As Regex
            Dim sExpression As String = Regex.Escape(sPattern).Replace("\*", ".*").Replace("\?", ".")
            Return New Regex("^" & sExpression & "$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        End Function

    End Module

End Namespace
