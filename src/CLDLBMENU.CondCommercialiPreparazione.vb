' Builds the SQL fragments and in-memory tables that a commercial-conditions search reads from. It
' produces a promotion-code filter fragment and loaders that fill a DataSet with price-list rows,
' artprox rows, FIFO stock and movement data, and weighted-average-cost stock and movement totals.
' The loaders compose their queries from the same Input fields of the NTSCondCommerciali object:
' the company, the raw strWhereArtico filter and, when lListaSel is set, a join on listsar. Each
' query runs through OpenRecordset on the company database. CercaCondCommerciali_PreList then
' reads the LISTINI table that the price-list loader filled, or queries listini directly when it
' gets no DataSet, and writes the base list price into OutputPrezzo. Every method rethrows
' failures as NTSException built by GestError with the last query text.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLE__APP
Imports System.Data.SqlClient
Imports System.Data.Common
Imports SytaVan.CLN__CFG
Imports SytaVan.CLNServer__CFG
Imports SytaVan.CLNServer__ERR
Imports SytaVan.CLNFrame__APP
Imports SytaVan.CLNFrame__ERR
Imports SytaVan.CLE__ERR
Imports SytaVan.CLN__ERR
Imports System.Math
Imports SytaVan.CLA__USR
Imports System.Attribute


Partial Public Class CLDLBMENU
    Inherits CLD__BASE

