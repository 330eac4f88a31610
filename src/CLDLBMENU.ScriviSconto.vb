' Records a set of six discount percentages in the sconti table for one combination of company,
' article, account, destination, customer and article classes, promo type, start date and
' from-quantity, and keeps the validity periods of neighbouring rows in line. ScriviSconto first
' lets a custom class take over the call. It then either updates a row with the same key and start
' date, or inserts a new row whose expiry is set just before the next later row, and closes
' earlier still-valid rows on the day before the new start. ScriviProvvig only forwards to another
' overload with an extra zero argument.
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns True on every path that completes. Any failure is rethrown as NTSException. dbConn
    ''' is passed to every query, so one connection or transaction can be shared with the caller.
    ''' </summary>
    Public Overridable Overloads Function ScriviSconto(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lConto As Integer, ByVal nClscan As Integer, ByVal nClscar As Integer, ByVal nCodtpro As Integer, ByVal dDaQuant As Decimal, ByVal dAquant As Decimal, _
                                         ByVal dtDatAgg As Date, ByVal dtDatscadPromo As Date, ByVal strUnmis As String, _
                                         ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal bUpdateexistingrk As Boolean, ByVal lCoddest As Integer, Optional ByVal dbConn As System.Data.Common.DbConnection = Nothing) As Boolean
        Dim strSql As String = ""
        Dim dttSconti As DataTable
        Dim strDatscadPrec As String
        Dim dtDatscadPrec As Date

        strDatscadPrec = ""

        dttSconti = New DataTable


        Try
            ' The arguments are packed in parameter order, so a custom override receives them in
            ' the same positions as this signature.
            Dim args As New ArrayList(New Object() {strDitta, strCodart, nFase, lConto, nClscan, nClscar, nCodtpro, dDaQuant, dAquant, dtDatAgg, dtDatscadPromo, strUnmis, dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, bUpdateexistingrk, lCoddest, dbConn})
            Dim oRes As Object = Nothing
            ' When a custom implementation handles the call, its result is converted to Boolean
            ' and returned, and none of the database work below runs.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, args, oRes) Then
                Return CBool(oRes)
            End If

            ' The phase argument is discarded here, so every lookup, update and insert below uses
            ' phase 0 whatever the caller passed.
            nFase = 0
            ' A destination only counts together with an account. Without an account it is forced
            ' to 0, so rows without an account always carry destination 0.
            If lConto = 0 Then
                lCoddest = 0
            End If

            ' The key checked here includes the start date and from-quantity but not the unit of
            ' measure, so a call differing only in unit counts as a match.
            strSql = "SELECT so_scont1 FROM sconti WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND so_codart = " & CLN__STD.CStrSQL(strCodart) & " AND so_fase = " & nFase _
                & " AND so_clscan = " & nClscan & " AND so_clscar = " & nClscar & " AND so_conto = " & lConto _
                & " AND so_coddest = " & lCoddest & " AND so_codtpro = " & nCodtpro _
                & " AND so_datagg = " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_daquant = " & CLN__STD.CDblSQL(dDaQuant)
            dttSconti = OpenRecordset(strSql, , dbConn)
            
            ' A match means a row with exactly the same key and start date already exists. The
            ' caller's flag then decides between keeping it and overwriting its discounts.
            If dttSconti.Rows.Count > 0 Then         'sono sovrapposte
                If Not bUpdateexistingrk Then
                    dttSconti.Clear()
                    Return True 'Quella vecchia è più forte, nn aggiorno
                End If
                ' Only the six discounts and the last-update time are rewritten. Validity dates,
                ' to-quantity and unit of the existing row stay as they were.
                dttSconti.Clear()

                'Aggiornamento degli sconti della stessa riga rk
                strSql = "UPDATE sconti SET so_scont1 = " & CLN__STD.CDblSQL(dScont1) & _
                ", so_scont2 = " & CLN__STD.CDblSQL(dScont2) & _
                ", so_scont3 = " & CLN__STD.CDblSQL(dScont3) & _
                ", so_scont4 = " & CLN__STD.CDblSQL(dScont4) & _
                ", so_scont5 = " & CLN__STD.CDblSQL(dScont5) & _
                ", so_scont6 = " & CLN__STD.CDblSQL(dScont6) & _
                ", so_ultagg = " & CLN__STD.CDataOraSQL(Now) & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND so_codart = " & CLN__STD.CStrSQL(strCodart) & " AND so_fase = " & nFase _
                & " AND so_clscan = " & nClscan & " AND so_clscar = " & nClscar & " AND so_conto = " & lConto _
                & " AND so_coddest = " & lCoddest & " AND so_codtpro = " & nCodtpro _
                & " AND so_datagg = " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_daquant = " & CLN__STD.CDblSQL(dDaQuant)
                Execute(strSql, , dbConn)

                ' The account timestamp is touched only when a real account is involved, since 0
                ' means no account.
                If lConto > 0 Then
                    UpdateTimeStampConto(strDitta, lConto, dbConn)
                End If

                Return True 'Se ci sono degli sconti uguali per stesso codditta-codart-fase-categoria scrivo solo l'ultima

            Else 'Nessuna sovrapposizione

                dttSconti.Clear()
                ' When this company setting is on, an insert is skipped if a row valid on the new
                ' start date already carries the same six discounts.
                If GetSettingBusDitt(strDitta, "BSVECOPA", "OPZIONI", ".", "SaltaScontiUguali", "0", " ", "0") Then

                    ' A row counts as valid on the new start date when it starts on or before that
                    ' date and expires on or after it.
                    strSql = "SELECT TOP 1 so_scont1, so_scont2, so_scont3," & _
                    " so_scont4, so_scont5, so_scont6" & _
                    " FROM sconti WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND so_codart = " & CLN__STD.CStrSQL(strCodart) & " AND so_fase = " & nFase _
                    & " AND so_clscan = " & nClscan & " AND so_clscar = " & nClscar & " AND so_conto = " & lConto _
                    & " AND so_coddest = " & lCoddest & " AND so_codtpro = " & nCodtpro _
                    & " AND so_datagg <= " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_datscad >= " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_daquant = " & CLN__STD.CDblSQL(dDaQuant)
                    dttSconti = OpenRecordset(strSql, , dbConn)
                    If dttSconti.Rows.Count > 0 Then

                        'Lo script deve scrivere solo gli sconti non identici tra loro
                        If CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont1")) = dScont1 And CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont2")) = dScont2 And CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont3")) = dScont3 And CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont4")) = dScont4 And CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont5")) = dScont5 And CLN__STD.NTSCDec(dttSconti.Rows(0).Item("so_scont6")) = dScont6 Then
                            dttSconti.Clear()
                            ' Returning here leaves the table and the account timestamp untouched.
                            Return True 'Se ci sono degli sconti uguali per stesso codditta-codart-fase-categoria scrivo solo l'ultima
                        End If
                    End If

                End If

                If lConto > 0 Then
                    UpdateTimeStampConto(strDitta, lConto, dbConn)
                End If

                strDatscadPrec = ""
                ' Ordering by so_datagg ascending under TOP 1 picks the earliest row that starts
                ' after the new one. Its start date fixes the new row's expiry.
                strSql = "SELECT TOP 1 so_datagg FROM sconti WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND so_codart = " & CLN__STD.CStrSQL(strCodart) & " AND so_fase = " & nFase _
                & " AND so_clscan = " & nClscan & " AND so_clscar = " & nClscar & " AND so_conto = " & lConto _
                & " AND so_coddest = " & lCoddest & " AND so_codtpro = " & nCodtpro _
                & " AND so_datagg > " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_daquant = " & CLN__STD.CDblSQL(dDaQuant) & _
                " ORDER BY codditt, so_codart, so_conto, so_clscan, so_clscar, so_codtpro, so_datagg ASC, so_daquant, so_unmis, so_fase"

                dttSconti = OpenRecordset(strSql, , dbConn)
                If dttSconti.Rows.Count > 0 Then
                    ' Example: a new row starting on day D, with the next later row starting on
                    ' day D+20, gets expiry day D+19, so the two periods do not overlap.
                    dtDatscadPrec = DateAdd("d", -1, CLN__STD.NTSCDate(dttSconti.Rows(0).Item("so_datagg")))
                    strDatscadPrec = dtDatscadPrec.ToShortDateString()
                Else
                    ' With no later row, the new row gets a fixed expiry built by IntSetDate.
                    strDatscadPrec = CLN__STD.IntSetDate("31/12/2099")
                End If


                'Se il record è di tipo promo
                If nCodtpro > 0 Then strDatscadPrec = dtDatscadPromo.ToShortDateString()

                ' The table is emptied before the insert so the Finally block does not depend on
                ' the earlier result.
                dttSconti.Clear()

                ' For a promo row the expiry is the caller's promo date, not the date derived from
                ' later rows.
                strSql = "INSERT INTO sconti (" & _
                "codditt, so_codart, so_conto, so_clscan, so_clscar, " & _
                " so_codtpro, so_scont1, so_scont2, so_scont3, so_scont4, so_scont5, so_scont6, " & _
                " so_datagg, so_datscad, so_daquant, so_aquant, so_unmis, so_fase, so_ultagg, so_coddest) VALUES (" & _
                CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strCodart) & ", " & lConto & ", " & CStr(nClscan) & ", " & CStr(nClscar) & ", " & _
                CStr(nCodtpro) & ", " & CLN__STD.CDblSQL(dScont1) & ", " & CLN__STD.CDblSQL(dScont2) & ", " & CLN__STD.CDblSQL(dScont3) & ", " & CLN__STD.CDblSQL(dScont4) & ", " & CLN__STD.CDblSQL(dScont5) & ", " & CLN__STD.CDblSQL(dScont6) & ", " & _
                CLN__STD.CDataSQL(dtDatAgg) & ", " & CLN__STD.CDataSQL(strDatscadPrec) & ", " & CLN__STD.CDblSQL(dDaQuant) & ", " & CLN__STD.CDblSQL(dAquant) & ", " & _
                CLN__STD.CStrSQL(strUnmis) & ", " & nFase & ", " & CLN__STD.CDataOraSQL(Now) & ", " & lCoddest & ")"
                Execute(strSql, , dbConn)

                ' Expiry for earlier rows is the day before the new start. For example, a new row
                ' starting on day D closes earlier rows at day D-1.
                dtDatscadPrec = DateAdd("d", -1, dtDatAgg)
                strDatscadPrec = dtDatscadPrec.ToShortDateString()


                'Modifica del record
                strSql = "UPDATE sconti SET so_datscad = " & CLN__STD.CDataSQL(strDatscadPrec) & ", " & _
                "so_ultagg = " & CLN__STD.CDataOraSQL(Now) & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND so_codart = " & CLN__STD.CStrSQL(strCodart) & " AND so_fase = " & nFase _
                & " AND so_clscan = " & nClscan & " AND so_clscar = " & nClscar & " AND so_conto = " & lConto _
                & " AND so_coddest = " & lCoddest & " AND so_codtpro = " & nCodtpro _
                & " AND so_datagg < " & CLN__STD.CDataSQL(dtDatAgg) & " AND so_daquant = " & CLN__STD.CDblSQL(dDaQuant) & _
                " AND so_datscad >= " & CLN__STD.CDataSQL(dtDatAgg)
                ' Only rows that start before the new date and are still valid on it are
                ' shortened. Rows that already expired, or that start later, keep their dates.
                Execute(strSql, , dbConn)

                Return True
            End If

        Catch ex As Exception
            ' The SQL text being built or run when the failure happened is passed to the error
            ' handler together with the exception.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        Finally
            dttSconti.Clear()
        End Try

    End Function

    ''' <summary>
    ''' The bUpdateexistingrk flag and dbConn are passed through unchanged.
    ''' </summary>
    Public Overridable Function ScriviProvvig(ByVal strDitta As String, ByVal strCodart As String, ByVal lCodcage As Integer, ByVal lConto As Integer, ByVal nClpran As Integer, ByVal nClprar As Integer, ByVal nCodtpro As Integer, ByVal dtDatAgg As Date, ByVal dtDatscadPromo As Date, ByVal dProvv As Decimal, ByVal dVprovv As Decimal, ByVal strUnmis As String, ByVal bUpdateexistingrk As Boolean, Optional ByVal dbConn As System.Data.Common.DbConnection = Nothing) As Boolean
        Try
            ' The zero argument is inserted just before dbConn, so the other overload receives it
            ' in the slot between the update flag and the connection.
            Return ScriviProvvig(strDitta, strCodart, lCodcage, lConto, nClpran, nClprar, nCodtpro, dtDatAgg, dtDatscadPromo, dProvv, dVprovv, strUnmis, bUpdateexistingrk, 0, dbConn)
        Catch ex As Exception
            ' Any exception from the forwarded call, including one that is already an
            ' NTSException, is wrapped again with an empty SQL text.
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function


End Class
