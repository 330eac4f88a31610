' Builds and runs SQL for price-list validity, lot records and a few configuration lookups. Each
' method assembles a SQL string, runs it through OpenRecordset or Execute, and turns any exception
' into an NTSException built by GestError with that SQL text. The price-list methods filter
' listini on company, article, processing code, currency, list, unit and phase. SelectLISTINIQ2
' and UpdateLISTINIQ1 compute validity bounds one day before another row's start date. The lot
' methods insert analotti rows, compute the next numeric suffix for a prefixed lot code, and list
' lots that have stock in a chosen order. The methods share no fields of their own.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    'select base per la gestione prezzi/sconti
    Public Overridable Function SelectLISTINIQ1(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodvalu As Integer, ByVal strDatavalidita As String, ByVal nListino As Integer, ByVal nCodlavo As Integer, ByVal strUnitaMisura As String, ByVal nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try
            ' Keeps only rows valid on strDatavalidita: the start date lc_datagg is on or before
            ' it and the expiry lc_datscad is on or after it. lc_codtpro is fixed at 0, and no
            ' lc_conto or lc_coddest filter applies, so several rows can match.
            strSQL = "SELECT * FROM listini WHERE codditt = " & CStrSQL(strDitta)
            strSQL = strSQL & " AND lc_codart = " & CStrSQL(strCodart)
            strSQL = strSQL & " AND lc_codlavo = " & nCodlavo
            strSQL = strSQL & " AND lc_codvalu = " & nCodvalu
            strSQL = strSQL & " AND lc_listino = " & nListino
            strSQL = strSQL & " AND lc_codtpro = 0 AND lc_datagg <= " & CDataSQL(strDatavalidita)
            strSQL = strSQL & " AND lc_datscad >= " & CDataSQL(strDatavalidita)
            strSQL = strSQL & " AND lc_unmis = " & CStrSQL(strUnitaMisura)
            strSQL = strSQL & " AND lc_fase = " & nFase
            ' Within equal leading keys, lc_datagg DESC puts the most recent start date first.
            strSQL = strSQL & " ORDER BY codditt, lc_codart, lc_codlavo, lc_conto, lc_coddest, lc_listino, lc_codvalu, lc_codtpro, lc_datagg DESC, lc_daquant, lc_unmis, lc_fase"

            dttTmp = Me.OpenRecordset(strSQL)
            ' When nothing matches, the table is cleared and disposed before returning False, so
            ' the caller must not read dttTmp in that case. On True, the caller owns the returned
            ' table.
            If dttTmp.Rows.Count = 0 Then
                dttTmp.Clear()
                dttTmp.Dispose()
                Return False
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    'select base per la gestione prezzi/sconti
    Public Overridable Function SelectLISTINIQ2(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nCodvalu As Integer, ByVal nCodtpro As Integer, ByVal nListino As Integer, ByVal strDatavalidita As String, ByVal dDaquant As Decimal, ByVal strUnitaMisura As String, ByVal nFase As Integer) As String
        Try
            ' Delegates to the full overload with lCoddest set to 0.
            Return Me.SelectLISTINIQ2(strDitta, strCodart, nCodlavo, lConto, nCodvalu, nCodtpro, nListino, strDatavalidita, dDaquant, strUnitaMisura, nFase, 0)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function
    'select base per la gestione prezzi/sconti
    Public Overridable Function SelectLISTINIQ2(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodlavo As Integer, ByVal lConto As Integer, ByVal nCodvalu As Integer, ByVal nCodtpro As Integer, ByVal nListino As Integer, ByVal strDatavalidita As String, ByVal dDaquant As Decimal, ByVal strUnitaMisura As String, ByVal nFase As Integer, ByVal lCoddest As Integer) As String
        Dim strSQL As String = ""
        Dim dttTmp As New DataTable
        Try
            Dim collPar As ArrayList
            Dim objResult As Object = Nothing
            collPar = New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, nCodvalu, nCodtpro, nListino, strDatavalidita, dDaquant, strUnitaMisura, nFase, lCoddest})
            ' When a custom implementation handles the call, its result is converted to a string
            ' and returned, and the query is skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, collPar, objResult) Then
                Return NTSCStr(objResult)
            End If

            ' Looks for the next variation of the same price row. The key includes conto, coddest,
            ' tpro and the from-quantity lc_daquant, and the start date must be strictly after
            ' strDatavalidita.
            strSQL = "SELECT TOP 1 lc_datagg FROM listini WHERE codditt = " & CStrSQL(strDitta)
            strSQL = strSQL & " AND lc_codart = " & CStrSQL(strCodart)
            strSQL = strSQL & " AND lc_codlavo = " & nCodlavo
            strSQL = strSQL & " AND lc_conto = " & lConto
            strSQL = strSQL & " AND lc_coddest = " & lCoddest
            strSQL = strSQL & " AND lc_codvalu = " & nCodvalu
            strSQL = strSQL & " AND lc_codtpro = " & nCodtpro
            strSQL = strSQL & " AND lc_listino = " & nListino
            strSQL = strSQL & " AND lc_datagg > " & CDataSQL(strDatavalidita)
            strSQL = strSQL & " AND lc_daquant = " & CDblSQL(dDaquant)
            strSQL = strSQL & " AND lc_unmis = " & CStrSQL(strUnitaMisura)
            strSQL = strSQL & " AND lc_fase = " & nFase
            ' lc_datagg ASC makes TOP 1 the earliest later start date among the matching rows.
            strSQL = strSQL & " ORDER BY codditt, lc_codart, lc_codlavo, lc_conto, lc_coddest, lc_codvalu, lc_codtpro, lc_listino, lc_datagg ASC, lc_daquant, lc_unmis, lc_fase"

            dttTmp = Me.OpenRecordset(strSQL)
            If dttTmp.Rows.Count > 0 Then
                ' The current validity ends the day before the next variation starts. For example,
                ' if the next row starts on day 15 of a month, the result is day 14 as a date
                ' string.
                Return Microsoft.VisualBasic.DateAdd("d", -1, NTSCDate(dttTmp.Rows(0).Item("lc_datagg"))).ToString    'Esiste una variazione
            Else
                ' With no later variation, the fixed far-future end date built by IntSetDate is
                ' returned.
                Return IntSetDate("31/12/2099")
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            'rilascio la risorsa utilizzata
            dttTmp.Clear()
            ' Runs on every exit, including the early custom return and the normal returns, so the
            ' local table is always released.
            dttTmp.Dispose()
        End Try
    End Function

    Public Overridable Function SelezionaNuovoPrezzo(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodvalu As Integer, ByVal strDtinvigore As String, ByVal nListino As Integer, ByVal nCodlavo As Integer, ByVal strUnitaMisura As String, ByVal nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' Reads price, per-quantity and notes for rows whose start date equals strDtinvigore
            ' exactly, with lc_codtpro fixed at 0. Rows for different conto, destination or
            ' from-quantity can all be returned.
            strSQL = "SELECT lc_prezzo, lc_perqta, lc_note FROM listini WHERE codditt = " & CStrSQL(strDitta)
            strSQL = strSQL & " AND lc_codart = " & CStrSQL(strCodart)
            strSQL = strSQL & " AND lc_codvalu = " & nCodvalu
            strSQL = strSQL & " AND lc_datagg = " & CDataSQL(strDtinvigore)
            strSQL = strSQL & " AND lc_listino = " & nListino
            strSQL = strSQL & " AND lc_codtpro = 0"
            strSQL = strSQL & " AND lc_codlavo = " & nCodlavo
            strSQL = strSQL & " AND lc_unmis = " & CStrSQL(strUnitaMisura)
            strSQL = strSQL & " AND lc_fase = " & nFase
            strSQL = strSQL & " ORDER BY codditt, lc_codart, lc_codlavo, lc_conto, lc_listino, lc_codvalu, lc_codtpro, lc_datagg DESC, lc_daquant, lc_unmis, lc_fase"

            dttTmp = Me.OpenRecordset(strSQL)
            ' Same empty-result contract as SelectLISTINIQ1: the table is disposed and the method
            ' returns False.
            If dttTmp.Rows.Count = 0 Then
                dttTmp.Clear()
                dttTmp.Dispose()
                Return False
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function UpdateLISTINIQ1(ByVal strDitta As String, ByVal strDatavalidita As String, ByVal lProgr As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            ' Closes the row identified by company and lc_progr. Its expiry becomes the day before
            ' strDatavalidita, which is converted from string by DateAdd, and lc_ultagg records
            ' the current time.
            strSQL = "UPDATE listini SET lc_datscad = " & CDataSQL(Microsoft.VisualBasic.DateAdd("d", -1, strDatavalidita))
            strSQL = strSQL & ", lc_ultagg = " & CDataOraSQL(Date.Now)
            strSQL = strSQL & " WHERE codditt = " & CStrSQL(strDitta)
            strSQL = strSQL & " AND lc_progr = " & lProgr

            Me.Execute(strSQL)

            ' The affected-row count is not checked, so a non-existent lProgr still returns True.
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strStatoProv As String, ByRef lId As Integer, ByRef strErr As String) As Boolean
        Try
            ' Uses the document date as the production date and leaves the expiry empty, so the
            ' full overload computes it from the lot type.
            Return Me.CreaAnalottiDaLottox(strDitta, strCodart, strDatdoc, strLottox, strStatoProv, lId, strErr, strDatdoc, "")
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function

    ' convalida del codice lotto
    Public Overridable Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strStatoProv As String, ByRef lId As Integer, ByRef strErr As String, ByVal strDatProd As String, ByVal strDatScad As String) As Boolean
        Dim strSQL As String = ""
        Dim dttTmp As New DataTable
        Dim bIns As Boolean = False
        Dim nGgScad As Integer = 0
        Dim nCodtlox As Integer = 0
        Dim nCodpqua As Integer = 0
        Try
            Dim collPar As ArrayList
            Dim objResult As Object = Nothing
            collPar = New ArrayList(New Object() {strDitta, strCodart, strDatdoc, strLottox, strStatoProv, lId, strErr, strDatProd, strDatScad})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, collPar, objResult) Then
                ' ByRef arguments travel inside collPar, so lId and strErr are read back from
                ' positions 5 and 6 after the custom call.
                lId = NTSCInt(collPar(5))
                strErr = NTSCStr(collPar(6))
                Return objResult
            End If

            'controllo il giorno d'inizio produzione
            If strDatProd = "" Then strDatProd = strDatdoc

            'controllo o ricalcolo la data di fine validità
            If strDatScad = "" Then
                ' The expiry defaults to the document date and is replaced only when the lot type
                ' gives a nonzero number of days.
                strDatScad = strDatdoc  '(predefinito)
                ' The article row supplies the lot type ar_codtlox and ar_sotgru. The latter is
                ' used as the quality code only when it is positive and exists in TABPQUA;
                ' otherwise nCodpqua stays 0.
                Call ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttTmp)
                If dttTmp.Rows.Count > 0 Then
                    nCodtlox = NTSCInt(dttTmp.Rows(0).Item("ar_codtlox"))
                    'recupero il sottogruppo qualità
                    If NTSCInt(dttTmp.Rows(0).Item("ar_sotgru")) > 0 Then
                        If Me.ValCodiceDb(NTSCStr(dttTmp.Rows(0).Item("ar_sotgru")), strDitta, "TABPQUA", "N") Then
                            nCodpqua = NTSCInt(dttTmp.Rows(0).Item("ar_sotgru"))
                        End If
                    End If
                End If
                ' Emptied so the same table can be refilled by the next lookup.
                dttTmp.Clear()
                'recupero i giorni di scadenza dalla tipologia lotto (se utile)
                If nCodtlox <> 0 Then
                    Call ValCodiceDb(nCodtlox.ToString, strDitta, "TABLOTX", "N", "", dttTmp)
                    If dttTmp.Rows.Count > 0 Then
                        ' tb_ggscad is the number of days added to the document date. If the
                        ' lot-type row is missing, it stays 0 and the default expiry remains.
                        nGgScad = NTSCInt(dttTmp.Rows(0).Item("tb_ggscad"))
                    End If
                    dttTmp.Clear()
                End If
                'calcolo la data di scadenza
                If nGgScad <> 0 Then
                    Dim dtmScad As DateTime = NTSCDate(strDatdoc)
                    ' For example, with tb_ggscad 30 and a document on day 10 of a 31-day month,
                    ' the expiry is day 9 of the next month. The result is a short date string in
                    ' the current culture.
                    strDatScad = dtmScad.AddDays(nGgScad).ToShortDateString
                End If
            End If


            'verifico se i codici lotto sono gestiti in automatico
            Call ValCodiceDb(strDitta, strDitta, "ANADITAC", "S", "", dttTmp)
            If dttTmp.Rows.Count > 0 Then
                ' ac_lotti2 = "S" selects automatically generated lot IDs. If the company row is
                ' missing, bIns stays False and the manual path is used.
                bIns = IIf(NTSCStr(dttTmp.Rows(0).Item("ac_lotti2")) = "S", True, False)
            End If
            dttTmp.Clear()

            If Not bIns Then
                ' Manual path: the typed lot code itself is the numeric ID. If that ID already
                ' exists in ANALOTTI for this article, the method returns True without inserting.
                lId = NTSCInt(strLottox)
                'con i codici manuali il lotto inserito da tastiera può già esistere: in tal caso non lo ricreo
                If ValCodiceDb(lId.ToString, strDitta, "ANALOTTI", "N", "", Nothing, strCodart) Then
                    Return True
                End If
            Else
                ' Automatic path: LottoxCreaID supplies lId. Its False result is passed on without
                ' setting strErr here.
                If Not Me.LottoxCreaID(strDitta, lId) Then
                    Return False
                End If
            End If

            ' Accepts IDs from 1 to 999999999 only. For example, a manual code "0" gives lId 0,
            ' which sets the error text and returns False before any insert.
            If lId <= 0 Or lId > 999999999 Then
                strErr = oApp.Tr(Me, 129513958100999965, "Impossibile crare l'anagrafica lotto: l'ID lotto minore di 0 o superiore a 999999999")
                Return False
            End If

            ' The new row gets lot type 0, the production date as alo_dtprep, and the document
            ' date as alo_dtcarbus.
            strSQL = "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_codlotx, alo_dtprep, alo_dtscad, alo_nazprov, alo_dtcarbus, alo_codpqua) " & _
                     " VALUES (" & CStrSQL(strDitta) & _
                     ", " & CStrSQL(strCodart) & _
                     ", " & lId & _
                     ", " & CStrSQL(strLottox) & ", 0, " & CDataSQL(strDatProd) & _
                     ", " & CDataSQL(strDatScad) & _
                     ", " & CStrSQL(strStatoProv) & _
                     ", " & CDataSQL(strDatdoc) & _
                     ", " & nCodpqua.ToString & _
                     ")"

            Me.Execute(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            ' Clears the shared lookup table on every exit.
            dttTmp.Clear()
        End Try
    End Function

    Public Overridable Function CreaAnalottiDaLottoxDoc(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strDatscad As String, ByVal nCodlotx As Integer, ByVal lId As Integer, ByVal strStatoProv As String) As Boolean
        Dim strSQL As String = ""
        Dim dttTmp As New DataTable
        Dim nCodpqua As Integer = 0
        Try
            ' Unlike CreaAnalottiDaLottox, the caller supplies the ID, lot type and expiry. There
            ' is no existence or range check, and only the quality code is looked up here,
            ' following the same TABPQUA rule.
            Call Me.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttTmp)
            If dttTmp.Rows.Count > 0 Then
                'recupero il sottogruppo qualità
                If NTSCInt(dttTmp.Rows(0).Item("ar_sotgru")) > 0 Then
                    If Me.ValCodiceDb(NTSCStr(dttTmp.Rows(0).Item("ar_sotgru")), strDitta, "TABPQUA", "N") Then
                        nCodpqua = NTSCInt(dttTmp.Rows(0).Item("ar_sotgru"))
                    End If
                End If
            End If


            ' Both alo_dtprep and alo_dtcarbus take the document date.
            strSQL = "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_codlotx, alo_dtprep, alo_dtscad, alo_nazprov, alo_dtcarbus, alo_codpqua) " & _
                     " VALUES (" & CStrSQL(strDitta) & _
                     ", " & CStrSQL(strCodart) & _
                     ", " & lId & _
                     ", " & CStrSQL(strLottox) & _
                     ", " & nCodlotx & _
                     ", " & CDataSQL(strDatdoc) & _
                     ", " & CDataSQL(strDatscad) & _
                     ", " & CStrSQL(strStatoProv) & _
                     ", " & CDataSQL(strDatdoc) & _
                     ", " & nCodpqua.ToString & _
                     ")"
            Me.Execute(strSQL)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function CreaAnalottiDaLottoxDoc_GetProgr(ByVal strDitta As String, ByVal strPrefisso As String) As Integer
        Dim strSQL As String = ""
        Dim dttLottox As New DataTable
        Dim nProgr As Integer = 1
        Try

            ' Takes the highest existing code that starts with the prefix and is exactly 5
            ' characters longer. Only articles with ar_geslotti = 'S' whose lot type has 'P' in
            ' any of its four code positions are considered. Because all candidates have the same
            ' length, the string maximum matches the numeric maximum when the suffix is
            ' zero-padded digits.
            strSQL = "SELECT max(alo_lottox) as alo_lottox " & _
            " FROM analotti INNER JOIN artico ON analotti.codditt = artico.codditt AND analotti.alo_codart = artico.ar_codart " & _
            " INNER JOIN tablotx ON artico.codditt = tablotx.codditt AND artico.ar_codtlox = tablotx.tb_codlotx " & _
            " WHERE analotti.codditt = " & CStrSQL(strDitta) & _
            " AND alo_lottox like " & CStrSQL(strPrefisso & "%") & _
            " AND len(alo_lottox) = " & (strPrefisso.Length + 5).ToString & _
            " AND artico.ar_geslotti = 'S' " & _
            " AND (tablotx.tb_tipocod1 = 'P' OR tablotx.tb_tipocod2 = 'P' OR tablotx.tb_tipocod3 = 'P' OR tablotx.tb_tipocod4 = 'P')"
            dttLottox = Me.OpenRecordset(strSQL)
            If dttLottox.Rows.Count > 0 Then
                If NTSCStr(dttLottox.Rows(0).Item("alo_lottox")) <> "" Then
                    ' Example: prefix "AB" and maximum "AB00042" give the suffix "00042", so the
                    ' result is 43. With no match, nProgr stays at 1. The result is a plain number
                    ' with no padding.
                    nProgr = NTSCInt(NTSCStr(dttLottox.Rows(0).Item("alo_lottox")).Substring(strPrefisso.Length)) + 1
                End If
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttLottox.Clear()
        End Try
        Return nProgr
    End Function


    Public Overridable Function ScaricaLottox_CercaLotti(ByVal strDitta As String, ByVal strCodart As String, ByVal lFase As Integer, ByVal strTipscarlotx As String, ByVal strDatdoc As String, ByVal nCodmaga As Integer, ByRef dttOut As DataTable) As Boolean
        'dttOut:"lp_esist", "alo_lotto","alo_lottox", "alo_dtscad", "alo_dtcarbus"
        Dim strSQL As String = ""
        Try
            ' Lists lots of the article in the given phase and warehouse. Lot 0 is excluded, a lot
            ' must have been loaded on or before the document date, and its stock must exceed
            ' 0.00001 so rounding residues are ignored.
            strSQL = "SELECT lp_esist, alo_lotto, alo_lottox, alo_dtscad, alo_dtcarbus " & _
             " FROM lotcpro INNER JOIN analotti ON lotcpro.codditt = analotti.codditt " & _
             " AND lotcpro.lp_codart = analotti.alo_codart " & _
             " AND lotcpro.lp_lotto = analotti.alo_lotto " & _
             " WHERE lotcpro.codditt = " & CStrSQL(strDitta) & _
             " AND lp_codart = " & CStrSQL(strCodart) & _
             " AND lp_fase = " & lFase & _
             " AND lp_magaz = " & nCodmaga & _
             " AND lp_lotto <> 0 " & _
             " AND alo_dtcarbus <= " & CDataSQL(strDatdoc) & _
             " AND lp_esist > 0.00001"
            ' "D" and "U" take the earliest expiry first, "L" takes the most recently loaded
            ' first, and "F" takes the earliest loaded first. "M" adds contradictory conditions so
            ' the result is empty without an error. Any other value leaves the rows unordered.
            Select Case strTipscarlotx
                Case "D", "U"
                    strSQL &= " ORDER BY alo_dtscad ASC, lp_lotto ASC "

                Case "L"
                    strSQL &= " ORDER BY alo_dtcarbus DESC, lp_lotto DESC "

                Case "F"
                    strSQL &= " ORDER BY alo_dtcarbus ASC, lp_lotto ASC "

                Case "M"    'Non dovrebbe mai rivaltarle, e quindi non mando in errore l'utente
                    strSQL &= " AND lp_lotto = -1 AND lp_magaz = -1"

            End Select

            dttOut = Me.OpenRecordset(strSQL)

            ' Returns True even when no lot is found; callers must check dttOut.Rows.Count.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttOut As DataTable, Optional ByRef dbConn As System.Data.Common.DbConnection = Nothing) As Boolean
        Dim strSQL As String = ""
        Try
            ' Matches rows for strTipork and, unless strTipork is "1", also rows with ac_tipork
            ' '0'. Rows must belong to this company or '*', and to the current user's name or
            ' group.
            strSQL = "SELECT * FROM accconf WHERE " & _
                     "(ac_tipork = " & CStrSQL(strTipork) & IIf(strTipork = "1", "", " OR ac_tipork = '0'").ToString & ") " & _
                     " AND (codditt = " & CStrSQL(strDitta) & " OR codditt = '*')" & _
                     " AND (ac_opnome = " & CStrSQL(oApp.User.Nome) & _
                     " OR ac_ruolo = " & CStrSQL(oApp.User.Gruppo) & ")" & _
                     " ORDER BY codditt DESC, ac_opnome DESC, ac_ruolo DESC"

            ' The optional connection is passed through, so the query can run on a connection the
            ' caller already holds.
            dttOut = Me.OpenRecordset(strSQL, Nothing, dbConn)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function GetProcedPreload(ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Try
            ' Only rows flagged for preload and not marked as .NET scripts are read, through the
            ' ODBC database type rather than the default one.
            strSQL = " SELECT pr_testo FROM proced WHERE pr_preload = 'S' AND pr_scriptnet = 'N'"
            dttOut = Me.OpenRecordset(strSQL, DBTIPO.DBODBC)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function
    Public Overridable Function GetConfPrcPreload(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Try
            ' Selects the company's procedure texts with context 'F' that are not marked as .NET
            ' scripts.
            strSQL = " SELECT pr_testo FROM confproc WHERE codditt = " & CStrSQL(strDitta) & " AND pr_context = 'F' AND pr_scriptnet = 'N'"
            dttOut = Me.OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

End Class
