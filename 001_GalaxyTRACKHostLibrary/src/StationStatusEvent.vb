' Records a station status change for the shared data queue, holding the time it was created, the
' station configuration, the new status and one flag per tracked field showing whether that field
' changed. AnyStateChanges decides whether the event is queued at all.
Imports RenleTro.GalaxyTrack.Midalor

Partial Public Class StationStatusEvent

    Public Timestamp As DateTime
    Public StnConfig As StationMaster
    Public NewStatus As StationStatus
    Public IsOnLineChanged As Boolean
    Public IsEnabledChanged As Boolean
    Public IsRunningChanged As Boolean
    Public ReaderOnLineChanged As Boolean

    Public Sub New()
        ' The local time when the event object is built, not a time supplied by the reader.
        Timestamp = DateTime.Now
    End Sub
    Public Sub New(StnConfig As StationMaster)
        Timestamp = DateTime.Now
        Me.StnConfig = StnConfig
    End Sub

    ''' <summary>
    ''' True if the station actually changed state.
    ''' </summary>
    ''' <returns></returns>
    Public Function AnyStateChanges() As Boolean
        ' True when at least one of the four flags is set; for example, only IsOnLineChanged set
        ' gives True.
        Return (IsOnLineChanged _
                OrElse _
                IsEnabledChanged _
                OrElse _
                IsRunningChanged _
                OrElse _
                ReaderOnLineChanged)
    End Function

End Class