#Region " Cerca Condizioni Commerciali "

    ''' <summary>
    ''' Returns a fragment that starts with " AND ", so the caller appends it to an existing WHERE
    ''' clause; strPrefix names the column, so for example "lc" filters lc_codtpro. The result is
    ''' empty only when promotions work as in Rel10, promotions are considered and nCodpromo is zero
    ''' or less.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_QueryPromozioni(ByVal oCondCommerciali As NTSCondCommerciali, ByVal strPrefix As String) As String
        Dim strQuery As String = ""
        Try
            With oCondCommerciali
                If oApp.oGvar.bPromozionicomeRel10 Then
                    ' The test reduces to "not retail, or retail with the
                    ' Applica_anche_prom_come_Rel10 bus setting on". When that setting is missing,
                    ' its default of "0" is used.
                    If Not (.Input.bRetail AndAlso (Not .Input.bRetail OrElse Not CBool(GetSettingBus("BSREGSRE", "OPZIONI", ".", "Applica_anche_prom_come_Rel10", "0", ".", "0")))) Then       'caso promozioni tipo 107
                        ' Without bConspromo, only rows with no promotion code match. With it,
                        ' only the requested code matches when nCodpromo is positive; otherwise no
                        ' promotion filter is added and every code passes.
                        If Not .Input.bConspromo Then
                            strQuery += " AND " & strPrefix & "_codtpro = 0"
                        Else
                            If .Input.nCodpromo > 0 Then
                                strQuery += " AND " & strPrefix & "_codtpro = " & .Input.nCodpromo
                            End If
                        End If
                    Else
                        ' Retail searches without the setting keep only rows that carry no
                        ' promotion code.
                        strQuery += " AND " & strPrefix & "_codtpro = 0"
                    End If
                Else
                    ' Keeps both promotion-free rows and rows for the requested code; for example,
                    ' prefix "lc" with nCodpromo 5 gives " AND (lc_codtpro = 5 OR lc_codtpro =
                    ' 0)".
                    strQuery += " AND (" & strPrefix & "_codtpro = " & .Input.nCodpromo & " OR " & strPrefix & "_codtpro = 0)"
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
        Return strQuery
    End Function
    ''' <summary>
    ''' Loads every price-list row that could apply to the search into a LISTINI table and keys it,
    ''' so PreList can filter it in memory instead of querying once per article.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_PreparaDatatableListini(ByVal oCondCommerciali As NTSCondCommerciali, ByRef dsTableInMem As DataSet) As Boolean
        Dim strQuery As String = ""
        Try
            With oCondCommerciali
                ' The artico join matches any article whose code contains lc_codart, so one
                ' listini row can match several articles; DISTINCT collapses those repeats.
                strQuery = "SELECT DISTINCT lc_progr, lc_codart, lc_conto, lc_coddest, lc_codvalu, lc_codtpro, " & _
                    "lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad,  lc_daquant, lc_aquant, lc_perqta, " & _
                    "lc_unmis, lc_note, lc_netto, lc_fase, lc_ultagg, lc_codlavo " & _
                    "FROM listini  INNER JOIN artico ON artico.codditt = listini.codditt AND ar_codart LIKE '%' + lc_codart + '%' "
                ' When a selection list is active, only articles present in listsar are kept.
                If .Input.lListaSel Then
                    strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
                End If
                ' Each IN (0, x) keeps both the generic rows stored with 0 and the rows for the
                ' requested value; for example, nListino 3 keeps lists 0 and 3. The BETWEEN bounds
                ' are inclusive. strWhereArtico is appended as is, so it must be empty or begin
                ' with its own conjunction.
                strQuery = strQuery & " WHERE listini.codditt = " & CStrSQL(.Input.strDitta) & _
                                " AND lc_listino IN (0, " & .Input.nListino & ") AND lc_conto IN (0, " & .Input.lConto & ")" & _
                                " AND lc_coddest IN (0, " & .Input.lDestdiv & ")" & _
                                " AND lc_codlavo = " & .Input.nCodlavo & _
                                " AND lc_codvalu IN (0, " & .Input.nCodvalu & ")" & _
                                " AND " & CDataSQL(.Input.dtDatdoc) & " BETWEEN lc_datagg AND lc_datscad " & _
                                " AND " & CDblSQL(.Input.dQuant) & " BETWEEN lc_daquant AND lc_aquant " & _
                                " AND lc_codcas = " & CStrSQL(.Input.strCodCas) & .Input.strWhereArtico

                'Query generica per il primo confronto
                dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "LISTINI")

                'imposto pkey per velocizzare
                With dsTableInMem.Tables("LISTINI")
                    ' Setting the key throws if two loaded rows share the same values in all
                    ' eleven columns, and key columns no longer accept nulls.
                    .PrimaryKey = New DataColumn() {.Columns("lc_codart"), .Columns("lc_conto"), .Columns("lc_coddest"), _
                        .Columns("lc_listino"), .Columns("lc_codvalu"), .Columns("lc_codtpro"), .Columns("lc_fase"), _
                        .Columns("lc_codlavo"), .Columns("lc_datagg"), .Columns("lc_daquant"), .Columns("lc_progr")}
                End With


            End With

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Unlike the price-list loader, this one joins artico on an exact code match, and it copies
    ''' every artprox column for the selected articles into an ARTPROX table.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_PreparaDatatableArtprox(ByVal oCondCommerciali As NTSCondCommerciali, ByRef dsTableInMem As DataSet) As Boolean
        Dim strQuery As String = ""
        Try
            With oCondCommerciali
                strQuery = "SELECT artprox.* FROM artprox INNER JOIN artico ON artico.codditt = artprox.codditt " & _
                                "AND ar_codart = apx_codart "
                If .Input.lListaSel Then
                    strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
                End If
                strQuery = strQuery & " WHERE artprox.codditt = " & CStrSQL(.Input.strDitta) & .Input.strWhereArtico
                ' Unlike the lists loader, the dataset is passed in rather than replaced by the
                ' return value.
                OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "ARTPROX", dsTableInMem)
            End With

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Fills up to three tables in the same DataSet: ARTPRO, snaMovm and snaFifo. Each
    ''' OpenRecordset call receives dsTableInMem and reassigns it, so the tables accumulate in one
    ''' set.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_PreparaDatatablePrezzoFifo(ByVal oCondCommerciali As NTSCondCommerciali, ByRef dsTableInMem As DataSet) As Boolean
        Dim strQuery As String = ""
        Try
            With oCondCommerciali

                'Recupero giacenza totale di fine periodo (adesso) solo del magazzino selezionato
                strQuery = "SELECT ap_codart, ap_fase, Sum(artpro.ap_esist) AS somma FROM tabmaga " & _
                                " INNER JOIN ARTPRO ON tabmaga.tb_codmaga = ARTPRO.ap_magaz and tabmaga.codditt = artpro.codditt " & _
                                " INNER JOIN artico ON artico.codditt = artpro.codditt AND ar_codart = ap_codart "
                ' Here lListaSel is tested against zero; a nonzero value adds the listsar join.
                If .Input.lListaSel <> 0 Then strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt " & _
                                                   "AND artico.ar_codart = listsar.lsa_codart "
                ' ARTPRO sums ap_esist per article and phase over every artpro row whose warehouse
                ' code has a matching tabmaga row for the company.
                strQuery = strQuery & " WHERE artpro.codditt = " & CStrSQL(.Input.strDitta) & _
                                .Input.strWhereArtico & "GROUP BY ap_codart, ap_fase"
                dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "ARTPRO", dsTableInMem)

                'Recupero Sumatoria Queta per data movimenti Maggiore di adesso nel magazzino selezionato
                If .Input.dtDatdoc <> Nothing Then
                    ' diff adds each movement's quantity signed by km_carscar; for example,
                    ' mm_quant 5 with km_carscar -1 adds -5. Only movements dated after the
                    ' document date are counted.
                    strQuery = "SELECT km_codart, km_fase, Sum(mm_quant*km_carscar) AS diff " & _
                                    " FROM tabmaga INNER JOIN (movmag INNER JOIN keymag ON " & _
                                    "(movmag.mm_riga = keymag.km_riga) AND (movmag.mm_tipork = keymag.km_tipork) AND (movmag.mm_serie = keymag.km_serie) AND (movmag.mm_anno = keymag.km_anno) AND (movmag.mm_numdoc = keymag.km_numdoc) AND " & _
                                        " (movmag.codditt = keymag.codditt)) ON tabmaga.tb_codmaga = keymag.km_magaz" & _
                                    " and tabmaga.codditt = keymag.codditt " & _
                                    " INNER JOIN artico ON artico.codditt = movmag.codditt AND ar_codart = mm_codart "
                    If .Input.lListaSel <> 0 Then strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt " & _
                                                        "AND artico.ar_codart = listsar.lsa_codart "
                    strQuery = strQuery & " WHERE km_aammgg > " & CDataSQL(.Input.dtDatdoc.ToString) & _
                                        " AND keymag.codditt = " & CStrSQL(.Input.strDitta) & .Input.strWhereArtico & _
                                    "GROUP BY km_codart, km_fase"
                    dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "snaMovm", dsTableInMem)
                End If


                'MOVIMENTI
                strQuery = " SELECT keymag.km_magaz, keymag.km_carscar, keymag.km_aammgg, movmag.mm_codart, km_codart, km_fase, movmag.mm_quant, " & _
                     " movmag.mm_perqta, "
                ' The value column is mm_valore, plus mm_numpex and/or mm_numpac depending on the
                ' two flags. With both flags on, it becomes "mm_numpex + mm_valore + mm_numpac as
                ' valore".
                If oApp.oGvar.bUltSpeseInValoriFifo Then
                    strQuery = strQuery & " movmag.mm_numpex + "
                End If
                If oApp.oGvar.bOneriAccInValoriFifo Then
                    strQuery = strQuery & " movmag.mm_valore + movmag.mm_numpac as valore "
                Else
                    strQuery = strQuery & " movmag.mm_valore as valore "
                End If
                strQuery = strQuery & " FROM (movmag INNER JOIN keymag ON (movmag.mm_riga = keymag.km_riga) AND " & _
                                " (movmag.mm_tipork = keymag.km_tipork) And " & _
                                " (movmag.mm_serie = keymag.km_serie) AND " & _
                                " (movmag.mm_anno = keymag.km_anno) AND" & _
                                " (movmag.mm_numdoc = keymag.km_numdoc) AND " & _
                                " (movmag.codditt = keymag.codditt)) INNER JOIN tabcaum on keymag.km_causale = tabcaum.tb_codcaum " & _
                                " INNER JOIN artico ON artico.codditt = keymag.codditt AND ar_codart = km_codart "
                If .Input.lListaSel <> 0 Then strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt " & _
                                                    "AND artico.ar_codart = listsar.lsa_codart "

                ' Keeps only rows with a positive km_carscar whose causale has both tb_valoriz and
                ' tb_vvaloriz nonzero.
                strQuery = strQuery & " WHERE tabcaum.tb_valoriz <> 0 " & _
                                       " and tabcaum.tb_vvaloriz <> 0 " & _
                                       " and keymag.codditt = " & CStrSQL(.Input.strDitta) & _
                                       " AND keymag.km_carscar > 0 " & .Input.strWhereArtico

                ' With a document date, movements up to and including that day are kept; without
                ' one, all of them are.
                If .Input.dtDatdoc <> Nothing Then
                    strQuery = strQuery & " AND km_aammgg <= " & CDataSQL(.Input.dtDatdoc)
                End If

                ' The newest movements come first, and ties on the same day are broken by document
                ' number and then row, both descending. A caller walking the rows therefore meets
                ' the most recent entries first, in a fixed order.
                strQuery = strQuery & " ORDER BY keymag.km_aammgg DESC, keymag.km_numdoc DESC, keymag.km_riga DESC "
                dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "snaFifo", dsTableInMem)

            End With
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Loads the inputs for the weighted average cost: stock per article and phase into MAGAPRO,
    ''' and per-day valued movement totals into ARTPROX. Both respect the same warehouse selection
    ''' taken from nCostoMedioPondTipoMagaz.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_PreparaDatatableCostoMedioPond(ByVal oCondCommerciali As NTSCondCommerciali, ByRef dsTableInMem As DataSet) As Boolean
        Dim strQuery As String = ""
        Dim tb_dtulap As DateTime
        Dim dttTabanaz As DataTable

        Dim CMPMOD As Integer = oApp.oGvar.nCostoMedioPondTipoMagaz

        Try
            With oCondCommerciali
                If oApp.oGvar.bCostoMedioPondNoStorico Then
                    'Cerco ultima LAP
                    strQuery = "SELECT tb_dtulap FROM tabanaz WHERE codditt = " & CStrSQL(.Input.strDitta)
                    dttTabanaz = OpenRecordset(strQuery, DBTIPO.DBAZIENDA)
                    If dttTabanaz.Rows.Count > 0 Then
                        tb_dtulap = NTSCDate(dttTabanaz.Rows(0).Item("tb_dtulap"))
                    End If
                    ' The rows are cleared once the date has been copied into tb_dtulap.
                    dttTabanaz.Clear()
                Else
                    tb_dtulap = New DateTime(1900, 1, 1)
                End If

                'Recupero giacenza totale di fine periodo (adesso) solo del magazzino selezionato
                '----------------------------------------------------------------------------
                strQuery = "SELECT ap_codart, ap_fase, Sum(artpro.ap_esist) AS somma FROM tabmaga " & _
                                " INNER JOIN artpro ON tabmaga.codditt = artpro.codditt AND tabmaga.tb_codmaga = artpro.ap_magaz" & _
                                " INNER JOIN artico ON artico.codditt = artpro.codditt AND ar_codart = ap_codart "
                If .Input.lListaSel <> 0 Then
                    strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt " & _
                                                       "AND artico.ar_codart = listsar.lsa_codart "
                End If

                strQuery = strQuery & " WHERE artpro.codditt = " & CStrSQL(.Input.strDitta) & .Input.strWhereArtico

                ' CMPMOD -1 and -2 restrict warehouses by their tb_flclavo values, and a positive
                ' value selects that single warehouse code. Zero, or anything below -2, adds no
                ' warehouse filter. The movement query applies the same rule, so keep the two in
                ' step.
                If CMPMOD = -1 Then
                    strQuery &= " AND (tabmaga.tb_flclavo =' ' OR tabmaga.tb_flclavo ='F')"
                ElseIf CMPMOD = -2 Then
                    strQuery &= " AND (tabmaga.tb_flclavo ='C' OR tabmaga.tb_flclavo ='X')"
                ElseIf CMPMOD > 0 Then

                    strQuery = strQuery & " and artpro.ap_magaz = " & CMPMOD
                End If


                strQuery = strQuery & " GROUP BY ap_codart, ap_fase"
                ' MAGAPRO holds one row per article and phase with the summed ap_esist.
                dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "MAGAPRO", dsTableInMem)


                'Recupero Sumatoria Queta per data movimenti Maggiore di dsNaAzi.tb_dtulap nel magazzino selezionato
                '-------------------------------------------------------------------------------
                strQuery = "SELECT km_codart, km_fase, keymag.km_aammgg, " & _
                            "Sum(movmag.mm_quant * tabcaum.tb_valoriz) AS Quant, " & _
                            " Sum(movmag.mm_valore * tabcaum.tb_valoriz) AS Valore" & _
                                " FROM tabmaga INNER JOIN (tabcaum INNER JOIN (movmag INNER JOIN keymag ON " & _
                                   " (movmag.codditt = keymag.codditt) AND (movmag.mm_riga = keymag.km_riga) AND " & _
                                   " (movmag.mm_tipork = keymag.km_tipork) AND (movmag.mm_serie = keymag.km_serie) AND " & _
                                   " (movmag.mm_anno = keymag.km_anno) AND (movmag.mm_numdoc = keymag.km_numdoc)) ON " & _
                                   " tabcaum.tb_codcaum = keymag.km_causale) ON tabmaga.codditt = keymag.codditt AND " & _
                                   " tabmaga.tb_codmaga = keymag.km_magaz " & _
                               " INNER JOIN artico ON artico.codditt = keymag.codditt AND ar_codart = km_codart "
                If .Input.lListaSel <> 0 Then
                    strQuery = strQuery & " INNER JOIN listsar ON artico.codditt = listsar.codditt AND artico.ar_codart = listsar.lsa_codart "
                End If
                strQuery = strQuery & " WHERE keymag.codditt = " & CStrSQL(.Input.strDitta) & _
                                            " AND tabcaum.tb_valoriz <> 0" & _
                                            " AND tabcaum.tb_vvaloriz <> 0 " & .Input.strWhereArtico

                ' Mirrors the warehouse filter of the stock query so that stock and movements
                ' cover the same warehouses.
                If CMPMOD = -1 Then
                    strQuery &= " AND (tabmaga.tb_flclavo = ' ' OR tabmaga.tb_flclavo = 'F') "
                ElseIf CMPMOD = -2 Then
                    strQuery &= " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') "
                ElseIf CMPMOD > 0 Then
                    strQuery = strQuery & " AND keymag.km_magaz = " & CMPMOD & " "
                End If

                ' Only in no-history mode are movements limited to those after the last LAP date,
                ' compared as the short date string of tb_dtulap.
                If oApp.oGvar.bCostoMedioPondNoStorico Then strQuery = strQuery & "AND keymag.km_aammgg > " & CDataSQL(tb_dtulap.ToShortDateString)

                ' The totals are grouped per article, phase and day, with the most recent day
                ' first.
                strQuery = strQuery & " GROUP BY keymag.km_codart, keymag.km_fase, keymag.km_aammgg " & _
                                      " ORDER BY keymag.km_aammgg DESC "
                ' The result is stored under the table name ARTPROX inside the same DataSet.
                dsTableInMem = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "ARTPROX", dsTableInMem)

            End With
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Looks up the base price-list row for the article (no account, destination, currency or
    ''' promotion) and writes its price, progressive number and type into OutputPrezzo.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_PreList(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrArtico As DataRow, ByVal strSQLUM As String, ByVal dsTableInMem As DataSet) As Boolean
        Dim strQuery As String = ""
        Dim dtrListino As DataRow = Nothing
        Dim dsTmp As DataSet
        Try
            With oCondCommerciali
                ' When bNoPrelist is set or nListino is zero or less, nothing is looked up and
                ' OutputPrezzo is left as it was.
                If Not .Input.bNoPrelist Then
                    If .Input.nListino > 0 Then

                        '- Calcolo prezzo Listino
                        Dim strOrderBy As String = "lc_datagg DESC, lc_daquant"
                        Dim DTRL() As DataRow
                        'caricata tabella
                        If dsTableInMem IsNot Nothing Then
                            With dsTableInMem.Tables("LISTINI")
                                DTRL = .Select(" lc_codart = " & CStrSQL(oCondCommerciali.Input.strCodart) & _
                                            " AND lc_conto = 0" & _
                                            " AND lc_coddest = 0" & _
                                            " AND lc_listino = " & oCondCommerciali.Input.nListino & _
                                            " AND lc_codvalu = 0" & _
                                            " AND lc_codtpro = 0" & _
                                            " AND lc_fase = " & oCondCommerciali.Input.nFase & _
                                            strSQLUM, strOrderBy)

                                If DTRL.Length > 0 Then
                                    dtrListino = DTRL(0)
                                End If
                            End With
                            'ricerca diretta
                        Else
                            'Query generica per il primo confronto
                            strQuery = "SELECT TOP 1 lc_progr, lc_prezzo, lc_daquant, lc_aquant, lc_tipo FROM listini" & _
                                    " WHERE lc_codart = " & CStrSQL(.Input.strCodart) & _
                                    " AND lc_conto = 0" & _
                                    " AND lc_coddest = 0" & _
                                    " AND lc_codlavo = " & .Input.nCodlavo & _
                                    " AND lc_listino = " & .Input.nListino & _
                                    " AND lc_codvalu = 0" & _
                                    " AND lc_codtpro = 0" & _
                                    " AND " & CDataSQL(.Input.dtDatdoc) & _
                                    " BETWEEN lc_datagg AND lc_datscad " & _
                                    " AND " & CDblSQL(.Input.dQuant) & _
                                    " BETWEEN lc_daquant AND lc_aquant " & _
                                    " AND lc_fase = " & .Input.nFase & _
                                    " AND lc_codcas = " & CStrSQL(.Input.strCodCas) & _
                                    " AND codditt = " & CStrSQL(.Input.strDitta) & _
                                    strSQLUM & _
                                    " ORDER BY " & strOrderBy

                            ' Each direct lookup opens a new DataSet; it is read only for its
                            ' first row.
                            dsTmp = OpenRecordset(strQuery, DBTIPO.DBAZIENDA, "LISTINI")

                            If dsTmp.Tables("LISTINI").Rows.Count > 0 Then dtrListino = dsTmp.Tables("LISTINI").Rows(0)
                        End If

                        If Not dtrListino Is Nothing Then
                            ' Any row whose quantity range differs from exactly 0 to 9999999999
                            ' sets nPerqta to 2. For example, a 10 to 50 range sets it, while a 0
                            ' to 9999999999 range leaves nPerqta unchanged.
                            If Not (NTSCDec(dtrListino.Item("lc_daquant")) = 0 AndAlso NTSCDec(dtrListino.Item("lc_aquant")) = 9999999999D) Then
                                oCondCommerciali.OutputPrezzo.nPerqta = 2
                            End If

                            ' When no row is found, dPrelist, lProgr and strTipo keep their
                            ' previous values.
                            oCondCommerciali.OutputPrezzo.dPrelist = NTSCDec(dtrListino.Item("lc_prezzo"))
                            oCondCommerciali.OutputPrezzo.lProgr = NTSCInt(dtrListino.Item("lc_progr"))

                            oCondCommerciali.OutputPrezzo.strTipo = NTSCStr(dtrListino.Item("lc_tipo"))

                        End If
                    End If
                End If

            End With
            ' Returns True whether or not a price was found; callers can tell a miss only from the
            ' untouched outputs.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try
    End Function

#End Region

End Class
