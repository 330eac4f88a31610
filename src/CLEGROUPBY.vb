Option Strict Off
Option Explicit On

''' <summary>Groups the rows of a DataTable.</summary>
Public Class CLEGROUPBY
  ''' <summary>dttTarget gets one row per distinct value of strColumns among the rows of dttSource that
  ''' pass strFilter, sorted by strOrder; False when it cannot be done.</summary>
  Public Function NTSGroupBy(ByVal dttSource As DataTable, ByRef dttTarget As DataTable, ByVal strColumns As String, ByVal strFilter As String, ByVal strOrder As String) As Boolean
    Try
      Dim arrColumns() As String = strColumns.Split(","c).Select(Function(s) s.Trim).ToArray
      dttTarget = New DataView(dttSource, strFilter, strOrder, DataViewRowState.CurrentRows).ToTable(True, arrColumns)
      Return True
    Catch
      Return False
    End Try
  End Function
End Class
