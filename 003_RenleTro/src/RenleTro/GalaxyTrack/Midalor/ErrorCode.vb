Namespace RenleTro.GalaxyTrack.Midalor

    ''' <summary>
    ''' Error codes of CoreMessage replies. 0 is Success (IsError); codes from RecvError on are
    ''' transmission errors (IsTxError).
    ''' </summary>
    Public Enum ErrorCode
        Success = 0
        NoError = Success
        Undefined
        InvalidArgument
        UnknownComputer
        DatabaseError
        DataNotAvailable
        RecvError
    End Enum

End Namespace
