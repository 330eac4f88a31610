' Agent commissions and item prices are looked up here for the commercial-conditions engine, using
' a shared NTSCondCommerciali object whose Input holds the document data and whose
' OutputProvvAgente1/OutputProvvAgente2 slots receive the results. An lPos of 0 selects the first
' agent and slot, and any other value selects the second; RitornaAgenteCorrente and
' ImpostaValoriRitorno both follow this rule. CercaCondCommerciali_TrovaDati loads the candidate
' perprov rows, and EseguiG filters a table of such rows in memory. RelScPr instead derives the
' commission from a discount-to-commission band table. CercaPrezzoVCL looks up a customer list
' price and then a generic one, and CercaCostoMedioPond first gives a custom hook the chance to
' answer.
Imports SytaVan.CLN__STD

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Picks the agent-level commission row from an already loaded perprov table and copies it into
    ''' the output slot for lPos, tagged with type "G". The strTipo argument is not used, and the
    ''' result is True whether or not a row matched.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiG(ByVal oCondCommerciali As NTSCondCommerciali,
                                                                               ByVal lPos As Integer,
                                                                               ByVal strTipo As String,
                                                                               ByVal dttProvvigioni As DataTable) As Boolean
        Dim dtrSortRows() As DataRow
        Dim lProgAttuale As Integer, strSQL As String = ""
        Dim strTipoval As String = ""

        Try
            With oCondCommerciali
                ' The filter keeps only rows for the current agent that name no article
                ' (per_codart is a single blank), no article class, no commission class and no
                ' account, so it matches only the agent's generic rates.
                lProgAttuale = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                'GESTIONE PER CONTO
                dtrSortRows = dttProvvigioni.Select("per_codcage = " & lProgAttuale & " AND per_codart = ' '  AND per_clprar = 0  AND per_clpran = 0  AND per_conto = 0 ",
                                                    "per_codcage DESC, per_codtpro DESC, per_datagg DESC")

                ' Because of the sort order, the first row is the one with the highest promotion
                ' code and then the newest per_datagg, so a promotional rate wins over the plain
                ' rate (per_codtpro 0) when both are present. If no row matches, the output slot
                ' is left as it was.
                If dtrSortRows.Length > 0 Then
                    ' ImpostaValoriRitorno copies per_provv, per_vprovv and per_codtpro into the
                    ' slot chosen by lPos.
                    Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, dtrSortRows(0), "G")

                    strTipoval = "G"
                End If
            End With
            Return True
        Catch Err As Exception
            ' Every method here handles errors the same way: the exception is wrapped in an
            ' NTSException through GestError, together with the last SQL text built, so a failed
            ' query can be seen in the error.
            Throw New NTSException(GestError(Err, Me,
                                             strSQL))
        End Try
    End Function

    ''' <summary>
    ''' Computes an agent's commission percentage from the tabscpr discount-commission band table.
    ''' It returns True on every path that does not throw; problems are reported by leaving dProvv
    ''' at 0 and putting a message in strError. strSQLUM is appended as raw SQL to the list-price
    ''' query, so it must be empty or begin with its own AND.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_RelScPr(ByVal oCondCommerciali As NTSCondCommerciali, ByVal lPos As Integer, ByVal strSQLUM As String) As Boolean
        Dim dSconto As Decimal, dPrezzo As Decimal, dProvv As Decimal
        Dim tbProsco As DataTable, tbPrezzo As DataTable
        Dim lProgAttuale As Integer, nListinoScpr As Integer
        Dim strChiaveProw As String = ""
        Dim strMsg As String, strOpzione As String
        Dim strSQL As String = ""

        'RECUPERO L'AGENTE CORRENTE
        lProgAttuale = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

        ' strMsg and dProvv are written to the output slot in the Finally block, so whatever they
        ' hold at any Return becomes the result.
        strMsg = ""

        Dim bTrovato As Boolean
        Dim rwProsco As DataRow
        Dim Ctr As Integer
        Dim dSconto1 As Decimal, dProv1 As Decimal, dSconto2 As Decimal, dProv2P1 As Decimal
        Dim dQtaTestScaglione As Decimal

        Try
            With oCondCommerciali
                ' The company setting Opzscpr decides how the tabscpr key tb_codscpr is built:
                ' from the agent, the article commission class, the promotion, or a combination of
                ' these.
                strOpzione = GetSettingBusDitt(.Input.strDitta, "Bsveboll", "OPZIONI", ".", "Opzscpr", "ClasseArticolo", "strDipDoc", "ClasseArticolo")

                'Valorizzare lo sconto netto
                'RECUPERO LO SCONTO NETTO
                dSconto = .Input.dPrezzo * (100 - .Input.dSconto1) / 100 * (100 - .Input.dSconto2) / 100 * (100 - .Input.dSconto3) / 100 *
                          (100 - .Input.dSconto4) / 100 * (100 - .Input.dSconto5) / 100 * (100 - .Input.dSconto6) / 100 *
                          (100 - .Input.dScontT1) / 100 * (100 - .Input.dScontT2) / 100

                ' The key is concatenated as digits and compared without quotes. For example,
                ' agent 12 with class 3 gives 1203 under "AgenteClasseArticolo", 123 under the
                ' "AAAC" variants and 12003 under the "ACCC" variants; promotion 45 under
                ' "AgentePromozioneAAAAPPP" gives 12045.
                strSQL = "SELECT * FROM tabscpr WHERE tb_codscpr = "

                ' strChiaveProw repeats the same key as text, so the not-found messages can show
                ' it.
                Select Case strOpzione
                    Case "CodiceAgente"
                        strSQL = strSQL & lProgAttuale

                        strChiaveProw = NTSCStr(lProgAttuale)

                    Case "ClasseArticolo"
                        strSQL = strSQL & .Input.nClprar

                        strChiaveProw = NTSCStr(.Input.nClprar)

                    Case "AgenteClasseArticolo", "AgenteClasseArticoloAAAACC"
                        strSQL = strSQL & NTSCStr(lProgAttuale) & .Input.nClprar.ToString("00")

                        strChiaveProw = NTSCStr(lProgAttuale) & .Input.nClprar.ToString("00")

                    Case "AgenteClasseArticoloAAAC", "AgenteClasseArticoloAAAAC"
                        strSQL = strSQL & NTSCStr(lProgAttuale) & .Input.nClprar.ToString("0")

                        strChiaveProw = NTSCStr(lProgAttuale) & .Input.nClprar.ToString("0")

                    Case "AgenteClasseArticoloACCC", "AgenteClasseArticoloAAAACCC"
                        strSQL = strSQL & NTSCStr(lProgAttuale) & .Input.nClprar.ToString("000")

                        strChiaveProw = NTSCStr(lProgAttuale) & .Input.nClprar.ToString("000")

                    Case "AgentePromozioneAAAAPPP"
                        strSQL = strSQL & lProgAttuale & .Input.nCodpromo.ToString("000")

                        strChiaveProw = lProgAttuale.ToString & .Input.nCodpromo.ToString("000")

                    Case "AgenteClassePromozioneAAACCCPPP"
                        strSQL = strSQL & NTSCStr(lProgAttuale) & .Input.nClprar.ToString("000") & .Input.nCodpromo.ToString("000")

                        strChiaveProw = NTSCStr(lProgAttuale) & .Input.nClprar.ToString("000") & .Input.nCodpromo.ToString("000")

                    ' An unrecognised option value ends here with a message and the commission
                    ' left at 0; the Finally block still writes both to the output.
                    Case Else
                        strMsg = oApp.Tr(Me,
                                         129110401076875000,
                                         "Opzione di registro 'Bsveboll\Opzioni\Opzscpr' con valore '|" & strOpzione & "|' non ammesso. Provvigioni per l'agente |" & CStr(lProgAttuale) & "| non rilevate.")

                        Return True

                End Select

                ' The band table is filtered by company as well as by key, and only its first row
                ' is used.
                strSQL = strSQL & " AND codditt = " & CStrSQL(.Input.strDitta)

                '********** CHIAVE DI RICERCA SULLA TABELLA DELLE RELAZIONI SCONTI PROVVIGIONI ********
                tbProsco = OpenRecordset(strSQL)

                ' tb_lisscpr names the price list whose price is taken as the 100% reference when
                ' the discount percentage is measured.
                If tbProsco.Rows.Count > 0 Then
                    '********** LISTINO SULL'ARTICOLO PER IL CALCOLO DELLA PERCENTUALE DI SCONTO AFFERRENTE 
                    nListinoScpr = NTSCInt(tbProsco.Rows(0).Item("tb_lisscpr"))

                    ' The reference price is chosen in this order: the document price itself when
                    ' the global flag is set, otherwise the tb_lisscpr list price when that list
                    ' is positive, otherwise the article's last purchase cost.
                    If oApp.oGvar.bProvvRelazScontiNoListino Then
                        dPrezzo = .Input.dPrezzo
                    ElseIf nListinoScpr > 0 Then
                        With .Input
                            ' Return lines carry negative quantities, so the absolute value is
                            ' used to find the quantity band. A quantity of 0 is not changed here,
                            ' unlike in CercaPrezzoVCL.
                            dQtaTestScaglione = Math.Abs(.dQuant)

                            ' Only generic list rows are considered (no account, destination,
                            ' currency or promotion). A row is valid when the document date lies
                            ' between lc_datagg and lc_datscad and the quantity lies within
                            ' lc_daquant..lc_aquant; the newest lc_datagg is taken.
                            strSQL = "SELECT TOP 1 lc_prezzo FROM listini " _
                                        & " WHERE lc_codart = " & CStrSQL(.strCodart) _
                                        & "   AND lc_conto = 0    AND lc_coddest = 0    AND lc_codvalu = 0    AND lc_codtpro = 0 " _
                                        & "   AND lc_listino = " & nListinoScpr _
                                        & "   AND lc_datagg <= " & CDataSQL(.dtDatdoc) _
                                        & "   AND lc_datscad >= " & CDataSQL(.dtDatdoc) _
                                        & "   AND lc_daquant <= " & CDblSQL(dQtaTestScaglione) _
                                        & "   AND lc_aquant >= " & CDblSQL(dQtaTestScaglione) _
                                        & "   AND codditt = " & CStrSQL(.strDitta) _
                                        & strSQLUM _
                                        & " ORDER BY lc_datagg DESC"
                        End With

                        tbPrezzo = OpenRecordset(strSQL)
                        If tbPrezzo.Rows.Count > 0 Then
                            dPrezzo = NTSCDec(tbPrezzo.Rows(0).Item("lc_prezzo"))
                        Else
                            ' Without a reference price, no percentage can be measured, so the
                            ' commission is forced to 0 and the reason is recorded.
                            strMsg = oApp.Tr(Me, 130553515575513231,
                                             "Impossibile trovare il prezzo di listino per calcolare la provvigione di un agente gestito a fasce di sconti.")
                            dProvv = 0

                            Return True
                        End If
                    Else
                        ' The fallback reference is apx_ultcos from ARTPROX for the article and
                        ' company; if there is no row, the same zero-commission outcome follows.
                        strSQL = "SELECT apx_ultcos FROM ARTPROX " _
                                        & " WHERE apx_codart = " & CStrSQL(.Input.strCodart) _
                                        & "   AND codditt = " & CStrSQL(.Input.strDitta)


                        tbPrezzo = OpenRecordset(strSQL)
                        If tbPrezzo.Rows.Count > 0 Then
                            dPrezzo = NTSCDec(tbPrezzo.Rows(0).Item("apx_ultcos"))
                        Else
                            strMsg = oApp.Tr(Me, 130553515625092377,
                                             "Impossibile trovare l'ultimo costo di acquisto per calcolare la provvigione di un agente gestito a fasce di sconti.")
                            dProvv = 0

                            Return True
                        End If
                    End If

                    '********** CALCOLO SCONTO NETTO SULL'ARTICOLO CON IL PREZZO CALCOLATO CHIAMANDO LA ROUTINE
                    If dPrezzo <> 0 Then
                        ' dSconto holds the document price after all eight cascading discounts,
                        ' and dSconto1 is how far that lies below the reference price, as a
                        ' percentage rounded to 2 decimals. Example: a price of 100 with discounts
                        ' of 10 and 5 gives 100 × 0.90 × 0.95 = 85.5. Against a reference of 100
                        ' this is 14.5%; against a reference of 90 it is 100 − 95 = 5%.
                        dSconto1 = ArrDbl((100 - (100 * dSconto) / dPrezzo), 2)
                    Else
                        ' A zero reference price would divide by zero, so it is treated as a 0%
                        ' discount.
                        dSconto1 = 0
                    End If

                    '********** POSIZIONARE IL RECORDSET SULLO SCAGLIONE DI SCONTO PER IL CALCOLO DELLA PERCENTUALE DI PROVVIGIONE
                    bTrovato = False
                    ' The row holds up to 12 bands in the columns tb_dasco_N/tb_asco_N (discount
                    ' from/to, inclusive at both ends), tb_pprov_N and tb_pripa_N. Bands are
                    ' tested in order 1 to 12, and the first one that contains dSconto1 wins, so a
                    ' shared edge value falls into the lower-numbered band.
                    rwProsco = tbProsco.Rows(0)
                    For Ctr = 1 To 12
                        '********** CONFRONTARE CON i CAMPI TB_DASCO_N; TB_ASCO_N PER TROVARE LA FASCIA
                        If NTSCDec(rwProsco.Item("tb_dasco_" & Ctr)) <= dSconto1 _
                            And NTSCDec(rwProsco.Item("tb_asco_" & Ctr)) >= dSconto1 Then

                            '********** NELLA FASCIA RILEVATA PRENDERE LE SEGUENTI PERCENTUALI: TB_PPROV_N; TB_PRSACQ_N
                            '********** GESTIRE SE LA FASCIA DI PROVVIGIONE è CON SALTO DI SCONTO 
                            '********** RIPORTA LA PERCENTUALE ALLA FASCIA DI SCONTO

                            '********** PERCENTUALE DI PROVVIGIONE DIRETTA PER LO SCAGLIONE
                            dProvv = NTSCDec(rwProsco.Item("tb_pprov_" & Ctr))
                            '********** PERCENTUALE DI PROVVIGIONE SULL'ACQUISTO PER LO SCAGLIONE
                            dProv1 = NTSCDec(rwProsco.Item("tb_pripa_" & Ctr))

                            '********** REGOLA CHE GESTISCE LO SCENARIO CON SALTO DI SCONTO
                            '********** INSERITO A ENTRAMBI I PARAMETRI DELLO SCONTO (DAL - AL)
                            '********** E PROVVIGIONE SULL'ACQUISTO COMPILATO
                            If dProv1 <> 0 And (NTSCDec(rwProsco.Item("tb_asco_" & Ctr)) - NTSCDec(rwProsco.Item("tb_dasco_" & Ctr))) > 0 Then
                                '********** SCONTO NETTO RECUPERATO SULL'ARTICOLO DAL DOCUMENTO
                                dSconto2 = dSconto1 - NTSCDec(rwProsco.Item("tb_dasco_" & Ctr))
                                '********** SE LA DIFFERENZA SULLO SCONTO è > 0 VUOL DIRE CHE è COMPRESO NELLO SCAGLIONE RECUPERATO DALLA TABELLA
                                '********** APPLICARE UNA PROPORZIONE TRA LA PERCENTUALE DI PROVVIGIONE (TB_PPROV_CONTA) E
                                '********** LA PERCENTUALE DI PROVVIGIONE SULL'ACQUISTO (TB_PRIPA_CONTA) PER DETERMINARE IL 
                                '********** DETERMINARE IL NUOVO REALE VALORE DELLA PROVVIGIONE UTILIZZATA NEL DOCUMENTO IN RIFF. ALLO SCONTO DIMINUITO
                                dProv2P1 = (dProvv + dProv1) - ((dSconto2 * dProv1) / (NTSCDec(rwProsco.Item("tb_asco_" & Ctr)) - NTSCDec(rwProsco.Item("tb_dasco_" & Ctr))))

                                ' When tb_pripa is non-zero and the band has a positive width, the
                                ' commission falls linearly from pprov+pripa at the band's lower
                                ' edge to pprov at its upper edge. Example: a band of 10..20 with
                                ' pprov 5 and pripa 2, and a discount of 14.5, gives 7 − (4.5 × 2)
                                ' / 10 = 6.1. A band of zero width keeps plain pprov.
                                dProvv = ArrDbl(dProv2P1, 2)
                            End If

                            '********** AL TERMINE DELLA FASE DI RECUPERO DELLA PERCENTUALE DA RICERCARE NEL RECORD DELLA TABELLA PROSCO
                            '********** PORTARE AL TRUE IL FLAG PER L'USCITA FORZATA DAL FOR
                            bTrovato = True
                            ' bTrovato records that a band matched; exiting the loop keeps the
                            ' first match.
                            Exit For
                        End If
                    Next

                    ' A discount outside every band, including the unused bands whose limits read
                    ' as 0, yields commission 0 and a message that shows the percentage and the
                    ' table key.
                    If Not bTrovato Then
                        strMsg = oApp.Tr(Me, 127792178488750000,
                                         "La percentuale di sconto netta applicata (|" & dSconto1.ToString(oApp.FormatSconti) & "| %) non rientra in una delle fasce di sconto per il calcolo della provvigione (codice tabella relazione sconti-provvigioni |" & strChiaveProw & "|).")

                        dProvv = 0

                        Return True
                    End If

                Else
                    ' When the key is missing, dProvv was never assigned, so it stays 0; only the
                    ' message wording changes with the option in use.
                    If strOpzione = "CodiceAgente" Then
                        strMsg = oApp.Tr(Me, 127792178841250000,
                                         "Codice tabella relazione sconti-provvigioni |" & strChiaveProw & "| non trovato: codice agente.")
                    ElseIf strOpzione = "ClasseArticolo" Then
                        strMsg = oApp.Tr(Me, 127792178875156250,
                                         "Codice tabella relazione sconti-provvigioni |" & strChiaveProw & "| non trovato: classe provvigione articolo.")
                    Else
                        strMsg = oApp.Tr(Me, 127792178903593750,
                                         "Codice tabella relazione sconti-provvigioni |" & strChiaveProw & "| non trovato: combinazione codice agente - classe provvigione articolo.")
                    End If
                End If
            End With

            ' A band match leaves strMsg empty, so the output slot receives the band commission
            ' with no error.
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me,
                                             strSQL))
        Finally
            ' This runs on every exit, including the early Returns and after the Catch rethrows,
            ' so the slot for lPos is always overwritten with the current dProvv and strMsg.
            With oCondCommerciali
                If lPos = 0 Then
                    .OutputProvvAgente1.dProvv = dProvv
                    .OutputProvvAgente1.strError = strMsg
                Else
                    .OutputProvvAgente2.dProvv = dProvv
                    .OutputProvvAgente2.strError = strMsg
                End If
            End With
        End Try
    End Function

    ''' <summary>
    ''' Loads every perprov row that could apply to the document in one query. Each IN (0, value)
    ''' pair, or (' ', article) for the article, returns both the generic rows and the specific rows
    ''' for agent 1 or 2, account, destination, article, article class and commission class. Only
    ''' rows valid on the document date are kept, and the caller is left to choose among them.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_TrovaDati(ByVal oCondCommerciali As NTSCondCommerciali) As DataTable
        Dim strSQL As String = ""

        Try
            With oCondCommerciali
                strSQL = "SELECT perprov.* FROM perprov " _
                                & " WHERE per_codcage IN (0, " & .Input.nCodage1 & ", " & .Input.nCodage2 & ")" _
                                & "   AND per_conto IN (0, " & .Input.lConto & ")" _
                                & "   AND per_coddest IN (0, " & .Input.lDestdiv & ")" _
                                & "   AND per_codart IN (' ', " & CStrSQL(.Input.strCodart) & ")" _
                                & "   AND per_clprar IN (0, " & .Input.nClprar & ")" _
                                & "   AND per_clpran IN (0, " & .Input.nClpran & ")" _
                                & "   AND per_datagg <= " & CDataSQL(.Input.dtDatdoc) _
                                & "   AND per_datscad >= " & CDataSQL(.Input.dtDatdoc) _
                                & "    AND codditt = " & CStrSQL(.Input.strDitta)

                ' When bPromozionicomeRel10 is set, non-retail documents, and retail ones when the
                ' BSREGSRE setting is on (default "0", which is off), use the document's
                ' bConspromo flag. Without it, only non-promotional rows are returned; with it and
                ' a positive promotion code, only that promotion's rows are returned; with it and
                ' no code, there is no promotion filter at all.
                If oApp.oGvar.bPromozionicomeRel10 Then
                    If Not (.Input.bRetail) Or (.Input.bRetail And GetSettingBus("BSREGSRE", "OPZIONI", ".", "Applica_anche_prom_come_Rel10", "0")) Then
                        If Not .Input.bConspromo Then
                            strSQL = strSQL & " AND per_codtpro = 0"
                        ElseIf .Input.nCodpromo > 0 Then
                            strSQL = strSQL & " AND per_codtpro = " & .Input.nCodpromo
                        End If
                    Else
                        ' Retail documents without the setting always get non-promotional rows
                        ' only.
                        strSQL = strSQL & " AND per_codtpro = 0"
                    End If
                Else
                    ' Without the flag, a positive promotion code returns that promotion's rows
                    ' together with the plain ones, so the caller can prefer the higher code.
                    If .Input.nCodpromo > 0 Then
                        strSQL = strSQL & " AND per_codtpro IN (" & .Input.nCodpromo & ", 0)"
                    Else
                        strSQL = strSQL & " AND per_codtpro = 0"
                    End If
                End If

            End With

            ' The query's result table is returned as it is, and it may be empty.
            Return OpenRecordset(strSQL)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL))
        End Try
    End Function

    ''' <summary>
    ''' Maps lPos to an agent code: 0 gives nCodage1 and any other value gives nCodage2.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(ByVal oCondCommerciali As NTSCondCommerciali, ByVal lPos As Integer) As Integer
        Try
            With oCondCommerciali
                If lPos = 0 Then
                    Return .Input.nCodage1
                Else
                    Return .Input.nCodage2
                End If
            End With
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Function

    ''' <summary>
    ''' Copies the commission percentage, the commission value, the promotion code and the type tag
    ''' strTipo from a perprov row into the output slot chosen by lPos.
    ''' </summary>
    Public Overridable Sub CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(ByVal oCondCommerciali As NTSCondCommerciali,
                                                                                      ByVal lPos As Integer,
                                                                                      ByVal dtrProv As DataRow,
                                                                                      ByVal strTipo As String)

        Try
            With oCondCommerciali
                ' The lPos rule matches RitornaAgenteCorrente, so a row found for an agent is
                ' written to that same agent's slot.
                If lPos = 0 Then
                    With .OutputProvvAgente1
                        .dProvv = NTSCDec(dtrProv.Item("per_provv"))
                        .dVprovv = NTSCDec(dtrProv.Item("per_vprovv"))
                    End With

                    .OutputProvvAgente1.nPromo = NTSCInt(dtrProv.Item("per_codtpro"))
                    .OutputProvvAgente1.strTipoval = strTipo
                Else
                    With .OutputProvvAgente2
                        .dProvv = NTSCDec(dtrProv.Item("per_provv"))
                        .dVprovv = NTSCDec(dtrProv.Item("per_vprovv"))
                    End With

                    .OutputProvvAgente2.nPromo = NTSCInt(dtrProv.Item("per_codtpro"))
                    .OutputProvvAgente2.strTipoval = strTipo
                End If
            End With
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Sub

    ''' <summary>
    ''' Finds a sales price by first trying the customer-specific list row (lc_conto = lConto), then
    ''' the generic row of the same list (lc_conto 0). It returns the price, the quantity band it
    ''' came from and a type of "S" (customer) or "G" (generic) through the ByRef arguments. It
    ''' returns True even when nothing is found, in which case dPrezzo is 0.
    ''' </summary>
    Public Overridable Function CercaPrezzoVCL(ByVal strDitta As String,
                                               ByVal strCodart As String,
                                               ByVal lConto As Integer,
                                               ByVal nListino As Integer,
                                               ByVal strTipoval As String,
                                               ByVal dtDatdoc As Date,
                                               ByVal nCodvalu As Integer,
                                               ByVal dQuant As Decimal,
                                               ByRef dPrezzo As Decimal,
                                               ByRef strTipovalout As String,
                                               ByRef dDaQuant As Decimal,
                                               ByRef dAquant As Decimal) As Boolean

        Dim tb1 As DataTable
        Dim dQtaTestScaglione As Decimal
        Dim strSQL As String = ""
        Dim strCodiceTart As String

        tb1 = New DataTable

        Try
            dPrezzo = 0
            dDaQuant = 0
            ' These defaults, a price of 0 and a band of 0..9999999999, are what the caller
            ' receives when no list row matches.
            dAquant = 9999999999D
            strTipovalout = strTipoval
            strCodiceTart = strCodart
            ' The absolute quantity picks the band, and a quantity of 0 is tested as 1. For
            ' example, a quantity of −3 uses the band that contains 3.
            dQtaTestScaglione = Math.Abs(dQuant)

            If dQtaTestScaglione = 0 Then
                dQtaTestScaglione = 1
            End If

            ' An incoming type of "G" skips the customer lookup and goes straight to the generic
            ' list.
            If strTipoval = "G" Then
            Else
                ' The condition holds for any list number of 0 or more, so only a positive account
                ' decides whether the customer row is tried.
                If (nListino = 0 Or nListino > 0) And lConto > 0 Then
                    strSQL = " SELECT TOP 1 lc_prezzo, lc_codtpro, lc_daquant, lc_aquant, lc_perqta, lc_unmis " _
                                & " FROM listini " _
                                & " WHERE codditt = " & CStrSQL(strDitta) _
                                & " And lc_codart = " & CStrSQL(strCodiceTart) _
                                & " AND (lc_conto = " & lConto & " )" _
                                & " AND lc_codlavo = 0" _
                                & " AND ( lc_listino = " & nListino & ")" _
                                & " AND lc_codvalu = " & nCodvalu _
                                & " AND lc_datagg <= " & CDataSQL(dtDatdoc) _
                                & " AND lc_datscad >= " & CDataSQL(dtDatdoc) _
                                & " AND lc_daquant <= " & CDblSQL(dQtaTestScaglione) _
                                & " AND lc_aquant >= " & CDblSQL(dQtaTestScaglione) _
                                & " ORDER BY lc_codtpro DESC, lc_datagg DESC, lc_daquant"

                    ' Among valid rows, TOP 1 takes the highest promotion code, then the newest
                    ' lc_datagg, then the lowest starting quantity.
                    tb1 = OpenRecordset(strSQL)

                    If tb1.Rows.Count > 0 Then
                        dPrezzo = NTSCDec(tb1.Rows(0).Item("lc_prezzo"))
                        strTipovalout = "S"
                        dDaQuant = NTSCDec(tb1.Rows(0).Item("lc_daquant"))
                        dAquant = NTSCDec(tb1.Rows(0).Item("lc_aquant"))
                    End If

                    ' A non-zero customer price ends the search. A zero price also ends it when
                    ' the caller asked for type "S", so generic prices are not used for
                    ' customer-only requests.
                    If dPrezzo <> 0 Then GoTo ExitProc
                    If strTipoval = "S" Then GoTo ExitProc
                End If
            End If

            ' The generic step runs only for a positive list number, so list 0 can match only
            ' through the customer row.
            If nListino > 0 Then
                strSQL = " SELECT TOP 1 lc_prezzo, lc_codtpro, lc_daquant, lc_aquant, lc_perqta, lc_unmis " _
                                & " FROM listini " _
                                & " WHERE codditt = " & CStrSQL(strDitta) _
                                & " And lc_codart = " & CStrSQL(strCodiceTart) _
                                & " AND ( lc_conto = 0)" _
                                & " AND lc_codlavo = 0" _
                                & " AND (lc_listino = " & nListino & " )" _
                                & " AND lc_codvalu = " & nCodvalu _
                                & " AND lc_datagg <= " & CDataSQL(dtDatdoc) _
                                & " AND lc_datscad >= " & CDataSQL(dtDatdoc) _
                                & " AND lc_daquant <= " & CDblSQL(dQtaTestScaglione) _
                                & " AND lc_aquant >= " & CDblSQL(dQtaTestScaglione) _
                                & " ORDER BY lc_codtpro DESC,  lc_datagg DESC, lc_daquant;"


                tb1 = OpenRecordset(strSQL)

                If tb1.Rows.Count > 0 Then
                    dPrezzo = NTSCDec(tb1.Rows(0).Item("lc_prezzo"))
                    ' The type becomes "G" only when a generic row was actually found; otherwise
                    ' the earlier value is kept.
                    strTipovalout = "G"
                    dDaQuant = NTSCDec(tb1.Rows(0).Item("lc_daquant"))
                    dAquant = NTSCDec(tb1.Rows(0).Item("lc_aquant"))
                End If

                If dPrezzo <> 0 Then GoTo ExitProc
            End If

