' Runs a callback once after a fixed period: Start arms a one-shot timer, Stop cancels it, and
' Reset restarts the countdown from zero.
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading

Public Class StartStopTimer
    Implements IDisposable

    Protected mCallback As TimerCallback
    Protected mPeriod As TimeSpan
    Protected mTimer As Timer

    Public Sub New(ByVal Callback As TimerCallback, ByVal Period As TimeSpan)
        mCallback = Callback
        mPeriod = Period
    End Sub

    Public Sub Reset()
        [Stop]()
        Start()
    End Sub

    Public Sub [Stop]()
        If (Not mTimer Is Nothing) Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
    End Sub

    Public Sub Start()
        If (mTimer Is Nothing) Then
            ' Infinite as the period makes the timer fire once; Start does nothing while a timer
            ' exists, even one that has fired, so Reset is the way to rearm it.
            mTimer = New Timer(mCallback, Nothing, CInt(mPeriod.TotalMilliseconds), System.Threading.Timeout.Infinite)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not mTimer Is Nothing) Then
            mTimer.Dispose()
        End If
    End Sub

End Class
