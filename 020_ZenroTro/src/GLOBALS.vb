' Declares Globals with a shared DebugLogging switch that starts off.
Imports System
Imports System.Web

Class Globals
    Public Shared DebugLogging As Boolean = False
End Class
