' Small replacement of the maker's Lorvidor.Core library, written from this program's callers.
Imports System.Text.RegularExpressions

Namespace Core.Environment

    Public Class CommandLine

        ''' <summary>
        ''' Each word starting with switchChar is a key; the words after it, up to the next key,
        ''' are its value. Double quotes keep spaces inside a word and are dropped.
        ''' </summary>
        Public Shared Function Split(commandLine As String, switchChar As Char) As Dictionary(Of String, String)

            Dim result As New Dictionary(Of String, String)
            Dim key As String = Nothing
            For Each word In Regex.Matches(commandLine, "(?:""[^""]*""|[^\s""])+").Select(Function(m) m.Value.Replace("""", ""))
                If word.StartsWith(switchChar) Then
                    key = word
                    result(key) = ""
                ElseIf key IsNot Nothing Then
                    result(key) = If(result(key).Length = 0, word, result(key) & " " & word)
                End If
            Next
            Return result

        End Function

    End Class

End Namespace
