' Builds a SQL SELECT over dwarehe for one reporting scenario and then either runs it or keeps it
' for drill-down. Every piece of the statement is a named text row in the dttPar parameter table,
' and the pieces are appended to strSQLH in order: column list, FROM and joins chosen by
' nTipoScenario, WHERE, GROUP BY, HAVING and ORDER BY. The Ridefinisci* methods are called with
' dttPar at fixed points between these steps, after the piece before them is written and before
' the next is appended. QueryGenerica must succeed before any of this happens.
Imports System.Data.Common

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns True only when the query has been built and then either stored in strSQLV or run
    ''' into dsDwarehe. It returns False, with no query, when QueryGenerica fails. Any exception is
    ''' rethrown as NTSException through GestError. dsAggiorna must contain a TABDIME table with the
    ''' columns tb_gruppo, xx_selez, tb_fieldname and tb_alias.
    ''' </summary>
    Public Overridable Function CreaQuery(ByVal dsAggiorna As DataSet, ByRef dsDwarehe As DataSet, ByRef dttPar As DataTable) As Boolean
        Dim dtrTmp() As DataRow, lngCiclo As Integer
        Const NomeFunzione As String = ""
        Dim strOperator As String = ""
        ' Scenarios numbered up to this threshold get their FROM and join chain built here; higher
        ' numbers take the prepared text in strSQLFromScenario instead (see the checks before the
        ' joins and before the WHERE).
        Dim nTipoScenarioMaxCalcoloReale As Integer = 1000
        Try
            ' Resets the working rows to empty so that nothing from a previous call leaks into
            ' this query; the pieces are only ever appended to later.
            SvuotaCreaRigadttPar(dttPar, "strSQLANAGRA", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLARTICO", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLONANAGRA", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLONARTICO", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strStringa", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strStringaGroupby", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strStringaOrderby", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLFINE", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLFINE2", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strWHERE2", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strStringaHaving", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strTmpAnaext", "", "R")
            SvuotaCreaRigadttPar(dttPar, "nZeri", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strTmp", "", "R")
            SvuotaCreaRigadttPar(dttPar, "strErr", "", "R")
            SvuotaCreaRigadttPar(dttPar, "bCractOpp", "0", "R") 'se "1" allora manDef serve per estrarre oppor
            SvuotaCreaRigadttPar(dttPar, "strPosSelect", "0", "R")
            SvuotaCreaRigadttPar(dttPar, "strSQLValoriZero", "", "R")

            ' On failure the function leaves here and returns the default False, before strSQLH is
            ' touched.
            If Not QueryGenerica(dsAggiorna, dttPar) Then
                Exit Function
            End If

            ' With strAlimSolofsel "N" every group-5 dimension row becomes a column; with any
            ' other value only the rows the user marked with xx_selez = 'S' do.
            If LeggidttPar(dttPar, "strAlimSolofsel") = "N" Then
                dtrTmp = dsAggiorna.Tables("TABDIME").Select("tb_gruppo = 5")
            Else
                dtrTmp = dsAggiorna.Tables("TABDIME").Select("xx_selez = 'S' AND tb_gruppo = 5") '''Seleziona solo i campi scelti dall'utente

            End If
            ' Overwrites strSQLH, so each call starts a new statement; every column added below
            ' ends with a comma, and the list is continued by strStringa when the FROM is
            ' appended.
            ScrividttPar(dttPar, "strSQLH", "SELECT")
            For lngCiclo = 0 To dtrTmp.Length - 1
                ' The method gets only dttPar, not the current row; when it returns False the row
                ' adds no column at all.
                If Not RidefinisciQuerySelectFieldName(dttPar) Then
                Else
                    ' A field that already starts with an aggregate is kept as it is in the
                    ' summary query and dropped in drill-down mode, where plain fields are listed
                    ' ungrouped instead.
                    If CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")).ToLower.StartsWith("count(") Or _
                       CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")).ToLower.StartsWith("sum(") Or _
                       CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")).ToLower.StartsWith("min(") Or _
                       CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")).ToLower.StartsWith("max(") Then

                        If LeggidttPar(dttPar, "bCellDblClick") <> "-1" Then
                            AccodadttPar(dttPar, "strSQLH", " " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")) & " As " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_alias")) & ",")
                        End If
                    Else
                        If LeggidttPar(dttPar, "bCellDblClick") = "-1" Then
                            AccodadttPar(dttPar, "strSQLH", " " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")) & " As " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_alias")) & ",")

                        Else
                            ' A plain field is summed in the summary query, e.g. tb_fieldname
                            ' "dwarehe.dw_colli" with alias "colli" gives " Sum(dwarehe.dw_colli)
                            ' As colli,".
                            strOperator = "Sum"
                            ' When the first row, second column of dttPar holds "11",
                            ' dwarehe.dw_colli is taken with MIN rather than Sum, giving "
                            ' MIN(dwarehe.dw_colli) As colli,".
                            If dttPar.Rows(0)(1).ToString = "11" And CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")).ToLower = "dwarehe.dw_colli" Then
                                strOperator = "MIN"
                            End If
                            AccodadttPar(dttPar, "strSQLH", " " & strOperator & "(" & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")) & ") As " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_alias")) & ",")
                        End If
                    End If
                End If
            Next lngCiclo

            ' Builds a filter that drops groups whose measures are all zero. With fields f1 and f2
            ' it becomes " AND NOT (f1 = 0 AND f2 = 0 )". The first field finds the row equal to "
            ' AND NOT (" and adds no AND. Each later field adds "AND ". The closing parenthesis is
            ' added once at the end.
            If LeggidttPar(dttPar, "bEscludiValZero") = "-1" Then
                ' Always uses only the user-selected rows, whatever strAlimSolofsel says, and the
                ' field-name hook is not consulted here.
                dtrTmp = dsAggiorna.Tables("TABDIME").Select("xx_selez = 'S' AND tb_gruppo = 5") '''Seleziona solo i campi scelti dall'utente
                For lngCiclo = 0 To dtrTmp.Length - 1
                    ' Fields whose name contains "count" are left out of the zero test; if every
                    ' field is left out, the row stays empty and no parenthesis is added.
                    If InStr(1, CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")), "count") = 0 Then
                        If LeggidttPar(dttPar, "strSQLValoriZero") = "" Then
                            ScrividttPar(dttPar, "strSQLValoriZero", " AND NOT (")
                        End If
                        If LeggidttPar(dttPar, "strSQLValoriZero") = " AND NOT (" Then
                            AccodadttPar(dttPar, "strSQLValoriZero", CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")) & " = 0 ")
                        Else
                            AccodadttPar(dttPar, "strSQLValoriZero", "AND " & CLN__STD.NTSCStr(dtrTmp(lngCiclo)("tb_fieldname")) & " = 0 ")
                        End If
                    End If
                Next lngCiclo
                If LeggidttPar(dttPar, "strSQLValoriZero") <> "" Then
                    AccodadttPar(dttPar, "strSQLValoriZero", ")")
                End If
            End If

            ' Drill-down mode adds the key columns for the scenario so that a detail row can be
            ' traced back to its source record; each one ends with a comma, like the loop's
            ' columns.
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" And LeggidttPar(dttPar, "nTipoScenario") = "7" Then 'Top o CellDBlClick
                AccodadttPar(dttPar, "strSQLH", " priana.pa_numreg As numregcg, dwarehe.dw_rigaoff As rigaoff,")
            End If
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" And LeggidttPar(dttPar, "nTipoScenario") = "8" Then 'Top o CellDBlClick
                AccodadttPar(dttPar, "strSQLH", " prinot.pn_numreg As numregcg,")
            End If
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" And (LeggidttPar(dttPar, "nTipoScenario") = "5" Or LeggidttPar(dttPar, "nTipoScenario") = "10") Then 'Top o CellDBlClick
                AccodadttPar(dttPar, "strSQLH", " leads.le_codlead As cod_lead,")
            End If
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" And LeggidttPar(dttPar, "nTipoScenario") = "12" Then 'Top o CellDBlClick
                AccodadttPar(dttPar, "strSQLH", " priana2.pa2_numreg As numregcg, priana2.pa2_riga as riga, dwarehe.dw_rigaoff As rigaoff, priana2.pa2_mmtipork As tipo_record, priana2.pa2_idlavmano As idlavmano,")
            End If

            ' Inserts TOP 0 right after the SELECT keyword so the statement returns the column
            ' layout with no rows. Example: "SELECT Sum(x) As a," finds "select" at 1, which gives
            ' offset 0. The first 6 characters "SELECT" are kept, " TOP 0 " is inserted, and the
            ' rest " Sum(x) As a," follows.
            If LeggidttPar(dttPar, "bTop0") = "-1" Then 'Top o CellDBlClick
                ScrividttPar(dttPar, "strPosSelect", CLN__STD.NTSCStr(InStr(1, LCase(LeggidttPar(dttPar, "strSQLH")), "select")))
                ' If "select" is not found, InStr gives 0 and strSQLH is left unchanged.
                If CLN__STD.NTSCInt(LeggidttPar(dttPar, "strPosSelect")) <> 0 Then
                    ScrividttPar(dttPar, "strPosSelect", CLN__STD.NTSCStr(CLN__STD.NTSCInt(LeggidttPar(dttPar, "strPosSelect")) - 1))
                    ScrividttPar(dttPar, "strSQLH", Left(LeggidttPar(dttPar, "strSQLH"), CLN__STD.NTSCInt(LeggidttPar(dttPar, "strPosSelect")) + 6) & " TOP 0 " & Microsoft.VisualBasic.Right(LeggidttPar(dttPar, "strSQLH"), Len(LeggidttPar(dttPar, "strSQLH")) - (CLN__STD.NTSCInt(LeggidttPar(dttPar, "strPosSelect")) + 6)))
                End If
            End If
            ' Called once the column list, including drill-down keys and TOP 0, is complete and
            ' before FROM is written.
            RidefinisciQuerySelect(dttPar)

            ' The FROM start follows the scenario's join style: scenario 1 opens an INNER JOIN to
            ' the article part, 3, 7, 12 and 13 open a LEFT JOIN, the other listed scenarios add
            ' no join keyword, and unlisted scenarios get only " FROM ". For example, scenario 3
            ' gives " <strStringa> FROM <strSQLANAGRA> LEFT JOIN ".
            Select Case CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                Case 1
                    AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strStringa") & " FROM " & LeggidttPar(dttPar, "strSQLANAGRA") & " INNER JOIN ")
                Case 3, 7, 12, 13
                    AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strStringa") & " FROM " & LeggidttPar(dttPar, "strSQLANAGRA") & " LEFT JOIN ")
                Case 2, 4, 5, 8, 9, 10, 11, 14
                    AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strStringa") & " FROM " & LeggidttPar(dttPar, "strSQLANAGRA"))
                Case Else
                    AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strStringa") & " FROM ")
            End Select
            RidefinisciQueryFrom(dttPar)

            ' Only scenarios up to the threshold assemble their joins from the fragments below;
            ' the rest rely on strSQLFromScenario at the final assembly.
            If CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <= nTipoScenarioMaxCalcoloReale Then

                If Len(LeggidttPar(dttPar, "strSQLONARTICO")) <> 0 Then
                    ScrividttPar(dttPar, "strSQLANAGRA", " (" & LeggidttPar(dttPar, "strSQLANAGRA"))
                End If
                ' Scenarios that opened a join on the article part close it here on article code
                ' and company; scenarios outside both lists keep whatever strSQLFINE already
                ' holds.
                Select Case CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                    Case 1, 3, 7, 12, 13
                        ScrividttPar(dttPar, "strSQLFINE", " ON dwarehe.dw_codart = artico.ar_codart AND dwarehe.codditt = artico.codditt)")
                    Case 2, 4, 5, 8, 9, 10, 11, 14
                        ScrividttPar(dttPar, "strSQLFINE", "")
                End Select
                RidefinisciQueryOnArtico(dttPar)

                ' Each case writes the rest of the join chain for its scenario, with a closing
                ' parenthesis after each nested join. Unlisted scenarios leave it to
                ' RidefinisciQueryInnerLeftJoin.
                Select Case CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                    Case 1
                        ' Checks whether "anaext" appears in the text before the first " from " of
                        ' strSQLH, meaning a selected column uses it. The anaext join is added
                        ' only when that holds and bGestAnaextC converts to True. If " from " were
                        ' missing, Left takes no characters and the join is skipped.
                        If Not (LeggidttPar(dttPar, "bGestAnaextC") And Not (InStr(1, LCase(Microsoft.VisualBasic.Left(LeggidttPar(dttPar, "strSQLH"), InStr(1, LCase(LeggidttPar(dttPar, "strSQLH")), " from "))), "anaext") = 0)) Then
                            ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN anagra ON dwarehe.dw_conto = anagra.an_conto AND dwarehe.codditt = anagra.codditt) LEFT JOIN artroot ON artico.codditt = artroot.codditt AND artico.ar_codroot = artroot.arr_codroot")
                        Else
                            ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN anagra ON dwarehe.dw_conto = anagra.an_conto AND dwarehe.codditt = anagra.codditt) LEFT JOIN anaext ON anagra.an_conto = anaext.ax_conto AND anagra.codditt = anaext.codditt) LEFT JOIN artroot ON artico.codditt = artroot.codditt AND artico.ar_codroot = artroot.arr_codroot")
                        End If
                    Case 2
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN leads ON dwarehe.dw_conto = leads.le_codlead AND dwarehe.codditt = leads.codditt ")
                    Case 3
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN opportun ON dwarehe.dw_conto = opportun.op_codoppo AND dwarehe.codditt = opportun.codditt) INNER JOIN leads ON opportun.op_codlead = leads.le_codlead AND opportun.codditt = leads.codditt")
                    Case 4
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN cract ON dwarehe.dw_conto = cract.ca_codcrac AND dwarehe.codditt = cract.codditt) INNER JOIN leads ON cract.ca_codlead = leads.le_codlead AND cract.codditt = leads.codditt) LEFT JOIN opportun ON cract.codditt = opportun.codditt AND cract.ca_codoppo = opportun.op_codoppo")
                    Case 5
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN testoff ON dwarehe.dw_tipork = testoff.td_tipork AND dwarehe.dw_anno = testoff.td_anno AND dwarehe.dw_serie = testoff.td_serie AND dwarehe.dw_numdoc = testoff.td_numord AND dwarehe.dw_riga = testoff.td_vers AND dwarehe.codditt = testoff.codditt) INNER JOIN leads ON testoff.td_codlead = leads.le_codlead AND testoff.codditt = leads.codditt) LEFT JOIN opportun ON testoff.codditt = opportun.codditt AND testoff.td_codoppo = opportun.op_codoppo")
                    Case 7
                        ScrividttPar(dttPar, "strSQLFINE2", " LEFT JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto) LEFT JOIN commess ON dwarehe.codditt = commess.codditt AND dwarehe.dw_commeca = commess.co_comme)  LEFT JOIN priana ON dwarehe.codditt = priana.codditt AND dwarehe.dw_rigaoff = priana.pa_progr) ")
                    Case 8
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto) INNER JOIN prinot ON dwarehe.codditt = prinot.codditt AND dwarehe.dw_datmov = prinot.pn_datreg AND dwarehe.dw_numdoc = prinot.pn_numreg AND dwarehe.dw_riga = prinot.pn_riga)")
                    Case 9
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN attconscd ON dwarehe.codditt = attconscd.codditt AND dwarehe.dw_numdoc = attconscd.acd_codattc AND dwarehe.dw_riga = attconscd.acd_riga) INNER JOIN attconsc ON attconscd.codditt = attconsc.codditt AND attconscd.acd_codattc = attconsc.ac_codattc) INNER JOIN nnchiam ON attconsc.codditt = nnchiam.codditt AND attconsc.ac_codchia = nnchiam.op_codchia) INNER JOIN leads ON nnchiam.op_codlead = leads.le_codlead AND nnchiam.codditt = leads.codditt) LEFT JOIN artico ON nnchiam.op_codart = artico.ar_codart AND nnchiam.codditt = artico.codditt) LEFT JOIN artroot ON artico.codditt = artroot.codditt AND artico.ar_codroot = artroot.arr_codroot)")
                    Case 10
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN movoff ON dwarehe.dw_tipork = movoff.mo_tipork AND dwarehe.dw_anno = movoff.mo_anno AND dwarehe.dw_serie = movoff.mo_serie AND dwarehe.dw_numdoc = movoff.mo_numord AND dwarehe.dw_riga = movoff.mo_vers AND dwarehe.dw_rigaoff = movoff.mo_riga AND dwarehe.codditt = movoff.codditt) INNER JOIN testoff ON movoff.mo_tipork = testoff.td_tipork AND movoff.mo_anno = testoff.td_anno AND movoff.mo_serie = testoff.td_serie AND movoff.mo_numord = testoff.td_numord AND movoff.mo_vers = testoff.td_vers AND movoff.codditt = testoff.codditt) INNER JOIN artico ON movoff.mo_codart = artico.ar_codart AND movoff.codditt = artico.codditt) INNER JOIN leads ON testoff.td_codlead = leads.le_codlead AND testoff.codditt = leads.codditt) LEFT JOIN opportun ON testoff.codditt = opportun.codditt AND testoff.td_codoppo = opportun.op_codoppo) LEFT JOIN artroot ON artico.codditt = artroot.codditt AND artico.ar_codroot = artroot.arr_codroot) LEFT JOIN tabstag tabstag2 ON artico.ar_codstag = tabstag2.tb_codstag)")
                    Case 11
                        ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN scaden ON dwarehe.codditt = scaden.codditt AND dwarehe.dw_conto = scaden.sc_conto AND dwarehe.dw_annotco = scaden.sc_annpar AND dwarehe.dw_serie = scaden.sc_alfpar AND dwarehe.dw_numdoc = scaden.sc_numpar AND dwarehe.dw_riga = scaden.sc_numrata AND dwarehe.dw_integr = scaden.sc_integr) LEFT JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto)")
                    Case 12
                        ScrividttPar(dttPar, "strSQLFINE2", " LEFT JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto) LEFT JOIN commess ON dwarehe.codditt = commess.codditt AND dwarehe.dw_commeca = commess.co_comme)  LEFT JOIN priana2 ON dwarehe.codditt = priana2.codditt AND dwarehe.dw_idpriana2 = priana2.pa2_progr AND dwarehe.dw_idrigarg = priana2.pa2_rigarg)  LEFT JOIN priana2 priana2b ON priana2.codditt = priana2b.codditt AND priana2.pa2_progr = priana2b.pa2_progr AND priana2.pa2_idrigacontrop = priana2b.pa2_rigarg) ")
                    Case 13
                        ScrividttPar(dttPar, "strSQLFINE2", " LEFT JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto) LEFT JOIN commess ON dwarehe.codditt = commess.codditt AND dwarehe.dw_commeca = commess.co_comme)  LEFT JOIN priana2 ON dwarehe.codditt = priana2.codditt AND dwarehe.dw_idpriana2 = priana2.pa2_progr AND dwarehe.dw_idrigarg = priana2.pa2_rigarg)  LEFT JOIN priana2 priana2b ON priana2.codditt = priana2b.codditt AND priana2.pa2_progr = priana2b.pa2_progr AND priana2.pa2_idrigacontrop = priana2b.pa2_rigarg)  LEFT JOIN lavmano ON priana2.codditt = lavmano.codditt AND priana2.pa2_idlavmano = lavmano.lcm_progr)  LEFT JOIN commess commess2 ON lavmano.codditt = commess2.codditt AND lavmano.lcm_commeca = commess2.co_comme) ")
                    Case 14
                        ScrividttPar(dttPar, "strSQLFINE2", " LEFT JOIN scaden ON dwarehe.codditt = scaden.codditt AND dwarehe.dw_conto = scaden.sc_conto AND dwarehe.dw_annotco = scaden.sc_annpar AND dwarehe.dw_serie = scaden.sc_alfpar AND dwarehe.dw_numdoc = scaden.sc_numpar AND dwarehe.dw_riga = scaden.sc_numrata AND dwarehe.dw_integr = scaden.sc_integr) LEFT JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto) LEFT JOIN scadenec ON dwarehe.codditt = scadenec.codditt AND dwarehe.dw_coddest2 = scadenec.sc_progr)")
                    Case Else
                        RidefinisciQueryInnerLeftJoin(dttPar)
                End Select

                ' A non-empty ON text for the account part needs one more closing parenthesis,
                ' which goes at the end of the join chain before that text.
                If Len(LeggidttPar(dttPar, "strSQLONANAGRA")) <> 0 Then
                    AccodadttPar(dttPar, "strSQLFINE2", ")")
                End If
                RidefinisciQueryBeforeComponiSelectFrom(dttPar)
            End If

            ' This runs after the start of the FROM (strSQLANAGRA) is copied and before the join
            ' pieces are appended, so only what it writes into the join pieces ends up in the query.
            QueryGenericaWhere(dsAggiorna, dttPar)
            ' Final FROM: for scenarios up to the threshold the fragments are joined in the fixed
            ' order article part, its ON text, strSQLFINE, the join chain and the account ON text;
            ' for higher scenarios strSQLFromScenario is used as it stands.
            If CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <= nTipoScenarioMaxCalcoloReale Then
                AccodadttPar(dttPar, "strSQLH", LeggidttPar(dttPar, "strSQLARTICO") & LeggidttPar(dttPar, "strSQLONARTICO") & LeggidttPar(dttPar, "strSQLFINE") & LeggidttPar(dttPar, "strSQLFINE2") & LeggidttPar(dttPar, "strSQLONANAGRA"))
            Else
                AccodadttPar(dttPar, "strSQLH", LeggidttPar(dttPar, "strSQLFromScenario"))
            End If
            ' The scenario number is appended as read from dttPar, so it must already be plain
            ' numeric text.
            AccodadttPar(dttPar, "strSQLH", " WHERE dw_scenario = " & LeggidttPar(dttPar, "nTipoScenario"))
            If LeggidttPar(dttPar, "strAlimMultid") = "N" Then
                ' With strAlimMultid "N" the rows are limited to the current company from
                ' strDitta; any other value leaves every company in.
                AccodadttPar(dttPar, "strSQLH", " AND dwarehe.codditt = " & CLN__STD.CStrSQL(LeggidttPar(dttPar, "strDitta")))
            End If
            ' This text follows the WHERE condition directly, so it has to begin with its own
            ' connector such as AND.
            If LeggidttPar(dttPar, "strAlimSelwherem") <> "" Then
                AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strAlimSelwherem"))
            End If
            If LeggidttPar(dttPar, "bEscludiValZero") = "-1" Then
                AccodadttPar(dttPar, "strSQLH", " " & LeggidttPar(dttPar, "strSQLValoriZero"))
            End If
            ' Same test as the scenario 1 join: when a selected column uses anaext, only anaext
            ' rows with ax_coddest = 0 are kept.
            If LeggidttPar(dttPar, "bGestAnaextC") And Not (InStr(1, LCase(Microsoft.VisualBasic.Left(LeggidttPar(dttPar, "strSQLH"), InStr(1, LCase(LeggidttPar(dttPar, "strSQLH")), " from "))), "anaext") = 0) Then
                AccodadttPar(dttPar, "strSQLH", " AND anaext.ax_coddest = 0")
            End If
            RidefinisciQueryWhere(dttPar)

            ' Drops the last two characters, the separator after the last item; e.g. "a, b, "
            ' becomes "a, b". Both rows must hold at least two characters by now, or Left raises
            ' an error that the Catch rethrows.
            ScrividttPar(dttPar, "strStringaGroupby", Microsoft.VisualBasic.Left(LeggidttPar(dttPar, "strStringaGroupby"), Len(LeggidttPar(dttPar, "strStringaGroupby")) - 2))
            ScrividttPar(dttPar, "strStringaOrderby", Microsoft.VisualBasic.Left(LeggidttPar(dttPar, "strStringaOrderby"), Len(LeggidttPar(dttPar, "strStringaOrderby")) - 2)) '''Toglie l'ultima virgola
            RidefinisciQueryWhereGroupbyHavingOrderby(dttPar)
            ' strWHERE2 ends the WHERE part and GROUP BY follows directly; the GROUP BY list is
            ' the trimmed strStringaGroupby.
            AccodadttPar(dttPar, "strSQLH", LeggidttPar(dttPar, "strWHERE2") & " GROUP BY " & LeggidttPar(dttPar, "strStringaGroupby"))
            RidefinisciQueryGroupBy(dttPar)

            ' HAVING is appended only when conditions were added after the bare " HAVING "
            ' keyword; an empty row appends nothing.
            If Not LeggidttPar(dttPar, "strStringaHaving") = " HAVING " Then AccodadttPar(dttPar, "strSQLH", LeggidttPar(dttPar, "strStringaHaving"))
            RidefinisciQueryHaving(dttPar)

            Dim dtbTmp As New DataTable, blnOrder As Boolean
            'bisogna controllare la tabella TABSCEN, campo tb_order se non è vuoto allora il campo strStringaOrderby è forzato da dove c'è scritta la SQL per estrarre i dati
            If ValCodiceDb(LeggidttPar(dttPar, "nTipoScenario"), oApp.Ditta, "TABSCEN", "N", "", dtbTmp, "", "", "") Then
                If Not dtbTmp Is Nothing Then
                    ' AndAlso guards the read of Rows(0), so a lookup that returns no rows simply
                    ' falls back to strStringaOrderby.
                    blnOrder = dtbTmp.Rows.Count > 0 AndAlso (Not CLN__STD.NTSCStr(dtbTmp.Rows(0)("tb_order")).Trim = "")
                Else
                    blnOrder = False
                End If
            Else
                blnOrder = False
            End If
            ' A non-blank tb_order replaces the built ordering entirely, and
            ' RidefinisciQueryOrderBy is then not called.
            If blnOrder Then
                AccodadttPar(dttPar, "strSQLH", " ORDER BY " & CLN__STD.NTSCStr(dtbTmp.Rows(0)("tb_order")).Trim)
            Else
                AccodadttPar(dttPar, "strSQLH", " ORDER BY " & LeggidttPar(dttPar, "strStringaOrderby"))
                RidefinisciQueryOrderBy(dttPar)
            End If

            ' In drill-down mode the finished statement is handed over in strSQLV and strSQLH is
            ' cleared, so nothing is run here; otherwise it is run on the company database into
            ' dsDwarehe as table "DWAREHE".
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" Then
                ScrividttPar(dttPar, "strSQLV", LeggidttPar(dttPar, "strSQLH"))
                ScrividttPar(dttPar, "strSQLH", "")
            Else
                dsDwarehe = OpenRecordset(LeggidttPar(dttPar, "strSQLH"), CLE__APP.DBTIPO.DBAZIENDA, "DWAREHE", Nothing, Nothing)
            End If

            ' Reached only after every step above succeeded.
            CreaQuery = True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, NomeFunzione, oApp.InfoError, "", False))
        End Try
    End Function
End Class
