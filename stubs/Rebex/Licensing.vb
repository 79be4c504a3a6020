' Stand-in for Rebex's licence holder (Rebex.Licensing.Key). The engine assigns its key before it
' makes a client; the key is kept and nothing is checked or unlocked by it.
Namespace Rebex

    Public NotInheritable Class Licensing

        Private Sub New()
        End Sub

        Public Shared Property Key As String

    End Class

End Namespace
