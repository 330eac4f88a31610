' Saves agent commission rows in perprov and reads and writes picking data for the picking
' documents (testprb/movprb) and picking lists (testpic/movpic/tabpick). ScriviProvvig keeps
' commission validity periods from overlapping by computing each new row's per_datscad from later
' rows and shortening older ones. ScriviProvvig calls UpdateTimeStampConto, and so does any change
' that touches a customer account. The CreaPicking functions are small queries that return rows
' through a ByRef DataTable, and most of them raise an NTSException on failure.
' CreaPickingCancellaVecchio and CreaPickingSalvaDati open their own connection and transaction,
' and their writes either all commit or all roll back.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Writes one commission for a key of company, article, agent, price classes, account,
    ''' destination, promo type and start date. An existing row with the same start date is updated
    ''' only when bUpdateexistingrk is set. Otherwise a new period is inserted, its expiry is set
    ''' just before the next later start, and any older period that covers the new start is cut
    ''' short. Returns True in every path that does not throw.
    ''' </summary>
    Public Overridable Function ScriviProvvig(ByVal strDitta As String, ByVal strCodart As String, _
    ByVal lCodcage As Int32, _
    ByVal lConto As Int32, ByVal nClpran As Int32, _
    ByVal nClprar As Int32, ByVal nCodtpro As Int32, _
    ByVal dtDatAgg As Date, ByVal dtDatscadPromo As Date, ByVal dProvv As Decimal, _
    ByVal dVprovv As Decimal, ByVal strUnmis As String, ByVal bUpdateexistingrk As Boolean, _
    ByVal lCoddest As Int32, _
    Optional ByVal dbConn As Common.DbConnection = Nothing) As Boolean

        Dim sSQL As String = ""
        Dim dttAppo As DataTable
        Dim strDatscad As String = ""

        dttAppo = New DataTable
        Try
            Dim ar As New ArrayList(New Object() {strDitta, strCodart, lCodcage, lConto, nClpran, nClprar, nCodtpro, dtDatAgg, dtDatscadPromo, dProvv, dVprovv, strUnmis, bUpdateexistingrk, lCoddest, dbConn})
            Dim oRetVal As Object = Nothing

            ' When CheckInvokeCustomFunction returns True, the value it placed in oRetVal is returned
            ' and none of the steps below run.
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), ar, oRetVal) Then
                Return CType(oRetVal, Boolean)
            End If

            ' The destination only has meaning with an account, so a zero account forces
            ' destination 0 in every query and in the insert below.
            If lConto = 0 Then lCoddest = 0

            ' Looks for a row with exactly the same key and start date; this decides between the
            ' update branch and the insert branch.
            sSQL = "SELECT per_provv FROM perprov WHERE codditt = " & CStrSQL(strDitta) & " AND per_codart = " & CStrSQL(strCodart)

            sSQL = sSQL & " AND per_codcage = " & lCodcage
            sSQL = sSQL & " AND per_clpran = " & nClpran
            sSQL = sSQL & " AND per_clprar = " & nClprar
            sSQL = sSQL & " AND per_conto = " & lConto
            sSQL = sSQL & " AND per_coddest = " & lCoddest
            sSQL = sSQL & " AND per_codtpro = " & nCodtpro

            sSQL = sSQL & " AND per_datagg = " & CDataSQL(dtDatAgg)
            dttAppo = OpenRecordset(sSQL, , dbConn)

            If dttAppo.Rows.Count > 0 Then
                ' An exact match with the update flag off is left unchanged and still counts as
                ' success.
                If Not bUpdateexistingrk Then
                    dttAppo.Clear()
                    Return True
                End If

                dttAppo.Clear()

                ' Only the amounts and the last-update stamp change, so the row's validity range
                ' is not touched.
                sSQL = "UPDATE perprov SET per_provv = " & CDblSQL(dProvv) & ", per_vprovv = " & CDblSQL(dVprovv) & ", per_ultagg = " & CDataOraSQL(Now()) & _
                " WHERE codditt = " & CStrSQL(strDitta) & " AND per_codart = " & CStrSQL(strCodart)

                sSQL = sSQL & " AND per_codcage = " & lCodcage
                sSQL = sSQL & " AND per_clpran = " & nClpran
                sSQL = sSQL & " AND per_clprar = " & nClprar
                sSQL = sSQL & " AND per_conto = " & lConto
                sSQL = sSQL & " AND per_coddest = " & lCoddest
                sSQL = sSQL & " AND per_codtpro = " & nCodtpro

                sSQL = sSQL & " AND per_datagg = " & CDataSQL(dtDatAgg)
                Call Me.Execute(sSQL, , dbConn)

                ' Account 0 means the commission is not tied to a customer, so no anagra row needs
                ' its timestamp refreshed.
                If lConto > 0 Then
                    Call Me.UpdateTimeStampConto(strDitta, lConto, dbConn)
                End If

                Return True

            Else
                dttAppo.Clear()

                'controllo se cambia il provvigione ... 
                If CBool(GetSettingBusDitt(strDitta, "BSVECOPA", "OPZIONI", ".", "SaltaProvvUguali", "0", " ", "0")) Then
                    ' Finds a period already valid on dtDatAgg (started on or before it and
                    ' expiring on or after it) for the same key.
                    sSQL = "SELECT TOP 1 per_provv, per_vprovv FROM perprov WHERE codditt = " & CStrSQL(strDitta) & " AND per_codart = " & CStrSQL(strCodart)

                    sSQL = sSQL & " AND per_codcage = " & lCodcage
                    sSQL = sSQL & " AND per_clpran = " & nClpran
                    sSQL = sSQL & " AND per_clprar = " & nClprar
                    sSQL = sSQL & " AND per_conto = " & lConto
                    sSQL = sSQL & " AND per_coddest = " & lCoddest
                    sSQL = sSQL & " AND per_codtpro = " & nCodtpro

                    sSQL = sSQL & " AND per_datagg <= " & CDataSQL(dtDatAgg)
                    sSQL = sSQL & " AND per_datscad >= " & CDataSQL(dtDatAgg)

                    dttAppo = OpenRecordset(sSQL, , dbConn)

                    ' qui verifico che il provvigione è uguale, allora va bene cosi...
                    If dttAppo.Rows.Count > 0 Then
                        ' Both the percentage and the value must match for the insert to be
                        ' skipped; if only one differs, a new period is still written.
                        If NTSCDec(dttAppo.Rows(0)("per_provv")) = dProvv And NTSCDec(dttAppo.Rows(0)("per_vprovv")) = dVprovv Then
                            dttAppo.Clear()
                            Return True
                        End If
                    End If

                    dttAppo.Clear()

                End If

                ' The account timestamp is refreshed only once the insert is certain to go ahead,
                ' after the possible early return above.
                If lConto > 0 Then
                    Call Me.UpdateTimeStampConto(strDitta, lConto, dbConn)
                End If

                strDatscad = ""

                ' The ascending order on per_datagg with TOP 1 picks the nearest later start for
                ' the same key, which bounds the new period.
                sSQL = "SELECT TOP 1 per_datagg FROM perprov WHERE codditt = " & CStrSQL(strDitta) & " AND per_codart = " & CStrSQL(strCodart)

                sSQL = sSQL & " AND per_codcage = " & lCodcage
                sSQL = sSQL & " AND per_clpran = " & nClpran
                sSQL = sSQL & " AND per_clprar = " & nClprar
                sSQL = sSQL & " AND per_conto = " & lConto
                sSQL = sSQL & " AND per_coddest = " & lCoddest
                sSQL = sSQL & " AND per_codtpro = " & nCodtpro

                sSQL = sSQL & " AND per_datagg > " & CDataSQL(dtDatAgg)

                ' ORDER_BY
                sSQL = sSQL & " ORDER BY codditt, per_codcage, per_codart, per_conto, per_coddest," & _
               " per_clpran, per_clprar, per_codtpro, per_datagg ASC"

                dttAppo = OpenRecordset(sSQL, , dbConn)

                If dttAppo.Rows.Count > 0 Then
                    ' Example: new start on day 10 and next later start on day 30 give an expiry
                    ' of day 29, so the two periods do not overlap.
                    strDatscad = DateAdd("d", -1, NTSCDate(dttAppo.Rows(0)("per_datagg"))).ToShortDateString()
                Else
                    ' With no later period, the new row gets an open-ended expiry from this fixed
                    ' far-off date.
                    strDatscad = IntSetDate("31/12/2099")
                End If

                ' A promotional type (nCodtpro > 0) ignores the computed expiry and uses the
                ' caller's promo end date instead.
                If nCodtpro > 0 Then
                    strDatscad = dtDatscadPromo.ToShortDateString()
                End If

                dttAppo.Clear()

                ' per_datscad is written from the string built above, while per_datagg comes
                ' straight from the Date parameter.
                sSQL = "INSERT INTO perprov (codditt, per_codcage, per_codart, per_conto, per_clpran, per_clprar, " & _
                " per_provv, per_datagg, per_datscad, per_codtpro, per_vprovv, per_unmis, per_ultagg, per_coddest) VALUES (" & _
                CStrSQL(strDitta) & ", " & lCodcage & ", " & CStrSQL(strCodart) & ", " & _
                lConto & ", " & nClpran & ", " & _
                nClprar & ", " & _
                CDblSQL(dProvv) & ", " & CDataSQL(dtDatAgg) & ", " & CDataSQL(strDatscad) & ", " & _
                nCodtpro & ", " & CDblSQL(dVprovv) & ", " & CStrSQL(strUnmis) & ", " & _
                CDataOraSQL(Now()) & "," & lCoddest & ")"

                Call Me.Execute(sSQL, , dbConn)

                ' aggiorno la scadenza del provvigione che andavo ad estendere ...
                strDatscad = DateAdd("d", -1, dtDatAgg).ToShortDateString
                ' The new expiry is the day before the new start. Example: an older row that
                ' started on day 1 and was open-ended now ends on day 9 when the new row starts on
                ' day 10.
                sSQL = "UPDATE perprov SET per_datscad = " & CDataSQL(strDatscad) & ", per_ultagg = " & CDataOraSQL(Now()) & _
                       " WHERE codditt = " & CStrSQL(strDitta) & " AND per_codart = " & CStrSQL(strCodart)

                sSQL = sSQL & " AND per_codcage = " & lCodcage
                sSQL = sSQL & " AND per_clpran = " & nClpran
                sSQL = sSQL & " AND per_clprar = " & nClprar
                sSQL = sSQL & " AND per_conto = " & lConto
                sSQL = sSQL & " AND per_coddest = " & lCoddest
                sSQL = sSQL & " AND per_codtpro = " & nCodtpro

                ' aggiorna le date con la scadenza, cosi non si sovrappongono
                sSQL = sSQL & " AND per_datagg < " & CDataSQL(dtDatAgg)
                ' Only rows still valid on the new start date are shortened, so older periods that
                ' already ended earlier keep their expiry. The row just inserted starts on
                ' dtDatAgg, fails the strict "<" test and is left as is.
                sSQL = sSQL & " AND per_datscad >= " & CDataSQL(dtDatAgg)

                Call Me.Execute(sSQL, , dbConn)

            End If

            Return True

        Catch excp As Exception
            ' The SQL text that was being run is passed to GestError, so the error report shows
            ' the statement that failed.
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        Finally
            ' Runs on every return path, including the early returns, so the helper table is
            ' always emptied.
            dttAppo.Clear()
        End Try

    End Function
    'Forza l'aggiornamento del timestamp del cliente
    'CAmpo anagra.an_ultagg 
    Public Overridable Function UpdateTimeStampConto(ByVal strDitta As String, ByVal lconto As Int32, Optional ByVal dbConn As Common.DbConnection = Nothing) As Boolean

        Dim sSQL As String = ""

        Try

            sSQL = "UPDATE anagra SET an_ultagg = GETDATE() " & _
                    "WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND an_conto = " & lconto
            Execute(sSQL, , dbConn)


            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Loads the header of one picking document, identified by company, type, year, series and
    ''' number, into dttOut. The carrier's description comes from tabvett; the LEFT JOIN keeps the
    ''' header when it has no matching carrier, and tb_desvett is then null.
    ''' </summary>
    Public Overridable Function CreaPickingLeggiNota(ByVal strDitta As String, ByVal strTipork As String, _
                                                      ByVal nAnno As Int32, ByVal strSerie As String, ByVal lNumdoc As Int32, _
                                                      ByRef dttOut As DataTable) As Boolean

        Dim sSQL As String = ""
        Try

            sSQL = "SELECT testprb.*, tb_desvett  FROM testprb LEFT JOIN tabvett ON " & _
                   "testprb.codditt = tabvett.codditt AND testprb.tm_vettor = tabvett.tb_codvett" & _
                   " WHERE testprb.codditt = " & CStrSQL(strDitta) & _
                   " AND tm_tipork = " & CStrSQL(strTipork) & _
                   " AND tm_anno = " & nAnno & _
                   " AND tm_serie = " & CStrSQL(strSerie) & _
                   " AND tm_numdoc = " & lNumdoc
            ' No connection is passed here, so the read does not take part in a caller's
            ' transaction.
            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function
    ''' <summary>
    ''' Loads all lines of one picking document, ordered by line number, with their movmagtc
    ''' extension and article management flags. The INNER JOIN on artico drops lines whose article
    ''' is not in artico. The LEFT JOIN keeps lines without a movmagtc row, and their movmagtc
    ''' columns are then null.
    ''' </summary>
    Public Overridable Function CreaPickingLeggiRigheNota(ByVal strDitta As String, ByVal strTipork As String, _
                                                          ByVal nAnno As Int32, ByVal strSerie As String, ByVal lNumdoc As Int32, _
                                                          ByRef dttOut As DataTable) As Boolean

        Dim sSQL As String = ""
        Try

            sSQL = "SELECT movprb.*, movmagtc.*, " & _
                    " ar_gestmatr, ar_geslotti, ar_unmis2, ar_conver, ar_confez2, ar_qtacon2, ar_gesubic, ar_ubicaz, ar_codtagl " & _
                    " FROM movprb" & _
                    " INNER JOIN artico ON movprb.codditt = artico.codditt" & _
                    " AND movprb.mm_codart = artico.ar_codart" & _
                    " LEFT JOIN movmagtc ON movprb.codditt = movmagtc.codditt" & _
                    " AND movprb.mm_tipork = movmagtc.mm_tipork" & _
                    " AND movprb.mm_anno = movmagtc.mm_anno " & _
                    " AND movprb.mm_serie = movmagtc.mm_serie" & _
                    " AND movprb.mm_numdoc = movmagtc.mm_numdoc" & _
                    " AND movprb.mm_riga = movmagtc.mm_riga " & _
                    " WHERE movprb.codditt = " & CStrSQL(strDitta) & _
                   " AND movprb.mm_tipork = " & CStrSQL(strTipork) & _
                   " AND movprb.mm_anno = " & nAnno & _
                   " AND movprb.mm_serie = " & CStrSQL(strSerie) & _
                   " AND movprb.mm_numdoc = " & lNumdoc & _
                   " ORDER BY movprb.codditt, movprb.mm_tipork, movprb.mm_anno," & _
                    " movprb.mm_serie, movprb.mm_numdoc, movprb.mm_riga"
            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function
    ''' <summary>
    ''' Returns at most one barcode for the article, the most recently inserted by bc_datins. An
    ''' empty strUnmis drops the unit filter, so any unit's barcode can be chosen. dttOut is empty
    ''' when the article has no barcode.
    ''' </summary>
    Public Overridable Function CreaPickingGetFirstBarcode(ByVal strDitta As String, ByVal strCodart As String, _
                                                          ByVal strUnmis As String, ByRef dttOut As DataTable) As Boolean

        Dim sSQL As String = ""
        Try

            sSQL = "SELECT TOP 1 bc_code FROM barcode WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND bc_codart = " & CStrSQL(strCodart)
            If strUnmis <> "" Then
                sSQL = sSQL & " AND bc_unmis = " & CStrSQL(strUnmis)
            End If
            sSQL = sSQL & " ORDER BY bc_datins DESC"

            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function
    ''' <summary>
    ''' Returns the movmatr serial-number rows of a single line (lRiga) of the given picking
    ''' document; the result may be empty.
    ''' </summary>
    Public Overridable Function CreaPickingGetMatricole(ByVal strDitta As String, ByVal strTipork As String, _
                                                              ByVal nAnno As Int32, ByVal strSerie As String, ByVal lNumdoc As Int32, _
                                                              ByVal lRiga As Int32, _
                                                              ByRef dttOut As DataTable) As Boolean

        Dim sSQL As String = ""
        Try

            sSQL = "SELECT movmatr.* FROM movmatr WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND mma_tipork = " & CStrSQL(strTipork) & _
                   " AND mma_anno = " & nAnno & _
                   " AND mma_serie = " & CStrSQL(strSerie) & _
                   " AND mma_numdoc = " & lNumdoc & _
                   " AND mma_riga = " & lRiga
            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function


    ''' <summary>
    ''' Links the picking document header to picking list lIdpick and sets tm_vistato to 'T' in the
    ''' same statement. It runs on the default connection, outside any transaction.
    ''' </summary>
    Public Overridable Function CreaPickingAggIdpickNota(ByVal strDitta As String, ByVal strTipork As String, _
                                                     ByVal nAnno As Int32, ByVal strSerie As String, ByVal lNumdoc As Int32, _
                                                     ByVal lIdpick As Int32) As Boolean

        Dim sSQL As String = ""
        Try

            sSQL = "UPDATE testprb SET tm_idpick = " & lIdpick & _
                    ", tm_vistato = 'T'" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tm_tipork = " & CStrSQL(strTipork) & _
                   " AND tm_anno = " & nAnno & _
                   " AND tm_serie = " & CStrSQL(strSerie) & _
                   " AND tm_numdoc = " & lNumdoc
            Execute(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Builds the scannable codes for every article found in the documents linked to lIdpick. The
    ''' first SELECT takes the real barcode rows. The second adds one row per article in which the
    ''' article code stands as the barcode, with the last phase, the base unit and a quantity of 1.
    ''' UNION removes duplicate rows across the two parts, and GROUP BY keeps one synthetic row per
    ''' article even when it appears on several lines.
    ''' </summary>
    Public Overridable Function CreaPickingGetAllBarcode(ByVal strDitta As String, ByVal lIdpick As Int32, _
                                                         ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try

            sSQL = "SELECT codditt, bc_code, bc_codart, bc_fase, bc_unmis, bc_quant FROM barcode WHERE codditt = " & CStrSQL(strDitta) & _
            " AND bc_codart IN (SELECT mm_codart FROM movprb INNER JOIN testprb ON " & _
            " testprb.codditt = movprb.codditt AND testprb.tm_tipork = movprb.mm_tipork AND testprb.tm_anno = movprb.mm_anno AND " & _
            " testprb.tm_serie = movprb.mm_serie AND testprb.tm_numdoc = movprb.mm_numdoc " & _
            " WHERE testprb.codditt = " & CStrSQL(strDitta) & " AND tm_idpick = " & lIdpick & ")" & _
            " UNION " & _
            " SELECT artico.codditt, ar_codart, ar_codart, ar_ultfase, ar_unmis, 1 " & _
            " FROM (movprb INNER JOIN testprb ON " & _
            " testprb.codditt = movprb.codditt AND testprb.tm_tipork = movprb.mm_tipork AND testprb.tm_anno = movprb.mm_anno AND  " & _
            " testprb.tm_serie = movprb.mm_serie AND testprb.tm_numdoc = movprb.mm_numdoc) " & _
            " INNER JOIN artico ON artico.codditt = movprb.codditt AND artico.ar_codart = movprb.mm_codart " & _
            " WHERE testprb.codditt = " & CStrSQL(strDitta) & " AND tm_idpick = " & lIdpick & _
            " GROUP BY artico.codditt, ar_codart, ar_codart, ar_ultfase, ar_unmis"

            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try

    End Function
    ''' <summary>
    ''' Returns the testpic rows of picking lIdPick; the caller tells whether the picking exists
    ''' from the row count.
    ''' </summary>
    Public Overridable Function CreaPickingControllaEsiste(ByVal strDitta As String, ByVal lIdPick As Int32, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try

            sSQL = "SELECT * FROM testpic WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tp_idpick = " & lIdPick
            dttOut = OpenRecordset(sSQL)

            Return True

        Catch excp As Exception
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Deletes the header (testpic) and lines (movpic) of picking lIdPick in one transaction on a
    ''' connection it opens itself, so a failure leaves neither half deleted. The tabpick row is not
    ''' removed.
    ''' </summary>
    Public Overridable Function CreaPickingCancellaVecchio(ByVal strDitta As String, ByVal lIdPick As Int32) As Boolean
        Dim sSQL As String = ""
        Dim dbConn As DbConnection
        dbConn = Nothing

        Try
            dbConn = ApriDB()

            ApriTrans(dbConn)

            sSQL = "DELETE FROM testpic WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tp_idpick = " & lIdPick
            Execute(sSQL, , dbConn)

            sSQL = "DELETE FROM movpic WHERE codditt = " & CStrSQL(strDitta) & _
                  " AND mp_idpick = " & lIdPick
            Execute(sSQL, , dbConn)

            ' The transaction is committed before the connection is closed; closing first would
            ' drop the transaction.
            ChiudiTrans()


            'Conferm
            dbConn.Close()

            Return True

        Catch excp As Exception
            ' The rollback runs only when a transaction is open, so an error from ApriDB or
            ' ApriTrans does not try to roll back.
            If IsInTrans Then AnnullaTrans()
            If dbConn IsNot Nothing Then dbConn.Close()
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Appends one picking block to lIdPick: a tabpick row if there is none yet, one testpic header
    ''' taken from the first row of dttTestPic, and every row of dttMovPic as lines. All of them
    ''' share a new tp_rigapick/mp_rigapick number. The caller's DataTables are modified, because
    ''' the row number is written into them before the insert.
    ''' </summary>
    Public Overridable Function CreaPickingSalvaDati(ByVal strDitta As String, _
                                                     ByVal lIdPick As Int32, ByVal strNome As String, _
                                                     ByVal dttTestPic As DataTable, _
                                                     ByVal dttMovPic As DataTable) As Boolean
        Dim sSQL As String = ""
        Dim dtt As New DataTable
        Dim dbConn As DbConnection
        Dim nRiga As Int32
        Dim i As Int32
        dbConn = Nothing

        Try
            dbConn = ApriDB()

            ApriTrans(dbConn)

            ' The next block number is the highest existing one plus one. Example: blocks 1 and 2
            ' already exist, so the new header and its lines get 3.
            sSQL = "SELECT MAX(tp_rigapick) as xx_riga FROM testpic WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND tp_idpick = " & lIdPick
            dtt = OpenRecordset(sSQL)
            If dtt.Rows.Count = 0 Then
                nRiga = 1
            Else
                nRiga = NTSCInt(dtt.Rows(0)("xx_riga")) + 1
            End If

            sSQL = "SELECT * FROM tabpick WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND tb_codpick = " & lIdPick
            dtt = OpenRecordset(sSQL)

            ' The tabpick master row is created only the first time this picking id is saved;
            ' later calls reuse it and do not change the stored name.
            If dtt.Rows.Count = 0 Then
                sSQL = "INSERT INTO tabpick (codditt, tb_codpick, tb_despick, tb_chiuso, tb_opnomest) VALUES (" & _
                                CStrSQL(strDitta) & ", " & lIdPick & ", " & CStrSQL(" ") & ", " & CStrSQL("G") & ", " & _
                                CStrSQL(strNome) & ")"
                Execute(sSQL, , dbConn)
            End If

            ' Only Rows(0) is inserted; any further rows in dttTestPic are ignored.
            dttTestPic.Rows(0)("tp_rigapick") = nRiga
            ' The column list and the values come from GetQueryInsertField and
            ' GetQueryInsertValue, called with the table, the row and the "tp_" prefix.
            sSQL = "INSERT INTO testpic " & _
                        GetQueryInsertField(dttTestPic, "tp_") & _
                        " VALUES " & _
                        GetQueryInsertValue(dttTestPic, dttTestPic.Rows(0), "tp_")
            Execute(sSQL, , dbConn)

            'Righe
            For i = 0 To dttMovPic.Rows.Count - 1
                ' Each line gets the same number as its header, which is what ties the movpic rows
                ' to this testpic block; an empty dttMovPic saves the header alone.
                dttMovPic.Rows(i)("mp_rigapick") = nRiga
                sSQL = "INSERT INTO movpic " & _
                            GetQueryInsertField(dttMovPic, "mp_") & _
                            " VALUES " & _
                            GetQueryInsertValue(dttMovPic, dttMovPic.Rows(i), "mp_")
                Execute(sSQL, , dbConn)
            Next i

            ChiudiTrans()

            'Conferm
            dbConn.Close()

            Return True

        Catch excp As Exception
            If IsInTrans Then AnnullaTrans()
            If dbConn IsNot Nothing Then dbConn.Close()
            Throw New NTSException(GestError(excp, Me, sSQL, oApp.InfoError))
        End Try
    End Function


End Class
