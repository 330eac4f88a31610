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
    ' Prices, costs and discounts
    Public bPromozionicomeRel10 As Boolean = False
    Public bCercaPrezzoSoloPrezziDiversiDa0 As Boolean = False
    Public bRilevaScontiDaContoFatt As Boolean = False
    ''' <summary>Warehouses of the weighted average cost: 0 all, -1 own goods, -2 others' goods, n that one.</summary>
    Public nCostoMedioPondTipoMagaz As Integer = 0
    Public bCostoMedioPondNoStorico As Boolean = False
    Public bUltSpeseInValoriFifo As Boolean = False
    Public bOneriAccInValoriFifo As Boolean = False
    ''' <summary>Discount levels: their order ("ACBDFE", else A-F), each level's switch ("N" off), each
    ''' discount's handling ("S" replaces, else adds up) and whether an account/article discount ends the search.</summary>
    Public strPriorSconti As String = "ABCDEF"
    Public strTrattaScA As String = "S"
    Public strTrattaScB As String = "S"
    Public strTrattaScC As String = "S"
    Public strTrattaScD As String = "S"
    Public strTrattaScE As String = "S"
    Public strTrattaScF As String = "S"
    Public strTrattaSc1 As String = "S"
    Public strTrattaSc2 As String = "S"
    Public strTrattaSc3 As String = "S"
    Public strTrattaSc4 As String = "S"
    Public strTrattaSc5 As String = "S"
    Public strTrattaSc6 As String = "S"
    Public strSconSpecNoCum As String = "N"
    ''' <summary>Commissions: "N" not managed; each level's switch ("N" off); the band table's options.</summary>
    Public strGestioneProvv As String = "S"
    Public strTrattaPrA As String = "S"
    Public strTrattaPrB As String = "S"
    Public strTrattaPrC As String = "S"
    Public strTrattaPrD As String = "S"
    Public strTrattaPrE As String = "S"
    Public strTrattaPrF As String = "S"
    Public bScPrconDerogaCliArt As Boolean = False
    Public bProvvRelazScontiNoListino As Boolean = False
    Public bIgnoraScontR1CercaProvv As Boolean = False
    Public bIgnoraScontR2CercaProvv As Boolean = False
    Public bIgnoraScontR3CercaProvv As Boolean = False
    Public bIgnoraScontR4CercaProvv As Boolean = False
    Public bIgnoraScontR5CercaProvv As Boolean = False
    Public bIgnoraScontR6CercaProvv As Boolean = False
    Public bIgnoraScontT1CercaProvv As Boolean = False
    Public bIgnoraScontT2CercaProvv As Boolean = False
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

  ''' <summary>The program's text for a message: the program speaks Italian, as written, without the | marks around its values.</summary>
  Public Function Tr(ByVal oObj As Object, ByVal lId As Long, ByVal strText As String) As String
    Return strText.Replace("|", "")
  End Function

End Class
