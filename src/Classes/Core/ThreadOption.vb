Namespace Classes.Core

    ''' <summary>
    ''' The thread a subscriber's handler runs on.
    ''' </summary>
    Public Enum ThreadOption
        PublisherThread
        BackgroundThread
        UIThread
    End Enum

End Namespace
