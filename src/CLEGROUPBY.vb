Option Strict Off
Option Explicit On

''' <summary>Groups the rows of a DataTable.</summary>
Public Class CLEGROUPBY
  Public Function NTSGroupBy(ByVal dttSource As DataTable, ByRef dttTarget As DataTable, ByVal strColumns As String, ByVal strFilter As String, ByVal strOrder As String) As Boolean
    Throw New NotImplementedException
  End Function
End Class
