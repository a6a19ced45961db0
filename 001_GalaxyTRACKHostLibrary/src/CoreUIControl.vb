' Runs a background thread that keeps a duplex connection to the host service, and offers guarded
' wrappers around the service calls. Every client the thread builds reuses the one callback
' context made in the constructor, so station callbacks keep reaching the shared handler event
' across reconnects. While disconnected the thread subscribes, and while connected it polls
' GetVersion. It raises ConnectionStatusChanged when it subscribes or sees the link drop. The
' public calls act only when IsConnected is true and swallow any failure.
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports RenleTro.GalaxyTrack.Midalor
Imports System.ServiceModel
Imports RenleTro.Logger
Imports RenleTro.Threading

Public Class CoreUIControl
    Inherits ThreadManager

#Region "Members"

    Private mEndPointName As String = "NetTcpBinding_IGalaxyTrackHostService"
    Const CONNECTED_POLL_INTERVAL As Integer = 15000
    ''' <summary>
    ''' The not-connected wait (5 s) is shorter than the connected wait (15 s).
    ''' </summary>
    Const CONNECT_RETRY_INTERVAL As Integer = 5000
    ''' <summary>
    ''' 60*60*1000 = 3,600,000 ms, one hour; the one-day value is 86,400,000 ms, still within
    ''' Integer range.
    ''' </summary>
    Const ThreadReportingInterval As Integer = 60 * 60 * 1000
    Const OneDayInterval As Integer = 24 * 60 * 60 * 1000

    ''' <summary>
    ''' Starts at 5000, but ThreadMain sets it to 1 before its loop, so a disconnected pass
    ''' subscribes once the stopwatch has passed 1 ms.
    ''' </summary>
    Dim mConnectRetryPeriodMS As Integer = CONNECT_RETRY_INTERVAL
    ''' <summary>
    ''' When signalled, ThreadMain discards the current client and builds a new one on its next
    ''' pass.
    ''' </summary>
    Dim mConnectRetryEvent As New ManualResetEvent(False)
    Dim mThreadReportingEvent As ManualResetEvent
    Dim mCallbackContext As InstanceContext
    Dim mGalaxyTrackHostClient As GalaxyTrackHostClient
    Dim mLastThreadReportTime As DateTime
    Dim mLastOneDayReportTime As DateTime

#End Region

#Region "Life Cycle"

    Public Sub New(ByVal EndPointName As String)
        Me.mEndPointName = EndPointName
        mThreadReportingEvent = New ManualResetEvent(False)
        mCallbackContext = New InstanceContext(New CoreUICallbackHandler())
        mGalaxyTrackHostClient = New GalaxyTrackHostClient(mCallbackContext, mEndPointName)
    End Sub

#End Region

#Region "Public Interface"

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As CoreUIControl, ByVal Connected As Boolean)

    Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Core UI Communication"
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Only Opened counts; a created, faulted or closed client reads as disconnected.
            Return (Not mGalaxyTrackHostClient Is Nothing) AndAlso (mGalaxyTrackHostClient.State = CommunicationState.Opened)
        End Get
    End Property

#Region "Calls to GalaxyTrack Host Service"

    Protected Sub Connect()
    End Sub

    ''' <summary>
    ''' Returns an empty string both when disconnected and when the call throws.
    ''' </summary>
    Public Function GetVersion() As String
        Try
            If Me.IsConnected Then
                Return mGalaxyTrackHostClient.GetVersion()
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns a new empty list rather than Nothing when disconnected or on failure.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)
        Try
            If Me.IsConnected Then
                Return mGalaxyTrackHostClient.GetAllStations
            End If
        Catch ex As Exception

        End Try
        Return New List(Of StationInfo)
    End Function

    Public Sub UpdateStationList()
        Try
            If Me.IsConnected Then
                mGalaxyTrackHostClient.UpdateStationList()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetLogLevel(ByVal Level As Integer)
        Try
            If Me.IsConnected Then
                mGalaxyTrackHostClient.SetLogLevel(Level)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region 'Calls to GalaxyTrack Host Service