ExitProc:

            ' Both the found path and the not-found path reach this point, and the caller tells
            ' them apart by dPrezzo.
            Return True
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me,
                                             strSQL))
        End Try

    End Function

    ''' <summary>
    ''' This overload delegates to the six-argument version with no in-memory DataSet.
    ''' </summary>
    Public Overridable Function CercaCostoMedioPond(ByVal strDitta As String,
                                                    ByVal strCodart As String,
                                                    ByVal nFase As Integer,
                                                    ByVal nCodmaga As Integer,
                                                    ByVal dPerqta As Decimal) As Decimal

        Try
            Return CercaCostoMedioPond(strDitta,
                                       strCodart,
                                       nFase,
                                       nCodmaga,
                                       dPerqta,
                                       Nothing)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try

    End Function

    Public Overridable Function CercaCostoMedioPond(ByVal strDitta As String,
                                                    ByVal strCodart As String,
                                                    ByVal nFase As Integer,
                                                    ByVal nCodmaga As Integer,
                                                    ByVal dPerqta As Decimal,
                                                    ByVal dsTableInMem As DataSet) As Decimal

        Dim ht As Object
        Dim objArr As ArrayList

        Try
            ht = Nothing
            ' The arguments are packed in parameter order so that a custom class can receive them
            ' through CheckInvokeCustomFunction.
            objArr = New ArrayList(New Object() {strDitta, strCodart, nFase, nCodmaga, dPerqta, dsTableInMem})

            ' When the custom hook handles the call, its result in ht is converted to Decimal and
            ' returned in place of the standard lookup.
            If CheckInvokeCustomFunction(CustomClass, Me, Reflection.MethodBase.GetCurrentMethod, objArr, ht) Then
                Return NTSCDec(ht)
            End If

            ' Without a custom override, the call passes to the seven-argument overload with the
            ' last argument as Nothing.
            Return CercaCostoMedioPond(strDitta, strCodart, nFase, nCodmaga, dPerqta, dsTableInMem, Nothing)

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Function

End Class
