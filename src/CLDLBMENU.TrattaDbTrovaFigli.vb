' Builds and runs one SQL query that returns the component rows of an article's bill of materials
' (movdis rows with data from the parent and child artico rows) for one company, and hands the
' result back through the ByRef dttMovdis. When strGesvarPadr is "K", the rows are reached through
' movdichi and compchi, keyed on a root code. Otherwise movdis is read directly, with extra
' filters for customer, job, size index and third-party supply. When bGestFase is set, a first
' query on cicli finds the highest phase below nFase. If one exists, a UNION ALL appends a
' synthetic row for the article itself at that phase. The same validity-date and padded LIKE code
' filters are appended to each part, and nSortTipoFiglio picks the final ORDER BY.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Always returns True when it completes; the real output is dttMovdis, which is replaced by
    ''' the table OpenRecordset returns. Any failure, from SQL text or string handling, surfaces as
    ''' an NTSException instead. strTipoArtConf is read only on the "K" path with bDbDoc set, and
    ''' lLotto only in the non-"K" job filter when bDbDoc is False. nFase matters only when
    ''' bGestFase is set. bDbDoc switches between two column layouts, and every UNION ALL part must
    ''' keep the same layout.
    ''' </summary>
    Public Overridable Function TrattaDb_TrovaFigli(ByVal strDitta As String, _
                                             ByRef dttMovdis As DataTable, _
                                             ByVal strTipoArtConf As String, _
                                             ByVal strCodart As String, _
                                             ByVal strCodRoot As String, _
                                             ByVal strGesvarPadr As String, _
                                             ByVal bNoFiltroDataVal As Boolean, _
                                             ByVal bUsaFiltroPadre As Boolean, _
                                             ByVal strTipoRoot As String, _
                                             ByVal dtDatValConv As DateTime, _
                                             ByVal nSortTipoFiglio As Integer, _
                                             ByVal bEscludiFornitoDaTerz As Boolean, _
                                             ByVal lCodclie As Integer, _
                                             ByVal lLotto As Integer, _
                                             ByVal bUsaFiltroCommessa As Boolean, _
                                             ByVal lCommeca As Integer, _
                                             ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer, _
                                             ByVal bGestFase As Boolean, ByVal nFase As Integer, _
                                             Optional ByVal bDbDoc As Boolean = False) As Boolean


        ' Holds the statement being built, and is also passed to GestError so the failing SQL text
        ' is reported with the error.
        Dim strSQL As String = ""
        ' Used only for the previous-phase lookup; the main result goes straight into dttMovdis.
        Dim dt As New DataTable
        ' Previous phase found in cicli, or -1 when none exists. It is set only under bGestFase
        ' and read only under bGestFase, so it is never used unassigned.
        Dim nFaseNoRoot As Integer
        Try

            'trovo la fase precedente
            If strGesvarPadr = "K" Then
                ' A phase lookup runs first because its result decides whether the synthetic row
                ' for the article itself is appended to the main query further down.
                If bGestFase Then
                    ' With -1 left in place when no earlier phase exists, the test before the
                    ' UNION ALL skips the synthetic row.
                    nFaseNoRoot = -1 ' marca di fase inesistente

                    ' Both variants take the highest cicli phase strictly below nFase for the
                    ' article's bill. The join runs through ciclichi to compchi so that only cycle
                    ' rows tied to the matching key are considered. They differ only in the
                    ' cch_codart value they require.
                    If bDbDoc Then
                        ' Here cch_codart is derived from the article's own code on the SQL side:
                        ' the character eighth from the end is replaced by strTipoArtConf. For
                        ' example, with ar_codart "AB1CDEFGHI" (10 characters), Left(..., 2) gives
                        ' "AB", and Right(..., 7) gives "CDEFGHI". The required value is therefore
                        ' "AB" + strTipoArtConf + "CDEFGHI", so the "1" is swapped.
                        strSQL = " SELECT TOP 1 cicli.dd_fase" & _
                              " FROM compchi" & _
                              " INNER JOIN ((distbas" & _
                              " INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " & _
                              " INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " & _
                              " LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove)" & _
                              " ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_coddb = cicli.dd_coddb) AND (ciclichi.ddc_riga = cicli.dd_riga))" & _
                              " ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb)" & _
                              " ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_codchia = ciclichi.ddc_codchia) AND (compchi.cch_valchia = ciclichi.ddc_valchia)" & _
                              " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                              " AND ar_codart = " & CStrSQL(strCodart) & _
                              " AND cch_codart =" & _
                              " Left(artico.ar_codart, Len(artico.ar_codart) - 8) + " & CStrSQL(strTipoArtConf) & _
                              " + Right(artico.ar_codart, 7) AND" & _
                              " cicli.dd_fase < " & nFase
                    Else
                        ' Without bDbDoc the key code is taken as given in strCodRoot instead of
                        ' being derived from the article code.
                        strSQL = " SELECT TOP 1 cicli.dd_fase" & _
                                    " FROM compchi" & _
                                    " INNER JOIN ((distbas" & _
                                    " INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " & _
                                    " INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " & _
                                    " LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove)" & _
                                    " ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_coddb = cicli.dd_coddb) AND (ciclichi.ddc_riga = cicli.dd_riga))" & _
                                    " ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb)" & _
                                    " ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_codchia = ciclichi.ddc_codchia) AND (compchi.cch_valchia = ciclichi.ddc_valchia)" & _
                                    " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                    " AND ar_codart = " & CStrSQL(strCodart) & _
                                    " AND cch_codart = " & CStrSQL(strCodRoot) & _
                                    " AND cicli.dd_fase < " & nFase

                    End If

                    ' non filtro sulla data di validita'
                    If Not bNoFiltroDataVal Then
                        ' Both bounds are inclusive: a cycle row counts only if dtDatValConv lies
                        ' between dd_dtinval and dd_dtfival, with both converted by CDataSQL.
                        strSQL = strSQL + " AND cicli.dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND cicli.dd_dtfival >=" & CDataSQL(dtDatValConv)
                    End If

                    ' filtro articolo padre
                    If bUsaFiltroPadre Then
                        ' The code-pattern filters are applied only when the root type is a single
                        ' space or "O". Any other strTipoRoot skips them even when bUsaFiltroPadre
                        ' is True.
                        If strTipoRoot = " " Or strTipoRoot = "O" Then
                            ' The article code is the tested value and the stored dd_filtart or
                            ' dd_filtart2 column is the LIKE pattern, so wildcards live in the
                            ' table. Each code is padded with spaces and cut to exactly
                            ' CodartMaxLen characters. If CodartMaxLen were 6, "AB" would become
                            ' "AB    " and a 9-character code would lose its last 3 characters. On
                            ' Unicode databases the literal is cast to nvarchar of that length.
                            If oApp.Db.SQLUnicode Then
                                strSQL = strSQL & " AND cast(" & _
                                         CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                          " as nvarchar(" & CodartMaxLen & "))" & _
                                          " LIKE cicli.dd_filtart"

                                strSQL = strSQL & " AND cast(" & _
                                         CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                          " as nvarchar(" & CodartMaxLen & "))" & _
                                          " LIKE cicli.dd_filtart2"
                            Else
                                ' Same comparison as the Unicode branch, without the cast;
                                ' strCodart is matched against dd_filtart and strCodRoot against
                                ' dd_filtart2.
                                strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart"
                                strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart2"
                            End If
                        End If
                    End If
                    ' Descending order combined with TOP 1 makes the single returned row the
                    ' largest dd_fase below nFase. For example, with phases 10, 20 and 30 and
                    ' nFase = 30, the query returns 20.
                    strSQL = strSQL + " ORDER BY cicli.dd_fase DESC"

                    ' The lookup result is read only from its first row; an empty table leaves
                    ' nFaseNoRoot at -1.
                    dt = Me.OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ' NTSCInt converts the dd_fase cell to an Integer before it is stored as
                        ' the previous phase.
                        nFaseNoRoot = NTSCInt(dt.Rows(0).Item("dd_fase"))
                    End If
                    ' Only the rows are cleared; dt is not read again in this method.
                    dt.Clear()
                End If

                'recupero le righe del root 
                If bDbDoc Then
                    ' For children whose own ar_tipoopz is 'C', md_codfigli is rebuilt from
                    ' strCodRoot with the character eighth from the end replaced by the child's
                    ' ar_tipo. With strCodRoot "XY12345678" and ar_tipo "Z", the result is "XY" +
                    ' "Z" + "2345678". The VB Left call needs strCodRoot to be at least 8
                    ' characters long. This layout has no db_fantasma column, matching the bDbDoc
                    ' synthetic row below.
                    strSQL = " SELECT distbas.db_fascialiv," & _
                                              " movdis.md_coddb," & _
                                              " movdis.md_riga," & _
                                              " (CASE WHEN articoFiglio.ar_tipoopz= 'C' THEN " & CStrSQL(Left(strCodRoot, Len(strCodRoot) - 8)) & " + articoFiglio.ar_tipo + " & CStrSQL(Right(strCodRoot, 7)) & " ELSE movdis.md_codfigli END) as md_codfigli," & _
                                              " movdis.md_unmis," & _
                                              " movdis.md_quant," & _
                                              " movdis.md_ump," & _
                                              " movdis.md_quantump," & _
                                              " movdis.md_tipofigl," & _
                                              " movdis.md_sfrido," & _
                                              " movdis.md_sottopr," & _
                                              " movdis.md_perpz," & _
                                              " movdis.md_note," & _
                                              " movdis.md_formula," & _
                                              " movdis.md_dtinval," & _
                                              " movdis.md_dtfival," & _
                                              " movdis.md_proven," & _
                                              " movdis.md_codmaga," & _
                                              " movdis.md_ultmaga," & _
                                              " movdis.md_commeca, movdis.md_filtart," & _
                                              " movdis.md_filtart2," & _
                                              " movdis.md_perpian," & _
                                              " movdis.md_perpian2," & _
                                              " movdis.md_ritardo," & _
                                              " movdis.md_faseiniz," & _
                                              " movdis.md_coclie, movdis.md_lottoin, movdis.md_lottofi," & _
                                              " movdis.md_misura1," & _
                                              " movdis.md_misura2," & _
                                              " movdis.md_misura3," & _
                                              " movdis.md_interr," & _
                                              " movdis.md_fasefigli," & _
                                              " articoPadre.ar_tipoopz AS TipoOpzPadre," & _
                                              " articoPadre.ar_rrfence AS RRFence," & _
                                              " articoPadre.ar_fcorrlt AS Fcorrlt," & _
                                              " articoFiglio.ar_tipoopz AS TipoOpzFiglio," & _
                                              " articoFiglio.ar_unmis," & _
                                              " articoFiglio.ar_descr," & _
                                              " articoFiglio.ar_desint," & _
                                              " articoFiglio.ar_codiva," & _
                                              " articoFiglio.ar_contros," & _
                                              " articoFiglio.ar_note," & _
                                              " articoFiglio.ar_forn," & _
                                              " articoFiglio.ar_famprod," & _
                                              " articoFiglio.ar_perqta," & _
                                              " articoFiglio.ar_stainv," & _
                                              " articoFiglio.ar_consmrp," & _
                                              " articoFiglio.ar_pesoca," & _
                                              " 'N' AS FiglioFantasma, articoFiglio.ar_gesfasi as ar_gesfasi "
                    ' The parent is found through distbas on its bill code. Its movdis rows count
                    ' only when movdichi links them to a compchi key whose cch_codart is the
                    ' parent code with strTipoArtConf swapped in, eighth from the end, as in the
                    ' phase lookup.
                    strSQL = strSQL & _
                                  " FROM ((distbas INNER JOIN artico AS articoPadre ON distbas.codditt = articoPadre.codditt AND distbas.db_coddb = articoPadre.ar_coddb) " & _
                                  " INNER JOIN (movdichi INNER JOIN (movdis INNER JOIN artico AS articoFiglio ON movdis.codditt = articoFiglio.codditt AND movdis.md_codfigli = articoFiglio.ar_codart) " & _
                                  " ON (movdichi.codditt = movdis.codditt) AND (movdichi.mdc_coddb = movdis.md_coddb) AND (movdichi.mdc_riga = movdis.md_riga)) " & _
                                  " ON distbas.codditt = movdis.codditt AND distbas.db_coddb = movdis.md_coddb)" & _
                                    " INNER JOIN compchi ON (movdichi.codditt = compchi.codditt) AND (movdichi.mdc_valchia = compchi.cch_valchia) AND (movdichi.mdc_codchia = compchi.cch_codchia)" & _
                                    " WHERE articoPadre.codditt = " & CStrSQL(strDitta) & _
                                    " AND articoPadre.ar_codart = " & CStrSQL(strCodart) & _
                                    " AND cch_codart =" & _
                                    " Left(articoPadre.ar_codart, Len(articoPadre.ar_codart) - 8) + " & CStrSQL(strTipoArtConf) & _
                                    " + Right(articoPadre.ar_codart, 7)"

                Else

                    ' The non-bDbDoc layout also returns db_fantasma as its second column.
                    ' Children whose ar_tipoopz is 'C' get the rebuilt code, a blank TipoOpzFiglio
                    ' and GesvarFiglio 'K'. Every row is tagged TipRiga 'M', so callers can tell
                    ' real bill rows from the synthetic 'C' row.
                    strSQL = " SELECT distbas.db_fascialiv, distbas.db_fantasma," & _
                                                   " movdis.md_coddb," & _
                                                   " movdis.md_riga," & _
                                                   " (CASE WHEN articoFiglio.ar_tipoopz = 'C' THEN " & CStrSQL(Left(strCodRoot, Len(strCodRoot) - 8)) & " + articoFiglio.ar_tipo + " & CStrSQL(Right(strCodRoot, 7)) & " ELSE movdis.md_codfigli END) as md_codfigli," & _
                                                   " movdis.md_unmis," & _
                                                   " movdis.md_quant," & _
                                                   " movdis.md_ump," & _
                                                   " movdis.md_quantump," & _
                                                   " movdis.md_tipofigl," & _
                                                   " movdis.md_sfrido," & _
                                                   " movdis.md_sottopr," & _
                                                   " movdis.md_perpz," & _
                                                   " movdis.md_note," & _
                                                   " movdis.md_formula," & _
                                                   " movdis.md_dtinval," & _
                                                   " movdis.md_dtfival," & _
                                                   " movdis.md_proven," & _
                                                   " movdis.md_codmaga," & _
                                                   " movdis.md_ultmaga," & _
                                                   " movdis.md_commeca, movdis.md_filtart," & _
                                                   " movdis.md_filtart2," & _
                                                   " movdis.md_perpian," & _
                                                   " movdis.md_perpian2," & _
                                                   " movdis.md_ritardo," & _
                                                   " movdis.md_faseiniz," & _
                                                   " movdis.md_coclie, movdis.md_lottoin, movdis.md_lottofi," & _
                                                   " movdis.md_misura1," & _
                                                   " movdis.md_misura2," & _
                                                   " movdis.md_misura3," & _
                                                   " movdis.md_interr," & _
                                                   " movdis.md_fasefigli," & _
                                                   " articoPadre.ar_tipoopz AS TipoOpzPadre," & _
                                                   " articoPadre.ar_rrfence AS RRFence," & _
                                                   " articoPadre.ar_fcorrlt AS FCorrlt," & _
                                                   " articoPadre.ar_gesvar AS GesvarPadre," & _
                                                   " (CASE WHEN articoFiglio.ar_tipoopz= 'C' THEN ' ' ELSE articoFiglio.ar_tipoopz END) AS TipoOpzFiglio," & _
                                                   " articoFiglio.ar_unmis," & _
                                                   " (CASE WHEN articoFiglio.ar_tipoopz= 'C' THEN 'K' ELSE articoFiglio.ar_gesvar END) AS GesvarFiglio," & _
                                                   " articoFiglio.ar_tipo," & _
                                                   " 'N' AS FiglioFantasma," & _
                                                   " articoPadre.ar_gescomm AS GescommPadre," & _
                                                   " articoFiglio.ar_gesfasi AS GesfasiFiglio," & _
                                                   " articoFiglio.ar_makebuy AS MakeBuyFiglio," & _
                                                   " 'M' AS TipRiga"

                    ' Same join chain as the bDbDoc variant, but here compchi must match
                    ' strCodRoot exactly.
                    strSQL = strSQL & _
                                " FROM ((distbas INNER JOIN artico AS articoPadre ON distbas.codditt = articoPadre.codditt AND distbas.db_coddb = articoPadre.ar_coddb) " & _
                                " INNER JOIN (movdichi INNER JOIN (movdis INNER JOIN artico AS articoFiglio ON movdis.codditt = articoFiglio.codditt AND movdis.md_codfigli = articoFiglio.ar_codart) " & _
                                " ON (movdichi.codditt = movdis.codditt) AND (movdichi.mdc_coddb = movdis.md_coddb) AND (movdichi.mdc_riga = movdis.md_riga)) " & _
                                " ON distbas.codditt = movdis.codditt AND distbas.db_coddb = movdis.md_coddb)" & _
                                " INNER JOIN compchi ON (movdichi.codditt = compchi.codditt) AND (movdichi.mdc_valchia = compchi.cch_valchia) AND (movdichi.mdc_codchia = compchi.cch_codchia)" & _
                                " WHERE articoPadre.codditt = " & CStrSQL(strDitta) & _
                                " AND articoPadre.ar_codart = " & CStrSQL(strCodart) & _
                                " AND cch_codart = " & CStrSQL(strCodRoot)
                End If

                ' With phases managed, only components that start in phase nFase are returned.
                If bGestFase Then
                    strSQL = strSQL + " AND movdis.md_faseiniz = " & nFase
                End If

                ' non filtro sulla data di validita'
                If Not bNoFiltroDataVal Then
                    ' md_dtinval and md_dtfival bound the component row's validity, both ends
                    ' inclusive.
                    strSQL = strSQL + " AND md_dtinval <= " & CDataSQL(dtDatValConv) & _
                                        " AND md_dtfival >= " & CDataSQL(dtDatValConv)
                End If

                ' filtro articolo padre
                If bUsaFiltroPadre Then
                    ' Same padded-code LIKE filters as in the phase lookup, applied here to the
                    ' movdis pattern columns md_filtart and md_filtart2.
                    If strTipoRoot = " " Or strTipoRoot = "O" Then
                        If oApp.Db.SQLUnicode Then
                            strSQL = strSQL & " AND cast(" & _
                                     CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                      " as nvarchar(" & CodartMaxLen & "))" & _
                                      " LIKE md_filtart"

                            strSQL = strSQL & " AND cast(" & _
                                     CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                      " as nvarchar(" & CodartMaxLen & "))" & _
                                      " LIKE md_filtart2"
                        Else
                            strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE md_filtart"
                            strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE md_filtart2"
                        End If
                    End If
                End If

                ' The synthetic row is appended only when the lookup found an earlier phase. It
                ' represents the article itself with quantity 1, md_riga 0, md_faseiniz set to
                ' nFase and md_fasefigli set to the earlier phase. Its columns are positional, and
                ' must match the main SELECT in number, order and compatible type, because UNION
                ' ALL pairs them by position.
                If bGestFase Then
                    If nFaseNoRoot <> -1 Then
                        If bDbDoc Then
                            ' The column layout mirrors the bDbDoc main SELECT: no db_fantasma
                            ' second column, and FiglioFantasma taken from this article's own
                            ' distbas row. TOP 1 keeps a single row even if several cycle rows
                            ' share the earlier phase. The opening parenthesis lets that TOP apply
                            ' to this part alone, and it is closed after the filters.
                            strSQL = strSQL & " UNION ALL (SELECT TOP 1 distbas.db_fascialiv, cicli.dd_coddb AS md_coddb, 0 AS md_riga," & _
                                              " artico.ar_codart AS md_codfigli, artico.ar_unmis AS md_unmis, 1 AS md_quant," & _
                                              " artico.ar_unmis AS md_ump, 1 AS md_quantump, Null AS md_tipofigl, 0 AS mf_sfrido," & _
                                              " 'N' AS md_sottopr, 1 AS md_perpz, Null AS md_note, Null AS md_formula, cicli.dd_dtinval AS md_dtinval," & _
                                              " cicli.dd_dtfival AS md_dtfival, cicli.dd_terzista AS md_proven, cicli.dd_magcent AS md_codmaga," & _
                                              " cicli.dd_magtran AS md_ultmaga, cicli.dd_commeca AS md_commeca, cicli.dd_filtart AS md_filtart, cicli.dd_filtart2 AS md_filtart2," & _
                                              " 1 AS md_perpian, 1 AS md_perpian2, 0 AS md_ritardo, " & _
                                              nFase & " AS md_faseiniz, 0 AS md_coclie, 0 As md_lottoin, 0 AS md_lottofi, 0 AS md_misura1," & _
                                              " 0 AS md_misura2, 0 AS md_misura3, 'N' AS md_interr, cicli.dd_fase AS md_fasefigli," & _
                                              " artico.ar_tipoopz AS TipoOpzPadre," & _
                                              " artico.ar_rrfence AS RRFence," & _
                                              " artico.ar_fcorrlt AS FCorrlt," & _
                                              " artico.ar_tipoopz AS TipoOpzFiglio," & _
                                              " artico.ar_unmis," & _
                                              " artico.ar_descr," & _
                                              " artico.ar_desint," & _
                                              " artico.ar_codiva," & _
                                              " artico.ar_contros," & _
                                              " artico.ar_note," & _
                                              " artico.ar_forn," & _
                                              " artico.ar_famprod," & _
                                              " artico.ar_perqta," & _
                                              " artico.ar_stainv," & _
                                              " artico.ar_consmrp," & _
                                              " artico.ar_pesoca," & _
                                              " distbas.db_fantasma AS FiglioFantasma," & _
                                              " artico.ar_gesfasi "
                            ' The WHERE reuses the phase-lookup joins, but now pins dd_fase to the
                            ' phase already found instead of searching below nFase.
                            strSQL = strSQL & " FROM compchi INNER JOIN ((distbas" & _
                                              " INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " & _
                                              " INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " & _
                                              " LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove)" & _
                                              " ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_coddb = cicli.dd_coddb) AND (ciclichi.ddc_riga = cicli.dd_riga))" & _
                                              " ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb)" & _
                                              " ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_codchia = ciclichi.ddc_codchia) AND (compchi.cch_valchia = ciclichi.ddc_valchia)" & _
                                              " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                              " AND ar_codart = " & CStrSQL(strCodart) & _
                                              " AND cch_codart =" & _
                                              " Left(artico.ar_codart, Len(artico.ar_codart) - 8) + " & CStrSQL(strTipoArtConf) & _
                                              " + Right(artico.ar_codart, 7) AND" & _
                                              " cicli.dd_fase = " & nFaseNoRoot
                        Else
                            ' md_codfigli is the literal strCodart rather than a column.
                            ' GesvarPadre and GesvarFiglio both come from the same article.
                            ' MakeBuyFiglio is a blank and TipRiga is 'C', so the layout matches
                            ' the non-bDbDoc main SELECT column for column.
                            strSQL = strSQL & " UNION ALL (SELECT TOP 1 distbas.db_fascialiv, distbas.db_fantasma, cicli.dd_coddb AS md_coddb, 0 AS md_riga, " & _
                                              CStrSQL(strCodart) & " AS md_codfigli, artico.ar_unmis AS md_unmis, 1 AS md_quant," & _
                                              " artico.ar_unmis AS md_ump, 1 AS md_quantump, Null AS md_tipofigl, 0 AS mf_sfrido," & _
                                              " 'N' AS md_sottopr, 1 AS md_perpz, Null AS md_note, Null AS md_formula, cicli.dd_dtinval AS md_dtinval," & _
                                              " cicli.dd_dtfival AS md_dtfival, cicli.dd_terzista AS md_proven, cicli.dd_magcent AS md_codmaga," & _
                                              " cicli.dd_magtran AS md_ultmaga, cicli.dd_commeca AS md_commeca, cicli.dd_filtart AS md_filtart, cicli.dd_filtart2 AS md_filtart2," & _
                                              " 1 AS md_perpian, 1 AS md_perpian2, 0 AS md_ritardo, " & _
                                              nFase & " AS md_faseiniz, 0 AS md_coclie, 0 As md_lottoin, 0 AS md_lottofi, 0 AS md_misura1," & _
                                              " 0 AS md_misura2, 0 AS md_misura3, 'N' AS md_interr, cicli.dd_fase AS md_fasefigli," & _
                                              " artico.ar_tipoopz AS TipoOpzPadre," & _
                                              " artico.ar_rrfence AS RRFence," & _
                                              " artico.ar_fcorrlt AS FCorrlt," & _
                                              " artico.ar_gesvar AS GesvarPadre," & _
                                              " artico.ar_tipoopz AS TipoOpzFiglio," & _
                                              " artico.ar_unmis," & _
                                              " artico.ar_gesvar AS GesvarFiglio," & _
                                              " artico.ar_tipo," & _
                                              " distbas.db_fantasma AS FiglioFantasma," & _
                                              " artico.ar_gescomm AS GescommPadre," & _
                                              " artico.ar_gesfasi AS GesfasiFiglio," & _
                                              " ' ' AS MakeBuyFiglio," & _
                                              " 'C' AS TipRiga"

                            ' Same cycle joins as the non-bDbDoc phase lookup, restricted to the
                            ' earlier phase and keyed on strCodRoot.
                            strSQL = strSQL & " FROM compchi INNER JOIN ((distbas" & _
                                              " INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " & _
                                              " INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " & _
                                              " LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove)" & _
                                              " ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_coddb = cicli.dd_coddb) AND (ciclichi.ddc_riga = cicli.dd_riga))" & _
                                              " ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb)" & _
                                              " ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_codchia = ciclichi.ddc_codchia) AND (compchi.cch_valchia = ciclichi.ddc_valchia)" & _
                                              " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                              " AND ar_codart = " & CStrSQL(strCodart) & _
                                              " AND cch_codart = " & CStrSQL(strCodRoot) & _
                                              " AND cicli.dd_fase = " & nFaseNoRoot
                        End If
                        ' non filtro sulla data di validita'
                        If Not bNoFiltroDataVal Then
                            ' The synthetic row gets the same validity-date test as the lookup
                            ' that found its phase, so it is never built from a cycle row outside
                            ' the date.
                            strSQL = strSQL + " AND cicli.dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND cicli.dd_dtfival >=" & CDataSQL(dtDatValConv)
                        End If

                        ' filtro articolo padre
                        If bUsaFiltroPadre Then
                            ' Same root-type and Unicode rules as above, applied to the cycle's
                            ' own pattern columns.
                            If strTipoRoot = " " Or strTipoRoot = "O" Then
                                If oApp.Db.SQLUnicode Then
                                    strSQL = strSQL & " AND cast(" & _
                                             CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                              " as nvarchar(" & CodartMaxLen & "))" & _
                                              " LIKE cicli.dd_filtart"

                                    strSQL = strSQL & " AND cast(" & _
                                             CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                              " as nvarchar(" & CodartMaxLen & "))" & _
                                              " LIKE cicli.dd_filtart2"
                                Else
                                    strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart"
                                    strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart2"
                                End If
                            End If
                        End If


                        ' Closes the parenthesis opened after UNION ALL, so the shared ORDER BY
                        ' appended at the end applies to the whole union.
                        strSQL = strSQL + " )"
                    End If
                End If

            Else
                ' Outside the "K" path the previous phase is looked up directly on cicli joined to
                ' the article by bill code. The customer and job filters are also applied here, so
                ' the phase found follows the same overrides as the synthetic row built from it.
                If bGestFase Then
                    nFaseNoRoot = -1 ' marca di fase inesistente
                    strSQL = " SELECT TOP 1 cicli.dd_fase" & _
                          " FROM cicli" & _
                          " INNER JOIN artico ON cicli.codditt = artico.codditt And cicli.dd_coddb = artico.ar_coddb" & _
                          " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                          " AND artico.ar_codart = " & CStrSQL(strCodart) & _
                          " AND cicli.dd_fase < " & nFase

                    ' non filtro sulla data di validita'
                    If Not bNoFiltroDataVal Then
                        ' Inclusive validity test on the cycle row, as on the "K" path.
                        strSQL = strSQL + " AND cicli.dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND cicli.dd_dtfival >=" & CDataSQL(dtDatValConv)
                    End If

                    ' filtro articolo padre
                    If bUsaFiltroPadre Then
                        ' Padded-code LIKE filters on dd_filtart and dd_filtart2, with the same
                        ' root-type and Unicode rules.
                        If strTipoRoot = " " Or strTipoRoot = "O" Then
                            If oApp.Db.SQLUnicode Then
                                strSQL = strSQL & " AND cast(" & _
                                         CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                          " as nvarchar(" & CodartMaxLen & "))" & _
                                          " LIKE cicli.dd_filtart"

                                strSQL = strSQL & " AND cast(" & _
                                         CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                          " as nvarchar(" & CodartMaxLen & "))" & _
                                          " LIKE cicli.dd_filtart2"
                            Else
                                strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart"
                                strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart2"
                            End If

                        End If
                    End If
                    ' Customer 0 keeps only generic cycle rows.
                    If lCodclie = 0 Then
                        strSQL = strSQL + " AND cicli.dd_coclie = 0"
                    Else
                        ' For a real customer, rows for that customer are kept. A generic row
                        ' (dd_coclie 0) is kept only if its phase number is not among those
                        ' returned by the subquery for this customer. For example, if generic
                        ' phases 10 and 20 exist and the customer has its own phase 20, the result
                        ' holds generic 10 and the customer's 20.
                        strSQL = strSQL & " AND (( cicli.dd_coclie = " & lCodclie & ") OR ( cicli.dd_coclie = 0 AND cicli.dd_fase NOT IN (SELECT T1.dd_fase" & _
                                                  " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb) INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" & _
                                                  " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                                  " AND ar_codart = " & CStrSQL(strCodart)
                        ' The subquery applies the same date window, so a customer phase that is
                        ' out of date does not hide the generic one.
                        If Not bNoFiltroDataVal Then
                            strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv)
                        End If
                        ' Closes the subquery, the OR branch and the outer condition.
                        strSQL = strSQL & " AND T1.dd_coclie = " & lCodclie & "))   ) "
                    End If

                    ' Job filtering follows the customer pattern: job 0 keeps only generic rows.
                    ' Otherwise a generic phase survives only when the subquery finds no phase
                    ' with the same number for lCommeca.
                    If bUsaFiltroCommessa Then
                        If lCommeca = 0 Then
                            strSQL = strSQL & " AND cicli.dd_commeca = 0 "
                        Else
                            strSQL = strSQL & " AND (( cicli.dd_commeca = " & lCommeca & ") OR ( cicli.dd_commeca = 0 AND cicli.dd_fase NOT IN  (SELECT T1.dd_fase" & _
                                                  " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb) INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" & _
                                                  " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                                  " AND ar_codart = " & CStrSQL(strCodart)
                            If Not bNoFiltroDataVal Then
                                strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv)
                            End If
                            ' Closes the job subquery and both enclosing conditions.
                            strSQL = strSQL & " AND T1.dd_commeca = " & lCommeca & " ))   ) "
                        End If
                    End If

                    ' Descending order with TOP 1 returns the highest qualifying phase below
                    ' nFase.
                    strSQL = strSQL + " ORDER BY cicli.dd_fase DESC"

                    ' An empty result leaves nFaseNoRoot at -1, so no synthetic row is added
                    ' later.
                    dt = Me.OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        nFaseNoRoot = NTSCInt(dt.Rows(0).Item("dd_fase"))
                    End If
                    dt.Clear()
                End If

                ' Only the SELECT list is chosen here; the FROM and all filters after it are
                ' shared by both bDbDoc variants.
                If bDbDoc Then
                    If bGestFase Then
                        ' With phases managed the columns are listed one by one instead of
                        ' movdis.*, so they line up with the synthetic row that UNION ALL appends.
                        ' md_tctipo is included because that row supplies 'F' in the same
                        ' position. FiglioFantasma comes from the child's own bill, distbas_1.
                        strSQL = " SELECT distbas.db_fascialiv, md_coddb, md_riga, md_codfigli, md_unmis, md_quant, md_ump, md_quantump, md_tipofigl, md_sfrido, md_sottopr, md_perpz, md_note, md_formula, md_dtinval, md_dtfival, md_proven, md_codmaga, md_ultmaga, md_commeca, md_filtart, md_filtart2, md_perpian, md_perpian2, md_ritardo, md_faseiniz, md_coclie, md_lottoin, md_lottofi, md_misura1, md_misura2, md_misura3, md_interr, md_fasefigli, md_tctipo, articoPadre.ar_tipoopz AS TipoOpzPadre, articoPadre.ar_rrfence AS RRFence, articoPadre.ar_fcorrlt AS Fcorrlt, " & _
                                  " articoPadre.ar_gesvar AS GesvarPadre," & _
                                  "articoFiglio.ar_tipoopz AS TipoOpzFiglio, articoFiglio.ar_codtagl AS TaglieColoriFiglio, articoFiglio.ar_unmis, articoFiglio.ar_gesvar AS GesvarFiglio, articoFiglio.ar_descr, articoFiglio.ar_desint, articoFiglio.ar_codiva, articoFiglio.ar_contros, articoFiglio.ar_note, articoFiglio.ar_forn, articoFiglio.ar_famprod, articoFiglio.ar_perqta, articoFiglio.ar_stainv, articoFiglio.ar_consmrp, articoFiglio.ar_pesoca, articoFiglio.ar_gesfasi," & _
                                  " distbas_1.db_fantasma AS FiglioFantasma, articoFiglio.ar_makebuy AS MakeBuyFiglio "

                    Else
                        ' Without phase management no UNION is built, so movdis.* can return every
                        ' component column as stored.
                        strSQL = " SELECT distbas.db_fascialiv, movdis.*, articoPadre.ar_tipoopz AS TipoOpzPadre, articoPadre.ar_rrfence AS RRFence, articoPadre.ar_fcorrlt AS Fcorrlt, " & _
                                   "articoFiglio.ar_tipoopz AS TipoOpzFiglio, articoFiglio.ar_unmis, articoFiglio.ar_descr, articoFiglio.ar_desint, articoFiglio.ar_codiva, articoFiglio.ar_contros, articoFiglio.ar_note, articoFiglio.ar_forn, articoFiglio.ar_famprod, articoFiglio.ar_perqta, articoFiglio.ar_stainv, articoFiglio.ar_consmrp, articoFiglio.ar_pesoca," & _
                                   "distbas_1.db_fantasma AS FiglioFantasma, " & _
                                   "articoPadre.ar_gesvar AS GesvarPadre, articoFiglio.ar_codtagl as TaglieColoriFiglio,  articoFiglio.ar_gesfasi as ar_gesfasi"

                    End If


                Else
                    ' The non-bDbDoc list always begins with db_fascialiv and db_fantasma,
                    ' matching the first two columns of its synthetic row.
                    strSQL = "SELECT distbas.db_fascialiv, distbas.db_fantasma,"
                    ' Explicit columns under bGestFase keep the positional match the UNION ALL
                    ' needs; otherwise movdis.* is used.
                    If bGestFase Then
                        strSQL = strSQL + " md_coddb, md_riga, md_codfigli, md_unmis, md_quant, md_ump, md_quantump, md_tipofigl," & _
                                          " md_sfrido, md_sottopr, md_perpz, md_note, md_formula, md_dtinval, md_dtfival, md_proven," & _
                                          " md_codmaga, md_ultmaga, md_commeca, md_filtart, md_filtart2, md_perpian, md_perpian2, md_ritardo," & _
                                          " md_faseiniz, md_coclie, md_lottoin, md_lottofi, md_misura1, md_misura2, md_misura3, md_interr," & _
                                          " md_fasefigli, md_tctipo,"
                    Else
                        strSQL = strSQL + " movdis.*,"
                    End If

                    ' MakeBuyFiglio prefers the artfasi value for the child in the component's
                    ' phase and falls back to the child article's ar_makebuy when no artfasi row
                    ' matched. TipRiga 'M' marks real bill rows.
                    strSQL = strSQL + " articoPadre.ar_tipoopz AS TipoOpzPadre, articoPadre.ar_rrfence AS RRFence, articoPadre.ar_fcorrlt AS FCorrlt," & _
                                      " articoPadre.ar_gesvar AS GesvarPadre, " & _
                                      "articoFiglio.ar_tipoopz AS TipoOpzFiglio, articoFiglio.ar_codtagl as TaglieColoriFiglio, articoFiglio.ar_unmis, articoFiglio.ar_gesvar AS GesvarFiglio, " & _
                                      "articoFiglio.ar_tipo, distbas_1.db_fantasma AS FiglioFantasma, articoPadre.ar_gescomm AS GescommPadre, " & _
                                      "articoFiglio.ar_gesfasi AS GesfasiFiglio, " & _
                                      "CASE WHEN artfasi.af_makebuy IS NULL THEN articoFiglio.ar_makebuy ELSE artfasi.af_makebuy END As MakeBuyFiglio, " & _
                                      "'M' AS TipRiga"
                End If


                ' The FROM clause is shared by all non-"K" variants. artfasi is left-joined on
                ' child code and md_fasefigli, so components without a phase row are kept.
                ' distbas_1 is left-joined on the child's own bill code to supply FiglioFantasma,
                ' and children without a bill stay in the result with a null value.
                strSQL = strSQL + _
                         " FROM ((distbas INNER JOIN ((movdis INNER JOIN artico AS articoFiglio ON movdis.codditt = articoFiglio.codditt AND movdis.md_codfigli = articoFiglio.ar_codart)" & _
                         " LEFT JOIN artfasi ON movdis.codditt = artfasi.codditt AND movdis.md_codfigli = artfasi.af_codart AND movdis.md_fasefigli = artfasi.af_fase)" & _
                         " ON distbas.codditt = movdis.codditt AND distbas.db_coddb = movdis.md_coddb) INNER JOIN artico AS articoPadre ON distbas.codditt = articoPadre.codditt AND distbas.db_coddb = articoPadre.ar_coddb) " & _
                         " LEFT JOIN distbas AS distbas_1 ON articoFiglio.codditt = distbas_1.codditt AND articoFiglio.ar_coddb = distbas_1.db_coddb" & _
                         " WHERE articoPadre.codditt = " & CStrSQL(strDitta) & _
                         " AND articoPadre.ar_codart = " & CStrSQL(strCodart)

                ' Only components starting in phase nFase are returned when phases are managed.
                If bGestFase Then
                    strSQL = strSQL + " AND movdis.md_faseiniz = " & nFase
                End If


                ' A parent size description that is neither empty nor a single space restricts
                ' rows to those valid for every size (md_tcindtagl 0) or for nIndiceTagliaPadr.
                ' For example, with index 3, rows with index 0 or 3 pass and rows with index 2 are
                ' dropped.
                If strDescrTagliaPadr <> "" And strDescrTagliaPadr <> " " Then
                    strSQL = strSQL + " AND (movdis.md_tcindtagl = 0 " & _
                                      "Or movdis.md_tcindtagl = " & nIndiceTagliaPadr & ")"
                End If


                ' Drops components whose md_proven is 'U'.
                If bEscludiFornitoDaTerz Then
                    strSQL = strSQL + " AND movdis.md_proven <> 'U'"
                End If

                ' non filtro sulla data di validita'
                If Not bNoFiltroDataVal Then
                    ' Inclusive test on the component's own validity dates.
                    strSQL = strSQL + " AND md_dtinval <= " & CDataSQL(dtDatValConv) & _
                                      " AND md_dtfival >= " & CDataSQL(dtDatValConv)
                End If

                ' filtro articolo padre
                If bUsaFiltroPadre Then
                    ' Padded-code LIKE filters on md_filtart and md_filtart2, with the same
                    ' root-type and Unicode rules as the other parts.
                    If strTipoRoot = " " Or strTipoRoot = "O" Then
                        If oApp.Db.SQLUnicode Then
                            strSQL = strSQL & " AND cast(" & _
                                     CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                      " as nvarchar(" & CodartMaxLen & "))" & _
                                      " LIKE md_filtart"

                            strSQL = strSQL & " AND cast(" & _
                                     CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                      " as nvarchar(" & CodartMaxLen & "))" & _
                                      " LIKE md_filtart2"
                        Else
                            strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE md_filtart"
                            strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE md_filtart2"
                        End If

                    End If
                End If


                ' With no customer only generic components are kept.
                If lCodclie = 0 Then
                    strSQL = strSQL + " AND md_coclie = 0"
                Else
                    ' For a real customer, customer rows count only if they carry an md_tipofigl,
                    ' and generic rows only if they carry none. A generic row that has a child
                    ' type is therefore dropped whenever a customer is given.
                    strSQL = strSQL + " AND (( md_coclie = " & lCodclie & " AND md_tipofigl IS NOT Null ) OR " & _
                                      " ( md_coclie = 0 AND md_tipofigl IS Null))"
                End If

                ' Job filtering works by child type rather than by phase: job 0 keeps only generic
                ' rows.
                If bUsaFiltroCommessa Then
                    If lCommeca = 0 Then
                        strSQL = strSQL & " AND md_commeca = 0 "
                    Else
                        ' A job row with a child type is kept. A generic row is kept when its
                        ' md_tipofigl is not among the types the subquery finds for this job in
                        ' the same parent's bill, or when it has no type at all. So a job-specific
                        ' type replaces the generic row of the same type.
                        strSQL = strSQL & " AND (( md_commeca = " & lCommeca & " AND md_tipofigl IS NOT Null ) OR ( md_commeca = 0 AND md_tipofigl NOT IN (SELECT md_tipofigl" & _
                                            " FROM movdis AS T1 INNER JOIN artico AS T2 ON T1.codditt = T2.codditt AND T1.md_coddb = T2.ar_coddb" & _
                                            " WHERE T2.codditt = " & CStrSQL(strDitta) & _
                                            " AND T2.ar_codart = " & CStrSQL(strCodart)
                        ' The subquery uses the same date window, so only job rows valid on
                        ' dtDatValConv can hide a generic one.
                        If Not bNoFiltroDataVal Then
                            strSQL = strSQL & " AND T1.md_dtinval <=" & CDataSQL(dtDatValConv) & " AND T1.md_dtfival >=" & CDataSQL(dtDatValConv)
                        End If
                        ' Without bDbDoc, only job rows whose lot range includes lLotto, both ends
                        ' inclusive, count as overriding.
                        If Not bDbDoc Then
                            strSQL = strSQL & " AND T1.md_lottoin <=" & lLotto & " AND T1.md_lottofi >=" & lLotto
                        End If

                        ' Closes the subquery. The final OR keeps generic rows with no child type.
                        strSQL = strSQL & " AND T1.md_commeca = " & lCommeca & " )) OR ( md_commeca = 0 AND md_tipofigl IS Null))"
                    End If
                End If

                ' When an earlier phase was found, a single synthetic row for the article itself
                ' is appended. It has md_riga 0, quantity 1, md_faseiniz nFase, md_fasefigli the
                ' earlier phase and md_tctipo 'F'. Its columns must line up by position with the
                ' main SELECT chosen above for the same bDbDoc and bGestFase combination.
                If bGestFase Then
                    If nFaseNoRoot <> -1 Then
                        If bDbDoc Then
                            ' The layout matches the bDbDoc column list: no db_fantasma second
                            ' column, and MakeBuyFiglio a fixed blank. The parenthesis lets TOP 1
                            ' apply to this part alone.
                            strSQL = strSQL & " UNION ALL (SELECT TOP 1 distbas.db_fascialiv, cicli.dd_coddb AS md_coddb, 0 AS md_riga," & _
                                              " artico.ar_codart AS md_codfigli, artico.ar_unmis AS md_unmis, 1 AS md_quant," & _
                                              " artico.ar_unmis AS md_ump, 1 AS md_quantump, Null AS md_tipofigl, 0 AS mf_sfrido," & _
                                              " 'N' AS md_sottopr, 1 AS md_perpz, Null AS md_note, Null AS md_formula, cicli.dd_dtinval AS md_dtinval," & _
                                              " cicli.dd_dtfival AS md_dtfival, cicli.dd_terzista AS md_proven, cicli.dd_magcent AS md_codmaga," & _
                                              " cicli.dd_magtran AS md_ultmaga, cicli.dd_commeca AS md_commeca, cicli.dd_filtart AS md_filtart, cicli.dd_filtart2 AS md_filtart2," & _
                                              " 1 AS md_perpian, 1 AS md_perpian2, 0 AS md_ritardo, " & _
                                              nFase & " AS md_faseiniz, 0 AS md_coclie, 0 As md_lottoin, 0 AS md_lottofi, 0 AS md_misura1," & _
                                              " 0 AS md_misura2, 0 AS md_misura3, 'N' AS md_interr, cicli.dd_fase AS md_fasefigli," & _
                                              " 'F' AS md_tctipo," & _
                                              " artico.ar_tipoopz AS TipoOpzPadre," & _
                                              " artico.ar_rrfence AS RRFence," & _
                                              " artico.ar_fcorrlt AS FCorrlt," & _
                                              " artico.ar_gesvar AS GesvarPadre," & _
                                              " artico.ar_tipoopz AS TipoOpzFiglio, artico.ar_codtagl AS TaglieColoriFiglio, artico.ar_unmis, artico.ar_gesvar AS GesvarFiglio, artico.ar_descr, artico.ar_desint, artico.ar_codiva, artico.ar_contros, artico.ar_note, artico.ar_forn, artico.ar_famprod, artico.ar_perqta, artico.ar_stainv, artico.ar_consmrp, artico.ar_pesoca, artico.ar_gesfasi," & _
                                              " distbas.db_fantasma AS FiglioFantasma," & _
                                              " ' ' AS MakeBuyFiglio"
                        Else
                            ' The layout matches the non-bDbDoc list. MakeBuyFiglio takes the
                            ' artfasi value for this article at the earlier phase, or a blank when
                            ' none matched, and TipRiga is 'C'.
                            strSQL = strSQL & " UNION ALL (SELECT TOP 1 distbas.db_fascialiv, distbas.db_fantasma, cicli.dd_coddb AS md_coddb, 0 AS md_riga, " & _
                                              " artico.ar_codart AS md_codfigli, artico.ar_unmis AS md_unmis, 1 AS md_quant, artico.ar_unmis AS md_ump, 1 AS md_quantump, " & _
                                              " Null AS md_tipofigl, 0 AS mf_sfrido, 'N' AS md_sottopr, 1 AS md_perpz, Null AS md_note, Null AS md_formula, " & _
                                              " cicli.dd_dtinval AS md_dtinval, cicli.dd_dtfival AS md_dtfival, cicli.dd_terzista AS md_proven, cicli.dd_magcent AS md_codmaga, " & _
                                              " cicli.dd_magtran AS md_ultmaga, cicli.dd_commeca AS md_commeca, cicli.dd_filtart AS md_filtart, cicli.dd_filtart2 AS md_filtart2, " & _
                                              " 1 AS md_perpian, 1 AS md_perpian2, 0 AS md_ritardo, " & _
                                              nFase & " AS md_faseiniz, 0 AS md_coclie, 0 As md_lottoin, 0 AS md_lottofi, " & _
                                              " 0 AS md_misura1, 0 AS md_misura2, 0 AS md_misura3, 'N' AS md_interr, cicli.dd_fase AS md_fasefigli, 'F' as md_tctipo, " & _
                                              " artico.ar_tipoopz AS TipoOpzPadre, artico.ar_rrfence AS RRFence, artico.ar_fcorrlt AS FCorrlt, artico.ar_gesvar AS GesvarPadre, " & _
                                              " artico.ar_tipoopz AS TipoOpzFiglio, artico.ar_codtagl AS TaglieColoriFiglio, artico.ar_unmis, artico.ar_gesvar AS GesvarFiglio, " & _
                                              " artico.ar_tipo, distbas.db_fantasma AS FiglioFantasma, artico.ar_gescomm AS GescommPadre, artico.ar_gesfasi AS GesfasiFiglio, " & _
                                              " CASE WHEN artfasi.af_makebuy IS NULL THEN ' ' ELSE artfasi.af_makebuy END As MakeBuyFiglio, 'C' AS TipRiga"

                        End If

                        ' The article's cycle row at the phase found earlier supplies warehouses,
                        ' dates, job and patterns. artfasi is left-joined so a missing phase row
                        ' leaves MakeBuyFiglio to its fallback.
                        strSQL = strSQL & " FROM ((cicli INNER JOIN artico ON cicli.codditt = artico.codditt AND cicli.dd_coddb = artico.ar_coddb)" & _
                                          " INNER JOIN distbas ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb)" & _
                                          " LEFT JOIN artfasi ON cicli.codditt = artfasi.codditt AND artico.ar_codart = artfasi.af_codart AND cicli.dd_fase = artfasi.af_fase" & _
                                          " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                          " AND artico.ar_codart = " & CStrSQL(strCodart) & _
                                          " AND cicli.dd_fase = " & nFaseNoRoot


                        ' non filtro sulla data di validita'
                        If Not bNoFiltroDataVal Then
                            ' The same date test used to find the phase keeps the synthetic row
                            ' consistent with it.
                            strSQL = strSQL + " AND cicli.dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND cicli.dd_dtfival >=" & CDataSQL(dtDatValConv)
                        End If

                        ' filtro articolo padre
                        If bUsaFiltroPadre Then
                            ' Same padded-code LIKE filters on the cycle pattern columns.
                            If strTipoRoot = " " Or strTipoRoot = "O" Then
                                If oApp.Db.SQLUnicode Then
                                    strSQL = strSQL & " AND cast(" & _
                                             CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                              " as nvarchar(" & CodartMaxLen & "))" & _
                                              " LIKE cicli.dd_filtart "

                                    strSQL = strSQL & " AND cast(" & _
                                             CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & _
                                              " as nvarchar(" & CodartMaxLen & "))" & _
                                              " LIKE cicli.dd_filtart2 "
                                Else
                                    strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart "
                                    strSQL = strSQL & " AND " & CStrSQL(VB.Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " LIKE cicli.dd_filtart2 "
                                End If

                            End If
                        End If

                        ' The customer filter repeats the one in the phase lookup, so the
                        ' synthetic row comes from the same customer or generic cycle row that
                        ' produced nFaseNoRoot.
                        If lCodclie = 0 Then
                            strSQL = strSQL & " AND cicli.dd_coclie = 0 "
                        Else
                            ' A generic row is kept only if the subquery finds no phase with the
                            ' same number for this customer within the date window.
                            strSQL = strSQL & " AND (( cicli.dd_coclie = " & lCodclie & ") OR ( cicli.dd_coclie = 0 AND cicli.dd_fase NOT IN " & _
                                                  " (SELECT T1.dd_fase" & _
                                                  " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb) INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" & _
                                                  " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                                  " AND ar_codart = " & CStrSQL(strCodart) & " "

                            If Not bNoFiltroDataVal Then
                                strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv) & " "
                            End If
                            strSQL = strSQL & " AND T1.dd_coclie = " & lCodclie & "))   ) "
                        End If

                        ' The job filter repeats the phase-lookup rule, with the same
                        ' job-over-generic override by phase number.
                        If bUsaFiltroCommessa Then
                            If lCommeca = 0 Then
                                strSQL = strSQL & " AND cicli.dd_commeca = 0 "
                            Else
                                strSQL = strSQL & " AND (( cicli.dd_commeca = " & lCommeca & ") OR ( cicli.dd_commeca = 0 AND cicli.dd_fase NOT IN " & _
                                                   " (SELECT T1.dd_fase" & _
                                                   " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb) INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" & _
                                                    " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                                                    " AND ar_codart = " & CStrSQL(strCodart) & " "

                                If Not bNoFiltroDataVal Then
                                    strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv) & " "
                                End If
                                strSQL = strSQL & " AND T1.dd_commeca = " & lCommeca & " ))   ) "
                            End If
                        End If
                        ' Closes the parenthesised second part of the UNION ALL.
                        strSQL = strSQL + " ) "
                    End If
                End If

            End If

            ' The ORDER BY comes after any UNION ALL, so it sorts the combined rows by the shared
            ' column name. With sort 0 the synthetic row's md_riga of 0 puts it before any row
            ' with a positive md_riga. Values other than 0, 1 and 2 add no ORDER BY, so row order
            ' is then whatever the database returns.
            Select Case nSortTipoFiglio
                Case 0  ' ORDINA PER NUMERO RIGA
                    strSQL = strSQL + " ORDER BY md_riga"
                Case 1  ' ORDINA PER TIPO FIGLIO
                    strSQL = strSQL + " ORDER BY md_tipofigl"
                Case 2  ' ORDINA PER ARTICOLO FIGLIO
                    strSQL = strSQL + " ORDER BY md_codfigli"
            End Select
            ' The table assigned here replaces whatever dttMovdis referred to on entry.
            dttMovdis = Me.OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            ' Every failure, including SQL errors, is wrapped with the statement text and
            ' rethrown, so callers never see a False result.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

End Class
