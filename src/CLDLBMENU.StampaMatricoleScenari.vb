' Builds a temporary table of serial numbers moved through warehouse documents, holding per
' article, phase, warehouse and serial the net quantity, the loaded quantity and value, and an
' average unit value. RiempiTTStMats first gets the FROM clause from CreaJoin and builds one WHERE
' clause from the filter arguments. It reuses that clause for the grouped INSERT and for the
' SELECT that drives the per-row value updates. Rows are scoped by company code and instid, so
' separate runs can share the same table. GetScenari reads the distinct scenarios stored in
' tabdime, and InsertTabscen adds a scenario row to tabscen.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Data.Common
Imports System.Math
Imports System.Reflection
Imports System.Collections

Partial Public Class CLDLBMENU
    Inherits CLD__BASE
    ''' <summary>
    ''' Returns True when at least one row is left for this company and instid. Returns False with
    ''' strError set when the filters leave nothing. On an exception it also returns False, through
    ''' the default return value, after GestError.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String, ByVal strCodart As String, ByVal nCodlsar As Integer, ByVal strConto As String, ByVal nCodlsel As Integer) As Boolean
        Dim rsMatr As DataSet = Nothing
        Dim nIndice As Integer
        Dim strFrom As String
        Dim strSql As String
        Dim strWhere As String
        Dim dtCheck As Date
        Dim dtData As Date

        Try
            Dim ObjectCustom As Object = Nothing
            Dim ArrayCustom As New ArrayList(New Object() {strDitta, strSTMTTStMats, lSTMIITTStMats, strSTMDaMatr, _
                                          strSTMAMatr, strSTMDatIni, strSTMDatFin, nSTMDaMagaz, nSTMAMagaz, _
                                          strSTMDaCodart, strSTMACodart, nSTMDaFase, nSTMAFase, lSTMDaConto, _
                                          lSTMAConto, strSTMTipork, strSTMSerie, nSTMCausale, nSTMGruppo, _
                                          nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                          nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, _
                                          strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, _
                                          strClassificazioneLivello5, strCodart, nCodlsar, _
                                          strConto, nCodlsel})

            ' When a custom implementation handles the call, its result replaces the standard
            ' logic entirely, including the table cleanup below.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, ArrayCustom, ObjectCustom) Then
                strError = NTSCStr(ArrayCustom(24))
                Return CType(ObjectCustom, Boolean)
            End If

            ' costruisce il join per i movimenti a magazzino
            strFrom = CreaJoin()

            'svuota solo i record dello scenario creato dall'utente
            strSql = "DELETE FROM " & strSTMTTStMats & " WHERE codditt = " & CStrSQL(strDitta) & _
                " AND instid = " & lSTMIITTStMats

            ' Deleting only this company and instid makes a rerun start from empty without
            ' touching rows of other instances in the same table.
            Execute(strSql, , Nothing)

            ' ricava le matricole movimentate nel periodo del magazzino
            ' inserendole nella temp delle matricole

            ' costruisce il where per la query
            strWhere = " WHERE keymag.codditt = " & CStrSQL(strDitta) & _
                       " AND movmatr.mma_matric BETWEEN " & CStrSQL(strSTMDaMatr) & " AND " & CStrSQL(strSTMAMatr) & _
                       " AND artico.ar_gestmatr = 'S' AND artico.ar_stasche = 'S'" & _
                       ((IIf(nSTMCausale > 0, " AND keymag.km_causale = " & nSTMCausale, ""))).ToString & _
                       ((IIf(nSTMGruppo > 0, " AND artico.ar_gruppo = " & nSTMGruppo, ""))).ToString & _
                       ((IIf(nSTMSotGru > 0, " AND artico.ar_sotgru = " & nSTMSotGru, ""))).ToString & _
                       ((IIf(Not strSTMCodcfam = "", " AND artico.ar_famprod = " & CStrSQL(strSTMCodcfam), ""))).ToString & _
                       ((IIf((Not strClassificazioneLivello1.Trim = ""), " AND artico.ar_codcla1 = " & CStrSQL(strClassificazioneLivello1), ""))).ToString & _
                       ((IIf((Not strClassificazioneLivello2.Trim = ""), " AND artico.ar_codcla2 = " & CStrSQL(strClassificazioneLivello2), ""))).ToString & _
                       ((IIf((Not strClassificazioneLivello3.Trim = ""), " AND artico.ar_codcla3 = " & CStrSQL(strClassificazioneLivello3), ""))).ToString & _
                       ((IIf((Not strClassificazioneLivello4.Trim = ""), " AND artico.ar_codcla4 = " & CStrSQL(strClassificazioneLivello4), ""))).ToString & _
                       ((IIf((Not strClassificazioneLivello5.Trim = ""), " AND artico.ar_codcla5 = " & CStrSQL(strClassificazioneLivello5), ""))).ToString

            ' The serial range and the serial-managed-article conditions are always applied, while
            ' the other filters are added only when nonzero or nonblank. The date filter is
            ' skipped only when both ends equal the defaults; moving either end alone still adds
            ' the full BETWEEN.
            dtData = CLN__STD.NTSCDate(strSTMDatIni)
            dtCheck = New Date(1900, 1, 1)
            If dtData <> dtCheck Or CLN__STD.NTSCDate(strSTMDatFin) <> New Date(2099, 12, 31) Then
                strWhere = strWhere & _
                       " AND keymag.km_aammgg BETWEEN " & CDataSQL(strSTMDatIni) & " AND " & CDataSQL(strSTMDatFin)
            End If

            ' The default warehouse range 0 to 9999 adds no condition; any other pair, e.g. 3 to
            ' 9999, adds BETWEEN 3 AND 9999.
            If nSTMDaMagaz <> 0 Or nSTMAMagaz <> 9999 Then
                strWhere = strWhere & _
                       " AND keymag.km_magaz BETWEEN " & nSTMDaMagaz & " AND " & nSTMAMagaz
            End If

            ' A series is filtered only together with a document type; a series given without a
            ' type is ignored.
            If strSTMTipork <> "" Then
                strWhere = strWhere & _
                           " AND keymag.km_tipork = " & CStrSQL(strSTMTipork) & _
                           IIf(strSTMSerie <> "", " AND keymag.km_serie = " & CStrSQL(strSTMSerie), "").ToString
            End If

            ' The brand range defaults to 0 to 999, which leaves brands unfiltered.
            If nSTMCodmarcini <> 0 Or nSTMCodmarcfin <> 999 Then
                strWhere = strWhere & _
                           " AND artico.ar_codmarc BETWEEN " & nSTMCodmarcini & " AND " & nSTMCodmarcfin
            End If

            Select Case strCodart
                ' In mode "B" the article and phase are matched as one string against an article
                ' list, so the code and phase range arguments are not applied. For example, phase
                ' 2 of an article compares as the code followed by ".2".
                Case "B"
                    If nCodlsar <> 0 Then
                        strWhere = strWhere & _
                                   " AND CAST(km_codart AS VARCHAR(" & CLN__STD.CodartMaxLen & ")) + '.' + CAST(km_fase AS VARCHAR(4)) IN (SELECT CAST(lsa_codart AS VARCHAR(" & _
                                   CLN__STD.CodartMaxLen & ")) + '.' + CAST(lsa_fase AS VARCHAR(4)) FROM listsar WHERE codditt = " & CStrSQL(strDitta) & _
                                   " AND lsa_codlsar = " & nCodlsar & ")"
                    End If
                Case Else
                    ' The defaults are a blank string and a string of 'z', each padded to
                    ' CodartMaxLen; any other bound adds the article range.
                    If strSTMDaCodart <> "".PadLeft(CLN__STD.CodartMaxLen, " "c) Or strSTMACodart <> "".PadLeft(CLN__STD.CodartMaxLen, "z"c) Then
                        strWhere = strWhere & _
                                   " AND keymag.km_codart BETWEEN " & CStrSQL(strSTMDaCodart) & " AND " & CStrSQL(strSTMACodart)
                    End If
                    If nSTMDaFase <> 0 Or nSTMAFase <> 9999 Then
                        strWhere = strWhere & _
                                   " AND keymag.km_fase BETWEEN " & nSTMDaFase & " AND " & nSTMAFase
                    End If
            End Select

            ' Mode "B" filters by account list nCodlsel; any other value by the account range.
            Select Case strConto
                Case Is <> "B"
                    ' The account range defaults to 0 to 999999999; that default adds no
                    ' condition.
                    If lSTMDaConto <> 0 Or lSTMAConto <> 999999999 Then
                        strWhere = strWhere & _
                                   " AND keymag.km_conto BETWEEN " & lSTMDaConto & " AND " & lSTMAConto
                    End If
                Case "B"
                    If nCodlsel <> 0 Then
                        strWhere = strWhere & _
                                   " AND km_conto IN (SELECT lse_conto FROM listsel WHERE codditt = " & CStrSQL(strDitta) & _
                                   " AND lse_codlsel = " & nCodlsel & ")"
                    End If
            End Select

            ' leggo la ricerca in tabdime
            TraduciWhere(strQuery, strWhere)

            ' Each serial movement quantity is weighted by km_carscar and summed per article,
            ' phase, warehouse and serial, rounded to 3 decimals. For example, two movements of 1
            ' with km_carscar 1 and -1 net to 0. The value columns start at 0 and are filled by
            ' the following steps.
            strSql = "INSERT INTO " & strSTMTTStMats & " " & _
                     "(codditt, instid, tt_codart, tt_magaz, tt_matric, tt_quant, tt_valore, tt_qtacar, tt_valcar, tt_fase) " & _
                     "SELECT " & CStrSQL(strDitta) & ", " & lSTMIITTStMats & ", km_codart, km_magaz, mma_matric, " & _
                     "Round((Sum(mma_quant * km_carscar)), 3), 0, 0, 0, km_fase " & _
                     "FROM " & strFrom & strWhere & " " & _
                     "GROUP BY km_codart, km_fase, km_magaz, mma_matric"

            Execute(strSql, , Nothing)

            ' Reads only movements with km_carscar = 1 and prorates the line value to the serial
            ' quantity. For example, a line worth 100 for quantity 4 gives 25 to a serial moved
            ' with quantity 1. The mm_quant <> 0 condition avoids dividing by zero.
            strSql = "SELECT mma_quant As Qtacar, ((mm_valore * mma_quant) / mm_quant) As Valcar, movmatr.mma_matric, keymag.km_magaz, keymag.km_fase, keymag.km_codart " & _
                     "FROM " & strFrom & strWhere & _
                     " AND km_carscar = 1 AND mm_quant <> 0"

            rsMatr = OpenRecordset(strSql, , "TEMP")
            ' This SELECT uses the same FROM and WHERE as the INSERT, so each row updates the
            ' inserted group that has the same four keys. Several loads of one serial accumulate
            ' into its tt_qtacar and tt_valcar.
            For nIndice = 0 To (rsMatr.Tables("TEMP").Rows.Count - 1)
                strSql = "UPDATE " & strSTMTTStMats & " SET tt_qtacar = Round((tt_qtacar + " & _
                         CDblSQL(NTSCDec(rsMatr.Tables("TEMP").Rows(nIndice)("Qtacar"))) & _
                         "), 3), tt_valcar = tt_valcar + " & _
                         CDblSQL(NTSCDec(rsMatr.Tables("TEMP").Rows(nIndice)("Valcar"))) & " " & _
                         "WHERE " & strSTMTTStMats & ".instid = " & lSTMIITTStMats & " AND " & _
                         strSTMTTStMats & ".codditt = " & CStrSQL(strDitta) & " AND " & _
                         strSTMTTStMats & ".tt_matric = " & CStrSQL((rsMatr.Tables("TEMP").Rows(nIndice)("mma_matric"))) & " AND " & _
                         strSTMTTStMats & ".tt_magaz = " & NTSCStr(rsMatr.Tables("TEMP").Rows(nIndice)("km_magaz")) & " AND " & _
                         strSTMTTStMats & ".tt_fase = " & NTSCStr(rsMatr.Tables("TEMP").Rows(nIndice)("km_fase")) & " AND " & _
                         strSTMTTStMats & ".tt_codart = " & CStrSQL((rsMatr.Tables("TEMP").Rows(nIndice)("km_codart")))
                Execute(strSql, , Nothing)
            Next

            ' The average unit value is the loaded value over the loaded quantity, e.g. 50 / 2 =
            ' 25; the tt_qtacar <> 0 condition keeps the division safe from zero.
            strSql = "UPDATE " & strSTMTTStMats & " SET tt_valore = (tt_valcar / tt_qtacar) " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMats & " AND tt_qtacar <> 0"
            Execute(strSql, , Nothing)

            ' Groups that had no load movement keep a zero value instead of a division result.
            strSql = "UPDATE " & strSTMTTStMats & " SET tt_valore = 0 " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMats & " AND tt_qtacar = 0"
            Execute(strSql, , Nothing)

            ' Serials whose net quantity is zero are removed last, so only serials with a nonzero
            ' net quantity remain.
            strSql = "DELETE FROM " & strSTMTTStMats & " " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lSTMIITTStMats & " AND tt_quant = 0"
            Execute(strSql, , Nothing)

            ' Controlla se devo stampare qualcosa
            strSql = "SELECT TOP 1 tt_codart FROM " & strSTMTTStMats & " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & CStr(lSTMIITTStMats) & _
                     " ORDER BY tt_codart, tt_fase, tt_magaz, tt_matric"
            ' TOP 1 only tests whether any row remains; the ordering does not affect the outcome.
            rsMatr = OpenRecordset(strSql, , "TEMP")
            If rsMatr.Tables("TEMP").Rows.Count = 0 Then
                strError = "Non esistono dati con queste caratteristiche."
                Return False
            End If

            Return True

        Catch ex As Exception
            ' After logging, Exit Function returns the default False and leaves strError as it
            ' was.
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Chains header, line, key and serial rows on the company and the document key (type, year,
    ''' series, number, plus line number below the header), then adds artico on the article code of
    ''' the line. RiempiTTStMats qualifies WHERE columns with these table names, so renaming a table
    ''' here breaks its filters. Returns an empty string on error.
    ''' </summary>
    Public Overridable Function CreaJoin() As String

        Try
            ' join per i movimenti
            Return "(((testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt AND testmag.tm_numdoc = movmag.mm_numdoc AND testmag.tm_serie = movmag.mm_serie AND testmag.tm_anno = movmag.mm_anno AND testmag.tm_tipork = movmag.mm_tipork) INNER JOIN keymag ON movmag.codditt = keymag.codditt AND movmag.mm_riga = keymag.km_riga AND movmag.mm_numdoc = keymag.km_numdoc AND movmag.mm_serie = keymag.km_serie AND movmag.mm_anno = keymag.km_anno AND movmag.mm_tipork = keymag.km_tipork) INNER JOIN movmatr ON keymag.codditt = movmatr.codditt AND keymag.km_riga = movmatr.mma_riga AND keymag.km_numdoc = movmatr.mma_numdoc AND keymag.km_serie = movmatr.mma_serie AND keymag.km_anno = movmatr.mma_anno AND keymag.km_tipork = movmatr.mma_tipork) INNER JOIN artico ON artico.codditt = movmag.codditt AND artico.ar_codart = movmag.mm_codart"


        Catch ex As Exception
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads every distinct tb_scenario in tabdime without a company filter and returns them in
    ''' table "TABDIME" of ds. Unlike RiempiTTStMats, errors are rethrown as NTSException rather
    ''' than returned as False.
    ''' </summary>
    Public Overridable Function GetScenari(ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            ' Seleziono gli scenari già inseriti nella tabdime come distinct (in questa prima esecuzione)
            strSQL = "SELECT DISTINCT tabdime.tb_scenario as scenario " & _
                        "FROM tabdime " & _
                        "ORDER BY tb_scenario"

            ds = OpenRecordset(strSQL, , "TABDIME")

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' strScenario is concatenated without quoting, so it goes into the SQL as a bare literal,
    ''' while the description is quoted through CStrSQL. tb_elabora, tb_da and tb_a always get 'S',
    ''' -60 and 0. Errors are rethrown as NTSException with the failing statement.
    ''' </summary>
    Public Overridable Function InsertTabscen(ByVal strScenario As String, ByVal strDescScenari As String) As Boolean
        Dim strSQL As String = ""

        Try
            'Inserisco nella tabscen gli scenari mancati
            strSQL = "INSERT INTO tabscen (tb_codscen, tb_desscen, tb_elabora, tb_da, tb_a) " & _
                     " VALUES (" & strScenario & ", " & CStrSQL(strDescScenari) & ", 'S', -60, 0)"
            Execute(strSQL, , Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
End Class
