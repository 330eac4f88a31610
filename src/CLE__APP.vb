Option Strict Off
Option Explicit On
Imports System.Data.Common

''' <summary>
''' The application object (oApp) that the data classes receive in Init: the company, the user,
''' the database settings, the program-wide switches and the program's texts.
''' </summary>
Public Class CLE__APP

  Public Enum DBTIPO
    DBAZIENDA = 0
    DBPRC = 1
    DBREGISTRO = 2
    DBODBC = 3
  End Enum

  Public Class CLE__USER
    Public Nome As String = ""
    Public Gruppo As String = ""
    Public Lingua As Integer = 0
  End Class

  Public Class CLE__DB
    ''' <summary>Text columns are Unicode (nvarchar).</summary>
    Public SQLUnicode As Boolean = False
    ''' <summary>The provider whose connections CLD__BASE opens.</summary>
    Public Factory As DbProviderFactory = System.Data.SqlClient.SqlClientFactory.Instance
    ''' <summary>The connection string of the company database; every DBTIPO points at it.</summary>
    Public ConnectionString As String = ""
  End Class

  ''' <summary>The program-wide switches the data classes read, with the program's defaults.</summary>
  Public Class CLE__GVAR
    Public bUm4UsaMSScriptControl As Boolean = False
    Public bRilevaContrattiDaContoFatt As Boolean = False
  End Class

  Public Ditta As String = ""
  Public User As New CLE__USER
  Public Db As New CLE__DB
  Public oGvar As New CLE__GVAR
  ''' <summary>Context added to every error message (program, user).</summary>
  Public InfoError As String = ""
  ''' <summary>The file errors are logged to; empty for none.</summary>
  Public ErrorLogFile As String = ""
  Public NDecQta As Integer = 3
  Public FormatQta As String = "#,##0.000"
  Public FormatSconti As String = "#,##0.00"

  ''' <summary>The program's text for a message: the program speaks Italian, as written.</summary>
  Public Function Tr(ByVal oObj As Object, ByVal lId As Long, ByVal strText As String) As String
    Return strText
  End Function

End Class
