Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD.DMOD

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Builds the pieces of one analysis query from the dimension rows in TABDIME and stores them
    ''' in dttPar: the column list (strStringa), the group-by list (strStringaGroupby), the order-by
    ''' list (strStringaOrderby), and two join chains (strSQLANAGRA/strSQLONANAGRA and
    ''' strSQLARTICO/strSQLONARTICO). It reads nTipoScenario, bCellDblClick, strDitta, lCoddwim,
    ''' bGestJoinMov, bGestJoinMov2, bGestAnaextC and bCractOpp from dttPar. It returns True when at
    ''' least one column was produced and False otherwise.
    ''' </summary>
    Public Overridable Function QueryGenerica(ByVal dsAggiorna As DataSet, ByRef dttPar As DataTable) As Boolean
        ' Local to this call, so it starts False each time the method runs. It is tested and set
        ' only in the Lotto and Lotto_alfanum join block, and it has no effect on the column,
        ' group-by or order-by text those two dimensions add.
        Dim bGestLotto As Boolean
        ' Plays the same role for the anagca join shared by contoca, descr2contoca and
        ' grupporiclcosti. Because it is a local, it is forgotten between calls, unlike bCractOpp,
        ' which lives in dttPar and so outlasts the call.
        Dim bContoD As Boolean
        ' Holds the TABDIME rows chosen for this scenario, already sorted by xx_order and then
        ' tb_coddimd. The loop visits them in that order, which decides where each column,
        ' group-by item, order-by item and join lands in the strings built here.
        Dim rr() As DataRow
        ' Refilled for each combo dimension with the DWSELECT rows for the current company, model
        ' and dimension. Only its first element is read, both for ds_valcombo and for the row
        ' handed to StringaNumerica.
        Dim rrDwselect() As DataRow
        Dim i As Integer
        ' Passed to GestError in the Catch block as the function name; this method gives it no
        ' other value.
        Dim strThisFunction As String = ""
        ' Points to the TABDIME row of the current loop pass. Every alias test below reads
        ' tb_alias from it, so one row can trigger its column branch and also any number of join
        ' blocks whose alias matches.
        Dim rTabdime As DataRow
        ' sTmpTipod, sTmpTipoCA and sTmpTipoc each hold tb_tipo for one display branch: 'E', 'F'
        ' and the fallback. Those branches compare it with 'S', 'D', 'N' and 'Q' without the Trim
        ' used on ds_valcombo and tb_flcombo. A tb_tipo that matches none of the four adds no
        ' column, but the branch still adds its group-by and order-by.
        Dim sTmpTipod As String
        Dim sTmpTipoCA As String
        Dim sTmpTipoc As String

        ' Cleared before the Try, so the anagca guard starts off on every call before any
        ' dimension row is read.
        bContoD = False
        ' Everything from the row selection to the final trims runs inside this Try. Any
        ' exception, including one raised inside the helper calls, reaches the single Catch at the
        ' end.
        Try


            ' bCellDblClick is compared as text with '-1'. Any other stored value sends the call
            ' to the Else branch, which keeps only the marked rows.
            If LeggidttPar(dttPar, "bCellDblClick") = "-1" Then
                ' With bCellDblClick = '-1', every dimension of the scenario is taken, whether
                ' marked or not. Otherwise only rows with xx_selez = 'S' are taken. Rows with
                ' tb_gruppo 5 never take part. Sorting by xx_order, then tb_coddimd, fixes the
                ' order of the columns, of the group-by and order-by lists, and of the joins.
                ' nTipoScenario goes into the filter unquoted, so it has to be numeric; any other
                ' text makes Select throw, which ends in the NTSException below.
                rr = dsAggiorna.Tables("TABDIME").Select("tb_scenario = " & LeggidttPar(dttPar, "nTipoScenario") & " AND tb_gruppo <> 5", "xx_order, tb_coddimd")
            Else
                ' Both filters share the scenario and tb_gruppo conditions and the sort. This one
                ' adds xx_selez = 'S', so an unmarked dimension contributes no column and no join,
                ' and RidefinisciQuery_ is not called for it either.
                rr = dsAggiorna.Tables("TABDIME").Select("xx_selez = 'S' AND tb_scenario = " & LeggidttPar(dttPar, "nTipoScenario") & " AND tb_gruppo <> 5", "xx_order, tb_coddimd")
            End If


            ' With no matching row, the whole builder is skipped. strSQLANAGRA and strSQLARTICO
            ' are not started here, the per-row hook does not run, and control goes straight to
            ' RidefinisciQueryAggiungiJoin and the empty-column check.
            If rr.Length > 0 Then
                ' Starts the FROM text for the chosen scenario. The prepend pattern further down
                ' relies on ScrividttPar replacing the stored value, while AccodadttPar appends to
                ' it. So strSQLANAGRA and strSQLARTICO are reset here for the listed scenarios.
                ' strSQLONANAGRA and strSQLONARTICO are only appended to during the loop, so any
                ' text they hold on entry stays in front of the joins added in this call.
                Select Case CLN__STD.NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))

                    Case 1
                        ' The number of '(' in front of dwarehe is fixed per scenario. It must
                        ' equal the number of ')' that close the scenario's own fixed joins; the
                        ' dimension joins below add their own pairs on top of it. Changing a
                        ' scenario's fixed joins means changing this count. Only scenarios 1, 3,
                        ' 7, 12 and 13 also start the separate artico chain in strSQLARTICO.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((dwarehe ")
                        ' The artico chain starts with no '(' at all. Each article join below
                        ' prepends one. For example, two article dimensions in scenario 1 leave
                        ' strSQLARTICO as ' (  (  artico ', matched by two joins in strSQLONARTICO
                        ' that each end in ')'.
                        ScrividttPar(dttPar, "strSQLARTICO", " artico ")

                    Case 2
                        ' Scenario 2 begins the chain with a bare dwarehe and no '(' of its own.
                        ' Every '(' it ends up with comes from a join added later in this call.
                        ScrividttPar(dttPar, "strSQLANAGRA", "dwarehe ")

                    Case 3
                        ' Scenario 3 starts exactly like scenario 1: two '(' before dwarehe and
                        ' its own artico chain.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((dwarehe ")
                        ScrividttPar(dttPar, "strSQLARTICO", " artico ")

                    Case 4, 5
                        ' Scenarios 4 and 5 share one start with two '(' and, unlike 1 and 3, no
                        ' artico chain. Their article dimensions still prepend to strSQLARTICO, so
                        ' those joins build on whatever that key held on entry.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((dwarehe ")

                    Case 7
                        ' Scenario 7 uses four '(' and, like 1, 3, 12 and 13, opens the artico
                        ' chain.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((((dwarehe ")
                        ScrividttPar(dttPar, "strSQLARTICO", " artico ")

                    Case 8
                        ' Scenario 8 has two '(' and no artico chain, so its article dimensions
                        ' also build on whatever strSQLARTICO held on entry.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((dwarehe ")

                    Case 9
                        ' Scenarios 9 and 10 take six and seven '(' and start no artico chain.
                        ' This is why most of their article lookups are routed onto the anagra
                        ' chain in the join blocks below.
                        ScrividttPar(dttPar, "strSQLANAGRA", "((((((dwarehe ")

                    Case 10
                        ScrividttPar(dttPar, "strSQLANAGRA", "(((((((dwarehe ")

                    Case 11
                        ScrividttPar(dttPar, "strSQLANAGRA", "((dwarehe ")

                    Case 12
                        ' Scenario 12 takes five '(' and, together with 13, is one of the two
                        ' scenarios whose mastroca dimension adds a double join further down.
                        ScrividttPar(dttPar, "strSQLANAGRA", "(((((dwarehe ")
                        ScrividttPar(dttPar, "strSQLARTICO", " artico ")

                    Case 13
                        ScrividttPar(dttPar, "strSQLANAGRA", "(((((((dwarehe ")
                        ScrividttPar(dttPar, "strSQLARTICO", " artico ")

                    Case 14
                        ' Scenario 14 takes three '(' and, like 11, has its own handling in the
                        ' document, partita, protocol, reason, payment, agent, bank and subtype
                        ' blocks below.
                        ScrividttPar(dttPar, "strSQLANAGRA", "(((dwarehe ")

                    ' Here neither strSQLANAGRA nor strSQLARTICO is written directly. The anagra
                    ' chain starts from whatever RidefinisciQueryGenericaInizioFrom leaves in
                    ' dttPar, and every dimension join prepends its '(' to that.
                    Case Else
                        ' Scenario 6, and any number not listed above, gets its FROM start from
                        ' RidefinisciQueryGenericaInizioFrom.
                        RidefinisciQueryGenericaInizioFrom(dttPar)
                End Select
                ' Each pass handles one dimension completely before moving on: its column, then
                ' every join block, then the RidefinisciQuery_ hook. Joins are appended while
                ' their '(' is prepended, so a later row ends up further right in strSQLONANAGRA
                ' and further left in strSQLANAGRA. For example, rows Zona then Categoria give ' (
                ' ( ' in front of the start, and the tabzone join followed by the tabcate join.
                For i = 0 To rr.Length - 1
                    ' rr(i) and rTabdime are the same row; StringaNumerica further down is handed
                    ' rr(i) directly.
                    rTabdime = rr(i)
                    ' The aliases are compared with exact case here and in the join blocks down to
                    ' Stagione_art. The opportunity, activity, offer and cost-centre blocks after
                    ' that lower-case tb_alias first. One row may match one column branch here and
                    ' any number of join blocks below.
                    If NTSCStr(rTabdime!tb_alias) = "ID_documento" Then
                        ' Only the scenarios listed here produce an ID_documento column. For any
                        ' other scenario the row adds no column, no group-by and no order-by,
                        ' though the join blocks below still run for it.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 1, 7, 12
                                ' This builds one text key per document by concatenation. CAST to
                                ' char(n) pads on the right to a fixed width. For example, after
                                ' dw_tipork, dw_anno 2023, dw_serie 'B' and dw_numdoc 15 give
                                ' '2023B15' followed by seven spaces, so the year and number
                                ' always take 4 and 9 characters. With '+' under SQL Server
                                ' defaults, a NULL in any part makes the whole key NULL. The same
                                ' expression, without the alias, goes to group-by and order-by, so
                                ' the three calls have to change together.
                                AccodadttPar(dttPar, "strStringa", "( dw_tipork + cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                ' Only the group-by and order-by fragments go through
                                ' TestEsistenza, with 'GB' or 'OB'; the column fragment is
                                ' appended as it is. The text that reaches each list is exactly
                                ' what TestEsistenza returns for that fragment.
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( dw_tipork + cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( dw_tipork + cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                            Case 5
                                ' Scenario 5 adds the row number, padded to nine characters, after
                                ' the document part. For example, dw_anno 2023, dw_serie 'A',
                                ' dw_numdoc 15 and dw_riga 3 give '2023A15' plus seven spaces,
                                ' then '3' plus eight spaces, so each row of a document gets its
                                ' own key. Unlike scenarios 1, 7 and 12, no dw_tipork is put in
                                ' front.
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_riga as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_riga as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_riga as char(9))) , "))
                            Case 8
                                ' Scenario 8 keys a document by year, series and number only, with
                                ' no dw_tipork. For example, 2023, 'B' and 15 give '2023B15'
                                ' followed by seven spaces. Two documents of different types that
                                ' share year, series and number therefore get the same key and
                                ' fall into one group.
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                            Case 11
                                ' Scenario 11 keys a document by sc_alfdoc and the padded number
                                ' only, without a year. For example, sc_alfdoc 'A' with sc_numdoc
                                ' 42 gives 'A42' followed by seven spaces.
                                AccodadttPar(dttPar, "strStringa", "( sc_alfdoc + cast(sc_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( sc_alfdoc + cast(sc_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( sc_alfdoc + cast(sc_numdoc as char(9))) , "))
                            Case 14
                                ' Scenario 14 uses the same expression as scenario 11, but
                                ' qualifies both columns with scaden.
                                AccodadttPar(dttPar, "strStringa", "( scaden.sc_alfdoc + cast(scaden.sc_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( scaden.sc_alfdoc + cast(scaden.sc_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( scaden.sc_alfdoc + cast(scaden.sc_numdoc as char(9))) , "))
                        End Select
                    ElseIf NTSCStr(rTabdime!tb_alias) = "ID_partita" Then
                        ' Scenario 8 builds the key from pn_annpar, pn_alfpar and pn_numpar.
                        ' Scenarios 11 and 14 build it from dw_annotco, dw_serie and dw_numdoc.
                        ' Any other scenario adds nothing for ID_partita.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 8
                                ' Scenario 8 builds the partita key from pn_annpar, pn_alfpar and
                                ' pn_numpar. For example, 2022, 'X' and 7 give '2022X7' followed
                                ' by eight spaces.
                                AccodadttPar(dttPar, "strStringa", "( cast(pn_annpar as char(4)) + pn_alfpar + cast(pn_numpar as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(pn_annpar as char(4)) + pn_alfpar + cast(pn_numpar as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(pn_annpar as char(4)) + pn_alfpar + cast(pn_numpar as char(9))) , "))
                            Case 11
                                ' Scenarios 11 and 14 produce the same text here, with dw_annotco
                                ' in the year position instead of dw_anno. For example, 2021, 'A'
                                ' and 5 give '2021A5' followed by eight spaces.
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                            Case 14
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_annotco as char(4)) + dw_serie + cast(dw_numdoc as char(9))) , "))
                        End Select
                    ElseIf NTSCStr(rTabdime!tb_alias) = "ID_protoc" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 8
                                ' pn_nregiva is cast to char(3). A register number above 999 would
                                ' show as '*', as for any int cast to a char too short for it.
                                AccodadttPar(dttPar, "strStringa", "( cast(pn_nregiva as char(3)) + pn_alfpro + cast(pn_numpro as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(pn_nregiva as char(3)) + pn_alfpro + cast(pn_numpro as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(pn_nregiva as char(3)) + pn_alfpro + cast(pn_numpro as char(9))) , "))
                            Case 11
                                ' Scenario 11 keys the protocol by sc_alfpro and sc_numprot alone;
                                ' scenario 8 above also puts the three-character register number
                                ' in front. For example, 'P' with 120 gives 'P120' followed by six
                                ' spaces.
                                AccodadttPar(dttPar, "strStringa", "( sc_alfpro + cast(sc_numprot as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( sc_alfpro + cast(sc_numprot as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( sc_alfpro + cast(sc_numprot as char(9))) , "))
                            Case 14
                                AccodadttPar(dttPar, "strStringa", "( scaden.sc_alfpro + cast(scaden.sc_numprot as char(9))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( scaden.sc_alfpro + cast(scaden.sc_numprot as char(9))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( scaden.sc_alfpro + cast(scaden.sc_numprot as char(9))) , "))
                        End Select
                    ElseIf NTSCStr(rTabdime!tb_alias) = "ID_riga_off" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 10 'selezione righe offerte
                                ' Offer rows are keyed by year, series, number and dw_rigaoff. The
                                ' row part has five characters, so a dw_rigaoff of 42 adds '42'
                                ' followed by three spaces.
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_rigaoff as char(5))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_rigaoff as char(5))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9)) + cast(dw_rigaoff as char(5))) , "))
                        End Select
                    ElseIf NTSCStr(rTabdime!tb_alias) = "ID_off" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 5, 10 'preventivi
                                ' dw_riga is cast to char(3) here, but to char(9) for scenario 5
                                ' in ID_documento. When an int does not fit its char length, SQL
                                ' Server returns '*' instead of the digits. For example, a row
                                ' number of 1000 in char(3) shows as '*', so such rows of one
                                ' document end up with the same key.
                                AccodadttPar(dttPar, "strStringa", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))+ cast(dw_riga as char(3))) as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))+ cast(dw_riga as char(3))) , "))
                                AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", "( cast(dw_anno as char(4)) + dw_serie + cast(dw_numdoc as char(9))+ cast(dw_riga as char(3))) , "))
                        End Select
                    ElseIf NTSCStr(rTabdime!tb_alias) = "Lotto_alfanum" Then

                        ' In SQL Server, CAST to CHAR without a length means char(30), so the lot
                        ' code is padded to 30 characters before ' - '. For example, lot 'L7' with
                        ' description 'Red' shows 'L7', then 28 spaces, then ' - Red'. A NULL lot
                        ' shows '***'. A lot without a description shows the code, ' - ' and
                        ' '***'. Both columns go to group-by because both appear in the
                        ' expression.
                        AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldname) & " IS NULL THEN '***' ELSE CAST(" & NTSCStr(rTabdime!tb_fieldname) & " AS CHAR) + ' - ' + ISNULL(" & NTSCStr(rTabdime!tb_fieldnamd) & ", '***')  END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                        ' The group-by receives the code and the description as two separate
                        ' fragments, each passed to TestEsistenza on its own.
                        AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldname) & " , "))
                        AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                        ' The order-by passes code and description to TestEsistenza as one
                        ' fragment, so rows sort by the lot code first and then by its
                        ' description.
                        AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldname) & " , " & NTSCStr(rTabdime!tb_fieldnamd) & " , "))

                    Else
                        ' Every branch below gets tb_fieldname in the group-by, including combos
                        ' that display only tb_fieldnamd.
                        AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldname) & " , "))
                        ' tb_flcombo is trimmed before the test, so 'N' with trailing padding
                        ' still counts as 'N'. Every other value goes to the DWSELECT lookup in
                        ' the Else branch.
                        If Trim(NTSCStr(rTabdime!tb_flcombo)) = "N" Then
                            ' These three anaext columns get a CASE expression from
                            ' ComponiCaseAnaext. It comes back in strTmpAnaext and is passed on
                            ' unchanged, so like every column fragment it has to end in ' , ' for
                            ' the final trim. The order-by still uses the raw tb_fieldname.
                            If NTSCStr(rTabdime!tb_fieldname) = "anaext.ax_combo1" Or NTSCStr(rTabdime!tb_fieldname) = "anaext.ax_combo2" Or NTSCStr(rTabdime!tb_fieldname) = "anaext.ax_combo3" Then
                                'Gestisco la combo con i case
                                ComponiCaseAnaext(dttPar, NTSCStr(rTabdime!tb_fieldname), NTSCStr(rTabdime!tb_alias))
                                AccodadttPar(dttPar, "strStringa", LeggidttPar(dttPar, "strTmpAnaext"))
                            Else
                                ' A plain column is the field, ' as ', the alias and the
                                ' separator. For example, tb_fieldname 'artico.ar_codart' with
                                ' alias 'Articolo' gives 'artico.ar_codart as Articolo , '. The
                                ' alias is placed without brackets or quotes, so it has to be a
                                ' valid SQL identifier as it stands.
                                AccodadttPar(dttPar, "strStringa", NTSCStr(rTabdime!tb_fieldname) & " as " & NTSCStr(rTabdime!tb_alias) & " , ")
                            End If
                            ' With tb_flcombo 'N', the raw code or the anaext CASE is shown, and
                            ' the order-by uses the raw code.
                            AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldname) & " , "))
                        Else
                            ' check sulla visualizzazione tipo della combo
                            rrDwselect = dsAggiorna.Tables("DWSELECT").Select("codditt = " & CStrSQL(LeggidttPar(dttPar, "strDitta")) & " AND ds_coddwim = " & LeggidttPar(dttPar, "lCoddwim") & " AND ds_coddimd = " & NTSCStr(rTabdime!tb_coddimd))
                            ' Without a DWSELECT row for this company, model and dimension, the
                            ' dimension gets no column and no order-by, only the tb_fieldname
                            ' group-by added above. strDitta is quoted through CStrSQL, while
                            ' lCoddwim and tb_coddimd are placed unquoted, so both must be
                            ' numeric. When several rows match, only the first is read.
                            If rrDwselect.Length > 0 Then
                                ' ds_valcombo chooses how a combo dimension is shown. 'C' shows
                                ' the code only, 'D' the description only, 'E' code - description
                                ' and 'F' description - code. Any other value also shows
                                ' description - code, but orders by the description alone. Only
                                ' 'C' leaves tb_fieldnamd out of the group-by.
                                If Trim(NTSCStr(rrDwselect(0)!ds_valcombo)) = "C" Then
                                    ' The 'C' branch needs no group-by of its own, because the
                                    ' code was already put there before the branches. It shows the
                                    ' raw code and sorts by it.
                                    AccodadttPar(dttPar, "strStringa", NTSCStr(rTabdime!tb_fieldname) & " as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                    AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldname) & " , "))
                                ElseIf Trim(NTSCStr(rrDwselect(0)!ds_valcombo)) = "D" Then
                                    ' The column shows the description, yet the group-by holds
                                    ' both the code and the description. Two codes that share one
                                    ' description therefore stay two result rows with the same
                                    ' visible text.
                                    AccodadttPar(dttPar, "strStringa", NTSCStr(rTabdime!tb_fieldnamd) & " as " & NTSCStr(rTabdime!tb_alias) & " , ")
                                    AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                    AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                ElseIf Trim(NTSCStr(rrDwselect(0)!ds_valcombo)) = "E" Then
                                    sTmpTipod = NTSCStr(rTabdime!tb_tipo)
                                    Select Case sTmpTipod
                                        Case "S", "D"
                                            ' The code comes first, then the description. The NULL
                                            ' test is on the description, which is NULL whenever
                                            ' the LEFT JOIN finds no match, so a code with no
                                            ' lookup row shows '***' and not its code. CAST ... AS
                                            ' CHAR pads the code to 30 characters before ' - '.
                                            ' Numeric types N and Q get their text from
                                            ' StringaNumerica. Any other tb_tipo adds no column
                                            ' but still gets the group-by and order-by below.
                                            AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldnamd) & " IS NULL THEN '***' ELSE CAST(" & NTSCStr(rTabdime!tb_fieldname) & " AS CHAR) + ' - ' + " & NTSCStr(rTabdime!tb_fieldnamd) & "  END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                                        ' For numeric types this branch appends no column of its
                                        ' own. The 'E' column then comes only from what
                                        ' StringaNumerica writes into dttPar, given the TABDIME
                                        ' row and the first DWSELECT row.
                                        Case "N", "Q"
                                            StringaNumerica(dttPar, rr(i), rrDwselect(0))
                                    End Select
                                    ' The group-by gets only the description here, on top of the
                                    ' code added before the branches. The order-by sorts by code,
                                    ' then description.
                                    AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                    ' Code and description go to TestEsistenza as one fragment.
                                    ' For example, fields a.cod and a.des give 'a.cod , a.des , '.
                                    AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldname) & " , " & NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                ElseIf Trim(NTSCStr(rrDwselect(0)!ds_valcombo)) = "F" Then
                                    ' 'F' puts the description first. For example, description
                                    ' 'Red' with code 'L7' of type S gives 'Red - L7' followed by
                                    ' 28 spaces, because the code is cast to CHAR and so padded to
                                    ' 30 characters at its end.
                                    sTmpTipoCA = NTSCStr(rTabdime!tb_tipo)
                                    Select Case sTmpTipoCA
                                        Case "S", "D"
                                            AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldnamd) & " IS NULL THEN '***' ELSE " & NTSCStr(rTabdime!tb_fieldnamd) & " + ' - ' + CAST(" & NTSCStr(rTabdime!tb_fieldname) & " AS CHAR) END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                                        Case "N", "Q"
                                            ' STR without a length gives a 10-character,
                                            ' right-aligned number with no decimals, rounded. For
                                            ' example, 12.7 becomes '        13', and LTRIM/RTRIM
                                            ' then leave '13'. A value that needs more than 10
                                            ' characters comes out as ten '*'. The number follows
                                            ' the description, as in 'desc - 13'.
                                            AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldnamd) & " IS NULL THEN '***' ELSE " & NTSCStr(rTabdime!tb_fieldnamd) & " + ' - ' + LTRIM(RTRIM(STR(" & NTSCStr(rTabdime!tb_fieldname) & "))) END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                                    End Select
                                    ' As in 'E', only the description is added to the group-by
                                    ' here, since the code is already there.
                                    AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                    ' Sorting by description first and then by code keeps rows
                                    ' with equal descriptions in code order.
                                    AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldnamd) & " , " & NTSCStr(rTabdime!tb_fieldname) & " , "))
                                Else
                                    ' Any ds_valcombo other than C, D, E and F lands here. For
                                    ' both S/D and N/Q types, the column text is the same as in
                                    ' 'F'.
                                    sTmpTipoc = NTSCStr(rTabdime!tb_tipo)
                                    Select Case sTmpTipoc
                                        Case "S", "D"
                                            AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldnamd) & " IS NULL THEN '***' ELSE " & NTSCStr(rTabdime!tb_fieldnamd) & " + ' - ' + CAST(" & NTSCStr(rTabdime!tb_fieldname) & " AS CHAR) END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                                        Case "N", "Q"
                                            AccodadttPar(dttPar, "strStringa", " CASE WHEN " & NTSCStr(rTabdime!tb_fieldnamd) & " IS NULL THEN '***' ELSE " & NTSCStr(rTabdime!tb_fieldnamd) & " + ' - ' + LTRIM(RTRIM(STR(" & NTSCStr(rTabdime!tb_fieldname) & "))) END AS " & NTSCStr(rTabdime!tb_alias) & " , ")
                                    End Select
                                    AccodadttPar(dttPar, "strStringaGroupby", TestEsistenza(dttPar, "GB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                    ' Unlike 'F', this branch orders by the description alone.
                                    AccodadttPar(dttPar, "strStringaOrderby", TestEsistenza(dttPar, "OB", NTSCStr(rTabdime!tb_fieldnamd) & " , "))
                                End If
                            End If
                        End If
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Zona" Then
                        ' Every dimension join follows one pattern. One ' ( ' goes in front of
                        ' strSQLANAGRA, and one LEFT JOIN ending in ')' goes to strSQLONANAGRA, so
                        ' the two strings stay balanced together. A join added without its '(', or
                        ' with a second ')', breaks the whole FROM clause. Zona, Categoria and
                        ' Canale read anagra in scenarios 1, 7, 8, 11, 12, 13 and 14, and read
                        ' leads in scenarios 2, 3, 4, 5, 9 and 10.
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 1, 7, 8, 11, 12, 13, 14
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabzone ON anagra.an_zona = tabzone.tb_codzone AND anagra.codditt = tabzone.codditt)")
                            Case 2, 3, 4, 5, 9, 10
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabzone ON leads.le_zona = tabzone.tb_codzone AND leads.codditt = tabzone.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Categoria" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 1, 7, 8, 11, 12, 13, 14
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcate ON anagra.an_categ = tabcate.tb_codcate AND anagra.codditt = tabcate.codditt)")
                            Case 2, 3, 4, 5, 9, 10
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcate ON leads.le_categ = tabcate.tb_codcate AND leads.codditt = tabcate.codditt)")
                        End Select
                    End If
                    ' Mastro_cont reads anagra in every scenario and matches tabmast on an_codmast
                    ' and an_codpcon, with no codditt condition. Mastro_conto further down appends
                    ' the very same join, so both together would put tabmast twice in one FROM.
                    If NTSCStr(rTabdime!tb_alias) = "Mastro_cont" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmast ON anagra.an_codmast = tabmast.tb_codmast AND anagra.an_codpcon = tabmast.tb_codpcon)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Canale" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 1, 7, 8, 11, 12, 13, 14
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcana ON anagra.an_codcana = tabcana.tb_codcana AND anagra.codditt = tabcana.codditt)")
                            Case 2, 3, 4, 5, 9, 10
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcana ON leads.le_codcana = tabcana.tb_codcana AND leads.codditt = tabcana.codditt)")
                        End Select
                    End If
                    ' Provvigioni_cli and Sconti_cli read anagra in every scenario, without the
                    ' anagra/leads split used for Zona.
                    If NTSCStr(rTabdime!tb_alias) = "Provvigioni_cli" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcpcl ON anagra.an_claprov = tabcpcl.tb_codcpcl AND anagra.codditt = tabcpcl.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Sconti_cli" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcscl ON anagra.an_clascon = tabcscl.tb_codcscl AND anagra.codditt = tabcscl.codditt)")
                    End If
                    ' Classe_Sc_L uses the same bare name tabcscl as Sconti_cli, reading leads
                    ' instead of anagra, so only one of the two can be joined in a query.
                    If NTSCStr(rTabdime!tb_alias) = "Classe_Sc_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcscl ON leads.le_clascon = tabcscl.tb_codcscl AND leads.codditt = tabcscl.codditt)")
                    End If
                    ' Agente_cli and Agente_L both join the bare name tabcage, one from anagra and
                    ' one from leads. Subagente_cli and Subagente_L share tabcage2 in the same
                    ' way. The other agent dimensions use tabcage3 to tabcage6.
                    If NTSCStr(rTabdime!tb_alias) = "Agente_cli" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage ON anagra.an_agente = tabcage.tb_codcage AND anagra.codditt = tabcage.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Agente_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage ON leads.le_agente = tabcage.tb_codcage AND leads.codditt = tabcage.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Subagente_cli" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage2 ON anagra.an_agente2 = tabcage2.tb_codcage AND anagra.codditt = tabcage2.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Subagente_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage2 ON leads.le_agente2 = tabcage2.tb_codcage AND leads.codditt = tabcage2.codditt)")
                    End If
                    ' The second copy of anagra, named anagra2, is reached through an_contfatt.
                    ' For example, a customer whose an_contfatt holds account X is matched to the
                    ' anagra2 row of X in the same company.
                    If NTSCStr(rTabdime!tb_alias) = "Conto_fatt" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra2 ON anagra.an_contfatt = anagra2.an_conto AND anagra.codditt = anagra2.codditt)")
                    End If
                    ' Mod_perven joins the bare name tabperv. mod_perven_opp and Mod_acq_chiam use
                    ' tabperv1 and tabperv2, so they can sit in the same FROM as this one.
                    If NTSCStr(rTabdime!tb_alias) = "Mod_perven" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabperv ON leads.le_codperv = tabperv.tb_codperv AND leads.codditt = tabperv.codditt)")
                    End If
                    ' The '(' is prepended before the Select Case, and both cases append exactly
                    ' one join, so the pair stays balanced in every scenario.
                    If NTSCStr(rTabdime!tb_alias) = "Op_incar_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' bisogna distinguere se scenario crm2 oppure gestione lead
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9
                                ' Scenario 9 joins organig under the name organig1, while all
                                ' other scenarios use the bare name organig.
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig1 ON leads.le_opinc = organig1.og_progr AND leads.codditt = organig1.codditt)")
                            Case Else
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig ON leads.le_opinc = organig.og_progr AND leads.codditt = organig.codditt)")
                        End Select

                    End If
                    ' Concorrente_L uses the bare name tabcptr, while concorrente_opp uses
                    ' tabcptr1, so the two can be joined together.
                    If NTSCStr(rTabdime!tb_alias) = "Concorrente_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcptr ON leads.le_codcptr = tabcptr.tb_codcptr AND leads.codditt = tabcptr.codditt)")
                    End If
                    ' anagra1 is also the name used by Controp and Controp_sca, so at most one of
                    ' these three can be joined in a query.
                    If NTSCStr(rTabdime!tb_alias) = "Partner_L" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra1 ON leads.le_codpartn = anagra1.an_conto AND leads.codditt = anagra1.codditt)")
                    End If
                    ' acclead is matched on le_codlead and codditt. Where acclead holds several
                    ' rows for one lead, the LEFT JOIN repeats the dwarehe row once per match.
                    If NTSCStr(rTabdime!tb_alias) = "Op_incar_L_CRM2" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN acclead ON leads.le_codlead = acclead.opcr_codlead AND leads.codditt = acclead.codditt)")
                    End If
                    ' Tipo_bf and tipo_op_off both join the bare name tabtpbf, the first from
                    ' dwarehe and the second from testoff.
                    If NTSCStr(rTabdime!tb_alias) = "Tipo_bf" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtpbf ON dwarehe.dw_tipobf = tabtpbf.tb_codtpbf  AND dwarehe.codditt = tabtpbf.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Valuta" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' tabvalu is matched on the currency code alone, with no codditt
                        ' condition. The joins on tabpaga, tabcauc, tabcaum, tabciva, tabstat,
                        ' tabstpg, tabnaut, tabcaca and tabcovg work the same way.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabvalu ON dwarehe.dw_codvalu = tabvalu.tb_codvalu)")
                    End If
                    ' tabcage3 is also the name used by agente_off.
                    If NTSCStr(rTabdime!tb_alias) = "Agente_doc" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' Alias differente per scenario clienti-fornitori
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage3 ON dwarehe.dw_codcage = tabcage3.tb_codcage  AND dwarehe.codditt = tabcage3.codditt)")
                    End If
                    ' tabcage4 is also the name used by agente_opp and subagente_off.
                    If NTSCStr(rTabdime!tb_alias) = "Subagente_doc" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' Alias differente per scenario clienti-fornitori
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage4 ON dwarehe.dw_codcage2 = tabcage4.tb_codcage  AND dwarehe.codditt = tabcage4.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Causale" Then
                        ' Scenario 8 reads the reason from prinot, and scenarios 11 and 14 from
                        ' scaden, all through tabcauc. Every other scenario uses a different
                        ' table, tabcaum, keyed on dwarehe.dw_causale.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            ' Every case, Case Else included, prepends one '(' and appends one
                            ' join, so Causale adds exactly one pair whatever the scenario.
                            Case 8 ' partite
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcauc ON prinot.pn_causale = tabcauc.tb_codcauc)")
                            Case 11 'oggetto scadenze - causali contabili
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcauc ON scaden.sc_causale = tabcauc.tb_codcauc)")
                            Case 14
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcauc ON scaden.sc_causale = tabcauc.tb_codcauc)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcaum ON dwarehe.dw_causale = tabcaum.tb_codcaum)")
                        End Select

                    End If

                    ' Magazzino uses tabmaga2 because Magazzino_prod takes the bare name tabmaga.
                    If NTSCStr(rTabdime!tb_alias) = "Magazzino" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmaga tabmaga2 ON dwarehe.dw_magaz = tabmaga2.tb_codmaga AND dwarehe.codditt = tabmaga2.codditt)")
                    End If
                    ' Pagamento and Cod_pag both use the bare name tabpaga. Pagamento2 uses
                    ' tabpaga2 on dw_codpaga2.
                    If NTSCStr(rTabdime!tb_alias) = "Pagamento" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabpaga ON dwarehe.dw_codpaga = tabpaga.tb_codpaga)")
                    End If

                    ' The scenario is read and converted four times for this test, on every row,
                    ' whether or not it is Commessa; And in Visual Basic evaluates all four
                    ' comparisons.
                    If NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <> 7 And NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <> 8 And NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <> 12 And NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <> 13 Then
                        ' Scenarios 7, 8, 12 and 13 never add the commess join for the Commessa
                        ' dimension.
                        If NTSCStr(rTabdime!tb_alias) = "Commessa" Then
                            ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                            ' Commessa_chiam further down also uses the bare name commess, joined
                            ' from nnchiam.
                            AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN commess ON dwarehe.dw_commeca = commess.co_comme AND dwarehe.codditt = commess.codditt)")
                        End If
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Subcommessa" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' Subprojects are numbered within a project, so dw_commeca is part of the
                        ' match.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN subcomm ON dwarehe.dw_subcommeca = subcomm.sco_subcommeca AND dwarehe.codditt = subcomm.codditt AND dwarehe.dw_commeca = subcomm.sco_commeca)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Destinazione_merce" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' Destinations are kept per account, so this join needs dw_conto as well
                        ' as the destination code. Destinazione_merce2 matches on the same two
                        ' columns but has no codditt condition.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN destdiv ON dwarehe.dw_coddest = destdiv.dd_coddest AND dwarehe.dw_conto = destdiv.dd_conto AND dwarehe.codditt = destdiv.codditt)")
                    End If

                    ' destdiv2 lets Destinazione_merce2 sit next to Destinazione_merce; it reads
                    ' dw_coddest2 instead of dw_coddest.
                    If NTSCStr(rTabdime!tb_alias) = "Destinazione_merce2" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN destdiv destdiv2 ON dwarehe.dw_coddest2 = destdiv2.dd_coddest AND dwarehe.dw_conto = destdiv2.dd_conto )")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Contropartita" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcove ON dwarehe.dw_controp = tabcove.tb_codcove AND dwarehe.codditt = tabcove.codditt)")

                        ' Contropartita adds two joins, tabcove and tabcovg3, so it puts one '('
                        ' in front for each.
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' tabcovg3 keeps this join apart from Controp_vendite, which uses the bare
                        ' tabcovg, and Controp_acquisti, which uses tabcovg2.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcovg tabcovg3 ON dwarehe.dw_controp = tabcovg3.tb_codcovg)")
                    End If

                    ' Lotto and Lotto_alfanum both need analotti. bGestLotto lets only the first
                    ' of them add the join, because a second table named analotti in the same FROM
                    ' would be rejected. As a Boolean local, bGestLotto starts False, and nothing
                    ' in the loop resets it. The lot is looked up by lot code, company and article
                    ' together.
                    If (NTSCStr(rTabdime!tb_alias) = "Lotto" Or NTSCStr(rTabdime!tb_alias) = "Lotto_alfanum") And Not bGestLotto Then
                        bGestLotto = True ' per fare intervenire l'if solo la prima volta
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN analotti ON dwarehe.dw_lotto = analotti.alo_lotto AND dwarehe.codditt = analotti.codditt AND dwarehe.dw_codart = analotti.alo_codart)")
                    End If

                    ' artfasi is looked up by phase, company and article together, in the same way
                    ' as analotti above.
                    If NTSCStr(rTabdime!tb_alias) = "Fase" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN artfasi ON dwarehe.dw_fase = artfasi.af_fase AND dwarehe.codditt = artfasi.codditt AND dwarehe.dw_codart = artfasi.af_codart)")
                    End If

                    ' Lavorazioni and Lavorazione append the same tablavo join with the conditions
                    ' in a different order, so both in one query would repeat tablavo.
                    If NTSCStr(rTabdime!tb_alias) = "Lavorazioni" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tablavo ON dwarehe.dw_codlavo = tablavo.tb_codlavo AND dwarehe.codditt = tablavo.codditt)")
                    End If

                    ' Promozione and Promoz_riga both use the bare name tabtpro, the first from
                    ' dwarehe and the second from movoff.
                    If NTSCStr(rTabdime!tb_alias) = "Promozione" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtpro ON dwarehe.dw_codtpro = tabtpro.tb_codtpro  AND dwarehe.codditt = tabtpro.codditt)")
                    End If
                    ' Stagione takes the bare name tabstag from dwarehe; Stagione_art uses
                    ' tabstag2 from artico.
                    If NTSCStr(rTabdime!tb_alias) = "Stagione" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstag ON dwarehe.dw_codstag = tabstag.tb_codstag  AND dwarehe.codditt = tabstag.codditt)")
                    End If

                    ' campi join articoli
                    If NTSCStr(rTabdime!tb_alias) = "Gruppo_prod" Then
                        ' Scenarios 9 and 10 start no artico chain in the opening Select Case.
                        ' Their article lookups therefore go on the anagra chain and reach artico
                        ' from there. All other scenarios put them on strSQLARTICO/strSQLONARTICO,
                        ' each with its own '(' in strSQLARTICO. The same split applies to every
                        ' article dimension below.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabgmer ON artico.ar_gruppo = tabgmer.tb_codgmer AND artico.codditt = tabgmer.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabgmer ON artico.ar_gruppo = tabgmer.tb_codgmer AND artico.codditt = tabgmer.codditt)")
                        End Select
                    End If
                    ' Sottogruppo_prod matches tabsgme on ar_sotgru and company, with the same
                    ' chain split as Gruppo_prod.
                    If NTSCStr(rTabdime!tb_alias) = "Sottogruppo_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabsgme ON artico.ar_sotgru = tabsgme.tb_codsgme AND artico.codditt = tabsgme.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabsgme ON artico.ar_sotgru = tabsgme.tb_codsgme AND artico.codditt = tabsgme.codditt)")
                        End Select
                    End If
                    ' The five classification levels join busvw_artico_cla1 to busvw_artico_cla5,
                    ' each by article code and company, so any mix of levels can be joined
                    ' together.
                    If NTSCStr(rTabdime!tb_alias) = "Classificazione_art_liv1" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla1 ON artico.ar_codart = busvw_artico_cla1.ar_codart AND artico.codditt = busvw_artico_cla1.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla1 ON artico.ar_codart = busvw_artico_cla1.ar_codart AND artico.codditt = busvw_artico_cla1.codditt)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Classificazione_art_liv2" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla2 ON artico.ar_codart = busvw_artico_cla2.ar_codart AND artico.codditt = busvw_artico_cla2.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla2 ON artico.ar_codart = busvw_artico_cla2.ar_codart AND artico.codditt = busvw_artico_cla2.codditt)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Classificazione_art_liv3" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla3 ON artico.ar_codart = busvw_artico_cla3.ar_codart AND artico.codditt = busvw_artico_cla3.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla3 ON artico.ar_codart = busvw_artico_cla3.ar_codart AND artico.codditt = busvw_artico_cla3.codditt)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Classificazione_art_liv4" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla4 ON artico.ar_codart = busvw_artico_cla4.ar_codart AND artico.codditt = busvw_artico_cla4.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla4 ON artico.ar_codart = busvw_artico_cla4.ar_codart AND artico.codditt = busvw_artico_cla4.codditt)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Classificazione_art_liv5" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla5 ON artico.ar_codart = busvw_artico_cla5.ar_codart AND artico.codditt = busvw_artico_cla5.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla5 ON artico.ar_codart = busvw_artico_cla5.ar_codart AND artico.codditt = busvw_artico_cla5.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Famiglia_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam ON artico.ar_famprod = tabcfam.tb_codcfam AND artico.codditt = tabcfam.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabcfam ON artico.ar_famprod = tabcfam.tb_codcfam AND artico.codditt = tabcfam.codditt)")
                        End Select
                    End If
                    ' Tipologia_prod, Marca_prod, Provvigioni_prod, Sconti_prod, Magazzino_prod
                    ' and Approvvigionatore_prod follow the Gruppo_prod pattern. Each has its own
                    ' lookup name, keyed by one artico column and the company.
                    If NTSCStr(rTabdime!tb_alias) = "Tipologia_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtipa ON artico.ar_codtipa = tabtipa.tb_codtipa AND artico.codditt = tabtipa.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabtipa ON artico.ar_codtipa = tabtipa.tb_codtipa AND artico.codditt = tabtipa.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Marca_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmarc ON artico.ar_codmarc = tabmarc.tb_codmarc AND artico.codditt = tabmarc.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabmarc ON artico.ar_codmarc = tabmarc.tb_codmarc AND artico.codditt = tabmarc.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Scala_taglie" Then
                        ' Unlike the other article lookups, Scala_taglie always goes on the artico
                        ' chain, even in scenarios 9 and 10.
                        ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                        AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabtagl ON artico.ar_codtagl = tabtagl.tb_codtagl AND artico.codditt = tabtagl.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Provvigioni_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcpar ON artico.ar_claprov = tabcpar.tb_codcpar AND artico.codditt = tabcpar.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabcpar ON artico.ar_claprov = tabcpar.tb_codcpar AND artico.codditt = tabcpar.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Sconti_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcsar ON artico.ar_clascon = tabcsar.tb_codcsar AND artico.codditt = tabcsar.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabcsar ON artico.ar_clascon = tabcsar.tb_codcsar AND artico.codditt = tabcsar.codditt)")
                        End Select
                    End If
                    ' Magazzino_prod joins the bare name tabmaga through ar_magstock, which is why
                    ' Magazzino uses tabmaga2.
                    If NTSCStr(rTabdime!tb_alias) = "Magazzino_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmaga ON artico.ar_magstock = tabmaga.tb_codmaga AND artico.codditt = tabmaga.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabmaga ON artico.ar_magstock = tabmaga.tb_codmaga AND artico.codditt = tabmaga.codditt)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Approvvigionatore_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabappr ON artico.ar_codappr = tabappr.tb_codappr AND artico.codditt = tabappr.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabappr ON artico.ar_codappr = tabappr.tb_codappr AND artico.codditt = tabappr.codditt)")
                        End Select
                    End If

                    ' anagra3 is also the name used by ContoCF, which joins it from prinot.
                    If NTSCStr(rTabdime!tb_alias) = "Fornitore_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra3 ON artico.ar_forn = anagra3.an_conto AND artico.codditt = anagra3.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN anagra anagra3 ON artico.ar_forn = anagra3.an_conto AND artico.codditt = anagra3.codditt)")
                        End Select
                    End If

                    ' anagra4 is used only here, for the second supplier in ar_forn2.
                    If NTSCStr(rTabdime!tb_alias) = "Fornitore2_prod" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra4 ON artico.ar_forn2 = anagra4.an_conto AND artico.codditt = anagra4.codditt)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN anagra anagra4 ON artico.ar_forn2 = anagra4.an_conto AND artico.codditt = anagra4.codditt)")
                        End Select
                    End If
                    ' tabcovg is matched on the code alone, with no codditt condition, on both
                    ' chains. Controp_acquisti below does the same with tabcovg2.
                    If NTSCStr(rTabdime!tb_alias) = "Controp_vendite" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcovg ON artico.ar_controp = tabcovg.tb_codcovg)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabcovg ON artico.ar_controp = tabcovg.tb_codcovg)")
                        End Select
                    End If

                    ' tabcovg2 lets Controp_acquisti sit next to the bare tabcovg of
                    ' Controp_vendite; it reads ar_controa instead of ar_controp.
                    If NTSCStr(rTabdime!tb_alias) = "Controp_acquisti" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 9, 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcovg tabcovg2 ON artico.ar_controa = tabcovg2.tb_codcovg)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                                AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabcovg tabcovg2 ON artico.ar_controa = tabcovg2.tb_codcovg)")
                        End Select
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Stagione_art" Then

                        ' Scenario 10 gets no tabstag2 join, so the column this dimension selects
                        ' there has to come from tables already in its FROM.
                        If NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) <> 10 Then
                            ' In every scenario other than 10, the tabstag2 join goes on the
                            ' artico chain. That includes scenario 9, where the other article
                            ' lookups move to the anagra chain.
                            ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))
                            AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN tabstag tabstag2 ON artico.ar_codstag = tabstag2.tb_codstag AND artico.codditt = tabstag2.codditt)")
                        End If
                    End If

                    'gestione programmata tabelle join preventivi
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' organig1 is also the name used by Op_incar_L in scenario 9, by
                        ' op_incar_1_a and by op_incar_off. Only one of them can be joined in a
                        ' query.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig1 ON opportun.op_opinc = organig1.og_progr AND opportun.codditt = organig1.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "mod_perven_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabperv tabperv1 ON opportun.op_codperv = tabperv1.tb_codperv AND opportun.codditt = tabperv1.codditt)")
                    End If

                    ' tipo_opp joins tabtopp, which no other block here uses.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "tipo_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtopp ON opportun.op_codtopp = tabtopp.tb_codtopp AND opportun.codditt = tabtopp.codditt)")
                    End If

                    ' cau_chiu_sos, Caus_chius and Caus_rif_riga all join the bare name tabmsos,
                    ' from opportun, nnchiam and movoff, so only one of them can be joined in a
                    ' query.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "cau_chiu_sos" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmsos ON opportun.op_codmsos = tabmsos.tb_codmsos AND opportun.codditt = tabmsos.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "segnalatore_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' anagra2 is also the name used by Conto_fatt and Forn_riga. Two of these
                        ' joined together would repeat the name in one FROM.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra2 ON opportun.op_conseg = anagra2.an_conto AND opportun.codditt = anagra2.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "agente_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage4 ON opportun.op_agente = tabcage4.tb_codcage AND opportun.codditt = tabcage4.codditt)")
                    End If

                    ' tabcage5 is used only by subagente_opp.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "subagente_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage5 ON opportun.op_agente2 = tabcage5.tb_codcage AND opportun.codditt = tabcage5.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "concorrente_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcptr tabcptr1 ON opportun.op_codcptr = tabcptr1.tb_codcptr AND opportun.codditt = tabcptr1.codditt)")
                    End If

                    ' anagra5 is used only by partner_opp.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "partner_opp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra5 ON opportun.op_codpartn = anagra5.an_conto AND opportun.codditt = anagra5.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "campagna" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))

                        ' This ON clause lists codditt first; the order of conditions inside an ON
                        ' clause does not change which rows match.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcamp ON opportun.codditt = tabcamp.codditt AND opportun.op_codcamp = tabcamp.tb_codcamp)")
                    End If

                    ' tipo_att and Cod_tipo_att both join the bare name tabtaco, from cract and
                    ' from attconsc.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "tipo_att" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtaco ON cract.ca_codtaco = tabtaco.tb_codtaco AND cract.codditt = tabtaco.codditt)")
                    End If

                    ' organig2, organig3 and organig4 in the next three blocks are also the names
                    ' used by Oper_incar_chiam, Operat_resp and Op_ricev_chiam, so the two
                    ' dimensions of each pair can't be joined together.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_1_a" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig1 ON cract.ca_opinc = organig1.og_progr AND cract.codditt = organig1.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_2_a" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig2 ON cract.ca_opinc2 = organig2.og_progr AND cract.codditt = organig2.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_3_a" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig3 ON cract.ca_opinc3 = organig3.og_progr AND cract.codditt = organig3.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_4_a" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig4 ON cract.ca_opinc4 = organig4.og_progr AND cract.codditt = organig4.codditt)")
                    End If

                    ' These four dimensions read the same cractopp row, so they share one join;
                    ' the flag below stops a second one.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_a_crm2" Or LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_a_stat_crm2" Or _
                        LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_a_dataes_crm2" Or LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_a_tempes_crm2" Then

                        ' bCractOpp is stored in dttPar, not in a local. Once it is set to '-1',
                        ' it also skips this join on any later call that reuses the same table,
                        ' until the caller resets it. CBool needs text it can convert, such as
                        ' '-1' as written below, 'True' or 'False'. An empty string throws, which
                        ' ends in the NTSException below.
                        If Not CBool(LeggidttPar(dttPar, "bCractOpp")) Then
                            ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                            AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN cractopp ON cract.ca_codcrac = cractopp.cap_codcrac AND cract.codditt = cractopp.codditt)")
                            ScrividttPar(dttPar, "bCractOpp", "-1")
                        End If
                    End If
                    'gestione programmata tabelle join per preventivi
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "op_incar_off" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig1 ON testoff.td_opinc = organig1.og_progr AND testoff.codditt = organig1.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "tipo_op_off" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtpbf ON testoff.td_tipobf = tabtpbf.tb_codtpbf AND testoff.codditt = tabtpbf.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "agente_off" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage3 ON testoff.td_codagen = tabcage3.tb_codcage AND testoff.codditt = tabcage3.codditt)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "subagente_off" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage4 ON testoff.td_codagen2 = tabcage4.tb_codcage AND testoff.codditt = tabcage4.codditt)")
                    End If

                    ' linea_off prepends its '(' inside each case, and both cases append one join,
                    ' so it stays balanced in every scenario.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "linea_off" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam tabcfam1 ON testoff.td_codcfam = tabcfam1.tb_codcfam AND testoff.codditt = tabcfam1.codditt)")
                            ' In scenario 10 the bare name tabcfam is already taken by
                            ' Famiglia_prod, which joins it on the anagra chain there. linea_off
                            ' therefore uses tabcfam1 in that scenario.
                            Case Else
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam ON testoff.td_codcfam = tabcfam.tb_codcfam AND testoff.codditt = tabcfam.codditt)")
                        End Select

                    End If

                    ' centro and Centro_costo both use the bare name tabcena, from dwarehe and
                    ' from nnchiam; centro_cp uses tabcenab.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "centro" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcena ON dwarehe.codditt = tabcena.codditt AND dwarehe.dw_codcena = tabcena.tb_codcena)")
                    End If
                    ' tabcfam2 is also the name Famiglia_riga uses in scenario 10.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "linea" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam tabcfam2 ON dwarehe.codditt = tabcfam2.codditt AND dwarehe.dw_codcfam = tabcfam2.tb_codcfam)")
                    End If
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "contoca" Or LCase(NTSCStr(rTabdime!tb_alias)) = "descr2contoca" Or LCase(NTSCStr(rTabdime!tb_alias)) = "grupporiclcosti" Then
                        ' contoca, descr2contoca and grupporiclcosti share the anagca join.
                        ' bContoD lets only the first of them in a call add it, and only scenarios
                        ' 7 and 12 add it at all. Scenario 12 also joins anagca2 on the same
                        ' account, with its own '('.
                        If Not bContoD Then
                            bContoD = True
                            Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                                Case 7, 12
                                    ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                    ' The account is matched on company and dw_contocontr. The
                                    ' same join text is used whichever of the three dimensions
                                    ' reaches this block first.
                                    AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagca ON dwarehe.codditt = anagca.codditt AND dwarehe.dw_contocontr = anagca.ac_conto)")

                                    ' anagca2 is named here as an object in its own right, not as
                                    ' an alias of anagca, and it is matched on the account alone,
                                    ' with no codditt condition.
                                    If NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) = 12 Then
                                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagca2 ON dwarehe.dw_contocontr = anagca2.ac_conto)")
                                    End If
                            End Select
                        End If
                    End If
                    ' contocg and contocgcoll both use the name anagraCG, from priana and from
                    ' priana2.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "contocg" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra AS anagraCG ON priana.codditt = anagraCG.codditt AND priana.pa_contocg = anagraCG.an_conto)")
                    End If
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "mastroca" Then
                        ' mastroca chooses between the anagca3 and tabmac2 pair for scenarios 12
                        ' and 13 and a single tabmaca join for every other scenario.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 12, 13
                                ' This adds two joins, so it puts two '(' in front at once.
                                ' tabmac2 is matched through anagca3.ac_codpcca, so the anagca3
                                ' join has to stay ahead of it. An ON clause may only name tables
                                ' already joined to its left, so swapping the two calls would make
                                ' SQL Server reject the query.
                                ScrividttPar(dttPar, "strSQLANAGRA", " (( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagca anagca3 ON dwarehe.codditt = anagca3.codditt AND dwarehe.dw_contocontr = anagca3.ac_conto)")
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmac2 ON dwarehe.dw_codmaca = tabmac2.tb_codmac2 AND anagca3.ac_codpcca = tabmac2.tb_codpcca)")
                            ' Outside scenarios 12 and 13, a single join on tabmaca is enough,
                            ' keyed by company and dw_codmaca.
                            Case Else
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmaca ON dwarehe.codditt = tabmaca.codditt AND dwarehe.dw_codmaca = tabmaca.tb_codmaca)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Lavorazione" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tablavo ON dwarehe.codditt = tablavo.codditt AND dwarehe.dw_codlavo = tablavo.tb_codlavo)")
                    End If

                    ' Operaio takes the bare name tabcope; operaio_lavo uses tabcopeLa from
                    ' lavmano.
                    If NTSCStr(rTabdime!tb_alias) = "Operaio" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcope ON dwarehe.codditt = tabcope.codditt AND dwarehe.dw_codcope = tabcope.tb_codcope)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Settore" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' Settore and Area name commess in their ON clause, so commess has to be
                        ' in the FROM to their left. It can come from the scenario's own tables,
                        ' or from the Commessa join, which sorts by xx_order and is only added
                        ' outside scenarios 7, 8, 12 and 13.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabseta ON commess.codditt = tabseta.codditt AND commess.co_codseta = tabseta.tb_codseta)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Area" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabarea ON commess.codditt = tabarea.codditt AND commess.co_codarea = tabarea.tb_codarea)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Mastro_conto" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmast ON anagra.an_codmast = tabmast.tb_codmast AND anagra.an_codpcon = tabmast.tb_codpcon)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Controp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra1 ON prinot.pn_controp = anagra1.an_conto AND prinot.codditt = anagra1.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "ContoCF" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra3 ON prinot.pn_contocf = anagra3.an_conto AND prinot.codditt = anagra3.codditt)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Cod_iva" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabciva ON prinot.pn_codiva = tabciva.tb_codciva)")
                    End If
                    ' distinta chiamate
                    If NTSCStr(rTabdime!tb_alias) = "Oper_incar_chiam" Then
                        ' nnchiam, like prinot, scaden, scadenec, opportun, cract, testoff,
                        ' attconsc, attconscd, movoff, priana, priana2, priana2b, lavmano and
                        ' leads, is named in ON clauses but joined by no block of this method.
                        ' Each has to be in the FROM already, to the left of the join that names
                        ' it.
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig2 ON nnchiam.op_opinc = organig2.og_progr AND nnchiam.codditt = organig2.codditt)")
                    End If


                    If NTSCStr(rTabdime!tb_alias) = "Mod_acq_chiam" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabperv tabperv2 ON nnchiam.op_codperv = tabperv2.tb_codperv AND nnchiam.codditt = tabperv2.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Tipo_chiam" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtchi ON nnchiam.op_codtchi = tabtchi.tb_codtchi AND nnchiam.codditt = tabtchi.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Caus_chius" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmsos ON nnchiam.op_codmsos = tabmsos.tb_codmsos AND nnchiam.codditt = tabmsos.codditt)")
                    End If

                    ' Commessa_chiam uses the bare name commess, so Settore and Area can also read
                    ' commess from this join, provided it comes before them in the row order.
                    If NTSCStr(rTabdime!tb_alias) = "Commessa_chiam" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN commess ON nnchiam.op_commeca = commess.co_comme AND nnchiam.codditt = commess.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Centro_costo" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcena ON nnchiam.op_codcena = tabcena.tb_codcena AND nnchiam.codditt = tabcena.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Operat_resp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig3 ON nnchiam.op_opresp = organig3.og_progr AND nnchiam.codditt = organig3.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Op_ricev_chiam" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig4 ON nnchiam.op_opricc = organig4.og_progr AND nnchiam.codditt = organig4.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Cod_tipo_att" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtaco ON attconsc.ac_codtaco = tabtaco.tb_codtaco AND attconsc.codditt = tabtaco.codditt)")
                    End If

                    ' organig5 is used only by Oper_inc_att.
                    If NTSCStr(rTabdime!tb_alias) = "Oper_inc_att" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN organig organig5 ON attconsc.ac_opinc = organig5.og_progr AND attconsc.codditt = organig5.codditt)")
                    End If

                    ' artico1 keeps this join apart from artico itself and from articob of
                    ' prodotto_cp.
                    If NTSCStr(rTabdime!tb_alias) = "Articolo_fatt" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN artico artico1 ON attconscd.acd_codart = artico1.ar_codart AND attconscd.codditt = artico1.codditt)")
                    End If

                    ' Conto_CA joins the bare name anagca, as the contoca group does in scenarios
                    ' 7 and 12, so the two can't be joined in one query.
                    If NTSCStr(rTabdime!tb_alias) = "Conto_CA" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagca ON attconscd.acd_contoca = anagca.ac_conto AND attconscd.codditt = anagca.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Forn_riga" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra2 ON movoff.mo_codforn = anagra2.an_conto AND movoff.codditt = anagra2.codditt)")
                    End If
                    ' Outside scenario 10, this block adds neither a '(' nor a join, so the chains
                    ' stay balanced and the dimension gets no lookup table.
                    If NTSCStr(rTabdime!tb_alias) = "Famiglia_riga" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 10
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam tabcfam2 ON movoff.mo_codcfam = tabcfam2.tb_codcfam AND movoff.codditt = tabcfam2.codditt)")
                        End Select
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Promoz_riga" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabtpro ON movoff.mo_codtpro = tabtpro.tb_codtpro AND movoff.codditt = tabtpro.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Caus_rif_riga" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabmsos ON movoff.mo_codmsos = tabmsos.tb_codmsos AND movoff.codditt = tabmsos.codditt)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Controp_sca" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagra1 ON scaden.sc_controp = anagra1.an_conto AND scaden.codditt = anagra1.codditt)")
                    End If
                    ' Only scenarios 11 and 14 add the tabpaga join here, reading sc_codpaga from
                    ' scaden and dw_codpaga from dwarehe. Any other scenario adds nothing for
                    ' Cod_pag.
                    If NTSCStr(rTabdime!tb_alias) = "Cod_pag" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 11
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabpaga ON scaden.sc_codpaga = tabpaga.tb_codpaga)")
                            Case 14
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabpaga ON dwarehe.dw_codpaga = tabpaga.tb_codpaga)")
                        End Select
                    End If

                    ' tabcage6 is used only by Cod_agente. Scenario 11 reads the agent from scaden
                    ' and scenario 14 from dwarehe.
                    If NTSCStr(rTabdime!tb_alias) = "Cod_agente" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 11
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage6 ON scaden.sc_codcage = tabcage6.tb_codcage AND scaden.codditt = tabcage6.codditt)")
                            Case 14
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcage tabcage6 ON dwarehe.dw_codcage = tabcage6.tb_codcage AND dwarehe.codditt = tabcage6.codditt)")
                        End Select
                    End If

                    ' As with Cod_pag, only scenarios 11 and 14 join tabbanc; other scenarios add
                    ' nothing for this dimension.
                    If NTSCStr(rTabdime!tb_alias) = "Cod_banca" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 11
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabbanc ON scaden.sc_codbanc = tabbanc.tb_codbanc AND scaden.codditt = tabbanc.codditt)")
                            Case 14
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabbanc ON dwarehe.dw_codlavo = tabbanc.tb_codbanc AND dwarehe.codditt = tabbanc.codditt)")
                        End Select
                    End If

                    ' dwimpsce is matched on company, scenario code and scenario progressive
                    ' number together.
                    If NTSCStr(rTabdime!tb_alias) = "Tipo_importazione" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN dwimpsce ON dwarehe.codditt = dwimpsce.codditt AND dwarehe.dw_scenario = dwimpsce.sce_codscen AND dwarehe.dw_sceprogr = dwimpsce.sce_progr)")
                    End If

                    ' stabilimento, divisione
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "divisione" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabdivi ON dwarehe.codditt = tabdivi.codditt AND dwarehe.dw_coddivi = tabdivi.tb_coddivi)")
                    End If
                    ' stab_neg_fil takes the bare name tabstab, Stabilimento takes tabstab2 and
                    ' stab_neg_fil_cp takes tabstabb, so all three can be joined together.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "stab_neg_fil" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstab ON dwarehe.codditt = tabstab.codditt AND dwarehe.dw_codstab = tabstab.tb_codstab)")
                    End If

                    ' anagraCL is a copy of anagra reached through dw_codcli; clienteca_cp uses
                    ' anagraCLb from priana2b.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "clienteca" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagraCL ON dwarehe.codditt = anagraCL.codditt AND dwarehe.dw_codcli = anagraCL.an_conto)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "caus_ca" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcaca ON dwarehe.dw_livrib = tabcaca.tb_codcaca)")
                    End If

                    'Aggiunto nuovi campi tabelle collegate alle scadenze
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "contocgcoll" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagraCG ON priana2.codditt = anagraCG.codditt AND priana2.pa2_contocg = anagraCG.an_conto)")
                    End If

                    ' The _cp dimensions read priana2b and give each table a name ending in b:
                    ' tabcenab, commessb, subcommb, tabcfamb, tabdivib, tabstabb, anagraCLb,
                    ' anagcab and articob. They can therefore sit beside the plain dimensions that
                    ' join the same tables from dwarehe.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "centro_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcena tabcenab ON priana2b.codditt = tabcenab.codditt AND priana2b.pa2_codcena = tabcenab.tb_codcena)")
                    End If

                    ' commessb is matched on project code and company. subcommb below is matched
                    ' on subproject, company and project together, in the same way as Commessa and
                    ' Subcommessa but for priana2b.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "commessa_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN commess commessb ON priana2b.pa2_commeca = commessb.co_comme AND priana2b.codditt = commessb.codditt)")
                    End If
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "subcommessa_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN subcomm subcommb ON priana2b.pa2_subcommeca = subcommb.sco_subcommeca AND priana2b.codditt = subcommb.codditt AND priana2b.pa2_commeca = subcommb.sco_commeca)")
                    End If


                    If LCase(NTSCStr(rTabdime!tb_alias)) = "linea_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcfam tabcfamb ON priana2b.codditt = tabcfamb.codditt AND priana2b.pa2_codcfam = tabcfamb.tb_codcfam)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "divisione_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabdivi tabdivib ON priana2b.codditt = tabdivib.codditt AND priana2b.pa2_coddivi = tabdivib.tb_coddivi)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "stab_neg_fil_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstab tabstabb ON priana2b.codditt = tabstabb.codditt AND priana2b.pa2_codstab = tabstabb.tb_codstab)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "clienteca_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagraCLb ON priana2b.codditt = anagraCLb.codditt AND priana2b.pa2_codcli = anagraCLb.an_conto)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "contoca_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagca anagcab ON priana2b.codditt = anagcab.codditt AND priana2b.pa2_conto = anagcab.ac_conto)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "prodotto_cp" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN artico articob ON priana2b.codditt = articob.codditt AND priana2b.pa2_codart = articob.ar_codart)")
                    End If

                    ' lavmano
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "lavorazione_lavo" Then
                        ' lavorazione_lavo and operaio_lavo read lavmano under tablavoLa and
                        ' tabcopeLa, so they can be joined beside Lavorazione or Lavorazioni and
                        ' beside Operaio.
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tablavo tablavoLa ON lavmano.codditt = tablavoLa.codditt AND lavmano.lcm_codlavo = tablavoLa.tb_codlavo)")
                    End If

                    If LCase(NTSCStr(rTabdime!tb_alias)) = "operaio_lavo" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcope tabcopeLa ON lavmano.codditt = tabcopeLa.codditt AND lavmano.lcm_codcope = tabcopeLa.tb_codcope)")
                    End If

                    ' anagraCOM is reached through commess2.co_conto. No block in this method
                    ' joins commess2, so it has to be in the FROM already, to the left of this
                    ' join.
                    If LCase(NTSCStr(rTabdime!tb_alias)) = "conto_di_comm_lavo" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN anagra anagraCOM ON commess2.codditt = anagraCOM.codditt AND commess2.co_conto = anagraCOM.an_conto)")
                    End If


                    ' Aggiunta Condizione gestione scadenario
                    If NTSCStr(rTabdime!tb_alias) = "Sottotipo" Then
                        ' Only scenarios 11 and 14 join tabstpg. Scenario 11 reads the code from
                        ' scaden.sc_codstpg and scenario 14 from dwarehe.dw_magaz.
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            Case 11
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstpg ON scaden.sc_codstpg = tabstpg.tb_codstpg)")
                            Case 14
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstpg ON dwarehe.dw_magaz = tabstpg.tb_codstpg)")
                        End Select
                    End If
                    ' Nota_aut_cont reads scaden and joins the bare name tabnaut. Nota_aut_ncont
                    ' reads scadenec under tabnaut2, so both can be joined together.
                    If NTSCStr(rTabdime!tb_alias) = "Nota_aut_cont" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabnaut ON scaden.sc_codnaut = tabnaut.tb_codnaut)")
                    End If

                    If NTSCStr(rTabdime!tb_alias) = "Nota_aut_ncont" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabnaut tabnaut2 ON scadenec.sc_codnaut = tabnaut2.tb_codnaut)")
                    End If
                    ' tabcauc2 keeps this join apart from the bare tabcauc that Causale joins in
                    ' scenarios 8, 11 and 14.
                    If NTSCStr(rTabdime!tb_alias) = "Causale_ncont" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabcauc tabcauc2 ON scadenec.sc_causale = tabcauc2.tb_codcauc)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Pagamento2" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabpaga tabpaga2 ON dwarehe.dw_codpaga2 = tabpaga2.tb_codpaga)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Stabilimento" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstab tabstab2 ON dwarehe.codditt = tabstab2.codditt AND dwarehe.dw_codstab = tabstab2.tb_codstab)")
                    End If
                    ' refites is matched on company and dw_codtes.
                    If NTSCStr(rTabdime!tb_alias) = "Tessera" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN refites ON dwarehe.codditt = refites.codditt AND dwarehe.dw_codtes = refites.ret_codtes)")
                    End If
                    ' tabrepc is matched on company and dw_codrepc.
                    If NTSCStr(rTabdime!tb_alias) = "Punto_Cassa" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepc ON dwarehe.codditt = tabrepc.codditt AND dwarehe.dw_codrepc = tabrepc.tb_codrepc)")
                    End If

                    ' Promozione1 takes the bare name tabrepr, and Promozione2 to 6 take tabrepr2
                    ' to tabrepr6, each on its own dw_codrepr column. The _Applicata variants
                    ' below join the same columns under tabrepr1out to tabrepr6out, so PromozioneN
                    ' and PromozioneN_Applicata can both appear in one query.
                    If NTSCStr(rTabdime!tb_alias) = "Promozione1" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr ON dwarehe.codditt = tabrepr.codditt AND dwarehe.dw_codrepr1 = tabrepr.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione2" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr2 ON dwarehe.codditt = tabrepr2.codditt AND dwarehe.dw_codrepr2 = tabrepr2.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione3" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr3 ON dwarehe.codditt = tabrepr3.codditt AND dwarehe.dw_codrepr3 = tabrepr3.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione4" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr4 ON dwarehe.codditt = tabrepr4.codditt AND dwarehe.dw_codrepr4 = tabrepr4.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione5" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr5 ON dwarehe.codditt = tabrepr5.codditt AND dwarehe.dw_codrepr5 = tabrepr5.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione6" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr6 ON dwarehe.codditt = tabrepr6.codditt AND dwarehe.dw_codrepr6 = tabrepr6.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione1_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr1out ON dwarehe.codditt = tabrepr1out.codditt AND dwarehe.dw_codrepr1 = tabrepr1out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione2_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr2out ON dwarehe.codditt = tabrepr2out.codditt AND dwarehe.dw_codrepr2 = tabrepr2out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione3_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr3out ON dwarehe.codditt = tabrepr3out.codditt AND dwarehe.dw_codrepr3 = tabrepr3out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione4_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr4out ON dwarehe.codditt = tabrepr4out.codditt AND dwarehe.dw_codrepr4 = tabrepr4out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione5_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr5out ON dwarehe.codditt = tabrepr5out.codditt AND dwarehe.dw_codrepr5 = tabrepr5out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Promozione6_Applicata" Then
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabrepr tabrepr6out ON dwarehe.codditt = tabrepr6out.codditt AND dwarehe.dw_codrepr6 = tabrepr6out.tb_codrepr)")
                    End If
                    If NTSCStr(rTabdime!tb_alias) = "Stato" Then
                        Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                            ' Scenarios 2, 3, 4, 5, 9 and 10 take the status from leads. Every
                            ' other scenario, including numbers not listed, takes it from anagra.
                            Case 2, 3, 4, 5, 9, 10 ' riferimento su leads
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstat ON leads.le_stato = tabstat.tb_codstat)")
                            Case Else
                                ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                                AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN tabstat ON anagra.an_stato = tabstat.tb_codstat)")
                        End Select
                    End If


                    ' This runs for every dimension row after all built-in handling for that row,
                    ' so what it adds comes after that row's columns and joins.
                    RidefinisciQuery_(NTSCStr(rTabdime!tb_alias), dttPar)

                    ' Clearing the reference changes nothing for the loop, which assigns rTabdime
                    ' again from rr at the start of the next pass.
                    rTabdime = Nothing
                Next

                ' The movord and movmag joins are added only in scenario 1, once after all
                ' dimensions. Neither flag set means neither join is added.
                If NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) = 1 Then
                    ' bGestJoinMov is read as a Boolean, while bGestJoinMov2 is compared with the
                    ' text '-1'. These joins come after every dimension join in the chain, so no
                    ' dimension ON clause may refer to movord or movmag.
                    If LeggidttPar(dttPar, "bGestJoinMov") Then
                        ' Each of the two joins gets its own '(' just before it is appended.
                        ' movmag is matched on company, dw_tipork, dw_anno, dw_serie, dw_numdoc
                        ' and dw_riga. Apart from dw_riga, these are the same columns that form
                        ' the scenario 1 ID_documento key.
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        ' movord is matched on the dw_mo columns, namely type, year, series, order
                        ' number and row, together with the company.
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN movord ON dwarehe.codditt = movord.codditt AND dwarehe.dw_motipork = movord.mo_tipork AND dwarehe.dw_moanno = movord.mo_anno AND dwarehe.dw_moserie = movord.mo_serie AND dwarehe.dw_monumord = movord.mo_numord AND dwarehe.dw_moriga = movord.mo_riga)")
                        ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                        AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN movmag ON dwarehe.codditt = movmag.codditt AND dwarehe.dw_tipork = movmag.mm_tipork AND dwarehe.dw_anno = movmag.mm_anno AND dwarehe.dw_serie = movmag.mm_serie AND dwarehe.dw_numdoc = movmag.mm_numdoc AND dwarehe.dw_riga = movmag.mm_riga)")
                    Else
                        ' bGestJoinMov2 is looked at only when bGestJoinMov does not hold, so with
                        ' both set the first variant is used.
                        If LeggidttPar(dttPar, "bGestJoinMov2") = "-1" Then
                            ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                            ' The movord join is the same in both variants; only the movmag match
                            ' differs.
                            AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN movord ON dwarehe.codditt = movord.codditt AND dwarehe.dw_motipork = movord.mo_tipork AND dwarehe.dw_moanno = movord.mo_anno AND dwarehe.dw_moserie = movord.mo_serie AND dwarehe.dw_monumord = movord.mo_numord AND dwarehe.dw_moriga = movord.mo_riga)")
                            ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                            ' This variant matches the movmag document key against dw_origca,
                            ' dw_coddivi, dw_tipore and dw_idrigarg. The branch above matches it
                            ' against dw_tipork, dw_anno, dw_serie and dw_numdoc instead. Only
                            ' dw_riga is common to both.
                            AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN movmag ON dwarehe.codditt = movmag.codditt AND dwarehe.dw_origca = movmag.mm_tipork AND dwarehe.dw_coddivi = movmag.mm_anno AND dwarehe.dw_tipore = movmag.mm_serie AND dwarehe.dw_idrigarg = movmag.mm_numdoc AND dwarehe.dw_riga = movmag.mm_riga)")
                        End If
                    End If

                End If


            End If

            ' This runs even when no dimension row matched, and before both trims. Anything it
            ' adds to the column list has to end in ' , ' like the rest, and counts in the empty
            ' check.
            RidefinisciQueryAggiungiJoin(dttPar)

            If Len(LeggidttPar(dttPar, "strStringa")) > 0 Then
                ' Every column fragment ends in ' , ' (space, comma, space), so dropping the last
                ' three characters removes the separator after the final column. For example,
                ' 'anagra.an_zona as Zona , ' becomes 'anagra.an_zona as Zona'. A fragment with
                ' any other ending would lose real text here. strStringaGroupby and
                ' strStringaOrderby are not trimmed in this method.
                ScrividttPar(dttPar, "strStringa", Mid(LeggidttPar(dttPar, "strStringa"), 1, Len(LeggidttPar(dttPar, "strStringa")) - 3))
            Else
                ' No column at all ends in False. This happens when no dimension row matched, or
                ' when none of the matched rows produced a column. The joins and group-by text
                ' built so far are left in dttPar unchanged.
                Return False
            End If

            If NTSCInt(LeggidttPar(dttPar, "nTipoScenario")) = 1 Then
                ' Scenario 1 only. One extra '(' is put in front when bGestAnaextC holds and the
                ' finished column list mentions anaext; the list is lower-cased first, so any
                ' casing counts. No join is added alongside this '(' here, so whatever joins
                ' anaext has to close it with one ')'. The test runs after the trim, so it sees
                ' the final column list. bGestAnaextC is used directly as a Boolean, so its stored
                ' text has to convert to one.
                If LeggidttPar(dttPar, "bGestAnaextC") And InStr(1, LCase(LeggidttPar(dttPar, "strStringa")), "anaext") <> 0 Then
                    ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
                End If
            End If

            If Len(LeggidttPar(dttPar, "strSQLONANAGRA")) > 0 Then
                ' This drops the last character of the join chain. When the last fragment is one
                ' of the joins built above, that character is the closing ')' of that join. The
                ' chain then carries one ')' fewer than the '(' put in front of strSQLANAGRA for
                ' it.
                ScrividttPar(dttPar, "strSQLONANAGRA", Mid(LeggidttPar(dttPar, "strSQLONANAGRA"), 1, Len(LeggidttPar(dttPar, "strSQLONANAGRA")) - 1))
            End If


            ' True means the column list was not empty. The trimmed strStringa and strSQLONANAGRA
            ' stay in dttPar. A further call on the same dttPar without resetting them would
            ' append to text whose last separator and last character have already been removed.
            Return True
        Catch ex As Exception
            ' Every failure ends up as an NTSException built by GestError. That includes a bad
            ' filter in DataTable.Select and a failed string-to-Boolean conversion. dttPar keeps
            ' whatever had been written before the failure.
            Throw New NTSException(GestError(ex, Me, strThisFunction, oApp.InfoError, "", False))
        End Try
    End Function


End Class
