' Declares an interface for configuring from a Hashtable, loading a URL or importing HTML, and
' handling responses, plus a delegate shaped like HandleResponse.
Option Strict On
Option Explicit On

Public Interface IExtWebbrowser
    Function SetConfig(ByRef hs As Hashtable) As Boolean
    Function LoadHtml(ByVal url As String) As Boolean
    Function ImportHtml(ByVal html As String) As Boolean
    Sub HandleResponse(ByVal code As Integer, ByVal msg As String, ByVal subcode As Integer)
End Interface
Public Delegate Sub SignalHandler(ByVal sigNumber As Integer, ByVal msg As String, ByVal subcode As Integer)
