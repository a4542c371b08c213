' Stand-in for Redemption's loader, a commercial COM library that is not to be had here. It loads
' no DLL: the two locations are only kept, and a session is made in this process.
Namespace PstMailParser.Namespace1

    Public Class RedemptionLoader
        Public Shared DllLocation64Bit As String
        Public Shared DllLocation32Bit As String

        Public Shared Function new_RDOSession() As Redemption.RDOSession
            Return New Redemption.RDOSession()
        End Function
    End Class

End Namespace
