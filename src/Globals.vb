' Declares one project-wide DebugWriter variable, which stays Nothing until some code assigns it.
Option Explicit On 
Option Strict On

Module Globals

    Public swDebugger As DebugWriter

End Module
