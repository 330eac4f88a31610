' Looks up a sale price or a cost for an article in the price lists (LISTINI) and in the article
' progressive data (artprox). Each lookup reads either a DataSet already in memory or the company
' database, takes the first row of a sorted result, and writes the values into ByRef arguments.
' dPrezzo is shared through the chain: CercaPrezzo_Listino and CercaPrezzo_Valuta act only on
' their own cases, and CercaPrezzo_Costi dispatches on negative nListino codes to the cost
' routines. Cost and base-currency prices are adjusted to the requested unit of measure, then
' converted with ConvImpEur at the rate from CercaCambioDiOggi.
' CercaCondCommerciali_ContoFatturazione replaces a customer account with its billing account. Any
' exception is rethrown as NTSException built by GestError.
Imports System.Data.OleDb
Imports System.Data.Common
Imports NetComTypes.SharedTypes
Imports NetCommon.CLE__APP
Imports NetCommon.CLN__STD
Imports NetCommon.CLE__STDTypes



Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    '---------------------------------------------------------------------------------------
    ' Procedure : CercaPrezzo_Listino
    ' DateTime  : 08/05/2008 12:16
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function CercaPrezzo_Listino(ByVal strDitta As String, ByVal dsTableInMem As DataSet _
    , ByVal bRetail As Boolean, ByVal nListino As Integer _
    , ByVal strCoda As String, ByVal nCodlavo As Integer _
    , ByVal lConto As Integer, ByVal nCodvalu As Integer _
    , ByVal dtDatDoc As Date, ByVal dQuantAbs As Decimal _
    , ByVal nFase As Integer, ByVal strCodCas As String _
    , ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer _
    , ByVal strSQLUM As String, ByVal strTipoval As String _
    , ByRef dPrezzo As Decimal, ByRef nCodpromo As Integer _
    , ByRef strPrzNet As String, ByRef strTipovalout As String _
    , ByRef nPerQta As Integer, ByRef dDaQuant As Decimal _
    , ByRef dAquant As Decimal, ByRef dPerqta As Decimal _
    , ByRef strUnmisout As String, ByRef dtDatAggOut As Date _
    , ByRef dtAdata As Date, ByRef lProgr As Integer _
    , ByRef strTipoOut As String) As Boolean
        ' The Boolean result tells the caller whether to keep searching. It is False when dPrezzo
        ' is nonzero after this step, or when strTipoval is "S". It is True when nListino is
        ' negative, which skips the search and leaves every output untouched, or when no price was
        ' found. Because dPrezzo is ByRef, a nonzero price coming in also gives False even when no
        ' row matches.
        Dim drsFiltrati As DataRow()
        Dim dttListini As DataTable
        Dim strSQLListini As String
        Dim strSortListini As String
        Dim strCmd As String = ""

        dttListini = New DataTable
        drsFiltrati = Nothing
        Try
            'STEP 32: Vado a vedere se esiste listino/promo in base al conto fatturazione e listino pagamento
            'Non faccio la ricerca se nListino = -1, -2, -3, -4
            If nListino >= 0 Then
                ' Rows must match the article, currency and phase, and must be one of two kinds: a
                ' row for this account with lc_listino = 0, or a generic row (lc_conto = 0) for
                ' list nListino. For example, lConto 1200 and nListino 3 accept (1200, 0) and (0,
                ' 3), but not (1200, 3).
                strSQLListini = " lc_codart = " & CStrSQL(strCoda) &
                                 " AND ((lc_conto = " & lConto &
                                 " AND lc_listino = 0 ) " &
                                "       OR " &
                            "       (lc_conto = 0 AND lc_listino = " & nListino & ")) " &
                                   " AND lc_codvalu = " & nCodvalu &
                                      " AND lc_fase = " & nFase
                ' With the global flag on, the promo filter depends on several inputs. Non-retail
                ' callers, and retail callers whose BSREGSRE setting is enabled, get only rows
                ' without a promo when bConspromo is False. With bConspromo True they get only
                ' promo nCodpromoin, or no promo filter at all if nCodpromoin <= 0. Other retail
                ' callers get rows without a promo. With the flag off, rows of nCodpromoin or
                ' without a promo are accepted.
                If oApp.oGvar.bPromozionicomeRel10 Then
                    If Not bRetail Or (bRetail And GetSettingBus("BSREGSRE", "OPZIONI", ".", "Applica_anche_prom_come_Rel10", "0", ".", "0")) Then
                        If Not bConspromo Then   '14/03/2011 ho messo quello alla riga precedente con promo e quella sotto operativa Core
                            strSQLListini &= " AND lc_codtpro = 0"
                        Else                        '14/03/2010 ho messo quello alla riga sopra e questo ex novo
                            If nCodpromoin > 0 Then
                                strSQLListini &= " AND lc_codtpro = " & nCodpromoin
                            End If
                        End If
                    Else
                        strSQLListini &= " AND lc_codtpro = 0"
                    End If
                Else
                    strSQLListini &= " AND (lc_codtpro = " & nCodpromoin & " OR lc_codtpro = 0)"
                End If
                ' strSQLUM is appended as it is, so it must be empty or begin with its own " AND
                ' ".
                strSQLListini &= strSQLUM

                'Ordino per lc_conto, per lc_datagg ed infine lc_daquant
                strSortListini = "lc_conto" _
                                & " DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant"
                ' The in-memory path filters only on strSQLListini and the sort. The date range,
                ' quantity band, codditt, lc_codcas and lc_codlavo conditions appear only in the
                ' database query below.
                If Not dsTableInMem Is Nothing Then
                    'Ricavo un dataview dalla table LISTINI
                    Dim drs As DataRow() = dsTableInMem.Tables("LISTINI").Select(strSQLListini, strSortListini)
                    ' The matching rows are copied into a clone of LISTINI so that the selection
                    ' by strTipoval below works on this subset only. If nothing matches,
                    ' dttListini stays the empty table created earlier.
                    If drs.Length > 0 Then
                        'clono la struttura della table LISTINI
                        dttListini = dsTableInMem.Tables("LISTINI").Clone()
                        'carico i dati di LISTINI_VIEW nella DataTable clonata 
                        For Each dr As DataRow In drs
                            dttListini.Rows.Add(dr.ItemArray)
                        Next dr
                    End If

                    'entra in questo ramo nel caso che non sia stato specificato dsTableInMem;
                Else
                    ' BETWEEN is inclusive at both ends. A document date equal to lc_datscad, or a
                    ' quantity equal to lc_aquant, still matches.
                    strCmd = "SELECT lc_prezzo, lc_codtpro, lc_daquant, lc_aquant" _
                           & ", lc_perqta, lc_unmis, lc_netto, lc_conto, lc_datagg" _
                           & ", lc_datscad, lc_progr, lc_tipo" _
                             & " FROM listini WHERE " & strSQLListini _
                             & " AND codditt = " & CStrSQL(strDitta) _
                             & " AND " & CDataSQL(dtDatDoc.ToShortDateString) & " BETWEEN lc_datagg AND lc_datscad " _
                             & " AND " & CDblSQL(dQuantAbs) & " BETWEEN lc_daquant AND lc_aquant " _
                             & " AND lc_codcas = " & CStrSQL(strCodCas) _
                             & " AND lc_codlavo = " & nCodlavo _
                             & " ORDER BY " & strSortListini

                    dttListini = OpenRecordset(strCmd, DBTIPO.DBAZIENDA, Nothing)
                End If

                ' "G" keeps only generic rows, "S" keeps only rows for the account, and any other
                ' value keeps all rows, or only nonzero prices when the global flag asks for it.
                ' The sort puts account rows before generic ones. Ties are broken by the higher
                ' promo code, then the later lc_datagg, then the lower lc_daquant. Row 0 is the
                ' winner.
                If dttListini.Rows.Count > 0 Then
                    'Ricavo la quantità limite per i listini
                    If strTipoval = "G" Then
                        drsFiltrati = dttListini.Select("lc_conto = 0", "lc_conto" _
                                                & " DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                    Else
                        If strTipoval = "S" Then

                            drsFiltrati = dttListini.Select("lc_conto <> 0", "lc_conto" _
                                & " DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                        Else
                            If oApp.oGvar.bCercaPrezzoSoloPrezziDiversiDa0 Then
                                drsFiltrati = dttListini.Select("lc_prezzo <> 0", "lc_conto" _
                                                & " DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                            Else
                                drsFiltrati = dttListini.Select(Nothing, "lc_conto" _
                                                & " DESC, lc_codtpro DESC, lc_datagg DESC, lc_daquant")
                            End If
                        End If
                    End If

                    If Not (drsFiltrati Is Nothing) AndAlso drsFiltrati.Length > 0 Then
                        'SIR 27850: se una promo 4 prodotto ha un prezzo nullo su una fascia non 
                        'deve andare a prenderlo sulla fascia 0 ma andare a leggere il prezzo del 
                        'listino di base.
                        dPrezzo = ArrDbl(NTSCDec(drsFiltrati(0).Item("lc_prezzo")), TrovaNdecSuPrzUn(nCodvalu))
                        nCodpromo = NTSCInt(drsFiltrati(0).Item("lc_codtpro"))
                        strPrzNet = drsFiltrati(0).Item("lc_netto").ToString()
                        ' The output type reports where the winning row came from: "S" for a row
                        ' tied to an account, "G" for a generic list row.
                        If NTSCInt(drsFiltrati(0).Item("lc_conto")) <> 0 Then
                            strTipovalout = "S"
                        Else
                            strTipovalout = "G"
                        End If

                        ' nPerQta is 2 when the row's band is anything other than 0 to 9999999999,
                        ' and 1 otherwise. For example, a band of 10 to 9999999999 gives 2.
                        If NTSCDec(drsFiltrati(0).Item("lc_daquant")) <> 0 Or _
                           NTSCDec(drsFiltrati(0).Item("lc_aquant")) <> 9999999999D Then
                            nPerQta = 2
                        Else
                            nPerQta = 1
                        End If

                        dDaQuant = NTSCDec(drsFiltrati(0).Item("lc_daquant"))
                        dAquant = NTSCDec(drsFiltrati(0).Item("lc_aquant"))
                        dPerqta = NTSCDec(drsFiltrati(0).Item("lc_perqta"))
                        strUnmisout = drsFiltrati(0).Item("lc_unmis").ToString()

                        dtDatAggOut = NTSCDate(drsFiltrati(0).Item("lc_datagg"))
                        dtAdata = NTSCDate(drsFiltrati(0).Item("lc_datscad"))
                        lProgr = NTSCInt(drsFiltrati(0).Item("lc_progr"))
                        strTipoOut = NTSCStr(drsFiltrati(0).Item("lc_tipo"))
                    End If
                End If

                'Se ho già trovato il prezzo, esco
                If dPrezzo <> 0 Then
                    ' Returning False stops the caller's search, because a price is already set.
                    CercaPrezzo_Listino = False
                    Exit Function
                End If

                If strTipoval = "S" Then
                    ' An account-only request never falls back to generic lists, even when no
                    ' price was found.
                    CercaPrezzo_Listino = False
                    Exit Function
                End If

            End If
            ' True is reached without a price: either nListino was negative or the search came
            ' back empty.
            CercaPrezzo_Listino = True

        Catch ex As Exception
            ' The SQL text, empty on the in-memory path, is passed to GestError together with the
            ' original exception.
            Throw New NTSException(GestError(ex, Me, strCmd, oApp.InfoError, "", False))
        End Try
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : CercaPrezzo_Costi
    ' DateTime  : 23/02/2005 12:34
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function CercaPrezzo_Costi(ByVal strDitta As String, ByVal dsTableInMem As DataSet _
    , ByVal nListino As Integer _
    , ByVal strCodart As String, ByVal nFase As Integer _
    , ByVal strUnmisin As String, ByVal strConfez2 As String _
    , ByVal strUnMis2 As String, ByVal dQtacon2 As Decimal _
    , ByVal dConver As Decimal, ByVal dArperqta As Decimal _
    , ByVal nCodvalu As Integer, ByVal dtDatdoc As Date _
    , ByVal dQuant As Decimal, ByRef dPrezzo As Decimal _
    , ByRef strErr As String) As Boolean


        ' nListino chooses the cost source. 0 takes the last cost ("U"), but only when dPrezzo
        ' comes in as zero. -1 takes "A" and -2 takes "M", both through CercaPrezzo_ArtProx. -3
        ' takes the FIFO cost and -4 the weighted average cost. Positive values leave dPrezzo
        ' unchanged. The result is always True unless an exception is thrown.
        Dim dCambio As Decimal = 0
        Dim dDaQta As Decimal = 0

        Try
            If (dPrezzo = 0 And nListino = 0) Then
                CercaPrezzo_ArtProx(strDitta, strCodart, nFase, strUnmisin, strConfez2 _
                                    , strUnMis2, dQtacon2, dConver, dArperqta, nCodvalu, dtDatdoc, "U", dPrezzo, dsTableInMem)
            End If
            'STEP 39: Se devo ricercare l'ultimo costo per standard, passo
            If nListino = -1 Then
                CercaPrezzo_ArtProx(strDitta, strCodart, nFase, strUnmisin, strConfez2 _
                                    , strUnMis2, dQtacon2, dConver, dArperqta, nCodvalu, dtDatdoc, "A", dPrezzo, dsTableInMem)
            End If
            'STEP 39: Se devo ricercare l'ultimo costo per standard, passo
            If nListino = -2 Then
                CercaPrezzo_ArtProx(strDitta, strCodart, nFase, strUnmisin, strConfez2 _
                                    , strUnMis2, dQtacon2, dConver, dArperqta, nCodvalu, dtDatdoc, "M", dPrezzo, dsTableInMem)
            End If
            'STEP 39: Se devo ricercare l'ultimo costo per standard, passo
            If nListino = -3 Then

                ' FIFO is called with fixed zero arguments and the document date as a short date
                ' string. Its result replaces dPrezzo outright.
                dPrezzo = CercaPrezzoFifo(strDitta, strCodart, 0, 0, dtDatdoc.ToShortDateString, dQuant, 0, dDaQta, strErr)

                ' Rounding uses TrovaNdecSuPrzUn(0), the decimals of currency code 0, because the
                ' cost is read before any currency conversion.
                dPrezzo = ArrDbl(dPrezzo, TrovaNdecSuPrzUn(0))

                ' When the requested unit is the second pack, the cost is multiplied by dQtacon2;
                ' when it is the second unit, it is divided by dConver. For example, a cost of
                ' 2.00 with dQtacon2 = 12 gives 24.00. A dConver of 0 makes the Decimal division
                ' throw, and the Catch below rethrows it.
                If dPrezzo <> 0 And Trim$(strUnmisin) <> "" Then
                    Select Case strUnmisin
                        Case strConfez2
                            dPrezzo = ArrDbl(dPrezzo * dQtacon2, TrovaNdecSuPrzUn(0))
                        Case strUnMis2
                            dPrezzo = ArrDbl(dPrezzo / dConver, TrovaNdecSuPrzUn(0))
                    End Select
                End If

                ' For a foreign currency the cost is converted at the rate for the document date.
                ' A missing (zero) rate resets the cost to 0 instead of leaving it unconverted.
                If dPrezzo <> 0 And nCodvalu <> 0 Then
                    dCambio = CercaCambioDiOggi(nCodvalu, dtDatdoc.ToShortDateString)
                    If dCambio <> 0 Then
                        'Converto in EUR
                        dPrezzo = ConvImpEur(True, dPrezzo, nCodvalu, dtDatdoc, dCambio, False)
                    Else
                        dPrezzo = 0
                    End If
                End If
            End If

            'STEP 38: Ricerco il prezzo sul costo medio ponderato
            If nListino = -4 Then
                ' The weighted average uses the warehouse type from the global settings and is
                ' scaled by dArperqta. Unit and currency adjustments then follow exactly as in the
                ' FIFO branch.
                dPrezzo = CercaCostoMedioPond(strDitta, strCodart, nFase, oApp.oGvar.nCostoMedioPondTipoMagaz, dArperqta)

                dPrezzo = ArrDbl(dPrezzo, TrovaNdecSuPrzUn(0))

                If dPrezzo <> 0 And Trim$(strUnmisin) <> "" Then
                    Select Case strUnmisin
                        Case strConfez2
                            dPrezzo = ArrDbl(dPrezzo * dQtacon2, TrovaNdecSuPrzUn(0))
                        Case strUnMis2
                            dPrezzo = ArrDbl(dPrezzo / dConver, TrovaNdecSuPrzUn(0))
                    End Select
                End If

                If dPrezzo <> 0 And nCodvalu <> 0 Then
                    dCambio = CercaCambioDiOggi(nCodvalu, dtDatdoc.ToShortDateString)
                    If dCambio <> 0 Then
                        'Converto in EUR
                        dPrezzo = ConvImpEur(True, dPrezzo, nCodvalu, dtDatdoc, dCambio, False)
                    Else
                        dPrezzo = 0
                    End If
                End If
            End If

            CercaPrezzo_Costi = True

        Catch ex As Exception
            ' Any failure is rethrown as NTSException with no SQL text attached.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CercaPrezzo_Valuta
    ' DateTime  : 23/02/2005 12:34
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function CercaPrezzo_Valuta(ByVal strDitta As String, ByVal dsTableInMem As DataSet _
    , ByVal nListino As Integer _
    , ByVal nCodValu As Integer, ByVal strCoda As String _
    , ByVal nCodlavo As Integer, ByVal dtDatDoc As Date _
    , ByVal dQuantabs As Decimal, ByVal nFase As Integer _
    , ByVal strCodCas As String, ByVal bConspromo As Boolean _
    , ByVal nCodpromoin As Integer, ByVal strSQLUM As String _
    , ByRef dPrezzo As Decimal, ByRef nCodpromo As Integer _
    , ByRef strPrzNet As String, ByRef nPerqta As Integer _
    , ByRef dDaQuant As Decimal, ByRef dAquant As Decimal _
    , ByRef dPerqta As Decimal, ByRef strUnmisout As String _
    , ByRef dtDatAggOut As Date, ByRef dtAdata As Date _
    , ByRef lProgr As Integer, ByRef strTipoOut As String) As Boolean


        ' The lookup runs only when no price exists yet, nListino is positive and the document
        ' currency is foreign. It searches generic rows of the same list that are stored in base
        ' currency (lc_codvalu = 0) and converts the first match. It always returns True, so the
        ' caller decides what to do from dPrezzo.
        Dim strSQLListini As String
        Dim strSortListini As String
        Dim dCambio As Decimal
        Dim dtrow As DataRow
        Dim strCmd As String = ""

        'SIR 18374 - 10/04/2008 - Se la ricerca è per sconti in valuta, cerco anche in quelli in valuta dichiarati come valuta di base 
        'e forse prima di qualsiasi altra ricerca (sconto/prezzo di base)
        dtrow = Nothing

        Try
            'STEP 33: Se l'importo non è stato ricavato, passo allo step 34
            If dPrezzo = 0 And nListino > 0 And nCodValu > 0 Then
                'Ricavo il prezzo dalla tabella dei listini
                strSQLListini = " lc_codart = " & CStrSQL(strCoda) _
                                 & " AND (lc_conto = 0) AND (lc_listino = " & nListino _
                                 & ") AND lc_codvalu = 0 AND lc_fase = " & nFase
                ' The promo filter matches CercaPrezzo_Listino's but has no retail branch. With
                ' bConspromo set and nCodpromoin <= 0, rows are not filtered by promo at all.
                If oApp.oGvar.bPromozionicomeRel10 Then
                    If Not bConspromo Then
                        strSQLListini &= " AND lc_codtpro = 0"
                    Else
                        If nCodpromoin > 0 Then
                            strSQLListini &= " AND lc_codtpro = " & nCodpromoin
                        End If

                    End If
                Else
                    strSQLListini &= " AND (lc_codtpro = " & nCodpromoin & " OR lc_codtpro = 0)"
                End If
                strSQLListini &= strSQLUM

                'Ordino per lc_codtpro, per lc_datagg ed infine lc_daquant
                strSortListini = " lc_codtpro DESC, lc_datagg DESC, lc_daquant"
                ' As in CercaPrezzo_Listino, the in-memory path does not check the date range,
                ' quantity band, codditt, lc_codlavo or lc_codcas. It simply takes the first
                ' sorted row.
                If Not dsTableInMem Is Nothing Then
                    'Ricavo un dataview dalla table LISTINI
                    Dim drs As DataRow() = dsTableInMem.Tables("LISTINI").Select(strSQLListini, strSortListini)
                    ' se ha trovato uno o piu listini..
                    If drs.Length > 0 Then
                        'prendo il primo
                        dtrow = drs(0)
                    End If

                    'entra in questo ramo nel caso che non sia stato specificato dsTableInMem;
                Else
                    ' The paired <= and >= tests are inclusive like BETWEEN. TOP 1 with the same
                    ' ORDER BY returns the same row the in-memory path would pick as row 0.
                    strCmd = "SELECT TOP 1 lc_prezzo, lc_codtpro, lc_daquant, lc_aquant" _
                           & ", lc_perqta, lc_unmis, lc_fase, lc_netto, lc_datagg" _
                           & ", lc_datscad, lc_progr, lc_tipo" _
                            & " FROM listini WHERE " & strSQLListini _
                            & " AND codditt = " & CStrSQL(strDitta) _
                            & " AND lc_datagg <= " & CDataSQL(dtDatDoc.ToShortDateString) _
                            & " AND lc_datscad >= " & CDataSQL(dtDatDoc.ToShortDateString) _
                            & " AND lc_daquant <= " & CDblSQL(dQuantabs.ToString()) _
                            & " AND lc_aquant >= " & CDblSQL(dQuantabs.ToString()) _
                            & " AND lc_codlavo = " & nCodlavo _
                            & " AND lc_codcas = " & CStrSQL(strCodCas) _
                            & " ORDER BY " & strSortListini
                    ' The overload that takes a table name is used so that the result can be read
                    ' below as the "LISTINI" table.
                    Dim dsListini As DataSet = OpenRecordset(strCmd, DBTIPO.DBAZIENDA, "LISTINI", Nothing, Nothing)
                    If dsListini.Tables("LISTINI").Rows.Count > 0 Then
                        dtrow = dsListini.Tables("LISTINI").Rows(0)
                    End If
                End If
                ' The row holds a base-currency price, so it is rounded with the decimals of
                ' currency code 0 before conversion. The other outputs are filled the same way as
                ' in CercaPrezzo_Listino.
                If Not dtrow Is Nothing Then
                    'Ricavo la quantità limite per i listini

                    dPrezzo = ArrDbl(NTSCDec(dtrow.Item("lc_prezzo")), TrovaNdecSuPrzUn(0))
                    nCodpromo = NTSCInt(dtrow.Item("lc_codtpro"))
                    strPrzNet = dtrow.Item("lc_netto").ToString()
                    If NTSCDec(dtrow.Item("lc_daquant")) <> 0 Or _
                       NTSCDec(dtrow.Item("lc_aquant")) <> 9999999999D Then
                        nPerqta = 2
                    Else
                        nPerqta = 1
                    End If

                    dDaQuant = NTSCDec(dtrow.Item("lc_daquant"))
                    dAquant = NTSCDec(dtrow.Item("lc_aquant"))
                    dPerqta = NTSCDec(dtrow.Item("lc_perqta"))
                    strUnmisout = dtrow.Item("lc_unmis").ToString()

                    dtDatAggOut = NTSCDate(dtrow.Item("lc_datagg"))
                    dtAdata = NTSCDate(dtrow.Item("lc_datscad"))
                    lProgr = NTSCInt(dtrow.Item("lc_progr"))
                    strTipoOut = NTSCStr(dtrow.Item("lc_tipo"))
                End If

                'Se ho trovato prezzo, converto in  EUR
                If dPrezzo <> 0 And nCodValu <> 0 Then
                    ' nCodValu is positive here, so a found price is always converted. A zero rate
                    ' sets the price back to 0, and the caller then sees no price.
                    dCambio = CercaCambioDiOggi(nCodValu, dtDatDoc.ToShortDateString)
                    If dCambio <> 0 Then
                        'Converto in EUR
                        dPrezzo = ConvImpEur(True, dPrezzo, nCodValu, dtDatDoc, dCambio, False)
                    Else
                        dPrezzo = 0
                    End If
                End If
            End If
            ' True is returned even when nothing was found or the price was reset to 0.
            CercaPrezzo_Valuta = True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strCmd, oApp.InfoError, "", False))
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CercaPrezzo_ArtProx
    ' DateTime  : 14/07/2005 07:44
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function CercaPrezzo_ArtProx(ByVal strDitta As String, ByVal strCodart As String _
    , ByVal nFase As Integer, ByVal strUnmisin As String, ByVal strConfez2 As String _
    , ByVal strUnMis2 As String, ByVal dQtacon2 As Decimal _
    , ByVal dConver As Decimal, ByVal dArperqta As Decimal, ByVal nCodvalu As Integer _
    , ByVal dtDatdoc As Date, ByVal strTipoCosto As String, ByRef dPrezzo As Decimal) As Boolean

        Try
            ' This overload passes Nothing as the in-memory DataSet, so the lookup always goes to
            ' the database.
            CercaPrezzo_ArtProx = CercaPrezzo_ArtProx(strDitta _
                                , strCodart, nFase, strUnmisin, strConfez2, strUnMis2 _
                                , dQtacon2, dConver, dArperqta, nCodvalu, dtDatdoc, strTipoCosto, dPrezzo, Nothing)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
    '---------------------------------------------------------------------------------------
    ' Procedure : CercaPrezzo_ArtProx
    ' DateTime  : 14/07/2005 07:44
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function CercaPrezzo_ArtProx(ByVal strDitta As String, ByVal strCodart As String _
    , ByVal nFase As Integer, ByVal strUnmisin As String, ByVal strConfez2 As String _
    , ByVal strUnMis2 As String, ByVal dQtacon2 As Decimal _
    , ByVal dConver As Decimal, ByVal dArperqta As Decimal, ByVal nCodvalu As Integer _
    , ByVal dtDatdoc As Date, ByVal strTipoCosto As String, ByRef dPrezzo As Decimal, ByVal dttTableInMem As DataSet) As Boolean

        ' strTipoCosto "U" reads the last cost, "A" reads apx_peucos, and "M" divides the value by
        ' the quantity of apx_qtalif. If the price is still zero, initial stock value divided by
        ' initial quantity is used instead. The cost is then adjusted to the requested unit and
        ' converted for foreign currencies. The method returns True unless an exception is thrown.
        Dim strSQLArtprox As String
        Dim dCambio As Decimal
        Dim dtrow As DataRow = Nothing
        Dim strCmd As String = ""
        'NuovoMotore
        Dim oObjs As Object
        Dim collArguments As ArrayList
        Try
            oObjs = Nothing
            ' Index 12 of this list is dPrezzo. A custom handler that takes over the call must
            ' write its price there, because that slot is read back into the ByRef argument.
            collArguments = New ArrayList(New Object() {strDitta, strCodart, nFase, strUnmisin _
                        , strConfez2, strUnMis2 _
                        , dQtacon2, dConver, dArperqta, nCodvalu _
                        , dtDatdoc, strTipoCosto, dPrezzo, dttTableInMem})
            'Ricavo il prezzo dalla tabella dei listini
            'NuovoMotore
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, collArguments, oObjs) Then
                ' When the custom handler has run, its price and its Boolean result (oObjs) are
                ' returned, and the standard lookup below is skipped.
                dPrezzo = NTSCDec(collArguments(12))
                Return CBool(oObjs)
            End If

            ' The same filter text serves both the DataTable Select and the SQL WHERE clause, so
            ' it must use column names valid in both.
            strSQLArtprox = " codditt = " & CStrSQL(strDitta) _
                         & " AND apx_codart = " & CStrSQL(strCodart) _
                         & " AND apx_fase = " & nFase

            'SIR 21696 Leggo da DataTable Listini se c'è e mi evito 
            'l'accesso a database supponendo che possa essere più veloce
            If Not dttTableInMem Is Nothing Then
                'Ricavo un dataview dalla table ARTPROX
                Dim drs As DataRow() = dttTableInMem.Tables("ARTPROX").Select(strSQLArtprox)
                ' se ha trovato uno o piu record..
                If drs.Length > 0 Then
                    'prendo il primo
                    dtrow = drs(0)
                End If

                'entra in questo ramo nel caso che non sia stato specificato dsTableInMem;
            Else
                ' The query result is stored under the table name "LISTINI", which is why the next
                ' line reads it under that name.
                strCmd = "SELECT apx_ultcos, apx_peucos, apx_qtalif, apx_vqtalif, apx_giaini" _
                             & ", apx_vgiaini" _
                             & " FROM artprox WHERE " & strSQLArtprox
                Dim dsArtprox As DataSet = OpenRecordset(strCmd, DBTIPO.DBAZIENDA, "LISTINI", Nothing, Nothing)
                If dsArtprox.Tables("LISTINI").Rows.Count > 0 Then
                    dtrow = dsArtprox.Tables("LISTINI").Rows(0)
                End If
            End If

            If Not dtrow Is Nothing Then
                ' Each cost type overwrites dPrezzo only when it applies. With "M" and a zero
                ' apx_qtalif, any price passed in is kept.
                If strTipoCosto = "U" Then
                    dPrezzo = ArrDbl(NTSCDec(dtrow.Item("apx_ultcos")), TrovaNdecSuPrzUn(0))
                End If

                If strTipoCosto = "A" Then
                    dPrezzo = ArrDbl(NTSCDec(dtrow.Item("apx_peucos")), TrovaNdecSuPrzUn(0))
                End If

                If strTipoCosto = "M" Then
                    ' The average cost is value divided by quantity, times dArperqta. For example,
                    ' apx_vqtalif 500, apx_qtalif 200 and dArperqta 1 give 2.50.
                    If NTSCDec(dtrow.Item("apx_qtalif")) <> 0 Then
                        dPrezzo = ArrDbl((NTSCDec(dtrow.Item("apx_vqtalif")) _
                                        / NTSCDec(dtrow.Item("apx_qtalif"))) * dArperqta, TrovaNdecSuPrzUn(0))
                    End If
                End If

                ' The fallback applies to every cost type and only when the price is still zero. A
                ' zero initial quantity leaves the price at 0.
                If dPrezzo = 0 And NTSCDec(dtrow.Item("apx_giaini")) <> 0 Then
                    dPrezzo = ArrDbl(NTSCDec(dtrow.Item("apx_vgiaini")) _
                        / NTSCDec(dtrow.Item("apx_giaini")) * dArperqta, TrovaNdecSuPrzUn(0))
                End If
            End If

            ' Select Case takes the first match, so if strConfez2 and strUnMis2 are equal, the
            ' multiplication by dQtacon2 wins.
            If dPrezzo <> 0 And strUnmisin.Trim <> "" Then
                Select Case strUnmisin
                    Case strConfez2
                        dPrezzo = ArrDbl(dPrezzo * dQtacon2, TrovaNdecSuPrzUn(0))
                    Case strUnMis2
                        dPrezzo = ArrDbl(dPrezzo / dConver, TrovaNdecSuPrzUn(0))
                End Select
            End If

            ' Without a rate for the document date, the cost becomes 0 instead of being returned
            ' in the wrong currency.
            If dPrezzo <> 0 And nCodvalu <> 0 Then
                dCambio = CercaCambioDiOggi(nCodvalu, dtDatdoc.ToShortDateString)
                If dCambio <> 0 Then
                    'Converto in EUR
                    dPrezzo = ConvImpEur(True, dPrezzo, nCodvalu, dtDatdoc, dCambio, False)
                Else
                    dPrezzo = 0
                End If
            End If

            ' True is returned whether or not a cost was found; callers test dPrezzo instead.
            Return True


        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strCmd, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns the billing account from anagra only when the global option is on, the input account
    ''' is positive, and the account's an_contfatt is positive. In every other case the input
    ''' account comes back unchanged.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_ContoFatturazione(ByVal oCondCommerciali As NTSCondCommerciali) As Integer
        Dim dttANAGRA As DataTable
        Dim lContofatt As Integer
        Dim strSQLAnagra As String = ""

        Try
            'SIR 21545 Inizio 
            'Se va usata la funzione che rileva scontistica da conto di fatturazione, dovrebbe verificare se 
            'il conto ripetuto ha anche un conto di fatturazione e se sì chiedere gli sconti a questo conto.
            If oApp.oGvar.bRilevaScontiDaContoFatt And oCondCommerciali.Input.lConto > 0 Then
                ' Only the first row returned is read, and a zero or missing an_contfatt falls
                ' through to the input account.
                strSQLAnagra = "SELECT an_contfatt FROM anagra" _
                                & " WHERE codditt = " & CStrSQL(oCondCommerciali.Input.strDitta) _
                                & " AND an_conto = " & oCondCommerciali.Input.lConto
                dttANAGRA = OpenRecordset(strSQLAnagra, DBTIPO.DBAZIENDA, Nothing)
                If dttANAGRA.Rows.Count > 0 Then
                    lContofatt = NTSCInt(dttANAGRA.Rows(0).Item("an_contfatt"))
                    If lContofatt > 0 Then
                        Return lContofatt
                    End If
                End If
            End If
            'SIR 21545 Fine 
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQLAnagra, oApp.InfoError, "", False))
        End Try
        ' This is also reached when the option is off or lConto <= 0, so a non-positive account is
        ' returned as it is.
        Return oCondCommerciali.Input.lConto

    End Function

End Class
