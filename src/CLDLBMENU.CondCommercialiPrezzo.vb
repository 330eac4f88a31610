' Looks up prices, costs and discounts for an article and writes the results into the OutputPrezzo
' part of the NTSCondCommerciali object. The listino, cost and currency lookups each read Input
' and OutputPrezzo, and each may change OutputPrezzo. The cost branch for nListino = 0 and the
' currency fallback only run while OutputPrezzo.dPrezzo is still 0, so they depend on an earlier
' lookup having run first. Price rows come either from the LISTINI table of an in-memory DataSet
' or from the listini table through OpenRecordset. ConvertiPrezzo rounds a found cost and converts
' it by unit of measure and exchange rate; the last two methods build the discount row list and
' choose the article code to use for discounts.
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

#Region " SERVONO E/O PER I PREZZI - artibloc "

    ''' <summary>
    ''' Searches the listini rows for the best price row and copies it into OutputPrezzo. Returns
    ''' False when the lookup leaves a nonzero price or a customer-specific row in OutputPrezzo, so
    ''' False means "found". Returns True when nothing usable is there or when nListino is negative,
    ''' and the cost methods handle the negative case.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_Listino(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrArtico As DataRow, ByVal strSQLUM As String, ByVal dsTableInMem As DataSet) As Boolean
        Dim strSQL As String = ""
        Dim strSQLFasi As String
        Dim dtrListiniRecord As DataRow
        Dim dttListini As DataTable = New DataTable()
        Dim strOrderBy As String
        Dim drArray As DataRow() = Nothing
        Dim oListini As System.Data.DataRow()

        Try

            With oCondCommerciali
                'se cerco il listino
                If .Input.nListino >= 0 Then
                    'crea stringa filtro: IL PRIMO LIVELLO CLIENTE E' IMPOSTATO CON ICONTO<>0 E ILISTINO=0
                    'IL SECONDO PREZZO CON = 0 , 0 , 0 è il livello che richiama il codice generico, la terza combinazione è il listino non a cliente
                    strSQLFasi = " lc_codart = " & CStrSQL(.Input.strCodart) & " AND ((lc_conto = " & .Input.lConto & " AND (lc_coddest = 0 OR lc_coddest = " & .Input.lDestdiv & ") AND lc_listino = 0 )" & _
                                 "        OR        (lc_conto = 0 AND lc_coddest = 0 AND lc_listino = " & .Input.nListino & "))" & _
                                 "  AND lc_codvalu = " & .Input.nCodvalu & " AND lc_fase = " & .Input.nFase & CercaCondCommerciali_QueryPromozioni(oCondCommerciali, "lc") & strSQLUM

                    ' With positive account codes, customer rows sort before generic rows
                    ' (lc_conto 0) and a specific destination before destination 0. Promotion rows
                    ' come before lc_codtpro 0 rows, the newest lc_datagg comes first, and the
                    ' lowest quantity threshold comes first, so row 0 is the preferred match.
                    strOrderBy = "lc_conto DESC, lc_coddest DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant"

                    ' The in-memory path filters only by strSQLFasi. The date, quantity, lc_codcas
                    ' and lc_codlavo conditions appear only in the SQL branch below.
                    If dsTableInMem IsNot Nothing Then
                        oListini = dsTableInMem.Tables("LISTINI").Select(strSQLFasi, strOrderBy)
                        If oListini.Length > 0 Then
                            ' Clone gives an empty table with the LISTINI columns so the copied
                            ' rows can be selected again below. With no match dttListini stays a
                            ' table with no rows and the lookup ends.
                            dttListini = dsTableInMem.Tables("LISTINI").Clone
                            For Each dtrListiniRecord In oListini
                                dttListini.Rows.Add(dtrListiniRecord.ItemArray)
                            Next
                        End If
                    Else
                        ' The document date must lie between lc_datagg and lc_datscad, and the
                        ' quantity between lc_daquant and lc_aquant, for a row to qualify.
                        strSQL = "SELECT lc_prezzo, lc_codtpro, lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_netto, " & _
                                          "lc_conto, lc_coddest, lc_datagg, lc_datscad, lc_progr, lc_tipo FROM listini WHERE " & _
                                           strSQLFasi & _
                                         " AND codditt = " & CStrSQL(.Input.strDitta) & _
                                         " AND " & CDataSQL(.Input.dtDatdoc) & _
                                         " BETWEEN lc_datagg AND lc_datscad " & _
                                         " AND " & CDblSQL(.Input.dQuant) & _
                                         " BETWEEN lc_daquant AND lc_aquant " & _
                                         " AND lc_codcas = " & CStrSQL(.Input.strCodCas) & _
                                         " AND lc_codlavo = " & .Input.nCodlavo & _
                                         " ORDER BY " & strOrderBy

                        dttListini = OpenRecordset(strSQL)
                    End If
                    If dttListini.Rows.Count > 0 Then
                        ' strTipoval "G" keeps only generic rows (lc_conto = 0) and "S" keeps only
                        ' customer rows. Any other value keeps every row, re-sorted with the same
                        ' order as the query.
                        If .Input.strTipoval = "G" Then
                            'cerco i prezzi generici
                            drArray = dttListini.Select("lc_conto = 0", "lc_conto DESC, lc_coddest DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                        ElseIf .Input.strTipoval = "S" Then
                            'cerco prezzi specifici
                            drArray = dttListini.Select("lc_conto <> 0", "lc_conto DESC, lc_coddest DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                        Else
                            'cerco tutti i prezzi (solo quelli diversi da 0 se bCercaPrezzoSoloPrezziDiversiDa0 è impostato)
                            If oApp.oGvar.bCercaPrezzoSoloPrezziDiversiDa0 = True Then
                                drArray = dttListini.Select("lc_prezzo <> 0", "lc_conto DESC, lc_coddest DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                            Else
                                drArray = dttListini.Select(Nothing, "lc_conto DESC, lc_coddest DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                            End If
                        End If

                        ' Only the first row of the sorted selection is used. If no row survives,
                        ' OutputPrezzo is left untouched.
                        If Not drArray Is Nothing AndAlso drArray.Length > 0 Then
                            With oCondCommerciali
                                ' The price is rounded to the unit-price decimals that
                                ' TrovaNdecSuPrzUn gives for the requested currency.
                                .OutputPrezzo.dPrezzo = ArrDbl(NTSCDec(drArray(0)("lc_prezzo")), Me.TrovaNdecSuPrzUn(oCondCommerciali.Input.nCodvalu))
                                .OutputPrezzo.nCodpromo = NTSCInt(drArray(0)("lc_codtpro"))
                                .OutputPrezzo.strPrzNet = drArray(0)("lc_netto").ToString
                                ' N.B. fondamentale questo giro di if per capire se è speciale o no
                                If NTSCInt(drArray(0)("lc_conto")) <> 0 Then
                                    .OutputPrezzo.strTipoval = "S"
                                Else
                                    .OutputPrezzo.strTipoval = "G"
                                End If
                                ' nPerqta is 1 only when the row has lc_daquant 0 and lc_aquant
                                ' 9999999999. Any other quantity range gives 2.
                                If Not (NTSCDec(drArray(0)("lc_daquant")) = 0 AndAlso NTSCDec(drArray(0)("lc_aquant")) = 9999999999D) Then
                                    .OutputPrezzo.nPerqta = 2
                                Else
                                    .OutputPrezzo.nPerqta = 1
                                End If
                                .OutputPrezzo.dDaQuant = NTSCDec(drArray(0)("lc_daquant"))
                                .OutputPrezzo.dAquant = NTSCDec(drArray(0)("lc_aquant"))
                                .OutputPrezzo.dPerqta = NTSCDec(drArray(0)("lc_perqta"))
                                .OutputPrezzo.strUnmis = drArray(0)("lc_unmis").ToString
                                .OutputPrezzo.dtDatAgg = NTSCDate(drArray(0)("lc_datagg"))
                                .OutputPrezzo.dtAData = NTSCDate(drArray(0)("lc_datscad"))
                                .OutputPrezzo.lProgr = NTSCInt(drArray(0)("lc_progr"))
                                .OutputPrezzo.strTipo = NTSCStr(drArray(0)("lc_tipo"))
                            End With
                        End If
                    End If

                    ' These checks read OutputPrezzo after the lookup, so a nonzero price from
                    ' this row or one set before the call both count as found.
                    If oCondCommerciali.OutputPrezzo.dPrezzo <> 0 Then Return False
                    If oCondCommerciali.OutputPrezzo.strTipoval = "S" Then Return False

                End If

            End With

            Return True

        Catch objEx As Exception

            ' strSQL is still empty when the in-memory path was used, so the error report then
            ' carries no query.
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))

        End Try
    End Function

    ''' <summary>
    ''' Fills the price from cost sources chosen by nListino: 0 (only if no price was found yet),
    ''' -1, -2, -3 and -4. Always returns True; failures surface only as exceptions or through
    ''' OutputPrezzo.strErr.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_Costi(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrArtico As DataRow, ByVal strSQLUM As String, ByVal dsTableInMem As DataSet) As Boolean
        Dim dCostoMagazz As Decimal = 0

        Try
            With oCondCommerciali
                ' This branch is a fallback after the listino search. The negative-code branches
                ' below run whatever dPrezzo already holds and replace it.
                If .OutputPrezzo.dPrezzo = 0 AndAlso .Input.nListino = 0 Then
                    ' Article data from dtrArtico (second unit, package, conversion factors) is
                    ' passed along with OutputPrezzo.dPrezzo as the price argument. ConvertiPrezzo
                    ' is not called after these three branches.
                    CercaPrezzo_ArtProx(.Input.strDitta, NTSCStr(dtrArtico("ar_codart")), .Input.nFase, .Input.strUnmis, _
                                        NTSCStr(dtrArtico("ar_confez2")), NTSCStr(dtrArtico("ar_unmis2")), NTSCDec(dtrArtico("ar_qtacon2")), NTSCDec(dtrArtico("ar_conver")), NTSCDec(dtrArtico("ar_perqta")), _
                                        .Input.nCodvalu, .Input.dtDatdoc, "U", .OutputPrezzo.dPrezzo, dsTableInMem)
                End If

                If .Input.nListino = -1 Then
                    CercaPrezzo_ArtProx(.Input.strDitta, NTSCStr(dtrArtico("ar_codart")), .Input.nFase, .Input.strUnmis, _
                                            NTSCStr(dtrArtico("ar_confez2")), NTSCStr(dtrArtico("ar_unmis2")), NTSCDec(dtrArtico("ar_qtacon2")), NTSCDec(dtrArtico("ar_conver")), NTSCDec(dtrArtico("ar_perqta")), _
                                            .Input.nCodvalu, .Input.dtDatdoc, "A", .OutputPrezzo.dPrezzo, dsTableInMem)
                End If

                ' COSTO ULTIMO ACQUISTO del magazzino
                If .Input.nListino = -2 Then
                    CercaPrezzo_ArtProx(.Input.strDitta, NTSCStr(dtrArtico("ar_codart")), .Input.nFase, .Input.strUnmis, _
                                            NTSCStr(dtrArtico("ar_confez2")), NTSCStr(dtrArtico("ar_unmis2")), NTSCDec(dtrArtico("ar_qtacon2")), NTSCDec(dtrArtico("ar_conver")), NTSCDec(dtrArtico("ar_perqta")), _
                                            .Input.nCodvalu, .Input.dtDatdoc, "M", .OutputPrezzo.dPrezzo, dsTableInMem)
                End If

                'COSTO FIFO
                If .Input.nListino = -3 Then
                    ' The document date is passed as a short date string together with the
                    ' requested quantity. The local dCostoMagazz receives its argument but is not
                    ' read afterwards.
                    .OutputPrezzo.dPrezzo = Me.CercaPrezzoFifo(.Input.strDitta, NTSCStr(dtrArtico("ar_codart")), 0, 0, .Input.dtDatdoc.ToShortDateString, .Input.dQuant, 0, dCostoMagazz, .OutputPrezzo.strErr)
                    ' The FIFO cost is then rounded and converted to the requested unit and
                    ' currency.
                    Me.CercaCondCommerciali_ConvertiPrezzo(oCondCommerciali, dtrArtico)
                End If

                'COSTO MEDIO PONDERATO
                If .Input.nListino = -4 Then
                    ' The warehouse type used comes from the global nCostoMedioPondTipoMagaz, and
                    ' the article's ar_perqta is passed in.
                    .OutputPrezzo.dPrezzo = CercaCostoMedioPond(.Input.strDitta, NTSCStr(dtrArtico("ar_codart")), .Input.nFase, oApp.oGvar.nCostoMedioPondTipoMagaz, _
                                                  NTSCDec(dtrArtico("ar_perqta")), Nothing, .OutputPrezzo.strErr)
                    Me.CercaCondCommerciali_ConvertiPrezzo(oCondCommerciali, dtrArtico)
                End If
            End With

            Return True

        Catch objEx As Exception

            Throw New NTSException(GestError(objEx, Me, "", oApp.InfoError))

        End Try
    End Function

    ''' <summary>
    ''' Fallback for a positive price list in a foreign currency when no price was found. It reads
    ''' the same list in currency 0 and ignores account and destination, then converts the found
    ''' price with the exchange rate for the document date. Always returns True.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_Valuta(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrArtico As DataRow, ByVal strSQLUM As String, ByVal dsTableInMem As DataSet) As Boolean
        Dim strSQL As String = ""
        Dim strSQLFasi As String
        Dim dtrListini As DataRow = Nothing
        Dim dCambioOggi As Decimal
        Dim drArray As DataRow()
        Dim strOrderBy As String
        Dim dsListiniDati As DataSet
        Try
            With oCondCommerciali
                'se cerco il listino zero, e non ho trovato ancora niente, allora cerco il listino zero SENZA FASE
                'perchè non tiene conto della fase anche nei costi generici
                If .OutputPrezzo.dPrezzo = 0 And .Input.nListino > 0 And .Input.nCodvalu > 0 Then

                    ' Only generic rows count here: lc_conto = 0, lc_coddest = 0 and lc_codvalu =
                    ' 0, for the requested list and phase.
                    strSQLFasi = " lc_codart = " & CStrSQL(.Input.strCodart) & _
                                 " AND lc_conto = 0" & _
                                 " AND lc_coddest = 0" & _
                                 " AND lc_listino = " & .Input.nListino & _
                                 " AND lc_codvalu = 0" & _
                                 " AND lc_fase = " & .Input.nFase

                    ' With bPromozionicomeRel10 set, bConspromo False allows only rows without a
                    ' promotion, and bConspromo True with nCodpromo > 0 allows only that
                    ' promotion. bConspromo True with nCodpromo 0 adds no promotion filter.
                    ' Without the flag, rows with the requested promotion or no promotion are
                    ' allowed.
                    If oApp.oGvar.bPromozionicomeRel10 = True Then
                        If .Input.bConspromo = False Then
                            strSQLFasi = strSQLFasi & " AND lc_codtpro = 0"
                        Else
                            If .Input.nCodpromo > 0 Then
                                strSQLFasi = strSQLFasi & " AND lc_codtpro = " & .Input.nCodpromo
                            End If
                        End If
                    Else
                        strSQLFasi = strSQLFasi & " AND (lc_codtpro = " & .Input.nCodpromo & " OR lc_codtpro = 0)"
                    End If

                    strSQLFasi = strSQLFasi & strSQLUM

                    ' lc_codtpro DESC puts a promotion row before a non-promotion row, then the
                    ' newest lc_datagg and the lowest lc_daquant win.
                    strOrderBy = " lc_codtpro DESC, lc_datagg DESC, lc_daquant"

                    If dsTableInMem IsNot Nothing Then
                        ' As in the listino search, the in-memory path applies only strSQLFasi,
                        ' and the first sorted row is taken.
                        drArray = dsTableInMem.Tables("LISTINI").Select(strSQLFasi, strOrderBy)
                        If drArray.Length > 0 Then dtrListini = drArray(0)
                    Else
                        ' TOP 1 together with ORDER BY returns just the preferred row, matching
                        ' drArray(0) on the in-memory path.
                        strSQL = "SELECT TOP 1 lc_prezzo, lc_codtpro, lc_daquant, lc_aquant, lc_perqta, " & _
                                  "            lc_unmis, lc_fase, lc_netto, lc_datagg, lc_datscad, lc_progr, lc_tipo FROM listini WHERE " & _
                                  strSQLFasi & _
                                  "   AND codditt = " & CStrSQL(.Input.strDitta) & _
                                  "   AND lc_datagg <= " & CDataSQL(.Input.dtDatdoc) & _
                                  "   AND lc_datscad >= " & CDataSQL(.Input.dtDatdoc) & _
                                  "   AND lc_daquant <= " & CDblSQL(.Input.dQuant) & _
                                  "   AND lc_aquant >= " & CDblSQL(.Input.dQuant) & _
                                  "   AND lc_codlavo = " & .Input.nCodlavo & _
                                  "   AND lc_codcas = " & CStrSQL(.Input.strCodCas) & _
                                  " ORDER BY " & strOrderBy

                        ' This OpenRecordset call returns a DataSet whose result table is named
                        ' LISTINI, read just below.
                        dsListiniDati = Me.OpenRecordset(strSQL, DBTIPO.DBAZIENDA, "LISTINI")
                        If dsListiniDati.Tables("LISTINI").Rows.Count > 0 Then
                            dtrListini = dsListiniDati.Tables("LISTINI").Rows(0)
                        End If
                    End If
                    If dtrListini IsNot Nothing Then
                        ' The decimals come from currency code 0, matching the lc_codvalu = 0 row.
                        ' Unlike the listino search, strTipoval is not set here.
                        .OutputPrezzo.dPrezzo = ArrDbl(NTSCDec(dtrListini("lc_prezzo")), Me.TrovaNdecSuPrzUn(0))
                        .OutputPrezzo.nCodpromo = NTSCInt(dtrListini("lc_codtpro"))
                        .OutputPrezzo.strPrzNet = dtrListini("lc_netto").ToString()
                        ' Same nPerqta rule as the listino search: 1 only for a row with
                        ' lc_daquant 0 and lc_aquant 9999999999, otherwise 2.
                        If Not (NTSCDec(dtrListini("lc_daquant")) = 0 And NTSCDec(dtrListini("lc_aquant")) = 9999999999D) Then
                            .OutputPrezzo.nPerqta = 2
                        Else
                            .OutputPrezzo.nPerqta = 1
                        End If
                        .OutputPrezzo.dDaQuant = NTSCDec(dtrListini("lc_daquant"))
                        .OutputPrezzo.dAquant = NTSCDec(dtrListini("lc_aquant"))
                        .OutputPrezzo.dPerqta = NTSCDec(dtrListini("lc_perqta"))
                        .OutputPrezzo.strUnmis = dtrListini("lc_unmis").ToString()
                        .OutputPrezzo.dtDatAgg = NTSCDate(dtrListini("lc_datagg"))
                        .OutputPrezzo.dtAData = NTSCDate(dtrListini("lc_datscad"))
                        .OutputPrezzo.lProgr = NTSCInt(dtrListini("lc_progr"))
                        .OutputPrezzo.strTipo = NTSCStr(dtrListini("lc_tipo"))
                    End If

                    'Se sono qui vuol dire che non ho trovato nessuna valuta specifica.
                    'Quindi devo convertire il prezzo con il cambio generico
                    If .OutputPrezzo.dPrezzo <> 0 And .Input.nCodvalu <> 0 Then
                        ' When no rate is found for the document date (rate 0), the price is set
                        ' to 0 rather than left in the base currency.
                        dCambioOggi = CercaCambioDiOggi(.Input.nCodvalu, .Input.dtDatdoc.ToShortDateString)
                        If dCambioOggi <> 0 Then
                            .OutputPrezzo.dPrezzo = ConvImpEur(True, .OutputPrezzo.dPrezzo, .Input.nCodvalu, .Input.dtDatdoc, dCambioOggi, False)
                        Else
                            .OutputPrezzo.dPrezzo = 0
                        End If
                    End If
                End If
            End With

            Return True

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Rounds OutputPrezzo.dPrezzo and then converts it, first to the requested unit of measure and
    ''' then to the requested currency. Costi calls it after the FIFO and weighted-average costs.
    ''' </summary>
    Public Overridable Sub CercaCondCommerciali_ConvertiPrezzo(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrArtico As DataRow)
        Dim dCambioOggi As Decimal
        Try

            With oCondCommerciali
                'il prezzo va arrotondato, anche se a 0 decimali.
                .OutputPrezzo.dPrezzo = ArrDbl(.OutputPrezzo.dPrezzo, Me.TrovaNdecSuPrzUn(0))

                ' A blank unit or a zero price skips the unit conversion. A unit matching neither
                ' article unit leaves the price unchanged.
                If .OutputPrezzo.dPrezzo <> 0 And Not .Input.strUnmis.Trim() = "" Then
                    ' If ar_confez2 and ar_unmis2 hold the same unit, the first case wins.
                    ' Example: price 2.00 with ar_qtacon2 12 becomes 24.00 for the package unit,
                    ' and price 2.00 with ar_conver 0.5 becomes 4.00 for the second unit.
                    Select Case .Input.strUnmis
                        Case NTSCStr(dtrArtico("ar_confez2"))
                            .OutputPrezzo.dPrezzo = ArrDbl(.OutputPrezzo.dPrezzo * NTSCDec(dtrArtico("ar_qtacon2")), Me.TrovaNdecSuPrzUn(0))
                        Case NTSCStr(dtrArtico("ar_unmis2"))
                            .OutputPrezzo.dPrezzo = ArrDbl(.OutputPrezzo.dPrezzo / NTSCDec(dtrArtico("ar_conver")), Me.TrovaNdecSuPrzUn(0))
                    End Select
                End If

                If .OutputPrezzo.dPrezzo <> 0 And .Input.nCodvalu <> 0 Then
                    ' Same rule as in the currency fallback: a missing rate (0) zeroes the price
                    ' instead of leaving it unconverted.
                    dCambioOggi = CercaCambioDiOggi(.Input.nCodvalu, .Input.dtDatdoc.ToShortDateString)
                    If dCambioOggi <> 0 Then
                        .OutputPrezzo.dPrezzo = ConvImpEur(True, .OutputPrezzo.dPrezzo, .Input.nCodvalu, .Input.dtDatdoc, dCambioOggi, False)
                    Else
                        .OutputPrezzo.dPrezzo = 0
                    End If
                End If
            End With

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, "", oApp.InfoError))
        End Try
    End Sub

    ''' <summary>
    ''' Returns every sconti row that can apply, with no ordering, so the caller chooses among them.
    ''' Rows may be article-generic (so_codart blank) or for this article, and generic or for this
    ''' customer and destination. They must also be valid on the document date and for the quantity,
    ''' plus the promotion clause built by CercaCondCommerciali_QueryPromozioni with prefix "so".
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_RitornaListaSconti(ByVal oCondCommerciali As NTSCondCommerciali) As DataTable

        Dim strSQL As String = ""

        Try

            With oCondCommerciali
                strSQL = "SELECT * " & _
                         "FROM sconti " & _
                         " WHERE codditt = " & CStrSQL(.Input.strDitta) & _
                         "   AND so_codart IN (' ', " & CStrSQL(.Input.strCodart) & ")" & _
                         "   AND so_conto IN (0, " & .Input.lConto & ")" & _
                         "   AND so_coddest IN (0, " & .Input.lDestdiv & ")" & _
                         "   AND so_datagg <= " & CDataSQL(.Input.dtDatdoc) & _
                         "   AND so_datscad >= " & CDataSQL(.Input.dtDatdoc) & _
                         "   AND so_daquant <= " & CDblSQL(.Input.dQuant) & _
                         "   AND so_aquant >= " & CDblSQL(.Input.dQuant) & _
                         Me.CercaCondCommerciali_QueryPromozioni(oCondCommerciali, "so")

                Return Me.OpenRecordset(strSQL)
            End With

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Chooses the article code to use for the discount search. An empty code, a missing artico
    ''' row, ar_gesvar other than "S" or an unlisted ar_prevar value all fall through and return the
    ''' code passed in.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_PerVariante(ByVal strDitta As String, ByVal strCodart As String) As String
        Dim strSQL As String = ""
        Dim dttArtico As DataTable = Nothing
        Try
            ' Empty codes skip the query, so the final Return hands back the empty string
            ' unchanged.
            If Not strCodart = "" Then
                strSQL = "SELECT ar_gesvar, ar_prevar, ar_codroot, ar_codvar1 " & _
                                "FROM artico " & _
                                " WHERE ar_codart = " & CStrSQL(strCodart) & _
                                "   AND codditt = " & CStrSQL(strDitta)

                dttArtico = Me.OpenRecordset(strSQL)
                If dttArtico.Rows.Count > 0 Then
                    If NTSCStr(dttArtico.Rows(0).Item("ar_gesvar")) = "S" Then
                        'Controllo su prevar dell'articolo
                        Select Case NTSCStr(dttArtico.Rows(0).Item("ar_prevar"))
                            'in base a padre/figlio/padrefiglio
                            Case "N"
                                'Vado sul padre
                                Return NTSCStr(dttArtico.Rows(0).Item("ar_codroot"))
                            ' ar_prevar "N" uses the root article, "S" keeps the article's own
                            ' code, and "1" joins the root with the first variant code, e.g. root
                            ' "ROOT" and variant "V1" give "ROOTV1".
                            Case "S"
                                Return strCodart
                            Case "1"
                                Return NTSCStr(dttArtico.Rows(0).Item("ar_codroot")) & NTSCStr(dttArtico.Rows(0).Item("ar_codvar1"))
                        End Select
                    End If
                End If
            End If


        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

        ' Reached for every case not returned inside the Select Case.
        Return strCodart
    End Function

#End Region

End Class
