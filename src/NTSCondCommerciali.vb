Option Strict Off
Option Explicit On

''' <summary>
''' The commercial conditions of one document line: the caller fills Input and the
''' CercaCondCommerciali_* methods of CLDLBMENU write the price, the discounts and the two agents'
''' commissions into the outputs. Everything is a field, as the methods set the values through the
''' member path and pass them ByRef.
''' </summary>
Public Class NTSCondCommerciali

  ''' <summary>What is searched for. A Structure: a search saves and restores it by value.</summary>
  Public Structure DatiInput
    Public strDitta As String
    Public strCodart As String
    Public lConto As Integer
    ''' <summary>The account's destination (0: none).</summary>
    Public lDestdiv As Integer
    Public nListino As Integer
    Public nCodvalu As Integer
    Public nCodlavo As Integer
    Public nFase As Integer
    Public dtDatdoc As Date
    Public dQuant As Decimal
    Public strUnmis As String
    Public strCodCas As String
    ''' <summary>The kind of condition asked for (price "G"/"S", a discount or commission level).</summary>
    Public strTipoval As String
    Public bConspromo As Boolean
    Public nCodpromo As Integer
    Public bRetail As Boolean
    Public bNoPrelist As Boolean
    ''' <summary>Discount classes of the account and of the article.</summary>
    Public nClscan As Integer
    Public nClscar As Integer
    ''' <summary>Commission classes of the article and of the account.</summary>
    Public nClprar As Integer
    Public nClpran As Integer
    Public nCodage1 As Integer
    Public nCodage2 As Integer
    ''' <summary>The line's price and discounts, for the commissions kept in discount bands.</summary>
    Public dPrezzo As Decimal
    Public dSconto1 As Decimal
    Public dSconto2 As Decimal
    Public dSconto3 As Decimal
    Public dSconto4 As Decimal
    Public dSconto5 As Decimal
    Public dSconto6 As Decimal
    Public dScontT1 As Decimal
    Public dScontT2 As Decimal
    ''' <summary>For the preloads: a selection list (listsar) and a condition on artico ("" or " AND ...").</summary>
    Public lListaSel As Integer
    Public strWhereArtico As String
  End Structure

  Public Class DatiOutputPrezzo
    Public dPrezzo As Decimal = 0
    Public dPrelist As Decimal = 0
    Public nCodpromo As Integer = 0
    Public strPrzNet As String = ""
    Public strTipoval As String = ""
    Public nPerqta As Integer = 1
    Public dDaQuant As Decimal = 0
    Public dAquant As Decimal = 9999999999D
    Public dPerqta As Decimal = 1
    Public strUnmis As String = ""
    Public dtDatAgg As Date = Nothing
    Public dtAData As Date = Nothing
    Public lProgr As Integer = 0
    Public strTipo As String = ""
    Public strErr As String = ""
  End Class

  Public Class DatiOutputSconti
    Public dSconto1 As Decimal = 0
    Public dSconto2 As Decimal = 0
    Public dSconto3 As Decimal = 0
    Public dSconto4 As Decimal = 0
    Public dSconto5 As Decimal = 0
    Public dSconto6 As Decimal = 0
    Public strDescrCalcoloScont1 As String = ""
    Public strDescrCalcoloScont2 As String = ""
    Public strDescrCalcoloScont3 As String = ""
    Public strDescrCalcoloScont4 As String = ""
    Public strDescrCalcoloScont5 As String = ""
    Public strDescrCalcoloScont6 As String = ""
    Public nPromo As Integer = 0
    Public nPerqta As Integer = 1
    Public dDaQuant As Decimal = 0
    Public dAquant As Decimal = 9999999999D
    Public strUnmis As String = ""
    ''' <summary>The level (A-F) of the first discount applied; a single space while none is.</summary>
    Public strTipoval As String = " "
    Public dtDaData As Date = Nothing
    Public dtAData As Date = Nothing
  End Class

  Public Class DatiOutputProvv
    Public dProvv As Decimal = 0
    Public dVprovv As Decimal = 0
    Public nPromo As Integer = 0
    ''' <summary>The level (A-G) of the rule applied; a single space while none is.</summary>
    Public strTipoval As String = " "
    Public strError As String = ""
    Public strDescrCalcolo As String = ""
  End Class

  Public Input As DatiInput
  Public OutputPrezzo As New DatiOutputPrezzo
  Public OutputSconti As New DatiOutputSconti
  Public OutputProvvAgente1 As New DatiOutputProvv
  Public OutputProvvAgente2 As New DatiOutputProvv

  Public Sub New()
    Input.strDitta = ""
    Input.strCodart = ""
    Input.strUnmis = ""
    Input.strCodCas = " "
    Input.strTipoval = ""
    Input.strWhereArtico = ""
  End Sub
End Class