#End Region 'Public Interface

#Region "Thread Member"

    Protected Overrides Sub ThreadMain()
        mLastThreadReportTime = DateTime.Now
        mLastOneDayReportTime = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))

        Dim waitHandles As WaitHandle() = {mThreadReportingEvent, mConnectRetryEvent, ShutdownEvent}
        Dim threadComplete As Boolean = False
        Dim connectedLastPass As Boolean = False
        ' Wait used by WaitAny at the end of each pass; the first connected pass raises it to
        ' 15000.
        Dim retryTimeMS As Integer = CONNECT_RETRY_INTERVAL
        Dim retryTimer As Stopwatch = New Stopwatch()

        Me.mConnectRetryPeriodMS = 1

        retryTimer.Start()
        Do
            Try
                ' Check to see if parent has signaled us to shutdown
                If ShutdownEvent.WaitOne(100, False) Then
                    threadComplete = True
                Else

                    ' A zero timeout polls without blocking; Reset is needed because a
                    ' manual-reset event stays signalled and would rebuild the client on every
                    ' pass.
                    If (mConnectRetryEvent.WaitOne(0, False)) Then
                        Me.mConnectRetryEvent.Reset()
                        RaiseEvent ConnectionStatusChanged(Me, False)
                        ' reset the connection to GalaxyTrack
                        If Me.IsConnected Then
                            ' attempt to clear up any resources we're holding onto
                            mGalaxyTrackHostClient.Unsubscribe()

                        End If
                        ' Abort drops the channel whatever its state; the replacement uses the
                        ' same callback context.
                        mGalaxyTrackHostClient.Abort()
                        mGalaxyTrackHostClient = New GalaxyTrackHostClient(mCallbackContext, mEndPointName)
                    End If

                    If Not Me.IsConnected Then
                        ' True only on the first pass after a drop, so the event and the stopwatch
                        ' restart happen once per drop.
                        If connectedLastPass Then
                            ' restart the retry timer
                            retryTimer = Stopwatch.StartNew()
                            RaiseEvent ConnectionStatusChanged(Me, False)
                            connectedLastPass = False
                        End If

                        ' Each attempt restarts the stopwatch, so a failed one is retried on a
                        ' later pass.
                        If retryTimer.ElapsedMilliseconds > Me.mConnectRetryPeriodMS Then
                            retryTimer.Restart()
                            If mGalaxyTrackHostClient.State <> CommunicationState.Created Then
                                ' A client whose open failed or dropped stays faulted: use a new one.
                                mGalaxyTrackHostClient.Abort()
                                mGalaxyTrackHostClient = New GalaxyTrackHostClient(mCallbackContext, mEndPointName)
                            End If
                            ' Subscribe is the first channel call on a fresh client and opens it;
                            ' if it throws, the two lines after it are skipped.
                            mGalaxyTrackHostClient.Subscribe()
                            connectedLastPass = True
                            RaiseEvent ConnectionStatusChanged(Me, True)
                        End If
                    Else
                        retryTimeMS = CONNECTED_POLL_INTERVAL
                    End If

                    ' Any signalled handle ends the wait early; only a timeout while connected
                    ' sends GetVersion as a keep-alive.
                    If WaitHandle.WaitAny(waitHandles, retryTimeMS, False) = WaitHandle.WaitTimeout Then
                        If (IsConnected) Then
                            mGalaxyTrackHostClient.GetVersion()
                        End If
                    End If

                End If
            Catch ex As Exception
                ' A failing pass is logged and the loop continues, skipping that pass's WaitAny,
                ' so the next pass starts after the 100 ms shutdown check.
                AppLogger.LogMsg(LogLevel.ErrorMessage, "Core UI thread exception", ex)
            End Try
        Loop While Not threadComplete

        If mGalaxyTrackHostClient.State = CommunicationState.Opened Then
            mGalaxyTrackHostClient.Unsubscribe()
        End If

    End Sub

#End Region

End Class
