Namespace App.MyServices
    ''' <summary>
    ''' The library's My.Application (MyType Windows), under the name HostControl uses for it.
    ''' </summary>
    Friend Module MyHost
        Friend ReadOnly Property Application() As Global.My.MyApplication
            Get
                Return Global.My.Application
            End Get
        End Property
    End Module
End Namespace
