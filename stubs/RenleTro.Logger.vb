' Stand-in for the maker's library RenleTro.Logger (not available): LogLevel, AppLogger and
' WindowsEventLogLogger, with only the members that the built files of 001, 002 and 003 call.
' WindowsEventLogLogger writes to System.Diagnostics.EventLog (under Mono, with
' MONO_EVENTLOG_TYPE=local:DIR, entries become files under DIR).
Imports System.Collections.Generic
Imports System.Diagnostics

Namespace RenleTro.Logger

    ''' <summary>
    ''' Lower is more severe. A logger set to a level takes LogMsg messages of that level and
    ''' below; 0 to 5 are the levels the UI endpoint's SetLogLevel accepts. Names used by the
    ''' callers for the same level share its value.
    ''' </summary>
    Public Enum LogLevel
        [Error] = 0
        ErrorMessage = 0
        ErrorImsg = 0
        Unexpected = 0
        Warning = 1
        Audit = 2
        Info = 3
        Information = 3
        Config = 4
        Verbose = 5
    End Enum

    Public Interface ILogger
        ReadOnly Property Level() As LogLevel
        Sub Write(ByVal Level As LogLevel, ByVal Message As String)
    End Interface

    ''' <summary>The application's loggers; every message goes to each of them.</summary>
    Public NotInheritable Class AppLogger

        Private Shared ReadOnly mLoggers As New List(Of ILogger)

        Private Sub New()
        End Sub

        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Add(ByVal Logger As ILogger)
            SyncLock mLoggers
                mLoggers.Add(Logger)
            End SyncLock
        End Sub

        ''' <summary>Logs to each logger whose level takes Level.</summary>
        Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(False, Level, Format, Args)
        End Sub

        ''' <summary>Logs to every logger, whatever its level.</summary>
        Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(True, Level, Format, Args)
        End Sub

        Private Shared Sub Log(ByVal Uncond As Boolean, ByVal Level As LogLevel, ByVal Format As String, ByVal Args() As Object)
            Dim message As String = FormatMessage(Format, Args)
            SyncLock mLoggers
                For Each logger As ILogger In mLoggers
                    If Uncond OrElse Level <= logger.Level Then
                        ' A failing logger must not break the code that logs.
                        Try
                            logger.Write(Level, message)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>Fills {n} from Args; Args that a message has no place for are appended.</summary>
        Private Shared Function FormatMessage(ByVal Format As String, ByVal Args() As Object) As String
            Dim message As String = If(Format, "")
            If Args Is Nothing OrElse Args.Length = 0 Then Return message
            If message.Contains("{") Then
                Try
                    Return String.Format(message, Args)
                Catch ex As FormatException
                End Try
            End If
            Return message & " " & String.Join(" ", Args)
        End Function

    End Class

    ''' <summary>Writes messages as entries of an event log, under the given source.</summary>
    Public Class WindowsEventLogLogger
        Implements ILogger

        Private ReadOnly mLevel As LogLevel
        Private ReadOnly mEventLog As EventLog

        Public Sub New(ByVal Level As LogLevel, ByVal Source As String, ByVal Log As String)
            mLevel = Level
            mEventLog = New EventLog(Log)
            mEventLog.Source = Source
        End Sub

        Public ReadOnly Property Level() As LogLevel Implements ILogger.Level
            Get
                Return mLevel
            End Get
        End Property

        Public Sub Write(ByVal Level As LogLevel, ByVal Message As String) Implements ILogger.Write
            Dim entryType As EventLogEntryType = EventLogEntryType.Information
            If Level = LogLevel.Error Then
                entryType = EventLogEntryType.Error
            ElseIf Level = LogLevel.Warning Then
                entryType = EventLogEntryType.Warning
            End If
            mEventLog.WriteEntry(Message, entryType)
        End Sub

    End Class

End Namespace
