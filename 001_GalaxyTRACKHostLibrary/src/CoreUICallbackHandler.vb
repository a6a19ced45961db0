' Relays each StationChanged callback from the host service into a shared event, so listeners get
' station updates without holding the handler instance.
Option Strict On
Imports Microsoft.VisualBasic
Imports RenleTro.GalaxyTrack.Midalor

Public Class CoreUICallbackHandler
    Implements IGalaxyTrackHostServiceEvents

    Public Shared Event StationChanged As StationChangedDelegate

    Public Sub OnStationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo) Implements IGalaxyTrackHostServiceEvents.StationChanged
        RaiseEvent StationChanged(EventType, StnInfo)
    End Sub

End Class
