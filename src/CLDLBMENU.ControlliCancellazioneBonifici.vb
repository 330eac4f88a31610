' Provides the database checks and reads used when deleting an accounting registration identified
' by company code, registration date and registration number, plus lookups for building payment
' batches and bank details. Most TestPreCancellaRegIn functions run one "top 1" query on a single
' table and return True as soon as any matching row exists, so a caller can stop the deletion when
' the registration is still referenced. CancellaRegistrazione_CA2 gathers pa2_progr values and
' then deletes pria2comp rows before priana2 rows on the caller's connection. Every method catches
' failures and rethrows them as NTSException built by GestError, passing along the SQL text where
' one was built.
Imports SytaVan.CLN__STD
Imports System.Data.Common
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns True both when there is nothing to delete and after deleting. Reads go through
    ''' OpenRecordset without dbConn, while both DELETE statements run through Execute on dbConn, so
    ''' the deletions follow the caller's connection. strProgr collects SQL-formatted progressive
    ''' values separated by ", " for the final IN lists.
    ''' </summary>
    Public Overridable Function CancellaRegistrazione_CA2(ByRef dbConn As DbConnection, ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Dim strSQL As String = ""
        Dim dttNum As New DataTable
        Dim dttProg As New DataTable
        Dim drwNum() As DataRow = Nothing
        Dim strProgr As String = ""
        Dim dcmProgr As Decimal = 0

        Try

            ' DISTINCT over progressive plus document columns means one pa2_progr can appear on
            ' several rows when it is linked to different documents.
            strSQL = "SELECT DISTINCT pa2_progr, pa2_datreg, pa2_numreg, pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc " & " FROM priana2 " & " WHERE codditt = " & CStrSQL(strDitta) & " And pa2_datreg = " & CDataSQL(strDatreg) & " And pa2_numreg = " & lNumreg.ToString
            dttNum = OpenRecordset(strSQL)
            ' No priana2 rows for this registration: nothing is deleted and the call counts as
            ' successful.
            If dttNum.Rows.Count = 0 Then Return True

            For Each drwRec As DataRow In dttNum.Rows
                ' dcmProgr holds the last appended value, so only consecutive repeats are skipped.
                ' For example, rows with progressives 5, 5, 7 build "5, 7, ". Repeats that are not
                ' adjacent are appended again, and an IN list accepts them.
                If dcmProgr <> NTSCDec(drwRec.Item("pa2_progr")) Then
                    strProgr = strProgr & CDblSQL(NTSCDec(drwRec.Item("pa2_progr"))) & ", "
                    dcmProgr = NTSCDec(drwRec.Item("pa2_progr"))
                End If
            Next

            ' Rows whose pa2_mmtipork is 'T' carry a document key, and every priana2 row pointing
            ' at that same document is also marked for deletion.
            drwNum = dttNum.Select("pa2_mmtipork = 'T'")
            If drwNum.Length > 0 Then
                Dim myGroupBy As New CLEGROUPBY
                Dim dttNum2 As New DataTable
                dttNum2.Clear()

                ' Reduces the 'T' rows to one row per distinct year, series and document number. A
                ' failed grouping returns False before any DELETE runs.
                If Not myGroupBy.NTSGroupBy(dttNum, dttNum2, "pa2_mmanno, pa2_mmserie, pa2_mmnumdoc", "pa2_mmtipork = 'T'", "pa2_mmanno, pa2_mmserie, pa2_mmnumdoc") Then Return False

                For Each drwNum2 As DataRow In dttNum2.Rows
                    ' This query has no date or registration-number filter, so progressives from
                    ' other registrations that point at the same document are added. They are
                    ' appended without checking against the list built above.
                    strSQL = "SELECT DISTINCT pa2_progr " & " FROM priana2 " & " WHERE codditt = " & CStrSQL(strDitta) & " And pa2_mmtipork = 'T' And pa2_mmanno = " & drwNum2.Item("pa2_mmanno").ToString & " And pa2_mmserie = " & CStrSQL(drwNum2.Item("pa2_mmserie")) & " And pa2_mmnumdoc = " & drwNum2.Item("pa2_mmnumdoc").ToString
                    dttProg = OpenRecordset(strSQL)

                    For Each drwRec As DataRow In dttProg.Rows
                        strProgr = strProgr & CDblSQL(NTSCDec(drwRec.Item("pa2_progr"))) & ", "
                    Next

                    ' Empties the per-document result. The next iteration assigns a fresh table
                    ' anyway.
                    dttProg.Clear()
                Next
            End If

            ' Guards the Substring below, which needs at least the trailing separator to remove.
            If strProgr.Trim = "" Then Return True

            ' Drops the final ", ", for example "5, 7, " becomes "5, 7".
            strProgr = strProgr.Substring(0, strProgr.Length - 2)

            ' pria2comp rows keyed by pac_progr are removed before the priana2 rows carrying the
            ' same progressives. Both statements use the same company filter and the same list.
            strSQL = "DELETE pria2comp " & "WHERE codditt = " & CStrSQL(strDitta) & " AND pac_progr IN (" & strProgr & ")"
            Execute(strSQL, , dbConn)
            strSQL = "DELETE priana2" & " WHERE codditt = " & CStrSQL(strDitta) & " and pa2_progr IN (" & strProgr & ")"
            Execute(strSQL, , dbConn)

            Return True

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' True when prinot has a row for this registration with the given pn_integr value and pn_fllg
    ''' = 'S'. Only existence matters, hence "top 1".
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInLG(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strPnInt As String) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 pn_datreg" & " FROM prinot " & " WHERE codditt = " & CStrSQL(strDitta) & " AND pn_datreg = " & CDataSQL(strDatreg) & " AND pn_numreg = " & lNumreg.ToString & " AND pn_integr  = " & CStrSQL(strPnInt) & " AND pn_fllg = 'S'"

            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                ' The rows are discarded because only the count was needed.
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Same existence test against moviva, restricted to the given mi_integr and to rows with
    ''' mi_prodef = 'D'.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInRI(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strPnInt As String) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 mi_datreg" & " FROM moviva" & " WHERE codditt = " & CStrSQL(strDitta) & " AND mi_datreg = " & CDataSQL(strDatreg) & " AND mi_numreg = " & lNumreg.ToString & " AND mi_integr = " & CStrSQL(strPnInt) & " AND mi_prodef = 'D'"
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' True when any ritenut row carries this registration date and number. There is no pn_integr
    ''' filter here, unlike the prinot and moviva checks.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInRitenut(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 rt_datreg" & " FROM ritenut" & " WHERE codditt = " & CStrSQL(strDitta) & " AND rt_datreg = " & CDataSQL(strDatreg) & " AND rt_numreg = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Existence test on pagcomp, matched through its rtp_datreg and rtp_numreg columns.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInPagcomp(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 rtp_datreg" & " FROM pagcomp" & " WHERE codditt = " & CStrSQL(strDitta) & " AND rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' movcesp is matched on me_datregpn and me_numregpn, the columns that record the registration
    ''' on that table.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInMovcesp(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 me_datregpn" & " FROM movcesp" & " WHERE codditt = " & CStrSQL(strDitta) & " AND me_datregpn = " & CDataSQL(strDatreg) & " AND me_numregpn = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Existence test on prfatt by rx_datreg and rx_numreg.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInPrfatt(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 rx_datreg" & " FROM prfatt" & " WHERE codditt = " & CStrSQL(strDitta) & " AND rx_datreg = " & CDataSQL(strDatreg) & " AND rx_numreg = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Existence test on princpag by rxp_datreg and rxp_numreg.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInPrincpag(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 rxp_datreg" & " FROM princpag" & " WHERE codditt = " & CStrSQL(strDitta) & " AND rxp_datreg = " & CDataSQL(strDatreg) & " AND rxp_numreg = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' movusat is matched on mu_datregr and mu_numregr.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInMovusat(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 mu_datregr" & " FROM movusat" & " WHERE codditt = " & CStrSQL(strDitta) & " AND mu_datregr = " & CDataSQL(strDatreg) & " AND mu_numregr = " & lNumreg.ToString
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Runs two queries in sequence. priana rows with a nonzero pa_pmtaskid are checked first, and
    ''' the priana2 query for a nonzero pa2_idwbs runs only when the first finds nothing. A match in
    ''' either returns True.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInTasks(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 pa_datreg" & " FROM priana" & " WHERE codditt = " & CStrSQL(strDitta) & " AND pa_datreg = " & CDataSQL(strDatreg) & " AND pa_numreg = " & lNumreg.ToString & " AND pa_pmtaskid <> 0 "
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            End If

            strSQL = "SELECT top 1 pa2_datreg" & " FROM priana2" & " WHERE codditt = " & CStrSQL(strDitta) & " AND pa2_datreg = " & CDataSQL(strDatreg) & " AND pa2_numreg = " & lNumreg.ToString & " AND pa2_idwbs <> 0 "
            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            End If

            Return False

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Joins priana2 to tabanaz on the company code. Returns True when the registration's
    ''' pa2_datreg is nonzero and not later than that company's tb_dtulaca. An equal date also
    ''' counts as a match.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInPriana2(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try
            strSQL = "SELECT top 1 pa2_datreg " & " FROM priana2 INNER JOIN tabanaz ON priana2.codditt = tabanaz.codditt" & " WHERE priana2.codditt = " & CStrSQL(strDitta) & " AND pa2_datreg = " & CDataSQL(strDatreg) & " AND pa2_numreg = " & lNumreg.ToString & " AND pa2_datreg <= tb_dtulaca  AND pa2_datreg <> 0"

            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function


    ''' <summary>
    ''' True when the registration has an unsettled scaden row (sc_flsaldato = 'N') with a nonzero
    ''' sc_codincdiff.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInAbpd(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttRec As New DataTable

        Try

            strSQL = "SELECT top 1 sc_datreg FROM scaden WHERE codditt = " & CStrSQL(strDitta) & " AND sc_datreg = " & CDataSQL(strDatreg) & " AND sc_numreg = " & lNumreg.ToString & " AND sc_flsaldato = 'N' AND sc_codincdiff <> 0"

            dttRec = OpenRecordset(strSQL)

            If dttRec.Rows.Count > 0 Then
                dttRec.Clear()
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload that keeps only the Boolean. The Finally clause clears the temporary
    ''' table whether the inner call returns or throws. The SQL passed to GestError is empty because
    ''' the query is built in the other overload.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInScaden(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
        Dim dttOut As New DataTable
        Try
            Return TestPreCancellaRegInScaden(strDitta, strDatreg, lNumreg, dttOut)
        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, "", oApp.InfoError))
        Finally
            dttOut.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns True and fills dttOut with the scaden rows of this registration that match at least
    ''' one of the conditions in the query below, so the caller can inspect which instalments block
    ''' the deletion.
    ''' </summary>
    Public Overridable Function TestPreCancellaRegInScaden(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            Dim oGenerics As ArrayList, oResult As Object = Nothing

            oGenerics = New ArrayList(New Object() {strDitta, strDatreg, lNumreg, dttOut})
            ' When CheckInvokeCustomFunction reports that Me.CustomClass handled this method, its
            ' result replaces the standard query. dttOut is read back from index 3 of oGenerics
            ' because the custom code may have replaced the table stored in that slot.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, oGenerics, oResult) Then
                dttOut = oGenerics(3)
                Return oResult
            End If

            ' The three alternatives are: settled rows whose sc_dtsaldato is not before sc_datreg;
            ' unsettled rows flagged sc_fldis = 'S' with sc_numdist 0, sc_darave 'D' and
            ' sc_tippaga 1 or 2; and any row with a nonzero sc_codincdiff, whatever its settlement
            ' state.
            strSQL = "SELECT codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, " _
            & " sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_rgsaldato, sc_tippaga, sc_codincdiff, sc_fldis " _
            & " FROM scaden" _
            & " WHERE codditt = " & CStrSQL(strDitta) + " AND sc_datreg = " & CDataSQL(strDatreg) & " AND sc_numreg = " & lNumreg.ToString _
            & " AND ( " _
            & "    (sc_flsaldato = 'S' AND sc_dtsaldato >= sc_datreg)" _
            & " OR " _
            & "     (sc_flsaldato = 'N' AND sc_fldis = 'S' AND sc_numdist = 0 AND sc_darave = 'D' AND sc_tippaga >= 1 AND sc_tippaga <= 2)" _
            & " OR " _
            & "      sc_codincdiff <> 0" _
            & "      )"

            dttOut = OpenRecordset(strSQL)

            If dttOut.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Reads at most 20 movmag rows of type 'A' for the given year, series and document number,
    ''' ordered by mm_riga within the document. It returns True even when no rows match, and errors
    ''' surface as exceptions.
    ''' </summary>
    Public Overridable Function GenMavGetMovmag(ByVal strDitta As String, ByVal nAnnodoc As Integer, ByVal strSeriedoc As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT TOP 20 mm_descr, mm_ump, mm_quant, mm_valore FROM movmag WHERE " _
            & "codditt = " & CStrSQL(strDitta) & " AND mm_tipork = 'A' " _
            & "AND mm_anno = " & nAnnodoc.ToString _
            & " AND mm_serie = " & CStrSQL(strSeriedoc) _
            & " AND mm_numdoc = " & lNumdoc.ToString _
            & " ORDER BY mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga"

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function


    ''' <summary>
    ''' Two-step lookup. The first step returns AbcSwift from abicab for the exact lAbi and lCab
    ''' pair. Only when no such row exists does the second step return AbiCodalf from ABI, matched
    ''' by lAbi alone. When neither table matches, the result is "".
    ''' </summary>
    Public Overridable Function GenAbiBIC(ByVal lAbi As Integer, ByVal lCab As Integer) As String

        Dim strSQL As String = ""
        Dim dttAbi As New DataTable

        Try

            strSQL = "SELECT AbcSwift FROM abicab " & _
                     "WHERE abcabi = " & lAbi.ToString & " AND abccab = " & lCab.ToString
            ' The DBTIPO.DBPRC argument sends this query to that database rather than the default
            ' one used by the other methods in this class.
            dttAbi = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC)

            If dttAbi.Rows.Count > 0 Then
                ' A matching abicab row ends the lookup even if its AbcSwift value is empty. The
                ' ABI fallback is only reached when the first query returns no rows.
                Return NTSCStr(dttAbi.Rows(0)("AbcSwift"))
            End If

            strSQL = "SELECT AbiCodalf FROM ABI " & _
                     "WHERE AbiAbi = " & lAbi.ToString
            dttAbi = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC)

            If dttAbi.Rows.Count > 0 Then
                Return NTSCStr(dttAbi.Rows(0)("AbiCodalf"))
            End If

            Return ""

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Joins the account's anagra row to tabstat through its state code and returns tb_cod770 from
    ''' the first row. Because the query excludes zero codes, a return of 0 means no account was
    ''' found or its state has no code.
    ''' </summary>
    Public Overridable Function GenAnagraCod770BonifEst(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Dim strSQL As String = ""
        Dim dttBon As New DataTable
        Try
            strSQL = "SELECT tb_cod770 FROM anagra INNER JOIN tabstat ON anagra.an_stato = tabstat.tb_codstat WHERE anagra.codditt = " & CStrSQL(strDitta) & " AND an_conto = " & lConto.ToString & " AND tb_cod770 <> 0"
            dttBon = OpenRecordset(strSQL)

            If dttBon.Rows.Count > 0 Then
                Return NTSCInt(dttBon.Rows(0)("tb_cod770"))
            Else
                Return 0
            End If
        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Selects scaden rows of one batch: sc_fldis 'S', the given sc_integr, payment type
    ''' (strTipPaga converted with NTSCInt), batch year and batch number. Both variants return True,
    ''' order by sc_conto and sc_datsca, and expose an nrec column.
    ''' </summary>
    Public Overridable Function GetDataScadenDistinta(ByVal strDitta As String, ByVal strTipPaga As String, ByVal nAnndist As Integer, ByVal nNumdist As Integer, ByVal strPnint As String, ByVal bRaggruppa As Boolean, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' Grouped mode produces one row per account, due date and bank-coordinate set. nrec
            ' counts the merged instalments and the amounts are summed; for example, importoda
            ' values of 100, 50 and 25 become one row with nrec 3 and sc_importoda 175.
            ' Descriptive columns take their MIN, and sc_darave, sc_controp, sc_numeff, sc_numrata
            ' and sc_descr are fixed constants, so the result keeps scaden-like column names.
            If bRaggruppa Then
                strSQL = "SELECT count(*) as nrec, sc_conto, sc_datsca, sc_abi, sc_cab, sc_banc1, sc_banc2, sc_numcc, " _
                & "sc_cin, sc_prefiban, sc_swift, sc_coddest, 'D' as sc_darave, " _
                & " min(sc_fldis) as sc_fldis, min(sc_numdoc) as sc_numdoc, min(sc_alfdoc) as sc_alfdoc, min(sc_causale) as sc_causale, " _
                & "min(sc_datdoc) as sc_datdoc, " _
                & " sum(sc_importoda) as sc_importoda, sum(sc_impvalda) as sc_impvalda, 0 as sc_controp, min(sc_codbanc) as sc_codbanc, " _
                & "min(sc_tippaga) as sc_tippaga, " _
                & " 0 as sc_numeff, min(sc_numpar) as sc_numpar, min(sc_alfpar) as sc_alfpar, min(sc_annpar) as sc_annpar, " _
                & "0 as sc_numrata, '' as sc_descr, " _
                & "MIN(sc_iban) AS sc_iban " _
                & "FROM SCADEN " _
                & " WHERE scaden.codditt = " & CStrSQL(strDitta) + " AND sc_fldis = 'S'" _
                & " AND sc_integr = " & CStrSQL(strPnint) _
                & " And sc_tippaga = " + NTSCInt(strTipPaga).ToString + " AND sc_anndist = " + nAnndist.ToString _
                & " AND sc_numdist = " + nNumdist.ToString _
                & " GROUP BY sc_conto, sc_datsca, sc_abi, sc_cab, sc_banc1, sc_banc2, sc_numcc, sc_coddest, sc_cin, sc_prefiban, sc_swift " _
                & " ORDER BY sc_conto, sc_datsca "
            Else
                ' Ungrouped mode returns every scaden column with nrec fixed to 1, so callers can
                ' read nrec the same way in both modes.
                strSQL = "SELECT 1 as nrec, scaden.*  FROM SCADEN " _
                & " WHERE scaden.codditt = " & CStrSQL(strDitta) + " AND sc_fldis = 'S'" _
                & " AND sc_integr = " & CStrSQL(strPnint) _
                & " And sc_tippaga = " + NTSCInt(strTipPaga).ToString + " AND sc_anndist = " + nAnndist.ToString _
                & " AND sc_numdist = " + nNumdist.ToString _
                & " ORDER BY sc_conto, sc_datsca "
            End If

            ' An empty result is still a success: dttOut just has no rows.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch objEx As Exception
            Throw New NTSException(GestError(objEx, Me, strSQL, oApp.InfoError))
        End Try

    End Function


End Class
