' Loads configuration rows from a fixed set of company-database tables into DataSets returned by
' reference, and provides two text helpers used when those settings are applied. Every loader
' except GetTabdime filters by company code. Most loaders also filter by the numeric lCoddwim
' code, so a caller can load the related rows of one definition by passing the same pair to each
' loader in turn. Loaders signal failure only by rethrowing an NTSException built from GestError
' and the SQL text. ConvertiInData and TestEsistenza instead log the exception and return an empty
' string. Both helpers share state through the dttPar parameter table: TestEsistenza reads the
' keys strStringaGroupby and strStringaOrderby with LeggidttPar, and ConvertiInData appends errors
' to the key strErr with AccodadttPar.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

#Region "Metodi"

    ''' <summary>
    ''' Turns date text into a short date string. The text may be a keyword meaning the current
    ''' date, a value to pass through unchanged, or a relative offset written as a number and a
    ''' unit. Unit errors go to strErrore only when dttPar is Nothing; otherwise they are appended
    ''' to dttPar. In both cases the current date is still returned.
    ''' </summary>
    Public Overridable Function ConvertiInData(ByRef dttPar As DataTable, ByVal strData As String, ByRef strErrore As String) As String
        Try

            ' strData is ByVal, so trimming changes only the local copy; surrounding spaces would
            ' otherwise stop the keyword match and leave an empty first token in the split below.
            strData = strData.Trim

            ' VB Or does not short-circuit, so both oApp.Tr lookups run on every call, even when
            ' an earlier literal keyword already matched.
            If strData.ToLower = "data odierna" Or strData.ToLower = "oggi" Or strData.ToLower = "today" Or strData.ToLower = "now" Or strData.ToLower = oApp.Tr(Me, 129223786674775598, "data odierna").ToLower Or strData.ToLower = oApp.Tr(Me, 129223786568213098, "oggi").ToLower Then
                Return Now.ToShortDateString

            Else

                ' Splitting on single spaces means "3  giorni" (two spaces) gives an empty second
                ' token, which falls to the unrecognised-unit branch.
                Dim arr() As String = strData.Split(" "c)
                ' Text with no space, such as an already formatted date or a lone number, is
                ' passed back as typed and not validated here.
                If arr.Length = 1 Then
                    Return strData
                End If
                ' Only the first two tokens are used: "3 giorni fa" is read as three days ahead
                ' and the third token is ignored.
                Dim strUnita As String = arr(1).ToLower

                '-------------------
                Select Case strUnita

                    ' Day units move the current date by the first token converted with NTSCInt;
                    ' for example "-7 g" gives the date seven days ago, and "10 days" the date ten
                    ' days ahead.
                    Case "giorni", "giorno", "g", "day", "days", "d", oApp.Tr(Me, 129223783990556848, "giorni").ToLower, oApp.Tr(Me, 129223784107275598, "giorno").ToLower
                        Return Now.AddDays(NTSCInt(arr(0))).ToShortDateString
                        '------------

                    Case "mese", "mesi", "month", "months", "m", oApp.Tr(Me, 129223784378681848, "mese").ToLower, oApp.Tr(Me, 129223784395244348, "mesi").ToLower
                        ' Here "m" means months, not minutes; "2 m" adds two calendar months to
                        ' the current date.
                        Return Now.AddMonths(NTSCInt(arr(0))).ToShortDateString
                        '----------

                    Case "anno", "anni", "a", "year", "years", "y", oApp.Tr(Me, 129223784387119348, "anno").ToLower, oApp.Tr(Me, 129223784402744348, "anni").ToLower
                        ' Years, with "a" and "y" as short forms; "-1 anno" gives the same day one
                        ' year earlier.
                        Return Now.AddYears(NTSCInt(arr(0))).ToShortDateString
                        '----------

                    Case Else
                        ' With no parameter table the message goes to the ByRef strErrore.
                        ' Otherwise it is appended to the strErr entry with a trailing line break,
                        ' so several failed conversions accumulate as separate lines.
                        If dttPar Is Nothing Then
                            strErrore = oApp.Tr(Me, 129228798831185876, "Non è stato possibile tradurre la data '|" & strData & "|'")
                        Else
                            Call AccodadttPar(dttPar, "strErr", oApp.Tr(Me, 129228798831185876, "Non è stato possibile tradurre la data '|" & strData & "|'") & vbCrLf)
                        End If


                End Select

                ' Reached only after an unrecognised unit; the caller still gets the current date,
                ' so the error text is the only sign that the input was not understood.
                Return Now.ToShortDateString

            End If

        Catch ex As Exception
            ' Any exception is logged through GestError and turned into an empty string, so
            ' callers must treat "" as a failed conversion.
            Dim strErr As String = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Shorthand overload that always checks against the stored strStringaOrderby text.
    ''' </summary>
    Public Overridable Function TestEsistenza(ByVal dttPar As DataTable, ByVal strStringa As String) As String

        Try
            Return TestEsistenza(dttPar, "OB", strStringa)

        Catch ex As Exception
            Dim strErr As String = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns strStringa when it should still be added to the stored text for the given type, or
    ''' "" when it is already there or the type is unknown. A custom override found by
    ''' CheckInvokeCustomFunction takes precedence over all of this.
    ''' </summary>
    Public Overridable Function TestEsistenza(ByVal dttPar As DataTable, ByVal strTipo As String, ByVal strStringa As String) As String

        Try

            Dim arrParam As ArrayList
            Dim objResult As Object
            objResult = Nothing

            arrParam = New ArrayList(New Object() {dttPar, strTipo, strStringa})
            ' When the custom hook handles the call, its result is converted with NTSCStr and
            ' returned, and none of the checks below run.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), arrParam, objResult) Then
                Return NTSCStr(objResult)
            End If

            If strTipo = "GB" Then

                ' An empty stored text means nothing has been added yet, so the candidate is
                ' always returned.
                If LeggidttPar(dttPar, "strStringaGroupby") = "" Then
                    Return strStringa

                ElseIf InStr(LeggidttPar(dttPar, "strStringaGroupby"), strStringa) > 0 Then
                    Return ""

                Else
                    Return strStringa

                End If

            ElseIf strTipo = "OB" Then

                If LeggidttPar(dttPar, "strStringaOrderby") = "" Then
                    Return strStringa

                ElseIf InStr(LeggidttPar(dttPar, "strStringaOrderby"), strStringa) > 0 Then
                    Return ""

                Else
                    Return strStringa

                End If

            Else
                ' Any type other than exactly "GB" or "OB" (including lower case) yields "", the
                ' same result as "already present".
                Return ""

            End If

        Catch ex As Exception
            ' Errors are logged and reported as "", so a failure looks the same to the caller as a
            ' duplicate.
            Dim strErr As String = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return ""

        End Try
    End Function

    ' Select per caricamento TABDIME in base allo SCENARIO attivo
    Public Overridable Function GetTabdime(ByVal nTipoScenario As Integer, ByRef ds As DataSet) As Boolean
        ' Loads TABDIME rows for one scenario, sorted by tb_coddimd. This table is not filtered by
        ' company code.
        Dim strSQL As String = ""
        Dim strAND As String = ""
        Try
            ' When FRIENDLY is set, scenario 1 is limited to the fixed list of tb_coddimd/tb_alias
            ' pairs below; each pair must match on both columns. Without FRIENDLY no extra
            ' condition is added and every row of the scenario is loaded.
            If FRIENDLY And nTipoScenario = 1 Then
                ' Campi obbligatori per calcoli statistiche
                strAND = " AND ((tb_coddimd = 403 AND tb_alias = 'Quantita_ordinata')" & _
                              " OR (tb_coddimd = 402 AND tb_alias = 'Colli_ordinati')" & _
                              " OR (tb_coddimd = 405 AND tb_alias = 'Quantita_fatt')" & _
                              " OR (tb_coddimd = 404 AND tb_alias = 'Colli_fatt')" & _
                              " OR (tb_coddimd = 401 AND tb_alias = 'Quantita_cons')" & _
                              " OR (tb_coddimd = 400 AND tb_alias = 'Colli_cons')" & _
                              " OR (tb_coddimd = 409 AND tb_alias = 'Valore_ordinato')" & _
                              " OR (tb_coddimd = 410 AND tb_alias = 'Valore_ord_val')" & _
                              " OR (tb_coddimd = 406 AND tb_alias = 'Valore_cons')" & _
                              " OR (tb_coddimd = 412 AND tb_alias = 'Valore_fatturato')" & _
                              " OR (tb_coddimd = 413 AND tb_alias = 'Valore_fatt_val')" & _
                              " OR (tb_coddimd = 418 AND tb_alias = 'Costo_fatturato')" & _
                              " OR (tb_coddimd = 417 AND tb_alias = 'Costo_consegnato')" & _
                              " OR (tb_coddimd = 440 AND tb_alias = 'Quantita_ordinata_acq')" & _
                              " OR (tb_coddimd = 439 AND tb_alias = 'Colli_ordinati_acq')" & _
                              " OR (tb_coddimd = 438 AND tb_alias = 'Quantita_cons_acq')" & _
                              " OR (tb_coddimd = 437 AND tb_alias = 'Colli_cons_acq')" & _
                              " OR (tb_coddimd = 443 AND tb_alias = 'Quantita_fatt_acq')" & _
                              " OR (tb_coddimd = 441 AND tb_alias = 'Colli_fatt_acq')" & _
                              " OR (tb_coddimd = 447 AND tb_alias = 'Valore_ordinato_acq')" & _
                              " OR (tb_coddimd = 444 AND tb_alias = 'Valore_cons_acq')" & _
                              " OR (tb_coddimd = 450 AND tb_alias = 'Valore_fatturato_acq')" & _
                              " OR (tb_coddimd = 448 AND tb_alias = 'Valore_ord_val_acq')" & _
                              " OR (tb_coddimd = 451 AND tb_alias = 'Valore_fatt_val_acq')" & _
                              " OR (tb_coddimd = 101 AND tb_alias = 'Prodotto')" & _
                              " OR (tb_coddimd = 102 AND tb_alias = 'Gruppo_prod')" & _
                              " OR (tb_coddimd = 103 AND tb_alias = 'Sottogruppo_prod')" & _
                              " OR (tb_coddimd = 104 AND tb_alias = 'Famiglia_prod')" & _
                              " OR (tb_coddimd = 111 AND tb_alias = 'Fornitore_prod')" & _
                              " OR (tb_coddimd = 112 AND tb_alias = 'Fornitore2_prod')" & _
                              " OR (tb_coddimd = 113 AND tb_alias = 'Tipo_prod')" & _
                              " OR (tb_coddimd = 1 AND tb_alias = 'Cliente_forn')" & _
                              " OR (tb_coddimd = 2 AND tb_alias = 'Citta')" & _
                              " OR (tb_coddimd = 3 AND tb_alias = 'Zona')" & _
                              " OR (tb_coddimd = 5 AND tb_alias = 'Provincia')" & _
                              " OR (tb_coddimd = 6 AND tb_alias = 'Cap')" & _
                              " OR (tb_coddimd = 7 AND tb_alias = 'Stato')" & _
                              " OR (tb_coddimd = 201 AND tb_alias = 'Tipo_record')" & _
                              " OR (tb_coddimd = 202 AND tb_alias = 'Serie_doc')" & _
                              " OR (tb_coddimd = 203 AND tb_alias = 'Numero_doc')" & _
                              " OR (tb_coddimd = 204 AND tb_alias = 'Riga_doc')" & _
                              " OR (tb_coddimd = 205 AND tb_alias = 'Tipo_bf')" & _
                              " OR (tb_coddimd = 206 AND tb_alias = 'Unita_mis_conf')" & _
                              " OR (tb_coddimd = 207 AND tb_alias = 'Valuta')" & _
                              " OR (tb_coddimd = 208 AND tb_alias = 'Agente_doc')" & _
                              " OR (tb_coddimd = 210 AND tb_alias = 'Causale')" & _
                              " OR (tb_coddimd = 211 AND tb_alias = 'Magazzino')" & _
                              " OR (tb_coddimd = 212 AND tb_alias = 'Descr_articolo')" & _
                              " OR (tb_coddimd = 213 AND tb_alias = 'Pagamento')" & _
                              " OR (tb_coddimd = 217 AND tb_alias = 'Destinazione_merce')" & _
                              " OR (tb_coddimd = 218 AND tb_alias = 'Destinazione_merce2')" & _
                              " OR (tb_coddimd = 221 AND tb_alias = 'Unita_mis_prin')" & _
                              " OR (tb_coddimd = 232 AND tb_alias = 'Stampa_riga')" & _
                              " OR (tb_coddimd = 226 AND tb_alias = 'Promozione')" & _
                              " OR (tb_coddimd = 301 AND tb_alias = 'Anno')" & _
                              " OR (tb_coddimd = 302 AND tb_alias = 'Mese')" & _
                              " OR (tb_coddimd = 303 AND tb_alias = 'Giorno')" & _
                              " OR (tb_coddimd = 304 AND tb_alias = 'Data')" & _
                              " OR (tb_coddimd = 305 AND tb_alias = 'Semestre')" & _
                              " OR (tb_coddimd = 306 AND tb_alias = 'Quadrimestre')" & _
                              " OR (tb_coddimd = 307 AND tb_alias = 'Trimestre')" & _
                              " OR (tb_coddimd = 308 AND tb_alias = 'Settimana')" & _
                              " OR (tb_coddimd = 309 AND tb_alias = 'Giorno_sett')" & _
                              " OR (tb_coddimd = 311 AND tb_alias = 'Anno_ord')" & _
                              " OR (tb_coddimd = 312 AND tb_alias = 'Mese_ord')" & _
                              " OR (tb_coddimd = 313 AND tb_alias = 'Giorno_ord')" & _
                              " OR (tb_coddimd = 314 AND tb_alias = 'Data_ord')" & _
                              " OR (tb_coddimd = 315 AND tb_alias = 'Semestre_ord')" & _
                              " OR (tb_coddimd = 316 AND tb_alias = 'Quadrim_ord')" & _
                              " OR (tb_coddimd = 317 AND tb_alias = 'Trimestre_ord')" & _
                              " OR (tb_coddimd = 318 AND tb_alias = 'Settimana_ord')" & _
                              " OR (tb_coddimd = 319 AND tb_alias = 'Gg_sett_ord'))"
            ElseIf FRIENDLY And nTipoScenario <> 1 Then ' Design vuoto per scenario statistiche non supportato per altri fit
                ' An always-false condition: the query still runs and returns TABDIME's columns,
                ' but with no rows.
                strAND = " AND 1=2"
            End If

            ' Appends working columns with fixed starting values to every row: xx_selez 'N',
            ' xx_order empty, xx_valcombo a single space, xx_visdet 'S' and xx_nascondi 'N'.
            strSQL = "SELECT TABDIME.*, 'N' as xx_selez, '' as xx_order, ' ' as xx_valcombo, 'S' as xx_visdet, 'N' as xx_nascondi FROM TABDIME WHERE " & _
                        "tb_scenario = " & nTipoScenario & strAND & _
                        " ORDER BY tb_coddimd"
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TABDIME", Nothing, Nothing)

            ' The result is always True when no exception occurs, so callers detect problems only
            ' through the rethrown NTSException.
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Reads the tabdwim row for one company and code. When bSoloCod is True only tb_coddwim is
    ''' selected, which is enough to test whether the row exists.
    ''' </summary>
    Public Overridable Function GetTabdwim(ByVal strDitta As String, ByVal lCoddwim As Int32, ByVal nTipoScenario As Integer, ByVal bSoloCod As Boolean, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""
        Dim strSOLOCOD As String = ""

        Try
            'se è True prelevo solo il codice del dw
            If bSoloCod = True Then
                strSOLOCOD = "tb_coddwim"

            Else
                'TUTTO IL RECORD 
                strSOLOCOD = "tabdwim.*"
            End If

            strSQL = "SELECT " & strSOLOCOD & " FROM tabdwim WHERE codditt = " & _
                        CStrSQL(strDitta) & " AND tb_coddwim = " & lCoddwim
            ' A scenario value of 0 means any scenario; a non-zero value also requires
            ' tb_dwscenario to match.
            If nTipoScenario <> 0 Then
                strSQL = strSQL & " AND tb_dwscenario = " & nTipoScenario
            End If
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TABDWIM", Nothing, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads every dwselect row for the company and code, in the order the database returns them.
    ''' </summary>
    Public Overridable Function GetDwselect(ByVal strDitta As String, ByVal lCoddwim As Int32, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try

            strSQL = "SELECT dwselect.* FROM dwselect WHERE codditt = " & _
                        CStrSQL(strDitta) & " AND ds_coddwim = " & lCoddwim
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWSELECT", Nothing, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads the DWFILT rows for the company and code, sorted by fi_coddimd and then fi_progr.
    ''' Empty xx_valore and xx_alias columns are appended to each row.
    ''' </summary>
    Public Overridable Function CaricaFiltri(ByVal strDitta As String, ByVal lCoddwim As Int32, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT DWFILT.*, '' as xx_valore, '' as xx_alias " & _
                                "FROM DWFILT " & _
                                "WHERE codditt = " & CStrSQL(strDitta) & " AND fi_coddwim = " & lCoddwim & _
                                " ORDER BY fi_coddimd, fi_progr"
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWFILT", Nothing, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads the DWCAMCAL rows for the company and code, and appends an empty xx_tipocalcolo column
    ''' to each.
    ''' </summary>
    Public Overridable Function CaricaCalc(ByVal strDitta As String, ByVal lCoddwim As Int32, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try

            ' The ORDER BY column is the same one the WHERE clause fixes to a single value, so the
            ' order of the returned rows is left to the database.
            strSQL = "SELECT DWCAMCAL.*, '' as xx_tipocalcolo " & _
                                "FROM DWCAMCAL " & _
                                "WHERE codditt = " & CStrSQL(strDitta) & " AND cc_coddwim = " & lCoddwim & _
                                " ORDER BY cc_coddwim"
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWCAMCAL", Nothing, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Loads the DWSELVIS rows for the company and code, sorted by dsv_coddimd.
    ''' </summary>
    Public Overridable Function GetDwselvis(ByVal strDitta As String, ByVal lCoddwim As Int32, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try

            strSQL = "SELECT DWSELVIS.* FROM DWSELVIS " & _
            "WHERE codditt = " & CStrSQL(strDitta) & _
            " AND dsv_coddwim = " & lCoddwim & _
            " ORDER BY dsv_coddimd"

            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWSELVIS", Nothing, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads dwcrus rows for the company. When bNonApplicaFiltro is True the code filter is skipped
    ''' and rows for every dd_coddwim are returned, sorted by code and then by dd_alias.
    ''' </summary>
    Public Overridable Function GetDwcrus(ByVal strDitta As String, ByVal lCoddwim As Int32, ByVal bNonApplicaFiltro As Boolean, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try

            strSQL = "SELECT dwcrus.* FROM dwcrus WHERE dwcrus.codditt = " & CStrSQL(strDitta)
            If Not bNonApplicaFiltro Then
                ' Unlike the other loaders, the code is converted to text and quoted with CStrSQL
                ' before it is compared.
                strSQL = strSQL & " AND dd_coddwim = " & CStrSQL(NTSCStr(lCoddwim))
            End If
            strSQL = strSQL & " ORDER BY dwcrus.codditt, dd_coddwim, dd_alias"

            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWCRUS", Nothing, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads the dwlayoute rows for the company and code, with no explicit ordering.
    ''' </summary>
    Public Overridable Function GetDwlayoute(ByVal strDitta As String, ByVal lCoddwim As Int32, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = "SELECT dwlayoute.* FROM dwlayoute WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND dl_coddwim = " & lCoddwim
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWLAYOUTE", Nothing, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads tabaext rows for the company whose tb_tipork equals the quoted strTipo.
    ''' </summary>
    Public Overridable Function GetTabaext(ByVal strDitta As String, ByVal strTipo As String, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT tabaext.* FROM tabaext WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND tb_tipork = " & CStrSQL(strTipo)
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TABAEXT", Nothing, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads the dwimsto rows for the company and code that were saved at the given date and time.
    ''' </summary>
    Public Overridable Function GetDwimsto(ByVal strDitta As String, ByVal lCoddwim As Int32, _
                                          ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            ' The date and time text is formatted by CDataOraSQL and compared for equality, so
            ' only rows stored with exactly that value are returned.
            strSQL = "SELECT dwimsto.* FROM dwimsto WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND tb_coddwim = " & lCoddwim & _
                        " AND tb_dataora = " & CDataOraSQL(strDataoraStoricoCarica)

            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWIMSTO", Nothing, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' Loads the dwselsto rows for the company, code and exact ds_dataora value, built in the same
    ''' way as GetDwimsto so the two loads can be paired with one date and time.
    ''' </summary>
    Public Overridable Function GetDwselsto(ByVal strDitta As String, ByVal lCoddwim As Int32, _
                                          ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT dwselsto.* FROM dwselsto WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ds_coddwim = " & lCoddwim & _
                        " AND ds_dataora = " & CDataOraSQL(strDataoraStoricoCarica)

            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "DWSELSTO", Nothing, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function
#End Region

End Class
