' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the log file,
' directory helpers and the extension methods that the OnSite Service entities call.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

''' <summary>Appends trace and exception lines to Logs/OnSiteService.log under the application directory.</summary>
Public NotInheritable Class LogFile
    Private Shared ReadOnly s_Lock As New Object

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property LogFilePath As String
        Get
            Return Path.Combine(CsDirectory.EnsureDirectoryExists(Path.Combine(CsDirectory.GetApplicationDirectory.FullName, "Logs")).FullName, "OnSiteService.log")
        End Get
    End Property

    Public Shared Sub EnterTrace(source As String, message As String)
        Write("TRACE", source, message)
    End Sub

    Public Shared Sub EnterException(source As String, exception As Exception, message As String)
        Write("ERROR", source, message & Environment.NewLine & exception.ToString())
    End Sub

    Private Shared Sub Write(level As String, source As String, message As String)
        SyncLock s_Lock
            File.AppendAllText(LogFilePath, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {level} [{source}] {message}{Environment.NewLine}")
        End SyncLock
    End Sub
End Class

Public NotInheritable Class CsDirectory
    Private Sub New()
    End Sub

    Public Shared Function EnsureDirectoryExists(path As String) As DirectoryInfo
        Return Directory.CreateDirectory(path)
    End Function

    Public Shared Function GetApplicationDirectory() As DirectoryInfo
        Return New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
    End Function
End Class

Public Module FoundationExtensionMethods
    Private ReadOnly s_EmailPattern As New Regex("^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$")
    Private ReadOnly s_InvalidFileNameChars As Char() = Path.GetInvalidFileNameChars().Union("<>:""/\|?*".ToCharArray()).ToArray()

    <Extension>
    Public Function IsNullOrEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
        Return items Is Nothing OrElse Not items.Any()
    End Function

    <Extension>
    Public Function GetSelf(Of T)(item As T) As T
        Return item
    End Function

    ''' <summary>True when there is at least one address and every non-blank part is one.</summary>
    <Extension>
    Public Function IsValidEmailAddress(value As String, separator As Char) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim parts = value.Split(separator).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToList()
        Return parts.Count > 0 AndAlso parts.All(Function(p) s_EmailPattern.IsMatch(p))
    End Function

    ''' <summary>Replaces each character that a file name may not hold; Nothing removes it.</summary>
    <Extension>
    Public Function GetSafeFileName(value As String, replacement As String) As String
        Return String.Concat(value.Select(Function(c) If(s_InvalidFileNameChars.Contains(c), If(replacement, ""), c.ToString())))
    End Function

    <Extension>
    Public Function LeftWithElispis(value As String, length As Integer) As String
        If value.Length <= length Then Return value
        If length <= 3 Then Return value.Substring(0, Math.Max(length, 0))
        Return value.Substring(0, length - 3) & "..."
    End Function

    ''' <summary>1st, 2nd, 3rd, 4th ... 11th, 12th, 13th ... 21st.</summary>
    <Extension>
    Public Function ToStringWithSuffix(value As Integer) As String
        Dim suffix = "th"
        If value Mod 100 < 11 OrElse value Mod 100 > 13 Then
            Select Case value Mod 10
                Case 1 : suffix = "st"
                Case 2 : suffix = "nd"
                Case 3 : suffix = "rd"
            End Select
        End If
        Return value.ToString() & suffix
    End Function

    <Extension>
    Public Function ToSpaceSeperatedPascalCaseString(value As String) As String
        Return Regex.Replace(value, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
    End Function

    <Extension>
    Public Function ToConcurrentDictionary(Of TSource, TKey)(items As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey)) As ConcurrentDictionary(Of TKey, TSource)
        Return New ConcurrentDictionary(Of TKey, TSource)(items.Select(Function(i) New KeyValuePair(Of TKey, TSource)(keySelector(i), i)))
    End Function
End Module
