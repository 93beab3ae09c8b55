' Small replacement of the maker's Lorvidor.Core library, written from this program's callers.
Imports System.IO

Namespace Core.Diagnostics.Log

    Public Enum Levels
        [Error] = 1
        Warning = 2
        Information = 3
    End Enum

    Public Class Message

        Private _text As String

        Public Sub New(text As String)
            _text = text
        End Sub

        Public Function Append(name As String, value As String) As Message
            _text &= $"; {name}: {value}"
            Return Me
        End Function

        Public Function Append(elapsed As TimeSpan) As Message
            Return Append("elapsed", elapsed.ToString())
        End Function

        Public Overrides Function ToString() As String
            Return _text
        End Function

    End Class

    Public MustInherit Class Log

        Private ReadOnly _level As Levels

        Protected Sub New(level As Levels)
            _level = level
        End Sub

        Protected MustOverride Sub WriteLine(line As String)

        ''' <summary>
        ''' Writes an entry whose level is at or below this log's own.
        ''' </summary>
        Friend Overridable Sub Write(level As Levels, text As String)
            If level <= _level Then WriteLine($"{Date.Now:yyyy-MM-dd HH:mm:ss} {level} {text}")
        End Sub

        Public Sub [Error](message As Message, Optional exception As Exception = Nothing)
            Write(Levels.Error, If(exception Is Nothing, message.ToString(), $"{message}; {exception.GetType().Name}: {exception.Message}"))
        End Sub

        Public Sub Warning(message As Message)
            Write(Levels.Warning, message.ToString())
        End Sub

        Public Sub Information(message As Message)
            Write(Levels.Information, message.ToString())
        End Sub

    End Class

    Public Class ConsoleLog
        Inherits Log

        Public Sub New(level As Levels)
            MyBase.New(level)
        End Sub

        Protected Overrides Sub WriteLine(line As String)
            Console.WriteLine(line)
        End Sub

    End Class

    ''' <summary>
    ''' Stand-in for the Windows event log: appends each entry to "source.log" in the temp folder.
    ''' </summary>
    Public Class EventLog
        Inherits Log

        Private ReadOnly _fileName As String

        Public Sub New(source As String, level As Levels)
            MyBase.New(level)
            _fileName = Path.Combine(Path.GetTempPath(), source & ".log")
        End Sub

        Protected Overrides Sub WriteLine(line As String)
            File.AppendAllText(_fileName, line & System.Environment.NewLine)
        End Sub

    End Class

    ''' <summary>
    ''' Hands each entry to all of its logs, each of which filters by its own level.
    ''' </summary>
    Public Class Pool
        Inherits Log

        Private ReadOnly _logs As Log()

        Public Sub New(logs As Log())
            MyBase.New(Levels.Information)
            _logs = logs
        End Sub

        Friend Overrides Sub Write(level As Levels, text As String)
            For Each l In _logs
                l.Write(level, text)
            Next
        End Sub

        Protected Overrides Sub WriteLine(line As String)
        End Sub

    End Class

End Namespace
