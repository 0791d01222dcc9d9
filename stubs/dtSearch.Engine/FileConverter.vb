' Part of the search engine replacement (see Server.vb): the file converter, which turns a text,
' HTML or RTF file, text and fields into plain text or HTML with the hits marked.
Imports System.IO
Imports System.Net
Imports System.Threading.Tasks

Namespace dtSearch.Engine

    ''' <summary>
    ''' Any value but itHTML gives plain text.
    ''' </summary>
    Public Enum OutputFormats
        itAnsi = 0
        itHTML = 226
    End Enum

    Public Class FileConverter
        Implements IDisposable

        Public Property InputFile As String
        ''' <summary>
        ''' Converted alone when there is no file, else after the file's text.
        ''' </summary>
        Public Property InputText As String
        ''' <summary>
        ''' Tab-separated name, value pairs; the values follow the text in the output.
        ''' </summary>
        Public Property InputFields As String
        ''' <summary>
        ''' Word offsets, counted from 0 through the output as a search numbers them.
        ''' </summary>
        Public Property Hits As Integer() = {}
        Public Property BeforeHit As String = ""
        Public Property AfterHit As String = ""
        Public Property AlphabetLocation As String
        Public Property OutputFormat As OutputFormats
        Public Property OutputToString As Boolean
        Public Property OutputFile As String
        Public Property OutputString As String
        ''' <summary>
        ''' Above 0: string output is cut to this many characters.
        ''' </summary>
        Public Property OutputStringMaxSize As Integer
        ''' <summary>
        ''' Above 0: a conversion that takes longer is cancelled, with error 10.
        ''' </summary>
        Public Property TimeoutSeconds As Integer
        Public ReadOnly Property Errors As New JobErrorInfo

        Public Sub Execute()
            Errors.Clear()
            OutputString = ""
            Dim oWork As Task(Of String) = Task.Run(AddressOf Convert)
            Dim sOutput As String
            Try
                If TimeoutSeconds > 0 AndAlso Not oWork.Wait(TimeoutSeconds * 1000) Then
                    Errors.Add(JobErrorInfo.Cancelled, "The conversion was cancelled after " & TimeoutSeconds & " seconds.")
                    Server.Log("FileConverter " & InputFile & ": cancelled")
                    Return
                End If
                sOutput = oWork.Result
                If OutputToString Then
                    If OutputStringMaxSize > 0 AndAlso sOutput.Length > OutputStringMaxSize Then sOutput = sOutput.Substring(0, OutputStringMaxSize)
                    OutputString = sOutput
                Else
                    File.WriteAllText(OutputFile, sOutput)
                End If
            Catch ex As Exception
                Dim oError As Exception = If(TypeOf ex Is AggregateException, ex.InnerException, ex)
                Errors.Add(JobErrorInfo.CannotRead, oError.Message)
                Server.Log("FileConverter " & InputFile & ": " & oError.Message)
                Return
            End Try
            Server.Log("FileConverter " & InputFile & ": converted")
        End Sub

        Private Function Convert() As String
            Dim bToHtml As Boolean = OutputFormat = OutputFormats.itHTML
            Dim oHits As New HashSet(Of Integer)(If(Hits, {}))
            Dim nWord As Integer = 0
            Dim aParts As New List(Of String)
            If Not String.IsNullOrEmpty(InputFile) Then
                Dim bHtml As Boolean
                Dim sText As String = ReadDocument(InputFile, bHtml)
                aParts.Add(Render(sText, bHtml, bToHtml, oHits, nWord))
            End If
            If Not String.IsNullOrEmpty(InputText) Then aParts.Add(Render(InputText, LooksLikeHtml(InputText), bToHtml, oHits, nWord))
            For Each oField As KeyValuePair(Of String, String) In FieldPairs(InputFields)
                aParts.Add(Render(oField.Value, False, bToHtml, oHits, nWord))
            Next
            If Not bToHtml Then Return String.Join(vbCrLf, aParts)
            Return "<html><body>" & String.Join("<br>" & vbCrLf, aParts) & "</body></html>"
        End Function

        ''' <summary>
        ''' Converts one part of the input, wrapping its hits in BeforeHit and AfterHit. nWord is
        ''' the offset of the part's first word, and is moved past its last.
        ''' </summary>
        Private Function Render(sText As String, bHtml As Boolean, bToHtml As Boolean, oHits As HashSet(Of Integer), ByRef nWord As Integer) As String
            If bHtml AndAlso Not bToHtml Then
                sText = PlainText(sText)
                bHtml = False
            End If
            ' Plain text in HTML output is encoded, and its line breaks become <br>.
            Dim fEscape As Func(Of String, String) = Function(sPiece) sPiece
            If bToHtml AndAlso Not bHtml Then
                fEscape = Function(sPiece) WebUtility.HtmlEncode(sPiece).Replace(vbCrLf, "<br>").Replace(vbCr, "<br>").Replace(vbLf, "<br>")
            End If
            Dim oOutput As New Text.StringBuilder()
            Dim nDone As Integer = 0
            For Each oWord As WordSpan In Words(sText, bHtml)
                If oHits.Contains(nWord) Then
                    oOutput.Append(fEscape(sText.Substring(nDone, oWord.Start - nDone))).Append(BeforeHit)
                    oOutput.Append(fEscape(sText.Substring(oWord.Start, oWord.Length))).Append(AfterHit)
                    nDone = oWord.Start + oWord.Length
                End If
                nWord += 1
            Next
            Return oOutput.Append(fEscape(sText.Substring(nDone))).ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
