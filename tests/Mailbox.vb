Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>A message that the test SMTP server stored in its Maildir: headers, text and attachments.</summary>
Public Class StoredMessage
    ''' <summary>
    ''' Lookup ignores the case of header names. Only headers of the top-level part are copied here.
    ''' </summary>
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keyed by file name, so a later part with the same name overwrites an earlier one.
    ''' </summary>
    Public ReadOnly Attachments As New Dictionary(Of String, Byte())
    Public Body As String

    Public Shared ReadOnly Property Maildir As String
        Get
            Return Path.Combine(Environment.GetEnvironmentVariable("ONSITE_TEST_MAILDIR"), "new")
        End Get
    End Property

    Public Shared Function Count() As Integer
        ' Gives 0 when the folder does not exist yet, so a count can be taken before anything has
        ' been delivered.
        Return If(Directory.Exists(Maildir), Directory.GetFiles(Maildir).Length, 0)
    End Function

    Public Shared Function ReadNewest() As StoredMessage
        ' Picks the most recently written file. Last throws if the folder is empty.
        Dim file = New DirectoryInfo(Maildir).GetFiles().OrderBy(Function(f) f.LastWriteTimeUtc).Last()
        Dim result As New StoredMessage
        ' Line endings are normalised to LF so that the blank-line split and the header unfolding
        ' in ReadPart only need to look for LF.
        result.ReadPart(IO.File.ReadAllText(file.FullName).Replace(vbCrLf, vbLf), True)
        Return result
    End Function

    Private Sub ReadPart(text As String, isTop As Boolean)
        ' The first blank line separates headers from content. With no blank line, the whole text
        ' is treated as headers and the content is empty.
        Dim split = text.IndexOf(vbLf & vbLf)
        Dim headerText = If(split < 0, text, text.Substring(0, split))
        Dim content = If(split < 0, "", text.Substring(split + 2))
        Dim partHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Folded continuation lines (LF followed by a space or tab) are joined before splitting.
        ' Lines without a colon are dropped. A repeated header name keeps its last value.
        For Each header In Regex.Split(headerText.Replace(vbLf & " ", " ").Replace(vbLf & vbTab, " "), vbLf).Where(Function(h) h.Contains(":"))
            partHeaders(header.Substring(0, header.IndexOf(":"c))) = header.Substring(header.IndexOf(":"c) + 1).Trim()
        Next
        If isTop Then
            For Each pair In partHeaders
                Headers(pair.Key) = pair.Value
            Next
        End If
        Dim contentType = If(partHeaders.ContainsKey("Content-Type"), partHeaders("Content-Type"), "text/plain")
        ' Matches the boundary parameter whether or not it is quoted.
        Dim boundary = Regex.Match(contentType, "boundary=""?([^"";]+)""?")
        If boundary.Success Then
            ' Skip(1) drops the preamble before the first delimiter. A piece starting with "--" is
            ' what follows the closing delimiter and is ignored. The leading LF is trimmed so each
            ' part's headers start at its first line.
            For Each part In content.Split({"--" & boundary.Groups(1).Value}, StringSplitOptions.None).Skip(1)
                If Not part.StartsWith("--") Then ReadPart(part.TrimStart(vbLf(0)), False)
            Next
            Return
        End If
        Dim data = If(partHeaders.ContainsKey("Content-Transfer-Encoding") AndAlso partHeaders("Content-Transfer-Encoding").Equals("base64", StringComparison.OrdinalIgnoreCase),
                      Convert.FromBase64String(Regex.Replace(content, "\s", "")), Encoding.UTF8.GetBytes(content))
        ' Disposition text comes first in the concatenation, so filename= is found there before
        ' name= in Content-Type.
        Dim name = Regex.Match(If(partHeaders.ContainsKey("Content-Disposition"), partHeaders("Content-Disposition"), "") & contentType, "(?:file)?name=""?([^"";]+)""?")
        ' A named part is an attachment when it has a disposition or is not text. Otherwise only
        ' the first text part becomes Body.
        If name.Success AndAlso (partHeaders.ContainsKey("Content-Disposition") OrElse Not contentType.StartsWith("text/")) Then
            Attachments(name.Groups(1).Value) = data
        ElseIf Body Is Nothing Then
            Body = Encoding.UTF8.GetString(data)
        End If
    End Sub
End Class
