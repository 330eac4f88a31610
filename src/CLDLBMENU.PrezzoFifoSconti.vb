Imports System.Reflection
Imports System.Data.SqlClient

Partial Public Class CLDLBMENU
	Inherits CLD__BASE

    Public Overridable Function CercaPrezzoFifo(ByVal strDitta As String, _
                                                 ByVal strCodart As String, _
                                                 ByVal nFase As Integer, _
                                                 ByVal nCodmaga As Integer, _
                                                 ByVal dtData As String, _
                                                 ByVal dQta As Decimal, _
                                                 ByVal nConsEsPrenImp As Integer, _
                                                 ByRef dValoretot As Decimal, _
                                                 ByRef strErr As String, _
                                                 ByVal dsTableInMem As DataSet) As Decimal
        ' *******************************************************************************
        ' Calcola il costo medio FIFO di un movimento a prezzo gestionale delle scorte
        ' Parametri: strDitta    identificativo Ditta
        '            strCodart   identificativo articolo
        '            nFase       identificaivo fase
        '            nCodmaga    codice magazzino
        '            dtData      data movimento
        '            dQta        quantita movimentata
        '            nConsEsPrenImp Flag per considerare gli esistenti preimpegnati o impegnati
        '            dValoretot  Return: Valore totale su movimenti precedenti (utile per confronti)         
        '            strERR      Return: Eventuale errore specifico in caso di exception, se impostato.
        ' Return:     Valore FIFO
        ' *******************************************************************************
        Dim dValtot As Decimal
        Dim dPrz As Decimal
        Dim dSqta As Decimal
        Dim dSval As Decimal
        Dim dQtaRes As Decimal
        Dim dsDati As DataSet
        Dim dCos As Decimal
        Dim i As Integer
        Dim dAux As Decimal
        Dim bFoundMovmag As Boolean
        Dim strAux As String
        Dim strSQL As String = ""
        Dim strSQLGiac As String
        Dim rowDTFifo() As DataRow

        bFoundMovmag = False

        Try
            '------------------------------------------------------
            Dim ParValues() As Object = {strDitta, strCodart, nFase, nCodmaga, dtData, _
                                         dQta, nConsEsPrenImp, dValoretot, strErr, dsTableInMem}
            ' The order of this array fixes the indices read back below: 7 is dValoretot and 8 is
            ' strErr. Reordering the parameters without updating those indices returns the wrong
            ' ByRef values.
            Dim elencoParam As New ArrayList(ParValues)
            Dim objectResult As Object = Nothing
            ' When a custom override handles the call, its result and ByRef values are returned as
            ' they are, and none of the calculation below runs.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, elencoParam, objectResult) = True Then
                ' Riassegno i valori dei parametri By Ref che tornano dalla funzione chiamata
                dValoretot = CLN__STD.NTSCDec(elencoParam(7))
                strErr = CLN__STD.NTSCStr(elencoParam(8))
                Return CLN__STD.NTSCDec(objectResult)
            End If

            ' inizializzazione output
            If strErr IsNot Nothing Then strErr = ""
            dValoretot = 0


            dQtaRes = dQta
            ' This multiplier stays 1 when no load movement is found. Otherwise it is replaced by
            ' mm_perqta of the newest load.
            dPrz = 1 ' 01/07/2010
            'Se ho il datatset qua allora non dovrò fare delle open su tabelle in modo che il database arrivi 
            'quasi sempre non in modo sequenziale se no avremmo avuto problemi con le letture successive
            If Not dsTableInMem Is Nothing Then
                'Quando ho la memorige in memoria non dovrò più fare delle select sul datacenter, ma non dovrò mai fare eccezione 
                'e se non trovo il record non vuol dire che il magazzino è vuoto ma che ho sbagliato a fare qualcosa.
                'Giacenza
                rowDTFifo = dsTableInMem.Tables("ARTPRO").Select("ap_codart = " & CLN__STD.CStrSQL(strCodart) & " AND ap_fase = " & nFase)
                ' In-memory path: this filters only by article and phase. The ARTPRO table must
                ' already hold the sum over the wanted warehouses in column "somma".
                If rowDTFifo.Length > 0 Then
                    ' SUM over no rows gives NULL, which is not numeric. In that case dSval stays
                    ' 0 and any positive request is then reported as exceeding stock.
                    If IsNumeric(rowDTFifo(0)("somma").ToString) Then
                        dSval = CLN__STD.ArrDbl(CLN__STD.NTSCDec(rowDTFifo(0)("somma")), oApp.NDecQta)
                    End If
                End If
                'end Giacenza
            Else
                '//////////////////////
                '  Calcolo del valore totale della giacenza iniziale
                strSQLGiac = "SELECT Sum(artpro.ap_esist) AS somma FROM tabmaga INNER JOIN ARTPRO ON tabmaga.tb_codmaga = ARTPRO.ap_magaz and  tabmaga.codditt = artpro.codditt " _
                       & " WHERE artpro.codditt = " & CLN__STD.CStrSQL(strDitta) _
                       & " AND ARTPRO.ap_codart= " & CLN__STD.CStrSQL(strCodart) _
                       & " AND ARTPRO.ap_fase = " & nFase

                ' Cerco tra i magazzini merce propria
                If nCodmaga = -1 Then strSQLGiac = strSQLGiac & " AND (tabmaga.tb_flclavo =' ' OR tabmaga.tb_flclavo ='F')"
                ' Cerco tra tutti i magazzini clavo (in conto lavorazione)
                If nCodmaga = -2 Then strSQLGiac = strSQLGiac & " AND (tabmaga.tb_flclavo ='C' OR tabmaga.tb_flclavo ='X')"
                ' Cerco un magazzino specifico
                If nCodmaga > 0 Then strSQLGiac = strSQLGiac & " and artpro.ap_magaz = " & nCodmaga & ""

                ' nCodmaga 0 adds no warehouse filter, so every warehouse is summed. -1 selects
                ' own-goods warehouses, -2 selects third-party warehouses, and a positive value
                ' selects that single warehouse.
                dsDati = OpenRecordset(strSQLGiac, , "ARTPRO")

                If dsDati.Tables("ARTPRO").Rows.Count > 0 Then
                    If IsNumeric(dsDati.Tables("ARTPRO").Rows(0).Item("somma").ToString) Then
                        dSval = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dsDati.Tables("ARTPRO").Rows(0).Item("somma")), oApp.NDecQta)
                    End If
                End If
                dsDati.Tables.Clear()
                '//////////////////////
            End If

            ' With an empty date the current stock is valued, with no roll-back.
            If dtData <> "" Then

                If Not dsTableInMem Is Nothing Then
                    ' The snaMovm rows must already be limited to movements after dtData, for the
                    ' right company and warehouses. This filters only by article and phase.
                    rowDTFifo = dsTableInMem.Tables("snaMovm").Select("km_codart = " & CLN__STD.CStrSQL(strCodart) & " AND km_fase = " & nFase)
                    If rowDTFifo.Length > 0 Then
                        If IsNumeric(rowDTFifo(0)("diff").ToString) Then
                            dSval = CLN__STD.ArrDbl(dSval - CLN__STD.NTSCDec(rowDTFifo(0)("diff")), oApp.NDecQta)
                        End If
                    End If
                Else
                    '//////////////////////
                    '  Quantit di magazzino dopo la dtData selezionata
                    strSQLGiac = "SELECT Sum(mm_quant*km_carscar) AS diff  FROM tabmaga INNER JOIN (movmag INNER JOIN keymag ON (movmag.mm_riga = keymag.km_riga) AND (movmag.mm_tipork = keymag.km_tipork) AND (movmag.mm_serie = keymag.km_serie) AND (movmag.mm_anno = keymag.km_anno) AND (movmag.mm_numdoc = keymag.km_numdoc) AND  (movmag.codditt = keymag.codditt)) ON tabmaga.tb_codmaga = keymag.km_magaz and tabmaga.codditt = keymag.codditt " _
                  & " where km_aammgg > " & CLN__STD.CDataSQL(dtData) _
                  & " AND keymag.codditt = " & CLN__STD.CStrSQL(strDitta) _
                  & " AND keymag.km_codart = " & CLN__STD.CStrSQL(strCodart) _
                  & " AND keymag.km_fase = " & nFase
                    ' 15/03/2011
                    ' Cerco tra i magazzini merce propria
                    If nCodmaga = -1 Then strSQLGiac = strSQLGiac & " AND (tabmaga.tb_flclavo =' ' OR tabmaga.tb_flclavo ='F')"
                    ' Cerco tra tutti i magazzini clavo (in conto lavorazione)
                    If nCodmaga = -2 Then strSQLGiac = strSQLGiac & " AND (tabmaga.tb_flclavo ='C' OR tabmaga.tb_flclavo ='X')"

                    ' Cerco un magazzino specifico
                    If nCodmaga > 0 Then strSQLGiac = strSQLGiac & " AND keymag.km_magaz = " & nCodmaga & ""

                    ' registrazione precedente alla data di valorizzazione
                    dsDati = OpenRecordset(strSQLGiac, , "snaMovm")
                    If dsDati.Tables("snaMovm").Rows.Count > 0 Then
                        If IsNumeric(dsDati.Tables("snaMovm").Rows(0).Item("diff").ToString) Then
                            ' Subtracting the signed movements after the date rolls stock back to
                            ' that date. Example: stock now 100, with +20 loaded and -5 issued
                            ' afterwards, gives diff 15 and dSval 85.
                            dSval = CLN__STD.ArrDbl(dSval - CLN__STD.NTSCDec(dsDati.Tables("snaMovm").Rows(0).Item("diff")), oApp.NDecQta)
                        End If
                    End If
                    dsDati.Tables.Clear()
                    '//////////////////////
                End If

            End If

            ' Ricerco i movimenti di magazzino per la valorizzazione a FIFO 
            Dim dataResFetch() As DataRow = Nothing ' 09/05/2006
            ' //////
            If Not dsTableInMem Is Nothing Then
                ' The loop below walks these rows in the order returned. The table must hold load
                ' movements only, newest first, as in the query below.
                dataResFetch = dsTableInMem.Tables("snaFifo").Select("km_codart = " & CLN__STD.CStrSQL(strCodart) & " AND km_fase = " & nFase)
            Else
                ' Modifica del 08/01/2007 Leggo anche accessori e spese imponibili e non
                ' 20/01/2011
                strSQL = " SELECT keymag.km_magaz, keymag.km_carscar, keymag.km_aammgg, movmag.mm_codart, movmag.mm_quant, " _
                          & " movmag.mm_perqta, "

                ' This fragment ends in "+" and relies on the valore expression that follows to
                ' complete it. Both options build the single column aliased "valore".
                If oApp.oGvar.bUltSpeseInValoriFifo = True Then
                    strSQL = strSQL & " movmag.mm_numpex + "
                End If

                If oApp.oGvar.bOneriAccInValoriFifo = True Then
                    strSQL = strSQL & " movmag.mm_valore + movmag.mm_numpac as valore "
                Else
                    strSQL = strSQL & " movmag.mm_valore as valore "
                End If

                strSQL = strSQL _
                   & " FROM (movmag INNER JOIN keymag ON (movmag.mm_riga = keymag.km_riga) AND " _
                   & " (movmag.mm_tipork = keymag.km_tipork) And " _
                   & " (movmag.mm_serie = keymag.km_serie) AND " _
                   & " (movmag.mm_anno = keymag.km_anno) AND (movmag.mm_numdoc = keymag.km_numdoc) AND " _
                   & " (movmag.codditt = keymag.codditt) ) INNER JOIN tabcaum on keymag.km_causale = tabcaum.tb_codcaum " _
                   & " WHERE tabcaum.tb_valoriz <> 0  and tabcaum.tb_vvaloriz <> 0 " _
                   & " and keymag.codditt = " & CLN__STD.CStrSQL(strDitta) _
                   & " and keymag.km_codart = " & CLN__STD.CStrSQL(strCodart) _
                   & " AND keymag.km_fase = " & nFase _
                   & " AND keymag.km_carscar > 0 "

                ' This uses "<=" while the roll-back above uses ">", so every movement falls on
                ' exactly one side of the date.
                If dtData <> "" Then
                    strSQL = strSQL & " AND km_aammgg <= " & CLN__STD.CDataSQL(dtData)
                End If
                ' Newest first: the newest loads are the ones still in stock after a FIFO issue,
                ' so the loop skips them before valuing.
                strSQL = strSQL _
                   & " ORDER BY keymag.km_aammgg DESC, keymag.km_numdoc DESC, keymag.km_riga DESC " ' 02/06/2010
                ' Fine Modifica 08/01/2007

                dsDati = OpenRecordset(strSQL, , "snaFifo")
                dataResFetch = dsDati.Tables("snaFifo").Select()
            End If

            If dataResFetch.Length > 0 Then
                ' In ril_resfetch() ho la prima riga
                bFoundMovmag = True

                ' Inizializzazione delle variabili
                dSqta = 0
                dValtot = 0

                '  Prezzo gestionale attivo, ricaviamo subito il prezzo e la quantit
                ' per evadere ciecamente (ordinamento FIFO) sul datacenter
                dPrz = CLN__STD.NTSCDec(dataResFetch(0)("mm_perqta"))
                ' totale dell'esatta quantit presente da magazzino, la cui valorizzazione preceded
                ' la data di valorizzazione richiesta
                dSqta = CLN__STD.ArrDbl(dSval - dQtaRes, oApp.NDecQta)

                ' se la giacenza effettiva obsolota minore della quantit
                ' utilizzata dalla richiesta di valorizzazione, segnalo un errore
                If dSqta < 0 Then
                    strAux = "Valorizzazione FIFO: articolo " & UCase(strCodart) & ", magazzino "
                    Select Case nCodmaga
                        Case 0     ' Tutte le tipologie di magazzino
                            strAux = strAux & "(tutti)"
                        Case -1    ' Magazzini merce propria 
                            strAux = strAux & "(merce propria)"
                        Case -2  ' Magazzini merce altrui
                            strAux = strAux & "(merce altrui)"
                        Case Else
                            strAux = strAux & nCodmaga.ToString
                    End Select

                    ' Aggiungo la data alla stringa di prima
                    strAux = strAux & ", data "
                    If dtData = "" Then
                        strAux = strAux & "(oggi)"
                    Else
                        strAux = strAux & CLN__STD.NTSCDate(dtData).ToShortDateString
                    End If

                    strAux = strAux & ": quantità richiesta " & Format(dQtaRes, oApp.FormatQta) & " superiore alla giacenza " & _
                             Format(dSval, oApp.FormatQta) & "."

                    If strErr Is Nothing Then
                        Throw New NTSException(strAux)
                    Else
                        strErr = strAux
                        Return 0
                    End If
                End If

                ' calcolo del valore FIFO
                i = 0
                ' The loop ends when the rows run out or when the whole issue has been valued.
                Do While Not (i = dataResFetch.Length Or dQtaRes <= 0)
                    ' This load reaches past the quantity that stays in stock, so part or all of
                    ' it belongs to the issue.
                    If dSqta <= CLN__STD.NTSCDec(dataResFetch(i)("mm_quant")) Then

                        ' This is the part of the load beyond what stays in stock. If dSqta equals
                        ' mm_quant, it is 0 and adds no cost.
                        dAux = CLN__STD.NTSCDec(dataResFetch(i)("mm_quant")) - dSqta

                        ' A load larger than the rest of the issue contributes only what is still
                        ' needed.
                        If dAux > dQtaRes Then dAux = dQtaRes

                        dQtaRes = dQtaRes - dAux    ' calcolo della quantità che effettivamente modifica il prezzo.

                        ' A load with zero quantity has no unit cost, so it contributes 0 instead
                        ' of dividing by zero.
                        If CLN__STD.NTSCDec(dataResFetch(i)("mm_quant")) <> 0 Then
                            ' Worked example: stock 100, issue 30, so dSqta is 70. Loads newest
                            ' first are 50 valued 500, 40 valued 480 and 30 valued 450. The first
                            ' load is skipped (dSqta becomes 20). The second gives 20 × 12 = 240.
                            ' The third gives 10 × 15 = 150. The total is 390.
                            dCos = dAux * (CLN__STD.NTSCDec(dataResFetch(i)("valore")) / CLN__STD.NTSCDec(dataResFetch(i)("mm_quant"))) ' 02/06/2010
                        Else
                            dCos = 0
                        End If

                        dValtot = dValtot + dCos
                        ' Once the remaining stock is used up, every older load is fully available
                        ' to the issue.
                        dSqta = 0

                    Else ' se la quantità movimentata è maggiore non viene utilizzata per valorizzare la merce in uscita
                        ' The whole load stays in stock. Only its quantity is taken off what must
                        ' still be skipped.
                        dSqta = dSqta - CLN__STD.NTSCDec(dataResFetch(i)("mm_quant"))
                    End If
                    i = i + 1
                Loop
            End If

            ' Assegno in un ritorno a più vie un valore utile per i confronti o altro
            dValoretot = dValtot

            ' A zero or negative quantity is reported as an error and returns 0. This also avoids
            ' the division by dQta below.
            If dQta > 0 Then

                ' Se la quantità non è stata tutta valorizzata su movimenti di carico ...
                If dQtaRes > 0 Then
                    ' Controllo se devo segnalare all'utente se nessun valore è stato trovato da valorizzare su FIFO
                    If CBool(GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "SegnalaCarichiFIFOMancanti", "-1", " ", "-1")) Then

                        ' True means some loads were found but they did not cover the whole
                        ' quantity. False means no load movement was found at all.
                        If bFoundMovmag = True Then
                            strAux = "Valorizzazione FIFO: articolo " & UCase(strCodart) & ", magazzino "
                            Select Case nCodmaga
                                Case 0     ' Tutte le tipologie di magazzino
                                    strAux = strAux & "(tutti)"
                                Case -1    ' Magazzini merce propria 
                                    strAux = strAux & "(merce propria)"
                                Case -2  ' Magazzini merce altrui
                                    strAux = strAux & "(merce altrui)"
                                Case Else
                                    strAux = strAux & nCodmaga.ToString
                            End Select

                            ' Aggiungo la data alla stringa di prima
                            strAux = strAux & ", data "
                            If dtData = "" Then
                                strAux = strAux & "(oggi)"
                            Else
                                strAux = strAux & CLN__STD.NTSCDate(dtData).ToShortDateString
                            End If

                            strAux = strAux & ": quantità " & Format(dQtaRes, oApp.FormatQta) & " di " & Format(dQta, oApp.FormatQta) & " non trovata da valorizzare a FIFO." & vbCrLf _
                                & "L'intera valorizzazione avverrà rilevando il costo della giacenza iniziale."
                        Else
                            strAux = "Valorizzazione FIFO: articolo " & UCase(strCodart) & ", magazzino "
                            Select Case nCodmaga
                                Case 0     ' Tutte le tipologie di magazzino
                                    strAux = strAux & "(tutti)"
                                Case -1    ' Magazzini merce propria 
                                    strAux = strAux & "(merce propria)"
                                Case -2  ' Magazzini merce altrui
                                    strAux = strAux & "(merce altrui)"
                                Case Else
                                    strAux = strAux & nCodmaga.ToString
                            End Select

                            ' Aggiungo la data alla stringa di prima
                            strAux = strAux & ", data "
                            If dtData = "" Then
                                strAux = strAux & "(oggi)"
                            Else
                                strAux = strAux & CLN__STD.NTSCDate(dtData).ToShortDateString
                            End If

                            strAux = strAux & ": nessun movimento individuato per valorizzare a FIFO la quantità " & Format(dQta, oApp.FormatQta) & " in giacenza." & vbCrLf _
                                & "La valorizzazione avverrà rilevando il costo della giacenza iniziale."
                        End If

                        ' No Return follows. Execution reaches End Function, so the result is the
                        ' Decimal default 0, with the message in strErr and the partial total in
                        ' dValoretot.
                        strErr = strAux
                    Else

                        ' With reporting turned off, an incomplete valuation returns 0 and strErr
                        ' stays empty.
                        Return 0
                    End If
                Else
                    ' With the example above, 390 / 30 × 1 = 13. This is rounded to the decimals
                    ' from TrovaNdecSuPrzUn(0).
                    Return CLN__STD.ArrDbl(dValtot / dQta * dPrz, TrovaNdecSuPrzUn(0))
                End If
            Else
                ' Se quantità è negativa o zero
                strAux = "Valorizzazione FIFO: articolo " & UCase(strCodart) & ", magazzino "
                Select Case nCodmaga
                    Case 0     ' Tutte le tipologie di magazzino
                        strAux = strAux & "(tutti)"
                    Case -1    ' Magazzini merce propria 
                        strAux = strAux & "(merce propria)"
                    Case -2  ' Magazzini merce altrui
                        strAux = strAux & "(merce altrui)"
                    Case Else
                        strAux = strAux & nCodmaga.ToString
                End Select

                ' Aggiungo la data alla stringa di prima
                strAux = strAux & ", data "
                If dtData = "" Then
                    strAux = strAux & "(oggi)"
                Else
                    strAux = strAux & CLN__STD.NTSCDate(dtData).ToShortDateString
                End If

                strAux = strAux & ": quantità richiesta " & Format(dQtaRes, oApp.FormatQta) & " uguale a zero o negativa."

                If strErr Is Nothing Then
                    Throw New NTSException(strAux)
                Else
                    strErr = strAux
                    Return 0
                End If

            End If

            ' Libero tutte le variabili locali
            dSqta = 0
            dValtot = 0

        Catch ex As Exception
            ' Every exception, including NTSException thrown above, is wrapped again by GestError
            ' together with the last SQL text built.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Returns the shipping-cost rows for one carrier and one port code. An empty table means the
    ''' carrier has no rows for that code.
    ''' </summary>
    Public Overridable Function LeggiSpeTrasp(ByVal strDitta As String, ByVal nCodvett As Integer, ByVal strCodPort As String) As DataTable
        ' *******************************************************************************
        ' Legge l'elenco delle spese di trasporto del vettore passato
        ' Return: dTable delel spese di trasporto trovate su db
        ' *******************************************************************************
        Dim strSQL As String = ""
        ' Leggo i dati dal datacenter
        Try
            strSQL = "SELECT * FROM spetrasp WHERE codditt = " & CLN__STD.CStrSQL(strDitta) _
                               & " AND st_codvett = " & nCodvett _
                               & " AND st_codport = " & CLN__STD.CStrSQL(strCodPort)
            strSQL = strSQL & " ORDER BY st_codvett, st_codport"
            Return OpenRecordset(strSQL, , "SPETRASP").Tables("SPETRASP")
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads every line of one document together with its header totals, which repeat on each row.
    ''' It returns True when the read succeeds, and errors surface as NTSException.
    ''' </summary>
    Public Overridable Function GetDDTPerCalcoladoc(ByVal strDitta As String, _
                                                    ByVal strTipoDoc As String, _
                                                    ByVal nAnno As Integer, _
                                                    ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, _
                                                    ByRef dttOut As DataTable _
                                                    ) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT mm_codart, mm_prezzo, mm_preziva, mm_prezvalc, mm_valore, " _
                    & "        mm_quant, mm_colli, mm_scont1, mm_scont2, mm_scont3, mm_codiva, mm_controp, " _
                    & "       mm_stasino, mm_vprovv, mm_vprovv2, mm_perqta, tm_scont1, tm_scont2, tm_scopag, " _
                    & "       tm_cambio, tm_scorpo, tm_valuta, tm_totcoll, tm_speacc, tm_speimb, tm_pagato, " _
                    & "       tm_abbuono, tm_totomag, tm_speaccv, tm_speimbv, tm_pagatov, tm_abbuonov, " _
                    & "       tm_totomagv, tm_impprov, tm_totprov, tm_totprov2, tm_peso, tm_pesonetto, " _
                    & "       tm_speinc, tm_speincv, mm_scont4, mm_scont5, mm_scont6, mm_acnum, mm_umprz, " _
                    & "        mm_scontp, mm_scontv, mm_flkit " _
                    & " FROM " & strJoinTestmagMovmag _
                    & " WHERE testmag.codditt = " & CLN__STD.CStrSQL(strDitta) _
                    & "   AND tm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) _
                    & "   AND tm_anno = " & nAnno _
                    & "   AND tm_serie = " & CLN__STD.CStrSQL(strSerie) _
                    & "   AND tm_numdoc = " & lNumdoc.ToString

            dttOut = OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Lines of several delivery notes are merged when article, prices, discounts, VAT, account and
    ''' the other grouped columns match. Quantity, value, packages and commissions are summed.
    ''' Example: two notes each with 5 units at the same price give one row with mm_quant 10.
    ''' </summary>
    Public Overridable Function GetDDTPerCalcoladocRagg(ByVal strDitta As String, _
                                                        ByVal dttElencoDDT As DataTable, _
                                                        ByRef dttOut As DataTable) As Boolean
        ' Legge tutti i record di movmag relativi ad un elenco di DDT tramite la tabella di testmag
        Dim strSQL As String = ""
        Dim i As Integer = 0

        Try

            strSQL = "SELECT mm_codart, mm_prezzo, mm_preziva, mm_prezvalc, sum(mm_valore) as mm_valore, " _
                   & " sum(mm_quant) as mm_quant, sum(mm_colli) as mm_colli, " _
                   & " mm_scont1, mm_scont2, mm_scont3, mm_codiva, mm_controp, mm_stasino, sum(mm_vprovv) as mm_vprovv, sum(mm_vprovv2) as mm_vprovv2, mm_perqta, tm_scorpo, " _
                   & "mm_scont4, mm_scont5, mm_scont6, mm_acnum, mm_umprz, " _
                   & " mm_scontp, mm_scontv " _
                   & " FROM (" & strJoinTestmagMovmag & ")  LEFT JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND testmag.tm_tipobf = tabtpbf.tb_codtpbf" _
                   & " WHERE testmag.codditt = " & CLN__STD.CStrSQL(strDitta) _
                   & " AND ("

            ' Ogni riga dell'elenco è un DDT da leggere
            If dttElencoDDT.Rows.Count > 0 Then
                ' Each row of the list must hold tm_tipork, tm_anno, tm_serie and tm_numdoc.
                For i = 0 To dttElencoDDT.Rows.Count - 1
                    strSQL = strSQL _
                           & "(tm_tipork = " & CLN__STD.CStrSQL(dttElencoDDT.Rows(i)("tm_tipork")) _
                           & " AND tm_anno = " & dttElencoDDT.Rows(i)("tm_anno").ToString _
                           & " AND tm_serie = " & CLN__STD.CStrSQL(dttElencoDDT.Rows(i)("tm_serie")) _
                           & " AND tm_numdoc = " & dttElencoDDT.Rows(i)("tm_numdoc").ToString _
                           & ")"
                    ' OR joins the conditions, so no trailing OR is left before the closing
                    ' parenthesis.
                    If i < dttElencoDDT.Rows.Count - 1 Then
                        strSQL = strSQL & " OR "
                    End If
                Next i
            Else
                ' An empty list keeps the WHERE clause valid and returns no rows.
                strSQL = strSQL & " 1 <> 1 "
            End If
            ' The grouping also includes mm_descr, tm_flspinc and tm_flbolli, which are not
            ' selected. Lines that differ only in these fields stay on separate rows.
            strSQL = strSQL & ") GROUP BY mm_codart, mm_descr, " _
                            & "mm_prezzo, mm_prezvalc, " _
                            & "mm_preziva, mm_scont1, mm_scont2, mm_scont3, " _
                            & " mm_scont4, mm_scont5, mm_scont6, mm_codiva, mm_controp, mm_stasino, mm_perqta, mm_acnum, " _
                            & " mm_umprz, tm_scorpo, tm_flspinc, tm_flbolli, " _
                            & "mm_scontp, mm_scontv "

            dttOut = OpenRecordset(strSQL)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function CercaSconti(ByVal strDitta As String, _
                                            ByVal strCodart As String, _
                                            ByVal lConto As Integer, _
                                            ByVal nClscar As Integer, _
                                            ByVal nClscan As Integer, _
                                            ByVal strTipoval As String, _
                                            ByVal bConspromo As Boolean, _
                                            ByVal nCodpromoin As Integer, _
                                            ByVal dtDatdoc As Date, _
                                            ByVal dQuant As Decimal, _
                                            ByRef dSc1 As Decimal, _
                                            ByRef dSc2 As Decimal, _
                                            ByRef dSc3 As Decimal, _
                                            ByRef dSc4 As Decimal, _
                                            ByRef dSc5 As Decimal, _
                                            ByRef dSc6 As Decimal, _
                                            ByRef nPromo As Integer, _
                                            ByVal strPrzNet As String, _
                                            Optional ByRef nPerqta As Integer = 1, _
                                            Optional ByRef dDaQuant As Decimal = 0, _
                                            Optional ByRef dAquant As Decimal = 9999999999D, _
                                            Optional ByRef strUnmisout As String = "", _
                                            Optional ByRef strTipovalout As String = " ", _
                                            Optional ByRef dtDaData As Date = Nothing, _
                                            Optional ByRef dtAData As Date = Nothing _
                                            ) As Boolean
        Try
            ' Forwards every argument, including the ByRef outputs, to the overload that takes one
            ' more argument, and passes 999999999 for it.
            Return CercaSconti(strDitta, _
                        strCodart, _
                        lConto, _
                        nClscar, _
                        nClscan, _
                        strTipoval, _
                        bConspromo, _
                        nCodpromoin, _
                        dtDatdoc, _
                        dQuant, _
                        dSc1, _
                        dSc2, _
                        dSc3, _
                        dSc4, _
                        dSc5, _
                        dSc6, _
                        nPromo, _
                        strPrzNet, _
                        nPerqta, _
                        dDaQuant, _
                        dAquant, _
                        strUnmisout, _
                        strTipovalout, _
                        dtDaData, _
                        dtAData, _
                        999999999)
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' The discounts of an article for an account and its destination lDestdiv (999999999: none)
    ''' on a date: the sconti rows valid for date, quantity and promotion, applied level by level
    ''' (A to F) under the code of the article's variant and the account's billing account. The
    ''' search goes on past the first level found only when a discount adds up (strTrattaSc "C").
    ''' A net price (strPrzNet "S") takes no discounts.
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, _
                                            ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal strTipoval As String, _
                                            ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal dtDatdoc As Date, _
                                            ByVal dQuant As Decimal, ByRef dSc1 As Decimal, ByRef dSc2 As Decimal, _
                                            ByRef dSc3 As Decimal, ByRef dSc4 As Decimal, ByRef dSc5 As Decimal, _
                                            ByRef dSc6 As Decimal, ByRef nPromo As Integer, ByVal strPrzNet As String, _
                                            ByRef nPerqta As Integer, ByRef dDaQuant As Decimal, ByRef dAquant As Decimal, _
                                            ByRef strUnmisout As String, ByRef strTipovalout As String, ByRef dtDaData As Date, _
                                            ByRef dtAData As Date, ByVal lDestdiv As Integer) As Boolean
        Dim oCond As New NTSCondCommerciali
        Try
            With oCond
                .Input.strDitta = strDitta
                .Input.strCodart = CercaCondCommerciali_CercaSconti_PerVariante(strDitta, strCodart)
                .Input.lConto = lConto
                .Input.lConto = CercaCondCommerciali_ContoFatturazione(oCond)
                .Input.lDestdiv = lDestdiv
                .Input.nClscar = nClscar
                .Input.nClscan = nClscan
                .Input.strTipoval = strTipoval
                .Input.bConspromo = bConspromo
                .Input.nCodpromo = nCodpromoin
                If nCodpromoin = -1 Then
                    .Input.nCodpromo = 0
                    .Input.bRetail = True
                End If
                .Input.dtDatdoc = dtDatdoc
                .Input.dQuant = Math.Abs(dQuant)

                If strPrzNet <> "S" Then
                    With oApp.oGvar
                        Dim bCumulativi As Boolean = .strTrattaSc1 = "C" Or .strTrattaSc2 = "C" Or .strTrattaSc3 = "C" Or _
                                                     .strTrattaSc4 = "C" Or .strTrattaSc5 = "C" Or .strTrattaSc6 = "C"
                        CercaCondCommerciali_CercaSconti_EseguiA(oCond, CercaCondCommerciali_RitornaListaSconti(oCond), bCumulativi)
                    End With
                End If

                dSc1 = .OutputSconti.dSconto1
                dSc2 = .OutputSconti.dSconto2
                dSc3 = .OutputSconti.dSconto3
                dSc4 = .OutputSconti.dSconto4
                dSc5 = .OutputSconti.dSconto5
                dSc6 = .OutputSconti.dSconto6
                nPromo = .OutputSconti.nPromo
                nPerqta = .OutputSconti.nPerqta
                dDaQuant = .OutputSconti.dDaQuant
                dAquant = .OutputSconti.dAquant
                strUnmisout = .OutputSconti.strUnmis
                strTipovalout = .OutputSconti.strTipoval
                dtDaData = .OutputSconti.dtDaData
                dtAData = .OutputSconti.dtAData
            End With
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the agent's row exists and tb_tiptab is "T". An unknown agent code
    ''' returns False.
    ''' </summary>
    Public Overridable Function AgenteGestitoSCPR(ByVal strDitta As String, ByVal nCodage As Integer) As Boolean
        ' *******************************************************************************
        ' Date il codice di un Agente, ritorna se il contributo dell'agente è
        ' gestito tramite sconti promozionali o meno
        ' Parametri:    strDitta    identificativo Ditta
        '               nCodage     codice dell'agente da lavorare
        ' Ritorna true se l'agente è gestito con contributo tramite scadenze (tabella SCPR)
        ' oppure false se normalmente gestito
        ' *******************************************************************************

        Dim strSQL As String = ""
        Dim bCheck As Boolean = False
        Dim dttTab As DataTable

        Try
            strSQL = "SELECT tb_tiptab FROM tabcage WHERE codditt = " & CLN__STD.CStrSQL(strDitta) _
                   & " AND tb_codcage = " & nCodage
            dttTab = OpenRecordset(strSQL, , "snaTmp").Tables(0)

            If dttTab.Rows.Count > 0 Then
                If dttTab.Rows(0).Item("tb_tiptab").ToString = "T" Then bCheck = True
            End If
            dttTab.Clear()

            Return bCheck

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

End Class
