Imports RenleTro.GalaxyTrack.Midalor

Partial Public Class StationStatusEvent

    ''' <summary>
    ''' Compares the stored status with the new one; each flag is set where the two differ.
    ''' </summary>
    Public Sub New(StnConfig As StationMaster, CurStatus As StationStatus, NewStatus As StationStatus)
        Me.New(StnConfig)
        Me.NewStatus = NewStatus
        IsOnLineChanged = (CurStatus.IsOnLine <> NewStatus.IsOnLine)
        IsEnabledChanged = (CurStatus.IsEnabled <> NewStatus.IsEnabled)
        IsRunningChanged = (CurStatus.IsRunning <> NewStatus.IsRunning)
        ReaderOnLineChanged = (CurStatus.ReaderIsOnline <> NewStatus.ReaderIsOnline)
    End Sub

End Class
