' Writes one price row into the listini table and returns that row's lc_progr. The row is keyed by
' article, price list, account, destination, currency, promotion, quantity break, unit and phase.
' The ScriviPrezzo overloads funnel into the longest one, supplying an empty expiry text and
' destination 0 when the caller does not give them, and the middle and longest overloads first
' offer the call to CheckInvokeCustomFunction, whose answer can replace the whole result. The
' longest overload returns or updates a row with the same start date, may skip a price already in
' force, or else inserts a new row whose expiry stops before the next later price and shortens
' older rows that overlap it. Every query and statement receives the same optional dbConn, and
' ScriviSconto forwards to its longer overload in the same way.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.OleDb

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Short form without expiry text and destination. It calls the longest overload directly with
    ''' "" and 0, so on this path only the longest overload's custom hook is consulted, not the
    ''' middle one's.
    ''' </summary>
    Public Overridable Overloads Function ScriviPrezzo(ByVal strDitta As String, _
                                                       ByVal strCodartListino As String, _
                                                       ByVal nFase As Integer, _
                                                       ByVal nCodlavo As Integer, _
                                                       ByVal strTipo As String, _
                                                       ByVal nListino As Integer, _
                                                       ByVal lConto As Integer, _
                                                       ByVal nCodvalu As Integer, _
                                                       ByVal strUnmis As String, _
                                                       ByVal nCodtpro As Integer, _
                                                       ByVal dDaQuant As Decimal, _
                                                       ByVal dtDatAgg As Date, _
                                                       ByVal dPrezzo As Decimal, _
                                                       ByVal dtDatscadPromo As Date, _
                                                       ByVal dPerqta As Decimal, _
                                                       ByVal dAquant As Decimal, _
                                                       ByVal strNote As String, _
                                                       ByVal strNetto As String, _
                                                       ByVal bUpdateexistingrk As Boolean, _
                                                       Optional ByVal dbConn As DbConnection = Nothing) As Integer
        Try
            Return ScriviPrezzo(strDitta, strCodartListino, nFase, nCodlavo, strTipo, nListino, lConto, nCodvalu, strUnmis, nCodtpro, dDaQuant, dtDatAgg, dPrezzo, dtDatscadPromo, dPerqta, dAquant, strNote, strNetto, bUpdateexistingrk, "", 0, dbConn)
        Catch Err As Exception
            ' Any failure, including one raised inside the called overload, goes through GestError
            ' and is rethrown as NTSException; every method here wraps errors the same way.
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Function

    ''' <summary>
    ''' Adds the expiry text used when no later price exists for the key. The destination is always
    ''' passed on as 0.
    ''' </summary>
    Public Overridable Overloads Function ScriviPrezzo(ByVal strDitta As String, _
                                                       ByVal strCodartListino As String, _
                                                       ByVal nFase As Integer, _
                                                       ByVal nCodlavo As Integer, _
                                                       ByVal strTipo As String, _
                                                       ByVal nListino As Integer, _
                                                       ByVal lConto As Integer, _
                                                       ByVal nCodvalu As Integer, _
                                                       ByVal strUnmis As String, _
                                                       ByVal nCodtpro As Integer, _
                                                       ByVal dDaQuant As Decimal, _
                                                       ByVal dtDatAgg As Date, _
                                                       ByVal dPrezzo As Decimal, _
                                                       ByVal dtDatscadPromo As Date, _
                                                       ByVal dPerqta As Decimal, _
                                                       ByVal dAquant As Decimal, _
                                                       ByVal strNote As String, _
                                                       ByVal strNetto As String, _
                                                       ByVal bUpdateexistingrk As Boolean, _
                                                       ByVal strDataScadenzaListino As String, _
                                                       Optional ByVal dbConn As DbConnection = Nothing) As Integer
        Try
            Dim arrArgs As System.Collections.ArrayList
            Dim oRetVal As Object = Nothing

            ' Arguments are packed in declaration order with dbConn last, so the custom handler
            ' sees them in the same sequence as the parameters.
            arrArgs = New System.Collections.ArrayList(New Object() {strDitta, _
                                                                     strCodartListino, _
                                                                     nFase, _
                                                                     nCodlavo, _
                                                                     strTipo, _
                                                                     nListino, _
                                                                     lConto, _
                                                                     nCodvalu, _
                                                                     strUnmis, _
                                                                     nCodtpro, _
                                                                     dDaQuant, _
                                                                     dtDatAgg, _
                                                                     dPrezzo, _
                                                                     dtDatscadPromo, _
                                                                     dPerqta, _
                                                                     dAquant, _
                                                                     strNote, _
                                                                     strNetto, _
                                                                     bUpdateexistingrk, _
                                                                     strDataScadenzaListino, _
                                                                     dbConn})

            ' When CheckInvokeCustomFunction reports True, oRetVal converted with CInt becomes the
            ' result and the standard write is skipped.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), arrArgs, oRetVal) Then Return CInt(oRetVal)

            ' The longest overload performs its own hook check under its own signature, so on this
            ' path the hook is offered the call twice.
            Return ScriviPrezzo(strDitta, strCodartListino, nFase, nCodlavo, strTipo, nListino, lConto, nCodvalu, strUnmis, nCodtpro, dDaQuant, dtDatAgg, dPrezzo, dtDatscadPromo, dPerqta, dAquant, strNote, strNetto, bUpdateexistingrk, strDataScadenzaListino, 0, dbConn)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Function

    Public Overridable Overloads Function ScriviPrezzo(ByVal strDitta As String, _
                                                       ByVal strCodartListino As String, _
                                                       ByVal nFase As Integer, _
                                                       ByVal nCodlavo As Integer, _
                                                       ByVal strTipo As String, _
                                                       ByVal nListino As Integer, _
                                                       ByVal lConto As Integer, _
                                                       ByVal nCodvalu As Integer, _
                                                       ByVal strUnmis As String, _
                                                       ByVal nCodtpro As Integer, _
                                                       ByVal dDaQuant As Decimal, _
                                                       ByVal dtDatAgg As Date, _
                                                       ByVal dPrezzo As Decimal, _
                                                       ByVal dtDatscadPromo As Date, _
                                                       ByVal dPerqta As Decimal, _
                                                       ByVal dAquant As Decimal, _
                                                       ByVal strNote As String, _
                                                       ByVal strNetto As String, _
                                                       ByVal bUpdateexistingrk As Boolean, _
                                                       ByVal strDataScadenzaListino As String, _
                                                       ByVal lCoddest As Integer, _
                                                       Optional ByVal dbConn As DbConnection = Nothing) As Integer

        ' Stays 0 unless a row is found, updated or read back after the insert.
        Dim nRetVal As Integer = 0
        Dim strSQL As String = ""
        Dim strDataScadenza As String = ""
        Dim dttListini As DataTable

        ' Created before the Try so the Finally block can clear it even when the first query
        ' fails.
        dttListini = New DataTable

        Try
            Dim arrArgs As System.Collections.ArrayList
            Dim oRetVal As Object = Nothing

            arrArgs = New System.Collections.ArrayList(New Object() {strDitta, _
                                                                     strCodartListino, _
                                                                     nFase, _
                                                                     nCodlavo, _
                                                                     strTipo, _
                                                                     nListino, _
                                                                     lConto, _
                                                                     nCodvalu, _
                                                                     strUnmis, _
                                                                     nCodtpro, _
                                                                     dDaQuant, _
                                                                     dtDatAgg, _
                                                                     dPrezzo, _
                                                                     dtDatscadPromo, _
                                                                     dPerqta, _
                                                                     dAquant, _
                                                                     strNote, _
                                                                     strNetto, _
                                                                     bUpdateexistingrk, _
                                                                     strDataScadenzaListino, _
                                                                     lCoddest, _
                                                                     dbConn})

            ' Same hook as in the shorter overloads, now receiving lCoddest as well.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), arrArgs, oRetVal) Then Return CInt(oRetVal)

            '--- se il conto è a zero, azzera anche la destinazione
            If lConto = 0 Then lCoddest = 0
            ' The destination has just been forced to 0 for an account of 0, so every lookup,
            ' update and insert below uses destination 0 for account-less prices. This query
            ' matches the full key with the exact start date and a blank lc_codcas. lc_tipo is not
            ' part of it, so a row with another type still counts as the same entry.
            strSQL = "SELECT lc_progr FROM listini" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND lc_codart = " & CStrSQL(strCodartListino) & _
                    " AND lc_codlavo = " & nCodlavo & _
                    " AND lc_conto = " & lConto & _
                    " AND lc_coddest = " & lCoddest & _
                    " AND lc_codvalu = " & nCodvalu & _
                    " AND lc_codtpro = " & nCodtpro & _
                    " AND lc_listino = " & nListino & _
                    " AND lc_datagg = " & CDataSQL(dtDatAgg) & _
                    " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                    " AND lc_unmis = " & CStrSQL(strUnmis) & _
                    " AND lc_fase = " & nFase & _
                    " AND lc_codcas = ' '"
            dttListini = OpenRecordset(strSQL, , dbConn)
            ' An existing row with the same start date decides the outcome, and its lc_progr is
            ' returned whether or not it gets updated.
            If dttListini.Rows.Count > 0 Then
                nRetVal = NTSCInt(dttListini.Rows(0).Item("lc_progr"))
                ' Without bUpdateexistingrk the row is left as it is and nothing is written.
                If Not bUpdateexistingrk Then
                    '--- Non devo aggiornare il prezzo esistente
                    dttListini.Clear()
                    Exit Try
                Else
                    dttListini.Clear()
                    ' Only price, net flag and last-update time change; type, notes, quantities
                    ' and expiry keep their stored values.
                    strSQL = "UPDATE listini SET lc_prezzo = " & CDblSQL(dPrezzo) & _
                             ", lc_ultagg = " & CDataOraSQL(Now) & _
                             ", lc_netto = " & CStrSQL(strNetto) & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND lc_codart = " & CStrSQL(strCodartListino) & _
                            " AND lc_codlavo = " & nCodlavo & _
                            " AND lc_conto = " & lConto & _
                            " AND lc_coddest = " & lCoddest & _
                            " AND lc_codvalu = " & nCodvalu & _
                            " AND lc_codtpro = " & nCodtpro & _
                            " AND lc_listino = " & nListino & _
                            " AND lc_datagg = " & CDataSQL(dtDatAgg) & _
                            " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                            " AND lc_unmis = " & CStrSQL(strUnmis) & _
                            " AND lc_fase = " & nFase & _
                            " AND lc_codcas = ' '"
                    Execute(strSQL, , dbConn)
                    ' The account timestamp is touched only for a real account, both here and
                    ' before the insert below.
                    If lConto > 0 Then
                        UpdateTimeStampConto(strDitta, lConto, dbConn)
                    End If
                    ' Exit Try still runs Finally and then returns the existing lc_progr.
                    Exit Try
                End If
            End If

            ' From here no row with the exact start date exists, so a new one will be inserted
            ' unless the same-price check below stops it.
            dttListini.Clear()
            '--- Devo saltare automaticamente se i prezzi sono uguali ?
            If CBool(GetSettingBusDitt(strDitta, "BSMGELAR", "OPZIONI", ".", "SaltaPrezzoUguale", "0", " ", "0")) Then
                ' Looks for a row whose validity covers dtDatAgg: it starts on or before that day
                ' and expires on or after it.
                strSQL = "SELECT TOP 1 lc_progr, lc_prezzo" & _
                            " FROM listini" & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND lc_codart = " & CStrSQL(strCodartListino) & _
                            " AND lc_codlavo = " & nCodlavo & _
                            " AND lc_conto = " & lConto & _
                            " AND lc_coddest = " & lCoddest & _
                            " AND lc_codvalu = " & nCodvalu & _
                            " AND lc_codtpro = " & nCodtpro & _
                            " AND lc_listino = " & nListino & _
                            " AND lc_datagg <= " & CDataSQL(dtDatAgg) & _
                            " AND lc_datscad >= " & CDataSQL(dtDatAgg) & _
                            " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                            " AND lc_unmis = " & CStrSQL(strUnmis) & _
                            " AND lc_fase = " & nFase & _
                            " AND lc_codcas = ' '"
                dttListini = OpenRecordset(strSQL, , dbConn)
                If dttListini.Rows.Count > 0 Then
                    ' Exact decimal comparison. A covering row at 12.50 with dPrezzo 12.50 returns
                    ' that row's lc_progr and inserts nothing. With dPrezzo 12.60 the code falls
                    ' through to the insert.
                    If NTSCDec(dttListini.Rows(0).Item("lc_prezzo")) = dPrezzo Then
                        nRetVal = NTSCInt(dttListini.Rows(0).Item("lc_progr"))
                        dttListini.Clear()
                        Exit Try
                    End If
                End If
                dttListini.Clear()
            End If

            ' Reached only when a new row is about to be inserted.
            If lConto > 0 Then
                UpdateTimeStampConto(strDitta, lConto, dbConn)
            End If

            '--- Se l'articolo è presente sui listini ma non nella validità giusta, cerco la lcdatagg minore
            '--- successiva a dtdatagg, per fissare la data scadenza del prezzo. Se non la trovo, allora
            '--- uso l'impostazione del listino.

            strDataScadenza = ""
            ' Finds the earliest start date after dtDatAgg for the same key. The ORDER BY columns
            ' before lc_datagg are all fixed by the WHERE clause, so the rows are effectively
            ' ordered by lc_datagg ascending and TOP 1 takes the nearest later price.
            strSQL = "SELECT TOP 1 lc_datagg" & _
                            " FROM listini" & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND lc_codart = " & CStrSQL(strCodartListino) & _
                            " AND lc_codlavo = " & nCodlavo & _
                            " AND lc_conto = " & lConto & _
                            " AND lc_coddest = " & lCoddest & _
                            " AND lc_codvalu = " & nCodvalu & _
                            " AND lc_codtpro = " & nCodtpro & _
                            " AND lc_listino = " & nListino & _
                            " AND lc_datagg > " & CDataSQL(dtDatAgg) & _
                            " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                            " AND lc_unmis = " & CStrSQL(strUnmis) & _
                            " AND lc_fase = " & nFase & _
                            " AND lc_codcas = ' ' " & _
                            "ORDER BY codditt, lc_codart, lc_codlavo, lc_conto, lc_coddest, lc_codvalu, " & _
                            "lc_codtpro, lc_listino, lc_datagg ASC, lc_daquant, lc_unmis, lc_fase"
            dttListini = OpenRecordset(strSQL, , dbConn)
            If dttListini.Rows.Count > 0 Then
                ' The new row ends the day before that later price starts, so if the next price
                ' starts on the 15th the new one expires on the 14th and the two ranges meet
                ' without overlapping. The result is kept as a short date string for CDataSQL.
                strDataScadenza = DateAdd("d", -1, NTSCDate(dttListini.Rows(0).Item("lc_datagg"))).ToShortDateString
            Else
                ' With no later price, the caller's expiry text is used when it is not blank.
                If strDataScadenzaListino.Trim <> "" Then
                    strDataScadenza = strDataScadenzaListino
                Else
                    ' Otherwise the expiry falls back to the fixed far-future value obtained
                    ' through IntSetDate.
                    strDataScadenza = IntSetDate("31/12/2099")
                End If
            End If

            ' A promotion code above 0 always takes dtDatscadPromo as expiry, overriding both
            ' cases above, including a later price's start.
            If nCodtpro > 0 Then
                strDataScadenza = dtDatscadPromo.ToShortDateString
            End If

            dttListini.Clear()
            ' lc_progr is not in the column list, so its value is read back by key afterwards.
            ' lc_codcas is written as a single space to match the ' ' filter every query here
            ' uses, and lc_ultagg gets the current time.
            strSQL = "INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto," & _
                     " lc_codvalu, lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo," & _
                     " lc_datscad, lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto," & _
                     " lc_fase, lc_ultagg, lc_codcas, lc_coddest)" & _
                     " VALUES (" & _
                     CStrSQL(strDitta) & ", " & _
                     CStrSQL(strCodartListino) & ", " & _
                     nCodlavo & ", " & _
                     lConto & ", " & _
                     nCodvalu & ", " & _
                     nCodtpro & ", " & _
                     nListino & ", " & _
                     CDataSQL(dtDatAgg) & ", " & _
                     CStrSQL(strTipo) & ", " & _
                     CDblSQL(dPrezzo) & ", " & _
                     CDataSQL(strDataScadenza) & ", " & _
                     CDblSQL(dDaQuant) & ", " & _
                     CDblSQL(dAquant) & ", " & _
                     CDblSQL(dPerqta) & ", " & _
                     CStrSQL(strUnmis) & ", " & _
                     CStrSQL(strNote) & ", " & _
                     CStrSQL(strNetto) & ", " & _
                     nFase & ", " & CDataOraSQL(Now) & ", ' ', " & lCoddest & ")"
            Execute(strSQL, , dbConn)

            ' Older rows of the same key still valid on dtDatAgg are cut to end the day before it.
            ' For example, an earlier row with a far-future expiry, followed by a new price
            ' starting on the 10th, ends up expiring on the 9th. The new row itself is untouched
            ' because its start is not earlier than dtDatAgg, and rows starting later are not
            ' matched.
            strDataScadenza = DateAdd("d", -1, dtDatAgg).ToShortDateString
            strSQL = "UPDATE listini SET lc_datscad = " & CDataSQL(strDataScadenza) & ", lc_ultagg = " & CDataOraSQL(Now) & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND lc_codart = " & CStrSQL(strCodartListino) & _
                    " AND lc_codlavo = " & nCodlavo & _
                            " AND lc_conto = " & lConto & _
                            " AND lc_coddest = " & lCoddest & _
                     " AND lc_codvalu = " & nCodvalu & _
                     " AND lc_codtpro = " & nCodtpro & _
                     " AND lc_listino = " & nListino & _
                     " AND lc_datagg < " & CDataSQL(dtDatAgg) & _
                     " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                     " AND lc_unmis = " & CStrSQL(strUnmis) & _
                     " AND lc_fase = " & nFase & _
                     " AND lc_datscad >= " & CDataSQL(dtDatAgg) & _
                     " AND lc_codcas = ' '"
            Execute(strSQL, , dbConn)

            ' Reads back the row just inserted by its exact key to obtain its lc_progr.
            strSQL = "SELECT lc_progr FROM listini WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND lc_codart = " & CStrSQL(strCodartListino) & _
                    " AND lc_codlavo = " & nCodlavo & _
                    " AND lc_conto = " & lConto & _
                    " AND lc_coddest = " & lCoddest & _
                    " AND lc_codvalu = " & nCodvalu & _
                    " AND lc_codtpro = " & nCodtpro & _
                    " AND lc_listino = " & nListino & _
                    " AND lc_datagg = " & CDataSQL(dtDatAgg) & _
                    " AND lc_daquant = " & CDblSQL(dDaQuant) & _
                    " AND lc_unmis = " & CStrSQL(strUnmis) & _
                    " AND lc_fase = " & nFase & _
                    " AND lc_codcas = ' '"
            dttListini = OpenRecordset(strSQL, , dbConn)

            ' If the read-back finds nothing, nRetVal stays 0 even though the statements above
            ' ran.
            If dttListini.Rows.Count > 0 Then
                nRetVal = NTSCInt(dttListini.Rows(0).Item("lc_progr"))
            End If

            dttListini.Clear()
            Exit Try

        Catch Err As Exception
            ' strSQL holds the last statement built, so GestError receives the SQL that was
            ' running, or about to run, when the error occurred.
            Throw New NTSException(GestError(Err, Me, strSQL))
        Finally
            ' Clearing here covers every exit: normal completion, each Exit Try branch and
            ' exceptions.
            dttListini.Clear()
        End Try
        ' Reached after Finally on every Exit Try path. It returns either the matched, skipped-to
        ' or newly read lc_progr, or 0.
        Return nRetVal

    End Function


    ''' <summary>
    ''' Follows the same pattern as the short ScriviPrezzo: it calls the longer ScriviSconto
    ''' overload with 0 after bUpdateexistingrk and dbConn last, and wraps any error as
    ''' NTSException.
    ''' </summary>
    Public Overridable Overloads Function ScriviSconto(ByVal strDitta As String, _
                                                       ByVal strCodart As String, _
                                                       ByVal nFase As Integer, _
                                                       ByVal lConto As Integer, _
                                                       ByVal nClscan As Integer, _
                                                       ByVal nClscar As Integer, _
                                                       ByVal nCodtpro As Integer, _
                                                       ByVal dDaQuant As Decimal, _
                                                       ByVal dAquant As Decimal, _
                                                       ByVal dtDatAgg As Date, _
                                                       ByVal dtDatscadPromo As Date, _
                                                       ByVal strUnmis As String, _
                                                       ByVal dScont1 As Decimal, _
                                                       ByVal dScont2 As Decimal, _
                                                       ByVal dScont3 As Decimal, _
                                                       ByVal dScont4 As Decimal, _
                                                       ByVal dScont5 As Decimal, _
                                                       ByVal dScont6 As Decimal, _
                                                       ByVal bUpdateexistingrk As Boolean, _
                                                       Optional ByVal dbConn As DbConnection = Nothing) As Boolean

        Try
            Return ScriviSconto(strDitta, strCodart, nFase, lConto, nClscan, nClscar, nCodtpro, dDaQuant, dAquant, dtDatAgg, dtDatscadPromo, strUnmis, dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, bUpdateexistingrk, 0, dbConn)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me))
        End Try
    End Function
End Class
