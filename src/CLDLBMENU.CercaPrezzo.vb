' Looks up the sale price of an article for a document line, and builds in-memory tables of
' price-list rows, article data, stock and store movements that later lookups can read instead of
' querying the database once per article. The three CercaPrezzo overloads form a chain. The
' shortest one sets bNoPrelist to False. The middle one first offers the call to a custom
' replacement; if none takes it, it adds an empty selection and no preloaded data. The full one
' resets every output and runs the PreList, Listino, Valuta and Costi steps in that order.
' PreparaDatatableListini assigns the DataSet returned by OpenRecordset, while the other Prepara
' functions pass the caller's dsTableInMem along with each of their tables.
Imports System.Data.Common
Imports System.Reflection
Partial Public Class CLDLBMENU
   Inherits CLD__BASE

#Region "Funzioni di ricerca prezzi"
#Region "Nuova"
   ''' <summary>
   ''' Entry point with optional outputs. Their defaults equal the values the full search writes
   ''' before it starts. It forwards every argument unchanged and adds bNoPrelist = False, so the
   ''' list price is always searched from here.
   ''' </summary>
   Public Overridable Function CercaPrezzo( _
                        ByVal strDitta As String, _
                        ByVal strCodart As String, _
                        ByVal nCodlavo As Integer, _
                        ByVal lConto As Integer, _
                        ByVal nListino As Integer, _
                        ByVal strUnmisin As String, _
                        ByVal nFase As Integer, _
                        ByVal strTipoval As String, _
                        ByVal bConspromo As Boolean, _
                        ByVal nCodpromoin As Integer, _
                        ByVal lLottoin As Integer, _
                        ByVal dtDatdoc As Date, _
                        ByVal nCodvalu As Integer, _
                        ByVal dQuant As Decimal, _
                        ByRef dPrezzo As Decimal, _
                        ByRef dPrelist As Decimal, _
                        ByRef nCodpromo As Integer, _
                        ByRef strPrzNet As String, _
                        ByRef strTipoOut As String, _
                        Optional ByRef nPerqta As Integer = 1, _
                        Optional ByRef dDaQuant As Decimal = 0, _
                        Optional ByRef dAquant As Decimal = 9999999999D, _
                        Optional ByRef dPerqta As Decimal = 1, _
                        Optional ByRef strUnmisout As String = "", _
                        Optional ByRef strTipovalout As String = "", _
                        Optional ByRef strCodCas As String = " ", _
                        Optional ByRef strErr As String = Nothing, _
                        Optional ByRef dtDatAggOut As Date = Nothing, _
                        Optional ByRef dtAdata As Date = Nothing, _
                        Optional ByRef lProgr As Integer = 0) As Boolean

      Try
         Return CercaPrezzo(strDitta, _
                            strCodart, _
                            nCodlavo, _
                            lConto, _
                            nListino, _
                            strUnmisin, _
                            nFase, _
                            strTipoval, _
                            bConspromo, _
                            nCodpromoin, _
                            lLottoin, _
                            dtDatdoc, _
                            nCodvalu, _
                            dQuant, _
                            dPrezzo, _
                            dPrelist, _
                            nCodpromo, _
                            strPrzNet, _
                            strTipoOut, _
                            nPerqta, _
                            dDaQuant, _
                            dAquant, _
                            dPerqta, _
                            strUnmisout, _
                            strTipovalout, _
                            strCodCas, _
                            strErr, _
                            dtDatAggOut, _
                            dtAdata, _
                            lProgr, _
                            False)
      Catch ex As Exception
         ' Any failure, including one inside the deeper overloads, reaches the caller as an
         ' NTSException built by GestError.
         Throw New NTSException(GestError(ex, Me))
      End Try

   End Function

   ''' <summary>
   ''' Checks whether a custom function replaces this search. If one does, its results are copied
   ''' back. If not, the full search runs with no article selection and no preloaded tables.
   ''' </summary>
   Public Overridable Function CercaPrezzo( _
                        ByVal strDitta As String, _
                        ByVal strCodart As String, _
                        ByVal nCodlavo As Integer, _
                        ByVal lConto As Integer, _
                        ByVal nListino As Integer, _
                        ByVal strUnmisin As String, _
                        ByVal nFase As Integer, _
                        ByVal strTipoval As String, _
                        ByVal bConspromo As Boolean, _
                        ByVal nCodpromoin As Integer, _
                        ByVal lLottoin As Integer, _
                        ByVal dtDatdoc As Date, _
                        ByVal nCodvalu As Integer, _
                        ByVal dQuant As Decimal, _
                        ByRef dPrezzo As Decimal, _
                        ByRef dPrelist As Decimal, _
                        ByRef nCodpromo As Integer, _
                        ByRef strPrzNet As String, _
                        ByRef strTipoOut As String, _
                        ByRef nPerqta As Integer, _
                        ByRef dDaQuant As Decimal, _
                        ByRef dAquant As Decimal, _
                        ByRef dPerqta As Decimal, _
                        ByRef strUnmisout As String, _
                        ByRef strTipovalout As String, _
                        ByRef strCodCas As String, _
                        ByRef strErr As String, _
                        ByRef dtDatAggOut As Date, _
                        ByRef dtAdata As Date, _
                        ByRef lProgr As Integer, _
                        ByVal bNoPrelist As Boolean) As Boolean


      Try
         Dim oOut As Object = Nothing

         ' Slot order matters. Indexes 0 to 13 are the inputs, 14 to 29 are the ByRef outputs in
         ' parameter order, and 30 is bNoPrelist. Inserting a parameter shifts every index read
         ' back below.
         Dim args As New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, _
                                                 nListino, strUnmisin, nFase, strTipoval, _
                                                 bConspromo, nCodpromoin, lLottoin, dtDatdoc, _
                                                 nCodvalu, dQuant, dPrezzo, dPrelist, _
                                                 nCodpromo, strPrzNet, strTipoOut, nPerqta, _
                                                 dDaQuant, dAquant, dPerqta, strUnmisout, _
                                                 strTipovalout, strCodCas, strErr, _
                                                 dtDatAggOut, dtAdata, lProgr, _
                                                 bNoPrelist})
         'Verifica se la funzione è ricodificata
         If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, _
                                               Me, _
                                               MethodBase.GetCurrentMethod, _
                                               args, oOut) = True Then
            ' The custom function hands its outputs back through the same list. For example, slot
            ' 14 becomes dPrezzo and slot 29 becomes lProgr.
            dPrezzo = NTSCDec(args(14))
            dPrelist = NTSCDec(args(15))
            nCodpromo = NTSCInt(args(16))
            strPrzNet = NTSCStr(args(17))
            strTipoOut = NTSCStr(args(18))
            nPerqta = NTSCInt(args(19))
            dDaQuant = NTSCDec(args(20))
            dAquant = NTSCDec(args(21))
            dPerqta = NTSCDec(args(22))
            strUnmisout = NTSCStr(args(23))
            strTipovalout = NTSCStr(args(24))
            strCodCas = NTSCStr(args(25))
            strErr = NTSCStr(args(26))
            ' The two dates go through CDate rather than an NTS conversion helper. The custom code
            ' must therefore leave values CDate accepts in slots 27 and 28, or the call fails into
            ' the Catch.
            dtDatAggOut = CDate(args(27))
            dtAdata = CDate(args(28))
            lProgr = NTSCInt(args(29))
            ' The custom function's own return value, converted with CBool, becomes the result.
            ' The standard search below does not run.
            Return CBool(oOut)
         End If

         ' lListaSel 0, an empty article filter and Nothing for dsTableInMem make every step read
         ' the database directly.
         Return CercaPrezzo(strDitta, _
                            strCodart, _
                            nCodlavo, _
                            lConto, _
                            nListino, _
                            strUnmisin, _
                            nFase, _
                            strTipoval, _
                            bConspromo, _
                            nCodpromoin, _
                            lLottoin, _
                            dtDatdoc, _
                            nCodvalu, _
                            dQuant, _
                            dPrezzo, _
                            dPrelist, _
                            nCodpromo, _
                            strPrzNet, _
                            strTipoOut, _
                            nPerqta, _
                            dDaQuant, _
                            dAquant, _
                            dPerqta, _
                            strUnmisout, _
                            strTipovalout, _
                            strCodCas, _
                            strErr, _
                            dtDatAggOut, _
                            dtAdata, _
                            lProgr, _
                            bNoPrelist, _
                            0, _
                            "", _
                            Nothing)

      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me))
      End Try
   End Function

   ''' <summary>
   ''' The search itself, step by step: the list price (PreList), the account's or the list's price
   ''' (Listino; it stops the search once a price is found), the list's price in the company's
   ''' currency converted (Valuta) and the costs of lists 0 to -4 (Costi). A promotion -1 marks a
   ''' retail line, searched as promotion 0. dsTableInMem, when given, holds the rows preloaded by
   ''' PreparaDatatableListini and PreparaDatatableArtprox for the selection lListaSel and
   ''' strWhereArtico and with the same values; otherwise the database is read.
   ''' </summary>
   Public Overridable Function CercaPrezzo( _
                        ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, _
                        ByVal lConto As Integer, ByVal nListino As Integer, ByVal strUnmisin As String, _
                        ByVal nFase As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, _
                        ByVal nCodpromoin As Integer, ByVal lLottoin As Integer, ByVal dtDatdoc As Date, _
                        ByVal nCodvalu As Integer, ByVal dQuant As Decimal, ByRef dPrezzo As Decimal, _
                        ByRef dPrelist As Decimal, ByRef nCodpromo As Integer, ByRef strPrzNet As String, _
                        ByRef strTipoOut As String, ByRef nPerqta As Integer, ByRef dDaQuant As Decimal, _
                        ByRef dAquant As Decimal, ByRef dPerqta As Decimal, ByRef strUnmisout As String, _
                        ByRef strTipovalout As String, ByRef strCodCas As String, ByRef strErr As String, _
                        ByRef dtDatAggOut As Date, ByRef dtAdata As Date, ByRef lProgr As Integer, _
                        ByVal bNoPrelist As Boolean, ByVal lListaSel As Integer, ByVal strWhereArtico As String, _
                        ByVal dsTableInMem As DataSet) As Boolean
      Dim strSQL As String = ""
      Dim bRetail As Boolean = False
      ' Quantity bands are matched on the absolute value. For example, a line for -5 pieces falls
      ' in a band from 0 to 10 just as +5 would.
      Dim dQuantabs As Decimal = Math.Abs(dQuant)

      Try
         ' bRetail is passed only to the Listino step. The other steps see the promotion as 0.
         If nCodpromoin = -1 Then
            nCodpromoin = 0
            bRetail = True
         End If
         ' Every output is reset, so values the caller passed in are never read. A step that finds
         ' nothing leaves these defaults. The upper bound 9999999999 is the same open-band marker
         ' that PreList tests to decide nPerqta.
         dPrezzo = 0
         dPrelist = 0
         nCodpromo = 0
         strPrzNet = ""
         strTipoOut = ""
         nPerqta = 1
         dDaQuant = 0
         dAquant = 9999999999D
         dPerqta = 1
         strUnmisout = ""
         strTipovalout = ""
         dtDatAggOut = Nothing
         dtAdata = Nothing
         lProgr = 0

         ' The article's units, for the costs
         strSQL = "SELECT ar_confez2, ar_unmis2, ar_qtacon2, ar_conver, ar_perqta FROM artico WHERE codditt = @p0 AND ar_codart = @p1"
         ' This query uses @p0 and @p1 parameters. Its columns are read only for the Costi step.
         Dim dttArtico As DataTable = Leggi(Nothing, strSQL, strDitta, strCodart)
         ' When the article does not exist, a new detached row of the same table stands in. The
         ' column reads below still find their columns, but every value is unset.
         Dim dtrArtico As DataRow = If(dttArtico.Rows.Count > 0, dttArtico.Rows(0), dttArtico.NewRow)

         ' PreList runs first and may set dPrelist, lProgr, strTipoOut and nPerqta. Listino gets
         ' the same variables ByRef and can overwrite all but dPrelist. The empty string means no
         ' unit-of-measure condition.
         CercaPrezzo_PreList(strDitta, dsTableInMem, bNoPrelist, nListino, strCodart, nCodlavo, nFase, dtDatdoc, dQuantabs, _
                             strCodCas, "", nPerqta, dPrelist, lProgr, strTipoOut)

         ' Valuta and Costi run only when Listino returns True. When it returns False, the price
         ' stays at whatever Listino left.
         If CercaPrezzo_Listino(strDitta, dsTableInMem, bRetail, nListino, strCodart, nCodlavo, lConto, nCodvalu, dtDatdoc, _
                                dQuantabs, nFase, strCodCas, bConspromo, nCodpromoin, "", strTipoval, dPrezzo, nCodpromo, _
                                strPrzNet, strTipovalout, nPerqta, dDaQuant, dAquant, dPerqta, strUnmisout, dtDatAggOut, _
                                dtAdata, lProgr, strTipoOut) Then
            CercaPrezzo_Valuta(strDitta, dsTableInMem, nListino, nCodvalu, strCodart, nCodlavo, dtDatdoc, dQuantabs, nFase, _
                               strCodCas, bConspromo, nCodpromoin, "", dPrezzo, nCodpromo, strPrzNet, nPerqta, dDaQuant, _
                               dAquant, dPerqta, strUnmisout, dtDatAggOut, dtAdata, lProgr, strTipoOut)
            CercaPrezzo_Costi(strDitta, dsTableInMem, nListino, strCodart, nFase, strUnmisin, NTSCStr(dtrArtico("ar_confez2")), _
                              NTSCStr(dtrArtico("ar_unmis2")), NTSCDec(dtrArtico("ar_qtacon2")), NTSCDec(dtrArtico("ar_conver")), _
                              NTSCDec(dtrArtico("ar_perqta")), nCodvalu, dtDatdoc, dQuantabs, dPrezzo, strErr)
         End If

         ' Success is reported whenever no exception occurs. Whether a price was found shows only
         ' in dPrezzo and the other outputs.
         Return True

      Catch ex As Exception
         ' Only the artico query is stored in strSQL here, so that is the statement attached to
         ' the error.
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try
   End Function
#End Region

#Region "funzioni di prepare"

   ' Filtra tutti i listini validi
   Public Overridable Function PreparaDatatableListini( _
                           ByVal strDitta As String, _
                           ByVal nListino As Integer, _
                           ByVal lConto As Integer, _
                           ByVal nCodlavo As Integer, _
                           ByVal dtDatdoc As Date, _
                           ByVal dQuantabs As Decimal, _
                           ByVal strCodcas As String, _
                           ByVal lListaSel As Integer, _
                           ByVal nCodvalu As Integer, _
                           ByVal strWhereArtico As String, _
                           ByRef dsTableInMem As DataSet) As Boolean

      Dim strSQL As String = ""
      Try
         ' One query loads every price row the later in-memory lookups may need. The artico join
         ' pairs each price row with every article whose code contains lc_codart, so conditions in
         ' strWhereArtico on artico columns decide which price rows load. DISTINCT folds rows that
         ' the join repeats.
         strSQL = "SELECT DISTINCT lc_progr, lc_codart, lc_conto, lc_codvalu, lc_codtpro, lc_listino," & _
                           " lc_datagg, lc_tipo, lc_prezzo, lc_datscad," & _
                           "  lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto, lc_fase," & _
                           " lc_ultagg, lc_codlavo" & _
                           " FROM listini" & _
                           "  INNER JOIN artico ON artico.codditt = listini.codditt AND ar_codart LIKE '%' + lc_codart + '%' "
         ' The listsar join is added only when a list is selected. lListaSel itself never reaches
         ' the SQL, so the condition on that list must come inside strWhereArtico.
         If lListaSel <> 0 Then
            strSQL = strSQL & _
            " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         ' Generic rows (list, account or currency 0) load together with the specific ones. For
         ' example, with nListino 3, lConto 1001 and nCodvalu 0, the filter is lc_listino IN (0,
         ' 3), lc_conto IN (0, 1001), lc_codvalu IN (0, 0). Date, quantity band, lc_codlavo and
         ' lc_codcas are fixed here, so later Select calls do not repeat them. strWhereArtico is
         ' appended after the last condition, so it must be empty or begin with " AND".
         strSQL = strSQL & _
                  " WHERE listini.codditt = " & CStrSQL(strDitta) & _
                  " AND lc_listino IN (0, " & nListino & _
                  ") AND lc_conto IN (0, " & lConto & _
                  ") AND lc_codlavo = " & nCodlavo.ToString & _
                  " AND lc_codvalu IN (0, " & nCodvalu & ") AND " & CDataSQL(dtDatdoc.ToShortDateString) & _
                  " BETWEEN lc_datagg AND lc_datscad " & _
                  " AND " & CDblSQL(dQuantabs) & _
                  " BETWEEN lc_daquant AND lc_aquant " & _
                  " AND lc_codcas = " & CStrSQL(strCodcas) & _
                  strWhereArtico


         ' The caller's DataSet variable is replaced by the one returned here, which holds the
         ' LISTINI table.
         dsTableInMem = OpenRecordset(strSQL, _
                       CLE__APP.DBTIPO.DBAZIENDA, _
                       "LISTINI")

         Dim oTable As DataTable = dsTableInMem.Tables("LISTINI")
         With oTable
            ' This ten-column key makes each loaded row unique by article, account, list,
            ' currency, promotion, phase, processing, start date, band start and progressive.
            ' Setting it fails if two loaded rows share all ten values.
            .PrimaryKey = New DataColumn() {.Columns("lc_codart"), _
                                           .Columns("lc_conto"), _
                                           .Columns("lc_listino"), _
                                           .Columns("lc_codvalu"), _
                                           .Columns("lc_codtpro"), _
                                           .Columns("lc_fase"), _
                                           .Columns("lc_codlavo"), _
                                           .Columns("lc_datagg"), _
                                           .Columns("lc_daquant"), _
                                           .Columns("lc_progr")}

         End With
         oTable = Nothing

         Return True

      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try

   End Function

   ''' <summary>
   ''' Loads the company's artprox rows for the selected articles into an ARTPROX table. It uses the
   ''' same optional listsar join and strWhereArtico fragment as the other Prepara functions.
   ''' </summary>
   Public Overridable Function PreparaDatatableArtprox( _
                              ByVal strDitta As String, _
                              ByVal lListaSel As Integer, _
                              ByVal strWhereArtico As String, _
                              ByRef dsTableInMem As DataSet) As Boolean

      Dim strSQL As String = ""
      Try
         strSQL = "SELECT artprox.* FROM artprox " & _
                  "INNER JOIN artico ON artico.codditt = artprox.codditt AND ar_codart = apx_codart "
         If lListaSel <> 0 Then
            strSQL = strSQL & _
            " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         strSQL = strSQL & " WHERE artprox.codditt = " & CStrSQL(strDitta) & _
                           strWhereArtico

         ' The DataSet is passed as the target and the return value is not kept. dsTableInMem must
         ' therefore already exist when this is called.
         OpenRecordset(strSQL, _
                       CLE__APP.DBTIPO.DBAZIENDA, _
                       "ARTPROX", _
                       dsTableInMem)

         Return True


      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try

   End Function

   ' Fifo
   Public Overridable Function PreparaDatatablePrezzoFifo( _
                              ByVal strDitta As String, _
                              ByVal lListaSel As Integer, _
                              ByVal strWhereArtico As String, _
                              ByVal dtData As String, _
                              ByRef dsTableInMem As DataSet) As Boolean

      Dim strSQL As String = ""
      Try
         'Calcolo Fase/Giacenza di ogni articolo-fase
         strSQL = "SELECT ap_codart, ap_fase, Sum(artpro.ap_esist) AS somma " & _
                  "FROM tabmaga " & _
                  " INNER JOIN ARTPRO ON tabmaga.tb_codmaga = ARTPRO.ap_magaz and tabmaga.codditt = artpro.codditt " & _
                  " INNER JOIN artico ON artico.codditt = artpro.codditt AND ar_codart = ap_codart "

         If lListaSel <> 0 Then
            strSQL = strSQL & _
            " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         ' strWhereArtico is placed directly before GROUP BY, so any text it carries has to supply
         ' its own trailing space.
         strSQL = strSQL & " WHERE artpro.codditt = " & CStrSQL(strDitta) & _
                           strWhereArtico & _
                           "GROUP BY ap_codart, ap_fase"
         dsTableInMem = OpenRecordset(strSQL, _
                       CLE__APP.DBTIPO.DBAZIENDA, _
                       "ARTPRO", dsTableInMem)


         ' When a date is given, snaMovm gets, per article and phase, the sum of mm_quant times
         ' km_carscar over the movements dated after it. These rows cover exactly the movements
         ' the snaFifo query below leaves out.
         If dtData <> "" Then
            strSQL = "SELECT km_codart, km_fase, Sum(mm_quant*km_carscar) AS diff " & _
                  " FROM tabmaga" & _
                  " INNER JOIN (movmag" & _
                  " INNER JOIN keymag ON" & _
                  " (movmag.mm_riga = keymag.km_riga)" & _
                  " AND (movmag.mm_tipork = keymag.km_tipork)" & _
                  " AND (movmag.mm_serie = keymag.km_serie)" & _
                  " AND (movmag.mm_anno = keymag.km_anno)" & _
                  " AND (movmag.mm_numdoc = keymag.km_numdoc)" & _
                  " AND  (movmag.codditt = keymag.codditt)) ON tabmaga.tb_codmaga = keymag.km_magaz and tabmaga.codditt = keymag.codditt " & _
                  " INNER JOIN artico ON artico.codditt = movmag.codditt AND ar_codart = mm_codart "

            If lListaSel <> 0 Then
               strSQL = strSQL & _
               " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
            End If

            strSQL = strSQL & " WHERE km_aammgg > " & CDataSQL(dtData) & _
                            " AND keymag.codditt = " & CStrSQL(strDitta) & _
                            strWhereArtico & _
                            "GROUP BY km_codart, km_fase"

            dsTableInMem = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "snaMovm", dsTableInMem)
         End If

         ' snaFifo lists individual movement lines with their value. The value expression is
         ' assembled from global settings in the next lines.
         strSQL = " SELECT keymag.km_magaz, keymag.km_carscar, keymag.km_aammgg, movmag.mm_codart," & _
                  " km_codart, km_fase, movmag.mm_quant, " & _
                  " movmag.mm_perqta, "

         ' This term is only a prefix of the value expression. For example, with both settings on,
         ' valore = mm_numpex + mm_valore + mm_numpac. With both off, it is just mm_valore.
         If oApp.oGvar.bUltSpeseInValoriFifo Then strSQL = strSQL & " movmag.mm_numpex + "
         If oApp.oGvar.bOneriAccInValoriFifo Then
            strSQL = strSQL & " movmag.mm_valore + movmag.mm_numpac as valore "
         Else
            strSQL = strSQL & " movmag.mm_valore as valore "
         End If

         strSQL = strSQL & " FROM (movmag" & _
                           " INNER JOIN keymag ON" & _
                           " (movmag.mm_riga = keymag.km_riga)" & _
                           " AND  (movmag.mm_tipork = keymag.km_tipork)" & _
                           " And  (movmag.mm_serie = keymag.km_serie)" & _
                           " AND  (movmag.mm_anno = keymag.km_anno)" & _
                           " AND (movmag.mm_numdoc = keymag.km_numdoc)" & _
                           " AND  (movmag.codditt = keymag.codditt))" & _
                           " INNER JOIN tabcaum on keymag.km_causale = tabcaum.tb_codcaum " & _
                           " INNER JOIN artico ON artico.codditt = keymag.codditt AND ar_codart = km_codart "

         If lListaSel <> 0 Then
            strSQL = strSQL & _
            " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         ' Only lines with km_carscar > 0 and a reason code whose tb_valoriz and tb_vvaloriz are
         ' both nonzero are kept.
         strSQL = strSQL & " WHERE tabcaum.tb_valoriz <> 0  and tabcaum.tb_vvaloriz <> 0 " & _
                           " and keymag.codditt = " & CStrSQL(strDitta) & _
                            " AND keymag.km_carscar > 0 " & _
                            strWhereArtico
         ' The cut-off includes the date itself, while snaMovm above starts strictly after it.
         If dtData <> "" Then
            strSQL = strSQL & " AND km_aammgg <= " & CDataSQL(dtData)
         End If
         ' Newest lines come first, ties broken by higher document number and then higher row. A
         ' reader walking from the top meets the most recent loads first.
         strSQL = strSQL & " ORDER BY keymag.km_aammgg DESC, keymag.km_numdoc DESC, keymag.km_riga DESC "

         dsTableInMem = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "snaFifo", dsTableInMem)

         Return True

      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try


   End Function

   'Prepare per il costo medio ponderato
   Public Overridable Function PreparaDatatableCostoMedioPond( _
                           ByVal strDitta As String, _
                           ByVal lListaSel As Integer, _
                           ByVal strWhereArtico As String, _
                           ByRef dsTableInMem As DataSet) As Boolean

      Dim strSQL As String = ""

      Dim datAgg As Date
      ' Store scope from the global settings. -1 and -2 pick the two store groups noted below, a
      ' positive value picks one store, and 0 or any other value adds no store condition.
      Dim nCodmaga As Integer = oApp.oGvar.nCostoMedioPondTipoMagaz

      Try
         'Calcolo Fase/Giacenza del costo medio ponderato di ogni art-fase
         If oApp.oGvar.bCostoMedioPondNoStorico Then
            'Legge la data dell'ultimo prezzo
            strSQL = "SELECT tb_dtulap FROM tabanaz WHERE codditt = " & CStrSQL(strDitta)
            Dim oTable As DataTable
            ' If tabanaz has no row for the company, datAgg keeps the default Date value. The
            ' later km_aammgg filter then excludes nothing.
            oTable = OpenRecordset(strSQL)
            If oTable.Rows.Count > 0 Then
               datAgg = NTSCDate(oTable.Rows(0).Item("tb_dtulap"))
            End If
            oTable.Clear()
         Else
            datAgg = NTSCDate(IntSetDate("01/01/1900"))
         End If

         ' Stock per article and phase goes into MAGAPRO. The store condition is appended after
         ' strWhereArtico and before GROUP BY.
         strSQL = "SELECT ap_codart, ap_fase, Sum(artpro.ap_esist) AS somma " & _
                  "FROM tabmaga " & _
                  " INNER JOIN artpro ON tabmaga.codditt = artpro.codditt AND tabmaga.tb_codmaga = artpro.ap_magaz" & _
                  " INNER JOIN artico ON artico.codditt = artpro.codditt AND ar_codart = ap_codart "

         If lListaSel <> 0 Then
            strSQL = strSQL & _
            " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         strSQL = strSQL & " WHERE artpro.codditt = " & CStrSQL(strDitta) & strWhereArtico

         If nCodmaga = -1 Then
            'Relativo a tutti i magazzini fiscali
            strSQL = strSQL & " AND (tabmaga.tb_flclavo =' ' OR tabmaga.tb_flclavo ='F')"

         ElseIf nCodmaga = -2 Then
            'Relativo a tutti i magazzini non fiscali
            strSQL = strSQL & " AND (tabmaga.tb_flclavo ='C' OR tabmaga.tb_flclavo ='X')"

         ElseIf nCodmaga > 0 Then
            'Magazzino specifico
            strSQL = strSQL & " and artpro.ap_magaz = " & nCodmaga

         End If

         strSQL = strSQL & " GROUP BY ap_codart, ap_fase"
         dsTableInMem = OpenRecordset(strSQL, _
                       CLE__APP.DBTIPO.DBAZIENDA, _
                       "MAGAPRO", dsTableInMem)


         ' Per article, phase and day, the sums of quantity and value are each multiplied by the
         ' reason code's tb_valoriz. For example, a line with quantity 10, value 50 and tb_valoriz
         ' -1 adds -10 and -50.
         strSQL = "SELECT km_codart, km_fase, keymag.km_aammgg, Sum(movmag.mm_quant * tabcaum.tb_valoriz) AS Quant, " & _
                  " Sum(movmag.mm_valore * tabcaum.tb_valoriz) AS Valore" & _
                  " FROM tabmaga" & _
                  " INNER JOIN (tabcaum" & _
                  " INNER JOIN (movmag" & _
                  " INNER JOIN keymag ON " & _
                  " (movmag.codditt = keymag.codditt) AND (movmag.mm_riga = keymag.km_riga)" & _
                  " AND  (movmag.mm_tipork = keymag.km_tipork)" & _
                  " AND (movmag.mm_serie = keymag.km_serie)" & _
                  " AND  (movmag.mm_anno = keymag.km_anno)" & _
                  " AND (movmag.mm_numdoc = keymag.km_numdoc)) ON " & _
                  " tabcaum.tb_codcaum = keymag.km_causale) ON tabmaga.codditt = keymag.codditt AND " & _
                  " tabmaga.tb_codmaga = keymag.km_magaz" & _
                  " INNER JOIN artico ON artico.codditt = keymag.codditt AND ar_codart = km_codart "

         ' The listsar join is added only when a list is selected, matching the stock query above.
         If lListaSel <> 0 Then
            strSQL = strSQL & _
                  " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
         End If

         strSQL = strSQL & " WHERE keymag.codditt = " & CStrSQL(strDitta) & _
                  " AND tabcaum.tb_valoriz <> 0 " & _
                  "AND tabcaum.tb_vvaloriz <> 0 " & _
                  strWhereArtico

         ' The same store scope as the stock query, here tested on keymag.km_magaz.
         If nCodmaga = -1 Then
            'Relativo a tutti i magazzini fiscali
            strSQL = strSQL & " AND (tabmaga.tb_flclavo = ' ' OR tabmaga.tb_flclavo = 'F') "
         ElseIf nCodmaga = -2 Then
            'Relativo a tutti i magazzini non fiscali
            strSQL = strSQL & " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') "
         ElseIf nCodmaga > 0 Then
            'Magazzino specifico
            strSQL = strSQL & " AND keymag.km_magaz = " & CStr(nCodmaga) & " "
         End If

         ' Without history, only movements after the date read from tabanaz count.
         If oApp.oGvar.bCostoMedioPondNoStorico Then
            strSQL = strSQL & "AND keymag.km_aammgg > " & CDataSQL(datAgg.ToShortDateString)
         End If

         ' Grouping includes the day, so each row is one day's net quantity and value. ORDER BY
         ' puts the latest day first.
         strSQL = strSQL & " GROUP BY keymag.km_codart, keymag.km_fase, keymag.km_aammgg  "
         strSQL = strSQL & " ORDER BY keymag.km_aammgg DESC "


         ' The result is named ARTPROX, the same name PreparaDatatableArtprox uses. The columns of
         ' a DataSet's ARTPROX table therefore depend on which of the two filled it.
         dsTableInMem = OpenRecordset(strSQL, _
                       CLE__APP.DBTIPO.DBAZIENDA, _
                       "ARTPROX", dsTableInMem)


         Return True

      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try


   End Function


   ''' <summary>
   ''' Finds the list price dPrelist for the article on the generic row of list nListino: account 0,
   ''' currency 0, promotion 0, in the requested phase. The row comes from the preloaded LISTINI
   ''' table when one is given, otherwise from one database query. When more rows match, the first
   ''' in the sort order wins. strSQLUM is appended as extra conditions to both the Select filter
   ''' and the SQL.
   ''' </summary>
   Public Overridable Function CercaPrezzo_PreList( _
                         ByVal strDitta As String, _
                         ByVal dsTableInMem As DataSet, _
                         ByVal bNoPrelist As Boolean, _
                         ByVal nListino As Integer, _
                         ByVal strCoda As String, _
                         ByVal nCodlavo As Integer, _
                         ByVal nFase As Integer, _
                         ByVal dtDatdoc As Date, _
                         ByVal dQuantabs As Decimal, _
                         ByVal strCodCas As String, _
                         ByVal strSQLUM As String, _
                         ByRef nPerqta As Integer, _
                         ByRef dPrelist As Decimal, _
                         ByRef lProgr As Integer, _
                         ByRef strTipoOut As String) As Boolean

      Dim strSQL As String = ""
      Dim row As DataRow = Nothing
      Dim rows() As DataRow
      Dim strOrderBy As String

      Try
         ' With bNoPrelist set or no positive list number, nothing is looked up and the outputs
         ' keep the caller's values.
         If Not bNoPrelist Then
            If nListino > 0 Then
               ' Latest validity start first, then the lowest band start. For example, rows
               ' starting on two dates pick the later one, and among bands 0 to 10 and 11 to 50 on
               ' the same date, the 0 to 10 row comes first.
               strOrderBy = "lc_datagg DESC, lc_daquant"

               If Not dsTableInMem Is Nothing Then
                  ' Only account, list, currency, promotion and phase are filtered here. Date,
                  ' quantity band, lc_codlavo and lc_codcas were applied when
                  ' PreparaDatatableListini loaded the table, so that table must have been built
                  ' with the same values as this call.
                  rows = dsTableInMem.Tables("LISTINI").Select( _
                                                  " lc_codart = " & CStrSQL(strCoda) & _
                                                  " AND lc_conto = 0 AND lc_listino = " & nListino.ToString & _
                                                  " AND lc_codvalu = 0 AND lc_codtpro = 0" & _
                                                  " AND lc_fase = " & nFase.ToString & _
                                                  strSQLUM, strOrderBy)

                  If rows.Length > 0 Then row = rows(0)
               Else
                  Dim dsPL As DataSet
                  'Legge dal database
                  strSQL = "SELECT TOP 1 lc_progr, lc_prezzo, lc_daquant, lc_aquant, lc_tipo" & _
                           " FROM listini WHERE lc_codart = " & CStrSQL(strCoda) & _
                           " AND lc_conto = 0" & _
                           " AND lc_codlavo = " & nCodlavo.ToString & _
                           " AND lc_listino = " & nListino.ToString & _
                           " AND lc_codvalu = 0" & _
                           " AND lc_codtpro = 0" & _
                           " AND " & CDataSQL(dtDatdoc.ToShortDateString) & _
                           " BETWEEN lc_datagg AND lc_datscad" & _
                           " AND " & CDblSQL(dQuantabs) & _
                           " BETWEEN lc_daquant AND lc_aquant" & _
                           " AND lc_fase = " & nFase.ToString & _
                           " AND lc_codcas = " & CStrSQL(strCodCas) & _
                           " AND codditt = " & CStrSQL(strDitta) & _
                           strSQLUM & _
                           " ORDER BY " & strOrderBy
                  dsPL = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "LISTINI")
                  ' A row is taken only if the query returned one. Otherwise row stays Nothing and
                  ' no output changes.
                  If dsPL.Tables("LISTINI").Rows.Count > 0 Then row = dsPL.Tables("LISTINI").Rows(0)
               End If

               If Not row Is Nothing Then

                  ' nPerqta becomes 2 whenever the row's band is anything other than the open band
                  ' 0 to 9999999999. For example, a row for 0 to 100 sets 2, while the open band
                  ' leaves the previous value.
                  If Not (NTSCDec(row.Item("lc_daquant")) = 0 And NTSCDec(row.Item("lc_aquant")) = 9999999999D) Then nPerqta = 2

                  'il preLista è valido, lo imposto, se invalido il prezzo risulta 0.00
                  dPrelist = NTSCDec(row.Item("lc_prezzo"))
                  ' The row's progressive and type are passed back. The full CercaPrezzo then
                  ' hands the same variables to the Listino step.
                  lProgr = NTSCInt(row.Item("lc_progr"))
                  strTipoOut = NTSCStr(row.Item("lc_tipo"))
               End If
            End If
         End If

         ' Returns True even when no row matched. The caller sees that case only through dPrelist
         ' staying unchanged.
         Return True
      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, strSQL))
      End Try

   End Function

#End Region
#End Region

End Class
