Option Strict Off
Option Explicit On

''' <summary>The error the data classes throw, carrying the message GestError composed.</summary>
Public Class NTSException
  Inherits Exception

  Public Sub New(ByVal strMessage As String)
    MyBase.New(strMessage)
  End Sub
End Class
