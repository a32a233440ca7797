' Declares a Main entry point whose body is empty, so it does nothing.
Option Strict On
Option Explicit On


Module Module1

    Sub Main()

    End Sub
End Module
