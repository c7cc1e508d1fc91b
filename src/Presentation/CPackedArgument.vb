' Declares an empty class, hidden from COM, with no members.
Imports System.Runtime.InteropServices

Namespace Presentation

    <ComVisible(False)> _
    Friend Class CPackedArgument
    End Class

End Namespace
