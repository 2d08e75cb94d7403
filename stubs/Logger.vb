' Stand-in for the maker's shared library (NorthernApex.Logger and NorthernApex.DebugComponents):
' leveled log entries handed to the registered loggers; UILogger writes them to the console.
Namespace NorthernApex
    Public Class Logger
        Public Enum LogLevel
            Debug
            Info
            Warning
            [Error]
            Catch_Errors
        End Enum

        Private Shared ReadOnly mLoggers As New List(Of Logger)
        Private ReadOnly mLevel As LogLevel

        Protected Sub New(ByVal MinLevel As LogLevel)
            mLevel = MinLevel
        End Sub

        ''' <summary>Writes one finished entry; each logger decides where.</summary>
        Protected Overridable Sub Write(ByVal Level As LogLevel, ByVal Text As String)
        End Sub

        Public Shared Sub AddLogger(ByVal Sink As Logger)
            SyncLock mLoggers
                mLoggers.Add(Sink)
            End SyncLock
        End Sub

        Public Shared Sub ClearLoggers()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        Public Shared Sub WriteEntry(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Dim Text As String = If(Args Is Nothing OrElse Args.Length = 0, Format, String.Format(Format, Args))
            SyncLock mLoggers
                For Each Sink As Logger In mLoggers
                    If Level >= Sink.mLevel Then Sink.Write(Level, Text)
                Next
            End SyncLock
        End Sub

        Public Shared Sub Log(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            WriteEntry(Level, Format, Args)
        End Sub

        Public Shared Sub Log(ByVal Text As String)
            WriteEntry(LogLevel.Info, Text)
        End Sub

        ''' <summary>The first registered logger, for callers that write Log().Log(...).</summary>
        Public Shared Function Log() As Logger
            SyncLock mLoggers
                Return If(mLoggers.Count > 0, mLoggers(0), Nothing)
            End SyncLock
        End Function
    End Class
End Namespace

Namespace NorthernApex.DebugComponents
    Public Class UILogger
        Inherits Logger

        Public Sub New(ByVal MinLevel As LogLevel)
            MyBase.New(MinLevel)
        End Sub

        Protected Overrides Sub Write(ByVal Level As LogLevel, ByVal Text As String)
            Console.WriteLine("{0:HH:mm:ss} [{1}] {2}", DateTime.Now, Level, Text)
        End Sub
    End Class

    Public NotInheritable Class ConsoleMgr
        ''' <summary>Makes console output reach the terminal at once.</summary>
        Public Shared Sub InitUILogger()
            Console.Out.Flush()
        End Sub
    End Class
End Namespace
