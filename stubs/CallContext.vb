' Stand-in for the host's call-context type: only the action enum that this library passes on.
Namespace MIDETRA.DTM.CallContext

    Public Class CCallContext
        Public Enum eAction
            None
            Read
            Write
        End Enum
    End Class

End Namespace
