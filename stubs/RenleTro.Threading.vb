' Stand-in for the maker's library RenleTro.Threading (not available): ThreadManager, the
' worker-thread base class of CoreUIControl, StationControl, HostControl, SystemManager,
' StationManager and DatabasePurgeManager. Only the members those callers use.
Imports System.Threading

Namespace RenleTro.Threading

    ''' <summary>
    ''' Runs ThreadMain on its own thread named Name. ThreadMain ends when it sees ShutdownEvent.
    ''' </summary>
    Public MustInherit Class ThreadManager

        Private mThread As Thread
        Private ReadOnly mShutdownEvent As New ManualResetEvent(False)

        Public MustOverride ReadOnly Property Name() As String

        Protected MustOverride Sub ThreadMain()

        ''' <summary>Set by Shutdown; ThreadMain waits on it.</summary>
        Public ReadOnly Property ShutdownEvent() As ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public Sub Start()
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain)
            mThread.Name = Name
            mThread.IsBackground = True
            mThread.Start()
        End Sub

        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ''' <summary>Joins the thread; -1 waits without limit. True when the thread has ended.</summary>
        Public Function WaitForShutdown(ByVal TimeoutMs As Integer) As Boolean
            If mThread Is Nothing Then Return True
            Return mThread.Join(TimeoutMs)
        End Function

        Public Function ShutdownWithWait(ByVal TimeoutMs As Integer) As Boolean
            Shutdown()
            Return WaitForShutdown(TimeoutMs)
        End Function

    End Class

End Namespace
