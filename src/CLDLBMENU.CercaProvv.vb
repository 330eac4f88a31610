' Works out the commission percentage an agent earns on a document line. The percentage comes back
' in dProvv, along with the promotion code of the matching perprov row, its per_vprovv value and a
' letter naming the lookup level that matched. The method first resolves a substitute agent, the
' variant article code and the agent's table type from tabcage. It then either walks a chain of up
' to seven perprov lookups, from article plus account down to the agent alone, stopping at the
' first hit, or derives the percentage from discount bands in tabscpr. Labels and GoTo jumps
' reorder that chain for cascade agents and let strTipoval restrict it to a single level. Band
' problems are reported in strError while True is still returned; False comes back only when
' tabcage has no row for the agent.
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' strTipoval "A" to "G" limits the perprov search to that one level, and any other value runs
    ''' the whole chain. This does not apply to table agents without the exception flag, which go
    ''' straight to the band table. The discounts, dPrezzo, dQuant and strUnmisin are read only on
    ''' the band-table path, never by the perprov levels. nPromo is written only when a perprov row
    ''' matches.
    ''' </summary>
    Public Overridable Function CercaProvv(ByVal strDitta As String _
                                           , ByVal strCodart As String _
                                           , ByVal lConto As Integer _
                                           , ByVal nClprar As Integer _
                                           , ByVal nClpran As Integer _
                                           , ByVal strTipoval As String _
                                           , ByVal bConspromo As Boolean _
                                           , ByVal nCodpromoin As Integer _
                                           , ByVal dtDatdoc As Date _
                                           , ByVal nCodage As Integer _
                                           , ByVal dSc1 As Decimal _
                                           , ByVal dSc2 As Decimal _
                                           , ByVal dSc3 As Decimal _
                                           , ByVal dSc4 As Decimal _
                                           , ByVal dSc5 As Decimal _
                                           , ByVal dSc6 As Decimal _
                                           , ByVal dSt1 As Decimal _
                                           , ByVal dSt2 As Decimal _
                                           , ByVal dPrezzo As Decimal _
                                           , ByVal strUnmisin As String _
                                           , ByVal dQuant As Decimal _
                                           , ByRef dProvv As Decimal _
                                           , Optional ByRef strError As String = "" _
                                           , Optional ByRef nPromo As Integer = 0 _
                                           , Optional ByRef dVprovv As Decimal = 0 _
                                           , Optional ByRef strTipovalout As String = "") As Boolean

        Dim rsItem As DataTable
        Dim strStm As String = ""

        Dim strCodartBackAgeVar As String
        Dim strArtGesvar As String
        Dim strArtPrevar As String
        Dim strArtCodroot As String
        Dim strArtCodvar1 As String
        Dim strArtUnmis As String
        Dim dSconto_netto As Decimal
        Dim dPrezzoListino As Decimal
        Dim dTbPercRip As Decimal
        Dim bFasciaTrovata As Boolean
        Dim dTbRipartizione As Decimal
        Dim strWHSconti As String
        Dim strTipoTabella As String
        Dim strCodkeyTabellaProvvigioni As String
        Dim strCodTabScpr As String
        Dim nTbLisScpr As Integer

        Try

            ' bPromoAgg becomes True only when nCodpromoin arrives as -1. It is read only in the
            ' level A promotion filter; every other use of nCodpromoin sees 0 in that case.
            Dim bPromoAgg As Boolean = False

            If nCodpromoin = -1 Then
                nCodpromoin = 0
                bPromoAgg = True
            End If

            ' Outputs are cleared before any early return, so a call that exits on the agent or
            ' parameter checks reports zero commission and no error.
            strError = ""
            dProvv = 0

            ' Every lookup keyed by article uses this code: perprov levels A, B and E and the
            ' listini price. It starts as the passed article and changes below only for
            ' variant-managed articles.
            strCodartBackAgeVar = strCodart

            ' These defaults mean a missing artico row, or an empty article, is treated as not
            ' variant-managed.
            strArtGesvar = "N"
            strArtPrevar = "S"
            strArtCodroot = ""
            strArtCodvar1 = ""
            strArtUnmis = ""
            strWHSconti = ""
            dVprovv = 0
            ' A single space marks that no perprov row matched. ScA tests for exactly this value
            ' to decide whether the band table must still be used.
            strTipovalout = " "

            ' With no agent there is nothing to look up, so the call succeeds with dProvv at 0.
            If nCodage = 0 Then
                Return True
            End If

            ' Commission handling switched off in the global parameters gives the same zero
            ' result.
            If oApp.oGvar.strGestioneProvv = "N" Then
                Return True
            End If

            'TOLGO GLI SCONTI se SETTATO IL PARAMETRO
            If oApp.oGvar.bIgnoraScontR1CercaProvv Then dSc1 = 0
            ' Zeroing a discount here only changes the net price computed at GTTab; none of the
            ' perprov queries read the discounts.
            If oApp.oGvar.bIgnoraScontR2CercaProvv Then dSc2 = 0
            If oApp.oGvar.bIgnoraScontR3CercaProvv Then dSc3 = 0
            If oApp.oGvar.bIgnoraScontR4CercaProvv Then dSc4 = 0
            If oApp.oGvar.bIgnoraScontR5CercaProvv Then dSc5 = 0
            If oApp.oGvar.bIgnoraScontR6CercaProvv Then dSc6 = 0
            If oApp.oGvar.bIgnoraScontT1CercaProvv Then dSt1 = 0
            If oApp.oGvar.bIgnoraScontT2CercaProvv Then dSt2 = 0

            ' An agent whose tb_agetipodir is positive is replaced by that agent for everything
            ' below, including the tb_tiptab read and every perprov and tabscpr key. For example,
            ' agent 5 with tb_agetipodir 9 is handled as agent 9. A zero or null value, or a
            ' missing row, keeps the original code.
            strStm = "SELECT tb_agetipodir FROM tabcage  WHERE codditt = " & CLN__STD.CStrSQL(strDitta) _
                     & " AND tb_codcage=" & nCodage

            rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
            If rsItem.Rows.Count <> 0 Then
                If CLN__STD.NTSCInt(rsItem.Rows(0)("tb_agetipodir")) > 0 Then
                    nCodage = CLN__STD.NTSCInt(rsItem.Rows(0)("tb_agetipodir"))
                End If
            End If
            rsItem.Clear()

            ' An empty article skips the artico read, so strWHSconti stays empty and the
            ' price-list query later has no unit condition.
            If strCodart = "" Then
            Else
                strStm = "select ar_gesvar, ar_prevar, ar_codroot, ar_codvar1, ar_unmis " & _
                         " from artico " & _
                         " where ar_codart = " & CLN__STD.CStrSQL(strCodart) & _
                         " AND codditt = " & CLN__STD.CStrSQL(strDitta) & " "

                rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                If rsItem.Rows.Count <> 0 Then
                    strArtGesvar = rsItem.Rows(0)("ar_gesvar").ToString
                    strArtPrevar = rsItem.Rows(0)("ar_prevar").ToString
                    strArtCodroot = rsItem.Rows(0)("ar_codroot").ToString
                    strArtCodvar1 = rsItem.Rows(0)("ar_codvar1").ToString
                    strArtUnmis = rsItem.Rows(0)("ar_unmis").ToString
                    ' For variant-managed articles (ar_gesvar "S"), ar_prevar chooses the code
                    ' commission rows are keyed on. "N" uses the root code, "S" the article
                    ' itself, and "1" the root followed by ar_codvar1. Any other value keeps the
                    ' passed article code.
                    If strArtGesvar = "S" Then
                        Select Case strArtPrevar
                            Case "N"
                                strCodartBackAgeVar = strArtCodroot
                            Case "S"
                                strCodartBackAgeVar = strCodart
                            Case "1"
                                strCodartBackAgeVar = strArtCodroot & strArtCodvar1
                        End Select
                    End If

                End If
                rsItem.Clear()

                ' This builds the unit condition for the band-path price-list lookup. Without a
                ' unit from the caller, rows with a blank unit or the article's own unit qualify;
                ' with one, only rows for exactly that unit qualify.
                If Trim(strUnmisin) = "" Then
                    strWHSconti = " And (lc_unmis = ' ' Or lc_unmis = " & CLN__STD.CStrSQL(strArtUnmis) & ")"
                Else
                    strWHSconti = " And lc_unmis = " & CLN__STD.CStrSQL(strUnmisin)
                End If

            End If

            'Recupero informazioni su codcage
            strStm = "SELECT tb_tiptab FROM tabcage WHERE tb_codcage=" & nCodage _
                      & " AND codditt = " & CLN__STD.CStrSQL(strDitta)


            'tb_tiptab, S= SEMPLICE,T=TABELLA, C=cascata
            rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
            If rsItem.Rows.Count <> 0 Then
                strTipoTabella = rsItem.Rows(0)("tb_tiptab").ToString
            Else
                rsItem.Clear()
                ' This is the only False return: the agent, after substitution, has no tabcage
                ' row, so its table type is unknown.
                Return False
            End If
            ' A table agent ("T") whose exception flag bScPrconDerogaCliArt is off takes the empty
            ' Then branch below. Control drops past its End If straight into GTTab, and the
            ' perprov chain never runs. Every other agent takes the Else branch, which ends with
            ' GoTo ScA.
            rsItem.Clear()


            '**** TABELLA

            If strTipoTabella = "T" And oApp.oGvar.bScPrconDerogaCliArt = False Then

            Else

                '** CERCO PER ARTICOLO                            ' PROVV. A

                If strTipoval = "B" Then
                ElseIf strTipoval = "C" Then
                    ' Labels sit one letter behind the level whose lookup they start: PrB starts
                    ' level C, PrC level D, PrD level E, PrE level F and GT01Agedir level G. After
                    ' that single lookup, the matching "If strTipoval =" test skips every later
                    ' level. "B" takes the empty first branch and falls through to the level B
                    ' lookup after PrA.
                    GoTo PrB
                ElseIf strTipoval = "D" Then
                    GoTo PrC
                ElseIf strTipoval = "E" Then
                    GoTo PrD
                ElseIf strTipoval = "F" Then
                    GoTo PrE
                ElseIf strTipoval = "G" Then
                    ' "G" jumps to the agent-only lookup, the last one in the chain.
                    GoTo GT01Agedir
                Else

                    ' Level A is the article plus the customer account. It needs the level enabled
                    ' in strTrattaPrA, a nonzero account and a non-blank article.
                    If oApp.oGvar.strTrattaPrA <> "N" _
                        And lConto <> 0 _
                        And Trim(strCodart) <> "" Then

                        ' Every perprov query has this shape: rows for this agent or for agent 0,
                        ' valid on the document date. ORDER BY per_codcage DESC puts the agent's
                        ' own row ahead of an agent 0 row when its code is positive. Next it
                        ' prefers a promotion row over promotion 0, then the newest per_datagg.
                        ' TOP 1 keeps only the winning row.
                        strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0) " _
                                & " AND per_codart = " & CLN__STD.CStrSQL(strCodartBackAgeVar) _
                                & " AND per_conto = " & lConto _
                                & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                        ' Level A's own promotion filter uses the older rule whenever
                        ' bPromozionicomeRel10 is on. The exception is a call that passed -1 while
                        ' the registry option Applica_anche_prom_come_Rel10 is off. VB's And binds
                        ' tighter than Or, so the test reads as Not bPromoAgg Or (bPromoAgg And
                        ' option). Neither operator short-circuits, so the option is read every
                        ' time the flag is on.
                        If oApp.oGvar.bPromozionicomeRel10 Then
                            If Not bPromoAgg Or bPromoAgg And _
                                CBool(GetSettingBus("BSREGSRE", "OPZIONI", ".", "Applica_anche_prom_come_Rel10", "0", ".", "0")) Then
                                ' Under the older rule, promotions not considered allows only
                                ' promotion 0 rows. Considered with a positive promotion allows
                                ' only that promotion's rows. Considered with promotion 0 adds no
                                ' promotion condition, so the highest per_codtpro wins through
                                ' ORDER BY.
                                If bConspromo = False Then
                                    strStm = strStm & " AND per_codtpro = 0"
                                ElseIf nCodpromoin > 0 Then
                                    strStm = strStm & " AND per_codtpro = " & nCodpromoin
                                End If
                            Else
                                ' Under the newer rule, a positive promotion accepts its own rows
                                ' or promotion 0 rows, and ORDER BY lets the promotion row win.
                                ' Otherwise only promotion 0 rows qualify. bConspromo is not
                                ' consulted here.
                                If nCodpromoin > 0 Then
                                    strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                                Else
                                    strStm = strStm & " AND per_codtpro = 0"
                                End If
                            End If

                        Else
                            ' Without bPromozionicomeRel10, level A considers only promotion 0
                            ' rows. Levels B to G apply the newer rule instead.
                            strStm = strStm & " AND per_codtpro = 0"
                        End If

                        strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                        rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                        ' A hit fills dProvv, nPromo and dVprovv and records level "A" in
                        ' strTipovalout. A miss leaves all of them untouched, so later levels and
                        ' ScA can see that nothing matched yet.
                        If rsItem.Rows.Count <> 0 Then
                            dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                            nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                            dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                            strTipovalout = "A"
                        End If
                        rsItem.Clear()

                    End If


                    ' The search stops after level A when only A was asked for or a row matched.
                    ' Otherwise cascade agents ("C") continue at level C through PrB, while others
                    ' fall through to level B. The full orders are A B C D E F G for simple agents
                    ' and A C B D F E G for cascade agents.
                    If strTipoval = "A" Then
                        GoTo ScA
                    ElseIf strTipovalout = "A" Then
                        GoTo ScA
                    ElseIf strTipoTabella = "C" Then
                        GoTo PrB
                    End If
                End If

                '** CERCO PER cl. art.                              ' PROVV. B

PrA:
                ' Level B is the article plus article class nClpran, restricted to rows with
                ' account 0. It needs the level enabled, a nonzero class and an article.
                If oApp.oGvar.strTrattaPrB <> "N" _
                    And nClpran <> 0 _
                    And (Trim(strCodart) <> "") Then

                    strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                             & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0)" _
                             & " AND per_codart = " & CLN__STD.CStrSQL(strCodartBackAgeVar) _
                             & " AND per_clpran = " & nClpran _
                             & " AND per_conto = 0 " _
                             & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                             & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                             & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                    ' Levels B to G share this promotion filter. The older rule applies when
                    ' bPromozionicomeRel10 is on, otherwise the newer rule; bPromoAgg plays no
                    ' part.
                    If oApp.oGvar.bPromozionicomeRel10 Then
                        If bConspromo = False Then
                            strStm = strStm & " AND per_codtpro = 0"
                        ElseIf nCodpromoin > 0 Then
                            strStm = strStm & " AND per_codtpro = " & nCodpromoin
                        End If
                    Else
                        If nCodpromoin > 0 Then
                            strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                        Else
                            strStm = strStm & " AND per_codtpro = 0"
                        End If
                    End If

                    strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                    rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                    ' A hit records level "B" and carries the row's commission, promotion and
                    ' per_vprovv.
                    If rsItem.Rows.Count <> 0 Then
                        dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                        nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                        dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                        strTipovalout = "B"
                    End If
                    rsItem.Clear()

                End If


                ' Both empty branches skip the rest of the chain and reach GoTo ScA: either only B
                ' was asked for, or B matched.
                If strTipoval = "B" Then
                ElseIf strTipovalout = "B" Then
                Else

                    ' In a cascade, level B is reached after level C, so a miss here moves on to
                    ' level D through PrC.
                    If strTipoTabella = "C" Then
                        GoTo PrC
                    End If


                    '** CERCO PER cl. prov.                             ' PROVV. C 

PrB:
                    ' Level C is the class nClprar plus the account, on rows whose article is a
                    ' single blank. It needs the level enabled, a nonzero class and an account.
                    If (oApp.oGvar.strTrattaPrC <> "N") _
                        And (nClprar <> 0) _
                        And (lConto <> 0) Then


                        strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                 & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0)" _
                                 & " AND per_codart = ' ' " _
                                 & " AND per_clprar = " & nClprar _
                                 & " AND per_conto = " & lConto _
                                 & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                 & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                 & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                        If oApp.oGvar.bPromozionicomeRel10 Then
                            If bConspromo = False Then
                                strStm = strStm & " AND per_codtpro = 0"
                            ElseIf nCodpromoin > 0 Then
                                strStm = strStm & " AND per_codtpro = " & nCodpromoin
                            End If
                        Else
                            If nCodpromoin > 0 Then
                                strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                            Else
                                strStm = strStm & " AND per_codtpro = 0"
                            End If
                        End If

                        strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                        rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                        ' A hit records level "C".
                        If rsItem.Rows.Count <> 0 Then
                            dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                            nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                            dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                            strTipovalout = "C"
                        End If
                        rsItem.Clear()

                    End If


                    If strTipoval = "C" Then
                    ElseIf strTipovalout = "C" Then
                    Else

                        ' In a cascade, level C is visited second, so a miss goes back to level B
                        ' through PrA.
                        If strTipoTabella = "C" Then
                            GoTo PrA
                        End If


                        '**  CERCO PER cl. art/cl prov.                      ' PROVV. D

PrC:
                        ' Level D is both classes together, on rows with a blank article and
                        ' account 0.
                        If (oApp.oGvar.strTrattaPrD <> "N") _
                            And (nClprar <> 0) _
                            And (nClpran <> 0) Then

                            strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                     & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0)" _
                                     & " AND per_codart = ' ' " _
                                     & " AND per_clprar = " & nClprar _
                                     & " AND per_clpran = " & nClpran _
                                     & " AND per_conto = 0 " _
                                     & "  AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                     & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                     & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                            If oApp.oGvar.bPromozionicomeRel10 Then
                                If bConspromo = False Then
                                    strStm = strStm & " AND per_codtpro = 0"
                                ElseIf nCodpromoin > 0 Then
                                    strStm = strStm & " AND per_codtpro = " & nCodpromoin
                                End If
                            Else
                                If nCodpromoin > 0 Then
                                    strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                                Else
                                    strStm = strStm & " AND per_codtpro = 0"
                                End If
                            End If

                            strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                            rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                            If rsItem.Rows.Count <> 0 Then
                                dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                                nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                                dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                                ' A hit records level "D".
                                strTipovalout = "D"
                            End If
                            rsItem.Clear()

                        End If


                        If strTipoval = "D" Then
                        ElseIf strTipovalout = "D" Then
                        Else

                            ' In a cascade, a miss at level D jumps ahead to level F through PrE,
                            ' leaving level E for later.
                            If strTipoTabella = "C" Then
                                GoTo PrE
                            End If

                            '** CERCO PER articolo                            ' PROVV. E 

PrD:
                            ' Level E is the article alone, with both classes and the account at
                            ' 0. It needs only the level enabled and an article.
                            If (oApp.oGvar.strTrattaPrE <> "N") _
                                And (Trim(strCodart) <> "") Then

                                strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                         & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0)" _
                                         & " AND per_codart = " & CLN__STD.CStrSQL(strCodartBackAgeVar) _
                                         & " AND per_clprar = 0 " _
                                         & " AND per_clpran = 0 " _
                                         & " AND per_conto = 0 " _
                                         & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                         & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                         & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                                If oApp.oGvar.bPromozionicomeRel10 Then
                                    If bConspromo = False Then
                                        strStm = strStm & " AND per_codtpro = 0"
                                    ElseIf nCodpromoin > 0 Then
                                        strStm = strStm & " AND per_codtpro = " & nCodpromoin
                                    End If
                                Else
                                    If nCodpromoin > 0 Then
                                        strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                                    Else
                                        strStm = strStm & " AND per_codtpro = 0"
                                    End If
                                End If

                                strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                                rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                                If rsItem.Rows.Count <> 0 Then
                                    dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                                    nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                                    dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                                    ' A hit records level "E".
                                    strTipovalout = "E"
                                End If
                                rsItem.Clear()

                            End If


                            If strTipoval = "E" Then
                            ElseIf strTipovalout = "E" Then
                            Else

                                ' In a cascade, level E is reached after level F, so a miss moves
                                ' to the agent-only level.
                                If strTipoTabella = "C" Then
                                    GoTo GT01Agedir
                                End If

                                '** CERCO PER cons.    

PrE:
                                ' Level F is the account alone, with a blank article and both
                                ' classes 0.
                                If (oApp.oGvar.strTrattaPrF <> "N") _
                                    And (lConto <> 0) Then


                                    strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                             & " WHERE (per_codcage = " & nCodage & " OR per_codcage = 0)" _
                                             & " AND per_codart = ' ' " _
                                             & " AND per_clprar = 0 " _
                                             & " AND per_clpran = 0 " _
                                             & " AND per_conto = " & lConto _
                                             & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                             & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                             & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                                    If oApp.oGvar.bPromozionicomeRel10 Then
                                        If bConspromo = False Then
                                            strStm = strStm & " AND per_codtpro = 0"
                                        ElseIf nCodpromoin > 0 Then
                                            strStm = strStm & " AND per_codtpro = " & nCodpromoin
                                        End If
                                    Else
                                        If nCodpromoin > 0 Then
                                            strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                                        Else
                                            strStm = strStm & " AND per_codtpro = 0"
                                        End If
                                    End If

                                    strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                                    rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                                    If rsItem.Rows.Count <> 0 Then
                                        dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                                        nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                                        dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                                        ' A hit records level "F".
                                        strTipovalout = "F"
                                    End If
                                    rsItem.Clear()

                                End If

                                If strTipoval = "F" Then
                                ElseIf strTipovalout = "F" Then
                                Else

                                    ' In a cascade, a miss at level F goes back to level E through
                                    ' PrD.
                                    If strTipoTabella = "C" Then
                                        GoTo PrD
                                    End If

                                    '** CERCO PER agente
GT01Agedir:

                                    ' Level G matches per_codcage to the agent alone, so agent 0
                                    ' rows are never used here, with every other key blank or
                                    ' zero. It has no enabling condition and runs whenever the
                                    ' chain reaches it. Afterwards control falls through the End
                                    ' If lines to GoTo ScA.
                                    strStm = " SELECT TOP 1 per_provv, per_codtpro, per_vprovv FROM perprov " _
                                             & " WHERE per_codcage = " & nCodage _
                                             & " AND per_codart = ' ' " _
                                             & " AND per_clprar = 0 " _
                                             & " AND per_clpran = 0 " _
                                             & " AND per_conto = 0 " _
                                             & " AND per_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                             & " AND per_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) _
                                             & "  AND codditt = " & CLN__STD.CStrSQL(strDitta)
                                    If oApp.oGvar.bPromozionicomeRel10 Then
                                        If bConspromo = False Then
                                            strStm = strStm & " AND per_codtpro = 0"
                                        ElseIf nCodpromoin > 0 Then
                                            strStm = strStm & " AND per_codtpro = " & nCodpromoin
                                        End If
                                    Else
                                        If nCodpromoin > 0 Then
                                            strStm = strStm & " AND (per_codtpro = " & nCodpromoin & " OR per_codtpro = 0)"
                                        Else
                                            strStm = strStm & " AND per_codtpro = 0"
                                        End If
                                    End If

                                    strStm = strStm & " ORDER BY per_codcage DESC, per_codtpro DESC, per_datagg DESC"

                                    rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)
                                    ' A miss here leaves strTipovalout at " " and dProvv at 0,
                                    ' which is what ScA checks.
                                    If rsItem.Rows.Count <> 0 Then
                                        dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_provv"))
                                        nPromo = CLN__STD.NTSCInt(rsItem.Rows(0)("per_codtpro"))
                                        dVprovv = CLN__STD.NTSCDec(rsItem.Rows(0)("per_vprovv"))
                                        strTipovalout = "G"
                                    End If
                                    rsItem.Clear()

                                End If

                            End If

                        End If

                    End If

                End If

                ' Every perprov path ends at ScA, which decides whether the band table is still
                ' needed.
                GoTo ScA

            End If

            ' ------------------------------- tipo provvigione tabella
GTTab:

            ' GTTab is reached in two ways. Either a table agent has the exception flag off, or
            ' the flag is on and ScA found no perprov match. In both cases dProvv is still 0 here.
            strCodTabScpr = ""
            strCodkeyTabellaProvvigioni = "ClasseArticolo"


            ' The company-level option Opzscpr chooses how the tabscpr key is built. A value the
            ' Select Case below does not list ends in the Case Else error.
            strCodkeyTabellaProvvigioni = GetSettingBusDitt(strDitta, "Bsveboll", "OPZIONI", ".", "Opzscpr", "ClasseArticolo", "strDipDoc", "ClasseArticolo")

            'calcolo lop sconto effettivamente applicato
            dSconto_netto = (((((((((((((((dPrezzo * (100 - dSc1)) / 100) * (100 - dSc2)) / 100) * (100 - dSc3)) / 100) * (100 - dSc4)) / 100) * (100 - dSc5)) / 100) * (100 - dSc6)) / 100) * (100 - dSt1)) / 100) * (100 - dSt2)) / 100

            ' dSconto_netto above is a net unit price, not a percentage: dPrezzo is reduced by
            ' each of the eight discounts in turn. For example, 100 with dSc1 10 and dSc2 5 gives
            ' 90, then 85.5, and the zero discounts leave it there.
            strStm = "SELECT * FROM tabscpr WHERE tb_codscpr = "
            'IMPOSTAZIONE WHERE DELLA TABELLA

            Select Case strCodkeyTabellaProvvigioni
                ' Keys are digit strings appended unquoted to tb_codscpr, and strCodTabScpr keeps
                ' the same text for messages. With agent 12 and class 3, CodiceAgente gives 12 and
                ' ClasseArticolo gives 3.
                Case "CodiceAgente"
                    strStm = strStm & nCodage
                    strCodTabScpr = CStr(nCodage)

                Case "ClasseArticolo"
                    strStm = strStm & nClprar
                    strCodTabScpr = CStr(nClprar)

                ' The agent is followed by the class padded to at least two digits: agent 12 and
                ' class 3 give 1203.
                Case "AgenteClasseArticolo", "AgenteClasseArticoloAAAACC"
                    strStm = strStm & nCodage & nClprar.ToString("00")
                    strCodTabScpr = nCodage & nClprar.ToString("00")

                ' The "0" format adds no padding, so agent 12 and class 3 give 123.
                Case "AgenteClasseArticoloAAAC", "AgenteClasseArticoloAAAAC"
                    strStm = strStm & nCodage & nClprar.ToString("0")
                    strCodTabScpr = nCodage & nClprar.ToString("0")

                ' The class is padded to three digits: agent 12 and class 3 give 12003.
                Case "AgenteClasseArticoloACCC", "AgenteClasseArticoloAAAACCC"
                    strStm = strStm & nCodage & nClprar.ToString("000")
                    strCodTabScpr = nCodage & nClprar.ToString("000")

                ' The agent is followed by the promotion padded to three digits; a caller's -1 was
                ' already turned into 0. Agent 12 and promotion 7 give 12007.
                Case "AgentePromozioneAAAAPPP"
                    strStm = strStm & nCodage & nCodpromoin.ToString("000")
                    strCodTabScpr = nCodage.ToString & nCodpromoin.ToString("000")

                ' Agent, class and promotion, the last two padded to three digits: 12, 3 and 7
                ' give 12003007.
                Case "AgenteClassePromozioneAAACCCPPP"
                    strStm = strStm & nCodage & nClprar.ToString("000") & nCodpromoin.ToString("000")
                    strCodTabScpr = nCodage & nClprar.ToString("000") & nCodpromoin.ToString("000")
                Case Else
                    ' An unsupported option value leaves dProvv at 0 and returns True, so the
                    ' caller learns of it only through strError.
                    strError = oApp.Tr(Me, 130553515519042232, "Opzione di registro \Bsveboll\Opzioni\Opzscpr con valore '|" & strCodkeyTabellaProvvigioni & "|' non ammesso. Provvigioni per l'agente |" & CStr(nCodage) & "| non rilevate.")
                    Return True
            End Select

            strStm = strStm & " AND codditt = " & CLN__STD.CStrSQL(strDitta)

            rsItem = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp", Nothing, Nothing).Tables(0)

            If rsItem.Rows.Count <> 0 Then

                ' The reference price the discount is measured against is chosen in this order.
                ' First comes the caller's dPrezzo when bProvvRelazScontiNoListino is set. Next is
                ' the price list tb_lisscpr when that is positive. Otherwise it is the article's
                ' last cost in ARTPROX.
                nTbLisScpr = CLN__STD.NTSCInt(rsItem.Rows(0)("tb_lisscpr"))

                'Prezzo dagli articoli o da listini se specificato
                If oApp.oGvar.bProvvRelazScontiNoListino Then
                    'se flag di registro settato: allora prendo il prezzo netto unitario
                    dPrezzoListino = dPrezzo
                ElseIf nTbLisScpr > 0 Then
                    'se in tabella c'è un listino impostato, cerco il prezzo di quel listino.
                    Dim dQuantintero As Decimal
                    ' The absolute quantity lets negative quantities match the same quantity bands
                    ' as positive ones.
                    dQuantintero = Math.Abs(dQuant)

                    ' This reads the price-list row for the variant-resolved article: base rows
                    ' with account, currency and promotion all 0, valid on the document date, and
                    ' the quantity inside lc_daquant to lc_aquant. The unit condition strWHSconti
                    ' is added, and the newest row wins.
                    strStm = " SELECT TOP 1 lc_prezzo FROM listini" &
                                   " WHERE lc_codart = " & CLN__STD.CStrSQL(strCodartBackAgeVar) & " " &
                                   " AND lc_conto = 0 AND lc_codvalu = 0 " &
                                   " AND lc_codtpro = 0" &
                                   " AND lc_listino = " & nTbLisScpr &
                                   " AND lc_datagg <= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) &
                                   " AND lc_datscad >= " & CLN__STD.CDataSQL(dtDatdoc.ToShortDateString) &
                                   "  AND lc_daquant <= " & CLN__STD.CDblSQL(dQuantintero.ToString) &
                                   " AND lc_aquant >= " & CLN__STD.CDblSQL(dQuantintero.ToString) & " " &
                                   strWHSconti &
                                   " AND codditt = " & CLN__STD.CStrSQL(strDitta) &
                                   " ORDER BY lc_datagg DESC"

                    Dim rsCercaprezzo As DataTable
                    ' The result goes into its own table, so the tabscpr row in rsItem stays
                    ' available for the band loop below.
                    rsCercaprezzo = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp2", Nothing, Nothing).Tables(0)

                    If rsCercaprezzo.Rows.Count <> 0 Then
                        dPrezzoListino = CLN__STD.NTSCDec(rsCercaprezzo.Rows(0)("lc_prezzo"))
                    Else
                        ' Without a price-list price, no discount percentage can be computed, so
                        ' dProvv is 0 and the problem travels in strError.
                        strError = oApp.Tr(Me, 127792177873906250, "Impossibile trovare il prezzo di listino per calcolare la provvigione di un agente gestito a fasce di sconti.")
                        dProvv = 0
                        rsCercaprezzo.Clear()
                        Return True
                    End If
                    rsCercaprezzo.Clear()
                Else
                    'se in tabella non c'è listino: cerco ultimo costo nella tabella articoli x
                    strStm = "SELECT apx_ultcos FROM ARTPROX WHERE apx_codart = " & CLN__STD.CStrSQL(strCodart) & " "
                    strStm = strStm & " AND codditt = " & CLN__STD.CStrSQL(strDitta)

                    Dim rsCercaCosto As DataTable
                    ' The last cost is looked up by the article code as passed, not by the
                    ' variant-resolved code used for the price list.
                    rsCercaCosto = OpenRecordset(strStm, CLE__APP.DBTIPO.DBAZIENDA, "snaTmp2", Nothing, Nothing).Tables(0)
                    If rsCercaCosto.Rows.Count <> 0 Then
                        dPrezzoListino = CLN__STD.NTSCDec(rsCercaCosto.Rows(0)("apx_ultcos"))
                    Else
                        ' A missing ARTPROX row is handled like a missing price: zero commission,
                        ' message in strError, True returned.
                        strError = oApp.Tr(Me, 127792178232031250, "Impossibile trovare l'ultimo costo di acquisto per calcolare la provvigione di un agente gestito a fasce di sconti.")
                        dProvv = 0
                        rsCercaCosto.Clear()
                        Return True
                    End If
                    rsCercaCosto.Clear()

                End If

                ' This is the effective discount percentage against the reference price, 100 - 100
                ' * net / reference. For example, reference 100 and net 85.5 give 14.5. A net
                ' above the reference gives a negative value, and a zero reference gives 0 instead
                ' of dividing by zero.
                If dPrezzoListino <> 0 Then
                    dTbPercRip = CLN__STD.ArrDbl(100 - ((100 * dSconto_netto) / dPrezzoListino), 2)
                Else
                    dTbPercRip = 0
                End If

                bFasciaTrovata = False

                ' Bands 1 to 12 are checked in order with both bounds inclusive. The first band
                ' that contains the percentage wins, so with overlapping bands the lower index
                ' takes precedence.
                For i As Integer = 1 To 12

                    If CLN__STD.NTSCDec(rsItem.Rows(0)("tb_dasco_" & i)) <= dTbPercRip And _
                      CLN__STD.NTSCDec(rsItem.Rows(0)("tb_asco_" & i)) >= dTbPercRip Then

                        dProvv = CLN__STD.NTSCDec(rsItem.Rows(0)("tb_pprov_" & i))

                        dTbRipartizione = CLN__STD.NTSCDec(rsItem.Rows(0)("tb_pripa_" & i))

                        ' With a nonzero tb_pripa and a band of positive width, the commission
                        ' slides linearly. It runs from tb_pprov + tb_pripa at the lower bound
                        ' down to tb_pprov at the upper bound. For example, band 10 to 20 with
                        ' tb_pprov 5, tb_pripa 2 and discount 14.5 gives 5 + 2 - 4.5 * 2 / 10 =
                        ' 6.1. A zero-width band keeps plain tb_pprov and avoids a division by
                        ' zero.
                        If dTbRipartizione <> 0 Then
                            ' Se è richiesta ripartizione,
                            If (CLN__STD.NTSCDec(rsItem.Rows(0)("tb_asco_" & i)) - CLN__STD.NTSCDec(rsItem.Rows(0)("tb_dasco_" & i))) > 0 Then
                                Dim dScontoDifferenziale As Decimal
                                dScontoDifferenziale = dTbPercRip - CLN__STD.NTSCDec(rsItem.Rows(0)("tb_dasco_" & i))
                                dProvv = CLN__STD.ArrDbl(dProvv + dTbRipartizione - ((dScontoDifferenziale * dTbRipartizione) / (CLN__STD.NTSCDec(rsItem.Rows(0)("tb_asco_" & i)) - CLN__STD.NTSCDec(rsItem.Rows(0)("tb_dasco_" & i)))), 2)
                            End If
                        End If

                        bFasciaTrovata = True

                        Exit For

                    End If

                Next

                ' A percentage outside every band gives zero commission, and the message quotes
                ' the percentage and the table key.
                If Not bFasciaTrovata Then
                    strError = oApp.Tr(Me, 130553515675485195, "La percentuale di sconto netta applicata (|" & Format(dTbPercRip, oApp.FormatSconti) & "| %) non rientra in una delle fasce di sconto per il calcolo della provvigione (codice tabella relazione sconti-provvigioni |" & strCodTabScpr & "|).")
                    dProvv = 0
                    Return True
                End If

            Else
                ' The message for a missing tabscpr row names the key scheme that produced
                ' strCodTabScpr. dProvv stays 0, and True is returned through After2.
                If strCodkeyTabellaProvvigioni = "CodiceAgente" Then
                    strError = oApp.Tr(Me, 130553515694679144, "Codice tabella relazione sconti-provvigioni |" & strCodTabScpr & "| non trovato: codice agente.")
                ElseIf strCodkeyTabellaProvvigioni = "ClasseArticolo" Then
                    strError = oApp.Tr(Me, 130553515713072948, "Codice tabella relazione sconti-provvigioni |" & strCodTabScpr & "| non trovato: classe provvigione articolo.")
                Else
                    strError = oApp.Tr(Me, 130553515728429097, "Codice tabella relazione sconti-provvigioni |" & strCodTabScpr & "| non trovato: combinazione codice agente - classe provvigione articolo.")
                End If
            End If

            rsItem.Clear()

            '**** fine tabella

            GoTo After2

ScA:

            ' Only a table agent with the exception flag on needs more work after the perprov
            ' chain. If no row matched, control goes to the band table; any other agent, or a
            ' match, keeps the perprov result.
            If strTipoTabella = "T" And oApp.oGvar.bScPrconDerogaCliArt Then
                If strTipovalout = " " Then
                    GoTo GTTab
                End If
            End If

After2:


            ' True covers both success and every problem reported through strError.
            Return True

        Catch Err As Exception
            ' Any exception is wrapped in an NTSException built by GestError with strStm, so the
            ' last SQL text attempted goes with the error.
            Throw New NTSException(CLN__STD.GestError(Err, Me, strStm, oApp.InfoError, "", False))
        End Try

    End Function


End Class
