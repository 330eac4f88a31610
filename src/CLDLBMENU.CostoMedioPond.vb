' Computes an item's current weighted average cost for a company, phase and warehouse selection,
' and also offers a FIFO price overload. The stock on hand is taken first, from a supplied
' in-memory DataSet or by summing `artpro`. That quantity is then matched against valuing load
' movements, newest first. If configured, opening balances cover any quantity still unmatched. The
' value found is divided by the stock and scaled by `dPerqta`. Failures either throw or come back
' in `strErr`, depending on whether the caller passed `Nothing` in it.
Imports System.Data.Common
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Warehouse selector `nCodmaga`: -1 selects warehouses with `tb_flclavo` ' ' or 'F', -2
    ''' selects 'C' or 'X', a positive value selects that single warehouse, and any other value
    ''' selects all warehouses. Pass `Nothing` in `strErr` to get an exception on failure; pass any
    ''' string to receive the message there and get 0 back.
    ''' </summary>
    Public Overridable Function CercaCostoMedioPond( _
      ByVal strDitta As String, _
      ByVal strCodart As String, _
      ByVal nFase As Integer, _
      ByVal nCodmaga As Integer, _
      ByVal dPerqta As Decimal, _
      ByVal dsTableInMem As DataSet, _
      ByRef strErr As String _
      ) As Decimal
      Dim strSQL As String = ""
      Dim dQtaDocum As Decimal
      Dim dValoreDocum As Decimal
      Dim dCostoMedio As Decimal
      Dim i As Integer = 0
      Dim dsDati As DataSet
      Dim rwArtprox As DataRow
      Dim rwArtde As DataRow
      Dim drDati() As DataRow
      Dim dtUltChiu As Date
      Dim dQtaCarTot As Decimal
      Dim strMsg As String

      Try
         Dim args As ArrayList
         Dim oOut As Object = Nothing
         ' The arguments are boxed in call order, so a custom override can change them. Index 6 is
         ' `strErr`, which is copied back at the next step.
         args = New ArrayList(New Object() {strDitta, strCodart, nFase, nCodmaga, dPerqta, dsTableInMem, strErr})
         If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, args, oOut) Then
            strErr = NTSCStr(args.Item(6))
            Return NTSCDec(oOut)
         End If

         ' With `bCostoMedioPondNoStorico` set, only movements after the last closing date count.
         ' If `tabanaz` has no row, `dtUltChiu` keeps the default Date value and every movement
         ' qualifies.
         If oApp.oGvar.bCostoMedioPondNoStorico Then
            strSQL = "SELECT tb_dtulap FROM tabanaz WHERE codditt = " & CStrSQL(strDitta)
            dsDati = OpenRecordset(strSQL, , "TABANAZ")

            If dsDati.Tables("TABANAZ").Rows.Count > 0 Then
               dtUltChiu = NTSCDate(dsDati.Tables("TABANAZ").Rows(0).Item("tb_dtulap"))
            End If
            ' `dsDati` is reused by the later queries, so its tables are dropped after each read.
            dsDati.Tables.Clear()
         Else
            dtUltChiu = NTSCDate(IntSetDate("01/01/1900"))
         End If

         dQtaCarTot = 0
         'Calcolo quantita` totale caricata nell'ultimo esercizio fino al <Data di stampa> esclusa
         If Not dsTableInMem Is Nothing Then
            ' The in-memory table is filtered only by item and phase, so any warehouse restriction
            ' must already be applied to its "somma" value. Here `nCodmaga` only chooses the
            ' wording of the error message.
            drDati = dsTableInMem.Tables("MAGAPRO").Select("ap_codart = " & CStrSQL(strCodart) & " AND ap_fase = " & nFase)
            ' `strMsg` holds the warehouse scope used in the failure text built at the end.
            strMsg = "su tutti i magazzini,"
            If nCodmaga = -1 Then
               strMsg = "sui magazzini merce propria,"
            ElseIf nCodmaga = -2 Then
               strMsg = "sui magazzini merce altrui,"
            ElseIf nCodmaga > 0 Then
               strMsg = "sul magazzino " & nCodmaga & ","
            End If
            If drDati.Length > 0 Then
               If IsNumeric(drDati(0).Item("somma")) Then dQtaCarTot = ArrDbl(NTSCDec(drDati(0).Item("somma")), oApp.NDecQta)
            End If

         Else
            ' Stock is the sum of `ap_esist` over the selected warehouses, rounded to the quantity
            ' decimals.
            strSQL = "SELECT Sum(artpro.ap_esist) AS somma " & _
                        "FROM tabmaga INNER JOIN artpro ON " & _
                           "tabmaga.codditt = artpro.codditt AND " & _
                           " tabmaga.tb_codmaga = artpro.ap_magaz " & _
                        "WHERE artpro.codditt = " & CStrSQL(strDitta) & " AND artpro.ap_codart = " & CStrSQL(strCodart) & " AND artpro.ap_fase = " & CStr(nFase) & " "
            strMsg = "su tutti i magazzini,"
            If nCodmaga = -1 Then
               strMsg = "sui magazzini merce propria,"
               strSQL += " AND (tabmaga.tb_flclavo =' ' OR tabmaga.tb_flclavo ='F')"

            ElseIf nCodmaga = -2 Then
               strMsg = "sui magazzini merce altrui,"
               strSQL += " AND (tabmaga.tb_flclavo ='C' OR tabmaga.tb_flclavo ='X')"
            ElseIf nCodmaga > 0 Then
               strMsg = "sul magazzino " & nCodmaga & ","
               strSQL = strSQL & " and artpro.ap_magaz = " & CStr(nCodmaga)

            End If
            dsDati = OpenRecordset(strSQL, , "MAGAPRO")
            If dsDati.Tables("MAGAPRO").Rows.Count > 0 Then
               If IsNumeric(dsDati.Tables("MAGAPRO").Rows(0).Item("somma")) Then dQtaCarTot = ArrDbl(NTSCDec(dsDati.Tables("MAGAPRO").Rows(0).Item("somma")), oApp.NDecQta)
            End If
            dsDati.Tables.Clear()
         End If

         ' With no positive stock, no loads need matching. Instead the last cost is returned, or,
         ' if that is zero, opening value divided by opening quantity times `dPerqta` (value 200
         ' over 40 units with `dPerqta` 1 gives 5). If `artprox` has no row, the result is 0.
         If dQtaCarTot <= 0 Then
            strSQL = "SELECT apx_ultcos, apx_giaini, apx_vgiaini " & _
                           "FROM artprox " & _
                           "WHERE codditt = " & CStrSQL(strDitta) & " " & _
                              "AND apx_codart = " & CStrSQL(strCodart) & " " & _
                              "AND apx_fase = " & CStr(nFase)
            dsDati = OpenRecordset(strSQL, , "ARTPROX")
            If dsDati.Tables("ARTPROX").Rows.Count > 0 Then
               rwArtprox = dsDati.Tables("ARTPROX").Rows(0)
               dCostoMedio = ArrDbl(NTSCDec(rwArtprox.Item("apx_ultcos")), TrovaNdecSuPrzUn(0))
               If dCostoMedio = 0 And NTSCDec(rwArtprox.Item("apx_giaini")) <> 0 Then
                  dCostoMedio = ArrDbl((NTSCDec(rwArtprox.Item("apx_vgiaini")) / NTSCDec(rwArtprox.Item("apx_giaini"))) * dPerqta, TrovaNdecSuPrzUn(0))
               End If
               rwArtprox = Nothing
            End If
            dsDati.Tables.Clear()
            Return dCostoMedio
         End If

         ' `dQtaDocum` is the stock quantity still waiting to be matched against loads.
         ' `dValoreDocum` accumulates the value of the quantity matched so far.
         dQtaDocum = dQtaCarTot
         dValoreDocum = 0

         ' Supplied rows are filtered only by item and fase, not by warehouse or date.
         ' They are consumed in table order, so they must already be newest first and carry Quant
         ' and Valore columns.
         If Not dsTableInMem Is Nothing Then
            drDati = dsTableInMem.Tables("ARTPROX").Select("km_codart = " & CStrSQL(strCodart) & " AND km_fase = " & nFase)
         Else

            ' Quantity and value are multiplied by the reason code's `tb_valoriz` and summed per
            ' date. Reason codes with a zero `tb_valoriz` or `tb_vvaloriz` are excluded. Sorting
            ' newest first makes the loop value current stock on the most recent loads.
            strSQL = "SELECT keymag.km_aammgg, Sum(movmag.mm_quant * tabcaum.tb_valoriz) AS Quant, " & _
               " Sum(movmag.mm_valore * tabcaum.tb_valoriz) AS Valore " & _
               "FROM tabmaga INNER JOIN (tabcaum INNER JOIN (movmag INNER JOIN keymag ON " & _
               " (movmag.codditt = keymag.codditt) AND (movmag.mm_riga = keymag.km_riga) AND " & _
               " (movmag.mm_tipork = keymag.km_tipork) AND (movmag.mm_serie = keymag.km_serie) AND " & _
               " (movmag.mm_anno = keymag.km_anno) AND (movmag.mm_numdoc = keymag.km_numdoc)) ON " & _
               " tabcaum.tb_codcaum = keymag.km_causale) ON tabmaga.codditt = keymag.codditt AND " & _
               " tabmaga.tb_codmaga = keymag.km_magaz " & _
               "WHERE keymag.codditt = " & CStrSQL(strDitta) & " " & _
                  "AND keymag.km_codart = " & CStrSQL(strCodart) & " " & _
                  "AND keymag.km_fase = " & CStr(nFase) & " " & _
                  "AND tabcaum.tb_valoriz <> 0 " & _
                  "AND tabcaum.tb_vvaloriz <> 0 "
            If nCodmaga = -1 Then
               strSQL += " AND (tabmaga.tb_flclavo = ' ' OR tabmaga.tb_flclavo = 'F') "

            ElseIf nCodmaga = -2 Then
               strSQL += " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') "
            ElseIf nCodmaga > 0 Then
               strSQL = strSQL & " AND keymag.km_magaz = " & CStr(nCodmaga) & " "
            End If
            If oApp.oGvar.bCostoMedioPondNoStorico Then
               strSQL = strSQL & "AND keymag.km_aammgg > " & CDataSQL(dtUltChiu.ToShortDateString)
            End If
            strSQL += " GROUP BY keymag.km_codart, keymag.km_fase, keymag.km_aammgg  "
            strSQL += " ORDER BY keymag.km_aammgg DESC "
            dsDati = OpenRecordset(strSQL, , "ARTPROX")
            ' `Select()` with no filter returns every row in table order, which keeps the
            ' descending date order.
            drDati = dsDati.Tables("ARTPROX").Select()
         End If
         If drDati.Length > 0 Then
            i = 0
            ' Each day's load is consumed whole until one covers the remainder, which then
            ' contributes only its proportional share. For example, with stock 10, a day of 6
            ' units worth 60 leaves 4. A following day of 8 units worth 96 then adds 4 × 12 = 48,
            ' for 108 in total. A day with a negative net quantity adds its value and raises the
            ' remainder.
            Do Until i = drDati.Length Or dQtaDocum <= 0
               If NTSCDec(drDati(i).item("Quant")) >= dQtaDocum Then
                  If NTSCDec(drDati(i).item("Quant")) <> 0 Then
                     dValoreDocum = dValoreDocum + (dQtaDocum * (NTSCDec(drDati(i).item("Valore")) / NTSCDec(drDati(i).item("Quant"))))
                  End If
                  dQtaDocum = 0
               Else
                  dValoreDocum = dValoreDocum + NTSCDec(drDati(i).item("Valore"))
                  dQtaDocum = ArrDbl(dQtaDocum - NTSCDec(drDati(i).item("Quant")), oApp.NDecQta)
               End If
               i = i + 1
            Loop
         End If

         ' Only in this mode are movements limited to after the last closing, so quantity still
         ' unmatched is valued against the stored balance row. The column pair is chosen by the
         ' same warehouse selection.
         If dQtaDocum > 0 And oApp.oGvar.bCostoMedioPondNoStorico Then
            If nCodmaga = -1 Then   'Merce propria
               strSQL = "SELECT adx_lesist AS Quant, adx_lvalesi AS Valore " & _
                        "FROM artdefx " & _
                        "WHERE codditt = " & CStrSQL(strDitta) & " " & _
                           "AND adx_codart = " & CStrSQL(strCodart) & " " & _
                           "AND adx_fase = " & CStr(nFase)
            ElseIf nCodmaga = -2 Then   'Merce altrui
               ' The quantity and value for this selection are the differences between the total
               ' columns and the `adx_l*` columns.
               strSQL = "SELECT (adx_esist - adx_lesist) AS Quant, (adx_valesi - adx_lvalesi) AS Valore " & _
                        "FROM artdefx " & _
                        "WHERE codditt = " & CStrSQL(strDitta) & " " & _
                           "AND adx_codart = " & CStrSQL(strCodart) & " " & _
                           "AND adx_fase = " & CStr(nFase)
            ElseIf nCodmaga > 0 Then    'Magazzino
               strSQL = "SELECT ad_esist AS Quant, ad_valesi AS Valore " & _
                        "FROM artdef " & _
                        "WHERE codditt = " & CStrSQL(strDitta) & " " & _
                           "AND ad_codart = " & CStrSQL(strCodart) & " " & _
                           "AND ad_fase = " & CStr(nFase) & " " & _
                           "AND ad_magaz = " & CStr(nCodmaga)
            Else
               strSQL = "SELECT adx_esist AS Quant, adx_valesi AS Valore " & _
                        "FROM artdefx " & _
                        "WHERE codditt = " & CStrSQL(strDitta) & " " & _
                           "AND adx_codart = " & CStrSQL(strCodart) & " " & _
                           "AND adx_fase = " & CStr(nFase)
            End If
            dsDati = OpenRecordset(strSQL, , "ARTDE")
            If dsDati.Tables("ARTDE").Rows.Count > 0 Then
               rwArtde = dsDati.Tables("ARTDE").Rows(0)
               ' The balance row is consumed with the same split as a single day in the loop
               ' above.
               If NTSCDec(rwArtde.Item("Quant")) >= dQtaDocum Then
                  If NTSCDec(rwArtde.Item("Quant")) <> 0 Then
                     dValoreDocum = dValoreDocum + (dQtaDocum * (NTSCDec(rwArtde.Item("Valore")) / NTSCDec(rwArtde.Item("Quant"))))
                  End If
                  dQtaDocum = 0
               Else
                  dValoreDocum = dValoreDocum + NTSCDec(rwArtde.Item("Valore"))
                  dQtaDocum = ArrDbl(dQtaDocum - NTSCDec(rwArtde.Item("Quant")), oApp.NDecQta)
               End If
               rwArtde = Nothing
            End If
            dsDati.Tables.Clear()
         End If

         ' A positive remainder means the loads found do not account for all the stock. The
         ' message reports the total stock and the quantity actually covered, `dQtaCarTot -
         ' dQtaDocum`.
         If dQtaDocum > 0 Then
            strMsg = oApp.TR(Me, 130697870693087526, "Calcolo del costo medio ponderato attuale(articolo " & UCase(strCodart) & "): impossibile rilevare i carichi valorizzanti, " & _
                     strMsg & " relativi a " & Format(dQtaCarTot, oApp.FormatQta) & " quantità (costo medio ponderato rilevato solo su " & Format(ArrDbl(dQtaCarTot - dQtaDocum, oApp.NDecQta), oApp.FormatQta) & " quantità).")
            If strErr Is Nothing Then
               ' This exception is caught by the handler below and rethrown wrapped by
               ' `GestError`.
               Throw New NTSException(strMsg)
            Else
               strErr = strMsg
               Return 0
            End If
         Else
            ' Average cost per unit is matched value over stock, scaled by `dPerqta` and rounded
            ' to price decimals. In the example above this gives 108 / 10 = 10.8 when `dPerqta` is
            ' 1.
            Return ArrDbl(dValoreDocum / dQtaCarTot * dPerqta, TrovaNdecSuPrzUn(0))
         End If

      Catch ex As Exception
         ' Every failure, including the one thrown for uncovered stock, is reported together with
         ' the last SQL text that was built.
         Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
      End Try
   End Function

   ''' <summary>
   ''' Convenience overload that forwards all its arguments to the ten-argument `CercaPrezzoFifo`,
   ''' passing `Nothing` as the extra last argument. `dValoretot` and `strErr` pass through by
   ''' reference, and any exception is rewrapped by `GestError`.
   ''' </summary>
   Overridable Function CercaPrezzoFifo(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nCodmaga As Integer, ByVal dtData As String _
         , ByVal dQta As Decimal, ByVal nConsEsPrenImp As Integer, ByRef dValoretot As Decimal, ByRef strErr As String) As Decimal

      Try
         Return CercaPrezzoFifo(strDitta, strCodart, nFase, nCodmaga, dtData _
         , dQta, nConsEsPrenImp, dValoretot, strErr, Nothing)

      Catch exc As Exception
         Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
      End Try
   End Function

End Class
