' Fills a work table, keyed by company code and instance id, with one row per warehouse movement
' line and serial number that matches a set of filters, so the rows can be printed. RiempiTTStMatr
' does the work in five steps: it clears this instance's earlier rows, builds a WHERE clause and
' inserts matching rows from the CreaJoin tables, can drop serials whose signed quantity nets to
' zero, writes cumulative load totals, and fails if no row is left. Both RiempiTTStMats overloads
' first offer the call to a custom implementation through CheckInvokeCustomFunction and only fall
' back to the standard path when none handles it. The shorter overload passes empty classification
' filters to the longer one.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    Public Overridable Function RiempiTTStMatr(ByVal strDitta As String, ByVal strSTMTTStMatr As String, ByVal lSTMIITTStMatr As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String, ByVal strCodart As String, ByVal nCodlsar As Integer, ByVal strConto As String, ByVal nCodlsel As Integer) As Boolean

        ' The same variable holds three recordsets in turn, each loaded into a table named "TEMP",
        ' so each query replaces the previous one.
        Dim rs As DataSet = Nothing
        Dim i As Integer
        Dim strFrom As String
        Dim strSQL As String
        Dim strWhere As String
        Dim arrArgs As ArrayList
        Dim oRetVal As Object = Nothing

        Try

            ' Inizializzazioni
            arrArgs = New ArrayList(New Object() {strDitta, strSTMTTStMatr, lSTMIITTStMatr, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart,
                                                 strSTMACodart, nSTMDaFase, nSTMAFase, lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, nSTMCausale, nSTMGruppo, nSTMSotGru,
                                                 nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, strClassificazioneLivello2,
                                                 strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5, strCodart, nCodlsar, strConto, nCodlsel})
            'per db personalizzato solo se la funzione non esiste altrimenti esegue alla fine il codice standard
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), arrArgs, oRetVal) Then
                ' Slot 24 of arrArgs holds strError, so an error set by the custom function is
                ' copied back to the ByRef argument.
                strError = NTSCStr(arrArgs(24))
                ' The custom result is returned as it comes, so none of the standard steps below
                ' run.
                Return oRetVal
            End If

            '
            'Questa funzione crea la stampa trasmissione matricole con le specifiche ricevute dall'esterno
            'COLLEGAMENTO TABELLE
            strFrom = CreaJoin()

            ' Only rows of this company and instance are removed, so other runs sharing the same
            ' table keep their data, and a repeated run does not duplicate rows.
            strSQL = "DELETE FROM " & strSTMTTStMatr & " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMatr
            Execute(strSQL)

            'SELEZIONE DEI RECORD DA TRASMETTERE
            strWhere = " WHERE keymag.codditt = " & CStrSQL(strDitta) & " AND movmatr.mma_matric BETWEEN " & CStrSQL(strSTMDaMatr) & " AND " & CStrSQL(strSTMAMatr) & " AND artico.ar_gestmatr = 'S' AND artico.ar_stasche = 'S'" & IIf(nSTMCausale > 0, " AND keymag.km_causale = " & nSTMCausale, "").ToString & IIf(nSTMGruppo > 0, " AND artico.ar_gruppo = " & nSTMGruppo, "").ToString
            ' Each optional filter is added only when it has a value: numeric codes must be above
            ' zero, and classification levels must be non-blank after trimming.
            strWhere = strWhere & IIf(nSTMSotGru > 0, " AND artico.ar_sotgru = " & nSTMSotGru, "").ToString & IIf(strSTMCodcfam <> "", " AND artico.ar_famprod = " & CStrSQL(strSTMCodcfam), "").ToString & IIf(strClassificazioneLivello1.Trim() <> "", " AND artico.ar_codcla1 = " & CStrSQL(strClassificazioneLivello1), "").ToString & IIf(strClassificazioneLivello2.Trim() <> "", " AND artico.ar_codcla2 = " & CStrSQL(strClassificazioneLivello2), "").ToString & IIf(strClassificazioneLivello3.Trim() <> "", " AND artico.ar_codcla3 = " & CStrSQL(strClassificazioneLivello3), "").ToString & IIf(strClassificazioneLivello4.Trim() <> "", " AND artico.ar_codcla4 = " & CStrSQL(strClassificazioneLivello4), "").ToString & IIf(strClassificazioneLivello5.Trim() <> "", " AND artico.ar_codcla5 = " & CStrSQL(strClassificazioneLivello5), "").ToString

            ' The filter is skipped only when both dates equal the full 1900-01-01 to 2099-12-31
            ' default; if either bound differs, both bounds are applied together.
            If NTSCDate(strSTMDatIni) <> NTSCDate(IntSetDate("01/01/1900")) Or NTSCDate(strSTMDatFin) <> NTSCDate(IntSetDate("31/12/2099")) Then
                strWhere = strWhere & " AND keymag.km_aammgg BETWEEN " & CDataSQL(strSTMDatIni) & " AND " & CDataSQL(strSTMDatFin)
            End If

            ' The 0 to 9999 range counts as "all warehouses" and adds no clause; any narrower
            ' range filters on km_magaz.
            If nSTMDaMagaz <> 0 Or nSTMAMagaz <> 9999 Then
                strWhere = strWhere & " AND keymag.km_magaz BETWEEN " & nSTMDaMagaz & " AND " & nSTMAMagaz
            End If

            ' The series filter is used only together with a document type, so a series given
            ' without a type is ignored.
            If strSTMTipork <> "" Then
                strWhere = strWhere & " AND keymag.km_tipork = " & CStrSQL(strSTMTipork) & IIf(strSTMSerie <> "", " AND keymag.km_serie = " & CStrSQL(strSTMSerie), "").ToString
            End If

            ' The range 0 to 999 means every brand, and only a narrower range filters ar_codmarc.
            If nSTMCodmarcini <> 0 Or nSTMCodmarcfin <> 999 Then
                strWhere = strWhere & " AND artico.ar_codmarc BETWEEN " & nSTMCodmarcini & " AND " & nSTMCodmarcfin
            End If

            ' "B" filters by an item list; any other value by the code and phase ranges.
            Select Case strCodart

                ' Any value other than "B" filters by item code and phase ranges. "B" with a list
                ' code of 0 adds no item filter at all.
                Case Is <> "B"

                    ' The defaults are CodartMaxLen spaces and CodartMaxLen letters "z"; if
                    ' CodartMaxLen were 3, that would be "   " and "zzz". Only a range different
                    ' from these adds a clause.
                    If (strSTMDaCodart <> "".PadLeft(CodartMaxLen, " ")) Or (strSTMACodart <> "".PadLeft(CodartMaxLen, "z")) Then
                        strWhere = strWhere & " AND keymag.km_codart BETWEEN " & CStrSQL(strSTMDaCodart) & " AND " & CStrSQL(strSTMACodart)
                    End If

                    If nSTMDaFase <> 0 Or nSTMAFase <> 9999 Then
                        strWhere = strWhere & " AND keymag.km_fase BETWEEN " & nSTMDaFase & " AND " & nSTMAFase
                    End If

                Case "B"

                    If nCodlsar <> 0 Then
                        ' Item and phase are joined as text so the pair can be matched against the
                        ' list in one IN test; for example, item ABC with phase 2 gives "ABC.2" on
                        ' both sides.
                        strWhere = strWhere & " AND CAST(km_codart AS VARCHAR(" & CodartMaxLen & ")) + '.' + CAST(km_fase AS VARCHAR(4)) IN (SELECT " & _
                                              "CAST(lsa_codart AS VARCHAR(" & CodartMaxLen & ")) + '.' + CAST(lsa_fase AS VARCHAR(4)) FROM listsar WHERE " & _
                                              "codditt = " & CStrSQL(strDitta) & " AND lsa_codlsar = " & nCodlsar & ")"
                    End If

            End Select

            ' This works like the item selection: "B" takes accounts from the list in listsel when
            ' nCodlsel is non-zero; otherwise the account range applies unless it is the full 0 to
            ' 999999999.
            Select Case strConto

                Case Is <> "B"

                    If lSTMDaConto <> 0 Or lSTMAConto <> 999999999 Then
                        strWhere = strWhere & " AND keymag.km_conto BETWEEN " & lSTMDaConto & " AND " & lSTMAConto
                    End If

                Case "B"

                    If nCodlsel <> 0 Then
                        ' The subquery uses unqualified km_conto and keeps only movements whose
                        ' account appears in the chosen list for this company.
                        strWhere = strWhere & " AND km_conto IN (SELECT lse_conto FROM listsel WHERE codditt = " & _
                            CStrSQL(strDitta) & " AND lse_codlsel = " & nCodlsel & ")"
                    End If

            End Select

            'INTEGRAZIONE QUERY LOCALE
            TraduciWhere(strQuery, strWhere)

            'CREAZIONE DELLA STRINGA COMMAND SQL
            strSQL = "INSERT INTO " & strSTMTTStMatr & " (codditt, instid, tt_codart, tt_magaz, tt_matric, tt_aammgg, tt_causale, tt_conto, tt_riferim, tt_tipork, tt_anno, tt_serie, tt_numdoc, tt_riga, tt_quant, tt_prezzo, tt_valore, tt_carscar, tt_qtacar, tt_valcar, tt_fase) " & _
                     "SELECT " & CStrSQL(strDitta) & ", " & lSTMIITTStMatr & ", km_codart, km_magaz, mma_matric, km_aammgg, km_causale, km_conto, tm_riferim, km_tipork, km_anno, km_serie, km_numdoc, " & _
                            "km_riga, mma_quant, case when mm_quant <> 0 then (mm_valore / mm_quant) else 0 end, mm_valore, km_carscar, 0, 0, km_fase" & _
                     " FROM " & strFrom & strWhere
            ' The unit price is the movement value divided by its quantity, or 0 when the quantity
            ' is 0, which avoids a division by zero. tt_qtacar and tt_valcar start at 0 and are
            ' filled in later.
            Execute(strSQL)

            'EVENTUALE SCORPORO DELLA COMPONENTE
            If nSTMQualeMatr = 1 Then

                'SELECT PER VERIFICA ARTICOLO - MATRICOLA - MAGAZZINO CON QUANTITA' COMPLESSIVA = 0
                strSQL = "SELECT tt_codart, tt_fase, tt_magaz, tt_matric FROM " & strSTMTTStMatr & " WHERE codditt = " & _
                         CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMatr & " GROUP BY tt_codart, tt_fase, tt_magaz, tt_matric HAVING Round((Sum(tt_quant * tt_carscar)), 3) = 0"
                ' Groups are item, phase, warehouse and serial. A group is selected when the sum
                ' of quantity times tt_carscar rounds to 0 at three decimals, for example signed
                ' products of 3 and -3.
                rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TEMP")
                '
                For i = 0 To rs.Tables("TEMP").Rows.Count - 1
                    '
                    Dim dtrTemp As DataRow = rs.Tables("TEMP").Rows(i)
                    '
                    strSQL = "DELETE FROM " & strSTMTTStMatr & " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMatr & " AND tt_codart = " & CStrSQL(dtrTemp("tt_codart")) & " AND tt_magaz = " & NTSCStr(dtrTemp("tt_magaz")) & " AND tt_fase = " & NTSCStr(dtrTemp("tt_fase")) & " AND tt_matric = " & CStrSQL(dtrTemp("tt_matric"))
                    ' The delete uses the same four key columns as the grouping, so it removes
                    ' every row of a zero-balance serial.
                    Execute(strSQL)
                    ' Clearing the row reference has no effect on the loop; the next iteration
                    ' reads a fresh row by index.
                    dtrTemp = Nothing
                    '
                Next

            End If

            'AGGIORNA NUMERI SE PRESENTE LA QUANTITA' DI CARICO CUMULATIVA PER MATRICOLA
            strSQL = "SELECT tt_codart, tt_fase, tt_magaz, tt_matric, Round((Sum(tt_quant)), 3) As Quant, Sum(tt_quant * tt_prezzo) As Valcar FROM " & strSTMTTStMatr & " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & _
                lSTMIITTStMatr & " AND tt_carscar = 1 GROUP BY tt_codart, tt_fase, tt_magaz, tt_matric ORDER BY tt_codart, tt_fase, tt_magaz, tt_matric"
            ' Only rows with tt_carscar = 1 are summed. For example, load rows of 2 at price 10
            ' and 1 at price 4 give Quant 3 and Valcar 24.
            rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TEMP")
            '
            For i = 0 To rs.Tables("TEMP").Rows.Count - 1
                '
                Dim dtrTemp As DataRow = rs.Tables("TEMP").Rows(i)
                '
                strSQL = "UPDATE " & strSTMTTStMatr & " SET tt_qtacar = " & CDblSQL(NTSCDec(dtrTemp("Quant"))) & ", tt_valcar = " & CDblSQL(NTSCDec(dtrTemp("Valcar"))) & " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMatr & " AND tt_codart = " & CStrSQL(dtrTemp("tt_codart")) & " AND tt_magaz = " & NTSCStr(dtrTemp("tt_magaz")) & " AND tt_fase = " & NTSCStr(dtrTemp("tt_fase")) & " AND tt_matric = " & CStrSQL(dtrTemp("tt_matric"))
                ' The UPDATE does not filter on tt_carscar, so every row of the group, loads and
                ' others alike, receives the same cumulative load quantity and value.
                Execute(strSQL)
                dtrTemp = Nothing
                '
            Next

            'TROVA UN RECORD PER DATA MINORE (PER POSSIBILE CORREZIONE)
            strSQL = "SELECT TOP 1 tt_codart FROM " & strSTMTTStMatr & " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & _
                lSTMIITTStMatr & " ORDER BY tt_codart, tt_fase, tt_magaz, tt_matric, tt_aammgg, tt_tipork, tt_anno, tt_serie, tt_numdoc, tt_riga"
            ' TOP 1 with this ordering only tests whether any row is left after the deletes; the
            ' value read is not used.
            rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TEMP")
            If rs.Tables("TEMP").Rows.Count = 0 Then
                ' An empty result counts as failure: the caller gets False along with this message
                ' in strError.
                strError = "Non esistono dati con queste caratteristiche."
                Return False
            End If
            '
            Return True

        Catch ex As Exception
            ' The exception goes to GestError and False is returned; in this path strError is left
            ' as the caller passed it.
            Dim strMSG As String = GestError(ex, Me)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Keeps the signature without classification levels: it forwards to the longer overload with
    ''' five empty classification strings, so no classification filter is applied.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String) As Boolean
        '
        Try

            'per db personalizzato
            Return RiempiTTStMats(strDitta, strSTMTTStMats, lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, nSTMDaFase, nSTMAFase, lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, nSTMQualeMatr, strError, strQuery, "", "", "", "", "")

        Catch ex As Exception
            ' After an exception the function ends without a Return, so it yields False, the
            ' Boolean default.
            Dim strMSG As String = GestError(ex, Me)
        End Try

    End Function

    ''' <summary>
    ''' The custom hook is checked here before the standard call, so a custom implementation
    ''' registered for this signature replaces it entirely.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String) As Boolean
        Dim arrArgs As ArrayList
        Dim oRetVal As Object = Nothing
        Try
            ' The argument order must match this method's parameter list, because the custom
            ' function is matched to it and strError is read back from slot 24.
            arrArgs = New ArrayList(New Object() _
              {strDitta, strSTMTTStMats, lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, nSTMDaMagaz,
               nSTMAMagaz, strSTMDaCodart, strSTMACodart, nSTMDaFase, nSTMAFase, lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, nSTMCausale, nSTMGruppo,
               nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1,
               strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5})
            'per db personalizzato solo se la funzione non esiste altrimenti esegue alla fine il codice standard
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), arrArgs, oRetVal) Then
                ' Slot 24 of arrArgs holds strError, returned by the custom function.
                strError = NTSCStr(arrArgs(24))
                Return oRetVal
            End If
            ' The four trailing arguments are an empty string, 0, an empty string and 0; all other
            ' inputs pass through unchanged, including strError by reference.
            Return RiempiTTStMats(strDitta, strSTMTTStMats, lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, nSTMDaMagaz,
                    nSTMAMagaz, strSTMDaCodart, strSTMACodart, nSTMDaFase, nSTMAFase, lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, nSTMCausale, nSTMGruppo,
                    nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1,
                    strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5, "", 0, "", 0)
        Catch ex As Exception
            ' As in the shorter overload, an exception is passed to GestError and the function
            ' returns False by default.
            Dim strMSG As String = GestError(ex, Me)
        End Try

    End Function

End Class
