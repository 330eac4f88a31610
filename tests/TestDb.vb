Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports SqlServerStandIn

''' <summary>
''' A fresh stand-in database loaded with src/Schema.sql, and oApp and CLDLBMENU built on it as
''' the example does. Tests insert their rows with Exec and read them back with Rows.
''' </summary>
Public Class TestDb
  Implements IDisposable

  Public Const Ditta As String = "PROVA"
  Public ReadOnly File As String = Path.GetTempFileName
  Public ReadOnly App As New CLE__APP
  Public ReadOnly Menu As New CLDLBMENU

  Public Sub New()
    Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
    Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
    SqlServerStandInFactory.CreateDatabase(File, IO.File.ReadAllText(Path.Combine(strDir, "Schema.sql")))
    App.Ditta = Ditta
    App.Db.Factory = SqlServerStandInFactory.Instance
    App.Db.ConnectionString = "Data Source=" & File
    Menu.Init(App)
  End Sub

  ''' <summary>Runs statements separated by ";".</summary>
  Public Sub Exec(ByVal strSql As String)
    For Each s As String In strSql.Split(";"c)
      If s.Trim <> "" Then Menu.Execute(s)
    Next
  End Sub

  Public Function Rows(ByVal strSql As String) As DataRowCollection
    Return Menu.OpenRecordset(strSql).Rows
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    For Each strSuffix As String In {"", "-wal", "-shm"}
      IO.File.Delete(File & strSuffix)
    Next
  End Sub
End Class
