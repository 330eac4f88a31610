' Deletes one journal registration, identified by company, registration date, number and
' integration flag, inside a single transaction on one connection. It first walks the
' registration's prinot lines, and for each line that carries due dates it reopens, reverses or
' deletes the related scaden instalments and clears insoluto and distinta flags. It then deletes
' the dependent moviva, princomp, pnnote and priana rows, and clears the registration references
' on testmag and testpar headers. The prinot rows are deleted last, because the earlier steps
' still read or join them. Any exception rolls back the transaction, closes the connection and is
' rethrown as NTSException.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns True when every step succeeds; the only other outcome is the custom hook's result or
    ''' an exception, so a caller never sees False from the code below. strPnInt is matched against
    ''' the pn_integr, sc_integr, mi_integr and pa_integr columns. bModDII turns on the
    ''' GestisciFlagChiusura step near the end.
    ''' </summary>
    Public Overridable Function CancellaRegistrazione(ByVal strDitta As String, _
                                            ByVal strDatreg As String, _
                                            ByVal lNumreg As Integer, _
                                            ByVal strPnInt As String, _
                                            ByVal bModDII As Boolean _
                                            ) As Boolean

        Dim i As Integer
        Dim n As Integer
        Dim strSQL As String = ""
        Dim cn As DbConnection = Nothing
        Dim rs As New DataTable
        Dim rs1 As New DataTable
        Dim rs_tabcauc As New DataTable
        Dim nCliInsolu As Integer = 0
        Dim nCliDistinta As Integer = 0
        Dim nPass As Integer
        Dim strAutoIntegr As String = ""
        Dim strTipmov As String = ""
        Dim bRespinte As Boolean = False
        Dim strAlfPar As String = ""
        Dim nCauRespinte As Integer = 0
        Dim bChiudiCG As Boolean = False
        Try
            Dim obj As Object = Nothing

            ' When CheckInvokeCustomFunction returns True, the value it places in obj becomes the
            ' result and none of the deletion logic runs.
            If CheckInvokeCustomFunction(CustomClass, Me, _
                        System.Reflection.MethodInfo.GetCurrentMethod, New ArrayList(New Object() {strDitta, strDatreg, lNumreg, strPnInt, bModDII}), obj) = True Then
                Return CBool(obj)
            End If

            ' With the supplied defaults, bRespinte is CBool("-1") = True and strAlfPar is "X".
            ' The RIBA reopening branch and the invoice block after the instalment loop run only
            ' while bRespinte is True and strAlfPar is not empty.
            bRespinte = CBool(GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", "RiapriPartiteRagg", "-1", " ", "-1"))
            strAlfPar = GetSettingBusDitt(strDitta, "BSCGINSO", "OPZIONI", ".", "RiapriPartiteRaggPartita", "X", " ", "X")

            '***** GLOBALETAB CLIENTI
            ValCodiceDb("1", strDitta, "TABPECG", "N", "", rs_tabcauc, "", "", "")

            '*** Cerco la sottoconto INSOLUTI
            nCliInsolu = TrovaContoDaContrEConto(strDitta, NTSCInt(rs_tabcauc.Rows(0).Item("tb_contreff")), NTSCInt(rs_tabcauc.Rows(0).Item("tb_coneff")))

            '*** Cerco la sottoconto DISTINTA
            nCliDistinta = TrovaContoDaContrEConto(strDitta, NTSCInt(rs_tabcauc.Rows(0).Item("tb_conclabpd")), NTSCInt(rs_tabcauc.Rows(0).Item("tb_conclrb")))

            '*** Cerco la causale RESPINTE
            nCauRespinte = NTSCInt(rs_tabcauc.Rows(0).Item("tb_caupref"))

            ' The three values read above are all that is needed from this table. rs_tabcauc is
            ' then reused as the target of later ValCodiceDb and OpenRecordset calls.
            rs_tabcauc.Clear()
            rs_tabcauc.Dispose()

            '***Estraggo tutte le righe della registrazione di PRIMA NOTA
            strSQL = "SELECT pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale, pn_datdoc, pn_alfdoc, pn_numdoc FROM prinot WHERE codditt = " & CStrSQL(strDitta) & " AND pn_datreg = " & CDataSQL(strDatreg) & " AND pn_numreg = " & lNumreg.ToString & " AND pn_integr = " & CStrSQL(strPnInt)

            ' The journal lines are read before the connection and transaction exist, so rs is a
            ' snapshot that drives the whole loop. The rows stay in prinot until the final DELETE.
            rs = OpenRecordset(strSQL)

            ' Every later Execute and OpenRecordset passes cn, so all changes share this one
            ' transaction and are rolled back together in the Catch.
            cn = ApriDB()

            Call ApriTrans(cn)
            '**** Attenzione non  DataView !!!
            For i = 0 To rs.Rows.Count - 1

                ' strAutoIntegr is a SET fragment appended to most scaden UPDATEs for this line.
                ' When the line's causal equals the configured respinte causal, those rows are
                ' also taken out of their distinta. A zero nCauRespinte disables this, so with
                ' nCauRespinte = 0 a line with pn_causale 0 still gets an empty fragment.
                If NTSCInt(rs.Rows(i).Item("pn_causale")) = nCauRespinte And nCauRespinte <> 0 Then
                    strAutoIntegr = ", sc_fldis = 'N', sc_opdist = null, sc_dtdist = null, sc_numdist = 0, sc_anndist = 0"
                Else
                    strAutoIntegr = ""
                End If

                ' Only lines flagged with due dates touch scaden. Other lines skip both the
                ' instalment loop and the invoice block below.
                If NTSCStr(rs.Rows(i).Item("pn_scadenz")) = "S" Then

                    '*** Estraggo tutte le scadenze in base alla riga selezionata
                    strSQL = "SELECT * FROM scaden  WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND sc_conto = " & rs.Rows(i).Item("pn_conto").ToString & _
                        " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                        " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                        " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                        " AND sc_integr = " & CStrSQL(strPnInt)
                    ' Selects every instalment of the line's partita (account, year, alfa, number,
                    ' integr), whatever registration created it. This lets the loop find both
                    ' instalments this registration created and ones it settled.
                    rs1 = OpenRecordset(strSQL, , cn)

                    For n = 0 To rs1.Rows.Count - 1

                        ' The instalment's own causal is looked up to get tb_tipmov. A value of
                        ' "I" sends instalments created by this registration into the insoluto
                        ' reversal branch. The table is cleared so the next iteration's lookup
                        ' starts empty.
                        Call ValCodiceDb(rs1.Rows(n).Item("sc_causale").ToString, strDitta, "TABCAUC", "N", "", rs_tabcauc, "", "", "")
                        strTipmov = rs_tabcauc.Rows(0).Item("tb_tipmov").ToString
                        rs_tabcauc.Clear()

                        '** Cerco se ci son scadenze di movimenti saldati nella stessa data di riaperture partite
                        '*** Se ci sono lo riapro
                        If NTSCStr(rs1.Rows(n).Item("sc_flsaldato")) <> "" Then

                            ' An instalment settled by this same registration (same date and
                            ' number in the saldo fields) is reopened: the saldo date,
                            ' registration and flag are reset.
                            If NTSCDate(rs1.Rows(n).Item("sc_dtsaldato")) = NTSCDate(strDatreg) And NTSCInt(rs1.Rows(n).Item("sc_rgsaldato")) = lNumreg Then

                                strSQL = "UPDATE scaden SET sc_dtsaldato = null, sc_rgsaldato = 0, sc_flsaldato = 'N' " & strAutoIntegr & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND sc_conto = " & rs.Rows(i).Item("pn_conto").ToString & _
                                    " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                                    " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                                    " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                                    " AND sc_integr = " & CStrSQL(strPnInt) & _
                                                " AND sc_numrata = " & NTSCStr(rs1.Rows(n).Item("sc_numrata"))

                                Execute(strSQL, , cn)

                                ' The in-memory row is reset as well, so the check below sees the
                                ' instalment as not settled. An instalment that this registration
                                ' both created and settled therefore goes to the delete branch
                                ' instead of being reassigned.
                                rs1.Rows(n).Item("sc_dtsaldato") = System.DBNull.Value
                                rs1.Rows(n).Item("sc_rgsaldato") = 0
                                rs1.Rows(n).Item("sc_flsaldato") = "N"
                            End If
                        End If

                        '* Controllo check inserimento
                        '**** RAGG
                        If NTSCDate(rs1.Rows(n).Item("sc_datreg")) = NTSCDate(strDatreg) And NTSCInt(rs1.Rows(n).Item("sc_numreg")) = lNumreg Then

                            ' The instalment was created by this registration but settled by a
                            ' different one. It is kept and moved to the settling registration:
                            ' sc_datreg and sc_numreg take the saldo date and number, the saldo is
                            ' cleared, and all four amounts change sign. For example, sc_importo
                            ' 250 becomes -250.
                            If NTSCStr(rs1.Rows(n).Item("sc_flsaldato")) = "S" Then

                                '*** non esiste... Lancio sola RAGG
                                strSQL = "UPDATE scaden SET sc_datreg = " & CDataSQL(rs1.Rows(n).Item("sc_dtsaldato").ToString) & _
                                    ",  sc_numreg = " & rs1.Rows(n).Item("sc_rgsaldato").ToString & _
                                    ",  sc_dtsaldato = null,  sc_rgsaldato = 0,  sc_flsaldato = 'N',  sc_importo = " & CDblSQL((NTSCDec(rs1.Rows(n).Item("sc_importo")) * -1).ToString) & _
                                    ",  sc_importoda = " & CDblSQL((NTSCDec(rs1.Rows(n).Item("sc_importoda")) * -1).ToString) & _
                                    ",  sc_impval = " & CDblSQL((NTSCDec(rs1.Rows(n).Item("sc_impval")) * -1).ToString) & _
                                    ",  sc_impvalda  = " & CDblSQL((NTSCDec(rs1.Rows(n).Item("sc_impvalda")) * -1).ToString) & " " & strAutoIntegr & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND sc_conto = " & rs.Rows(i).Item("pn_conto").ToString & _
                                    " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                                    " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                                    " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                                    " AND sc_integr = " & CStrSQL(strPnInt) & _
                                                " AND sc_numrata = " & NTSCStr(rs1.Rows(n).Item("sc_numrata"))

                                Execute(strSQL, , cn)

                            Else

                                '*** Reversale Insoluto
                                If strTipmov = "I" Then
                                    ' Insoluto reversal: clears sc_insolu on rows of the insoluti
                                    ' account whose contropartita is this line's account. The rows
                                    ' must match the same partita and the effect year and number
                                    ' of the current instalment.
                                    strSQL = "UPDATE scaden SET sc_insolu = 'N'" & strAutoIntegr & _
                                            " WHERE codditt = " & CStrSQL(strDitta) & _
                                            " AND sc_controp = " & rs.Rows(i).Item("pn_conto").ToString & _
                                                    " AND sc_conto = " & nCliInsolu.ToString & _
                                            " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                                            " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                                            " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                                            " AND sc_integr = " & CStrSQL(strPnInt) & _
                                                    " AND sc_anneff = " & rs1.Rows(n).Item("sc_anneff").ToString & _
                                                    " AND sc_numeff = " & rs1.Rows(n).Item("sc_numeff").ToString


                                    Execute(strSQL, , cn)

                                    '*** Gestione riapertura effetto RIBA in scadenziario

                                    If bRespinte And strAlfPar <> "" And NTSCInt(rs1.Rows(n).Item("sc_numratarif")) <> 0 Then
                                        ' Looks for the instalment this one refers to through
                                        ' sc_numratarif, on the same account and partita, and only
                                        ' if it is settled. Its saldo date and number identify the
                                        ' registration whose rows are reopened next.
                                        strSQL = "SELECT sc_dtsaldato, sc_rgsaldato FROM scaden WHERE codditt = " & CStrSQL(strDitta) & _
                                                " AND sc_conto = " & rs1.Rows(n).Item("sc_conto").ToString & _
                                                " AND sc_annpar= " & rs1.Rows(n).Item("sc_annpar").ToString & _
                                                " AND sc_alfpar= " & CStrSQL(rs1.Rows(n).Item("sc_alfpar").ToString) & " " & _
                                                " AND sc_numpar=" & rs1.Rows(n).Item("sc_numpar").ToString & _
                                                " AND sc_numrata = " & rs1.Rows(n).Item("sc_numratarif").ToString & _
                                                " AND sc_flsaldato = 'S'"

                                        rs_tabcauc = OpenRecordset(strSQL, , cn)

                                        '*** Esiste la scadenza da saldare della RIBA
                                        If rs_tabcauc.Rows.Count > 0 Then

                                            ' Clears insoluto on rows of the same account that the
                                            ' settling registration created with alfa strAlfPar.
                                            ' The `sc_insolu <> 'N'` filter limits the update to
                                            ' rows not already cleared.
                                            strSQL = "UPDATE scaden SET sc_insolu = 'N' WHERE  codditt = " & CStrSQL(strDitta) & _
                                                " AND sc_conto = " & rs1.Rows(n).Item("sc_conto").ToString & _
                                                " AND sc_datreg = " & CDataSQL(NTSCDate(rs_tabcauc.Rows(0).Item("sc_dtsaldato"))) & _
                                                " AND sc_numreg = " & rs_tabcauc.Rows(0).Item("sc_rgsaldato").ToString & _
                                                " AND sc_insolu <> 'N' AND sc_alfpar = " & CStrSQL(strAlfPar)

                                            Execute(strSQL, , cn)

                                            strSQL = "SELECT * FROM scaden WHERE  codditt = " & CStrSQL(strDitta) & _
                                                " AND sc_conto = " & rs1.Rows(n).Item("sc_conto").ToString & _
                                                " AND sc_datreg = " & CDataSQL(NTSCDate(rs_tabcauc.Rows(0).Item("sc_dtsaldato"))) & _
                                                " AND sc_numreg = " & rs_tabcauc.Rows(0).Item("sc_rgsaldato").ToString & _
                                                " AND sc_alfpar = " & CStrSQL(strAlfPar)

                                            rs_tabcauc.Clear()
                                            rs_tabcauc.Dispose()

                                            ' The same rows are read again to obtain their partita
                                            ' and rata. If none exist on the customer account, the
                                            ' query is retried on the insoluti account by
                                            ' replacing the account number's text inside the SQL
                                            ' string.
                                            rs_tabcauc = OpenRecordset(strSQL, , cn)
                                            If rs_tabcauc.Rows.Count = 0 Then
                                                strSQL = strSQL.Replace(rs1.Rows(n).Item("sc_conto").ToString, nCliInsolu.ToString)
                                                rs_tabcauc = OpenRecordset(strSQL, , cn)
                                            End If

                                            If rs_tabcauc.Rows.Count > 0 Then
                                                ' Uses only the first row found. It clears insoluto
                                                ' on the settled insoluti-account row whose
                                                ' contropartita is the customer account and whose
                                                ' partita and rata match that row.
                                                strSQL = "UPDATE scaden SET sc_insolu = 'N' WHERE  codditt = " & CStrSQL(strDitta) & _
                                                                " AND sc_conto = " & nCliInsolu.ToString & _
                                                                " AND sc_controp = " & rs1.Rows(n).Item("sc_conto").ToString & _
                                                                " AND sc_annpar= " & rs_tabcauc.Rows(0).Item("sc_annpar").ToString & _
                                                                " AND sc_alfpar= " & CStrSQL(rs_tabcauc.Rows(0).Item("sc_alfpar").ToString) & " " & _
                                                                " AND sc_numpar=" & rs_tabcauc.Rows(0).Item("sc_numpar").ToString & _
                                                                " AND sc_numrata = " & rs_tabcauc.Rows(0).Item("sc_numrata").ToString & _
                                                                " AND sc_flsaldato = 'S'"

                                                Execute(strSQL, , cn)
                                            End If
                                        End If

                                        ' Clearing and disposing happens whether or not the
                                        ' referenced instalment was found.
                                        rs_tabcauc.Clear()
                                        rs_tabcauc.Dispose()

                                    End If

                                    ' Clears insoluto on the instalment referenced by
                                    ' sc_numratarif within this line's partita. This runs for
                                    ' every "I" instalment, even when the RIBA branch above was
                                    ' skipped. When sc_numratarif is 0, the condition targets rata
                                    ' 0.
                                    strSQL = "UPDATE scaden SET sc_insolu = 'N'" & strAutoIntegr &
                                            " WHERE codditt = " & CStrSQL(strDitta) &
                                            " AND sc_conto = " & rs.Rows(i).Item("pn_conto").ToString &
                                            " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                                            " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                                            " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                                            " AND sc_integr = " & CStrSQL(strPnInt) & _
                                            " AND sc_numrata = " & rs1.Rows(n).Item("sc_numratarif").ToString

                                    Execute(strSQL, , cn)
                                End If

                                ' Reached for every instalment created by this registration that
                                ' was not reassigned above, including those handled as insoluto.
                                ' The row is removed by partita and rata.
                                strSQL = "DELETE scaden   WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND sc_conto = " & rs.Rows(i).Item("pn_conto").ToString & _
                                    " AND sc_annpar = " & rs.Rows(i).Item("pn_annpar").ToString & _
                                    " AND sc_alfpar = " & CStrSQL(rs.Rows(i).Item("pn_alfpar").ToString) & _
                                    " AND sc_numpar = " & rs.Rows(i).Item("pn_numpar").ToString & _
                                    " AND sc_integr = " & CStrSQL(strPnInt) & _
                                    " AND sc_numrata = " & NTSCStr(rs1.Rows(n).Item("sc_numrata"))

                                Execute(strSQL, , cn)

                                '** Controllo che l'eventuale sconto effetti sia stato girato alla sc_contogg

                                '** Upload 4.60p - Lo sconto effetti scalato viene gestito senza il conto da contr_eff, ma con il conto da contr_con

                                If nCliDistinta = NTSCInt(rs1.Rows(n).Item("sc_conto")) And NTSCStr(rs1.Rows(n).Item("sc_darave")) = "A" Then
                                    ' When the deleted instalment was on the distinta account on
                                    ' the avere side, the matching instalment on its contropartita
                                    ' account (same partita, rata and integr) loses its distinta
                                    ' flag.
                                    strSQL = "UPDATE scaden SET sc_fldis = 'N'" & strAutoIntegr & _
                                        " WHERE codditt = " & CStrSQL(strDitta) & _
                                        " AND sc_conto = " & rs1.Rows(n).Item("sc_controp").ToString & _
                                        " AND sc_annpar = " & rs1.Rows(n).Item("sc_annpar").ToString & _
                                        " AND sc_alfpar = " & CStrSQL(rs1.Rows(n).Item("sc_alfpar").ToString) & _
                                        " AND sc_numpar = " & rs1.Rows(n).Item("sc_numpar").ToString & _
                                        " AND sc_numrata = " & rs1.Rows(n).Item("sc_numrata").ToString & _
                                        " AND sc_integr = " & CStrSQL(rs1.Rows(n).Item("sc_integr").ToString)

                                    Execute(strSQL, , cn)
                                End If
                            End If
                        End If

                    Next
                    ' The instalment rows are cleared before rs1 is reused for the invoice query
                    ' below.
                    rs1.Clear()

                    '********************************************************************************
                    '*** Gestione scrittura in primo giro per fatture
                    '********************************************************************************
                    If bRespinte And strAlfPar <> "" And NTSCStr(rs.Rows(i).Item("pn_datdoc")).Trim <> "" And NTSCStr(rs.Rows(i).Item("pn_alfdoc")).ToUpper = strAlfPar.ToUpper And NTSCInt(rs.Rows(i).Item("pn_numdoc")) <> Nothing Then

                        ' For lines whose document alfa matches strAlfPar, ignoring case, with a
                        ' non-blank document date and a nonzero document number, finds insoluto
                        ' rows on the insoluti account for that document. Because Nothing for an
                        ' Integer is 0, pn_numdoc = 0 skips this block.
                        strSQL = "SELECT * FROM scaden WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND sc_conto = " & nCliInsolu & _
                                    " AND sc_datdoc = " & CDataSQL(rs.Rows(i).Item("pn_datdoc").ToString) & _
                                    " AND sc_alfdoc = " & CStrSQL(rs.Rows(i).Item("pn_alfdoc")) & _
                                    " AND sc_numdoc = " & NTSCInt(rs.Rows(i).Item("pn_numdoc")) & _
                                    " AND sc_integr = " & CStrSQL(strPnInt) & _
                                    " AND sc_insolu = 'S'"

                        rs1 = OpenRecordset(strSQL, , cn)

                        For n = 0 To rs1.Rows.Count - 1

                            '*** Caso Respinta
                            strSQL = "UPDATE scaden SET sc_insolu = 'N'" & strAutoIntegr & _
                                        " WHERE codditt = " & CStrSQL(strDitta) & _
                                        " AND sc_controp = " & rs.Rows(i).Item("pn_conto").ToString & _
                                                " AND sc_conto = " & nCliInsolu.ToString & _
                                        " AND sc_datdoc = " & CDataSQL(rs.Rows(i).Item("pn_datdoc").ToString) & _
                                        " AND sc_alfdoc = " & CStrSQL(rs.Rows(i).Item("pn_alfdoc")) & _
                                        " AND sc_numdoc = " & NTSCInt(rs.Rows(i).Item("pn_numdoc")) & _
                                        " AND sc_integr = " & CStrSQL(strPnInt) & _
                                                " AND sc_anneff = " & rs1.Rows(n).Item("sc_anneff").ToString & _
                                                " AND sc_numeff = " & rs1.Rows(n).Item("sc_numeff").ToString

                            Execute(strSQL, , cn)

                        Next n

                        ' rs1 is disposed here and assigned again by the next OpenRecordset call.
                        rs1.Clear()
                        rs1.Dispose()

                    End If
                End If

            Next
            ' After the per-line loop, the registration's VAT movement rows are removed for the
            ' same date, number and integr.
            strSQL = "DELETE FROM moviva WHERE codditt = " & CStrSQL(strDitta) & _
                " AND mi_datreg = " & CDataSQL(strDatreg) & _
                " AND mi_numreg = " & lNumreg & _
                " AND mi_integr = " & CStrSQL(strPnInt)

            Execute(strSQL, , cn)

            ' InvalidaLiqIVA runs only when strPnInt is "N". It is called once here, after the
            ' moviva rows are deleted, and again after the prinot rows are deleted.
            If strPnInt = "N" Then
                InvalidaLiqIVA(strDitta, strDatreg, cn)
            End If

            ' Unlike moviva and priana, princomp and pnnote are not filtered on integr. Their rows
            ' for this date and number are deleted whatever the value of strPnInt.
            strSQL = "DELETE FROM princomp WHERE codditt = " & CStrSQL(strDitta) & _
                                              " AND pnc_datreg = " & CDataSQL(strDatreg) & _
                                              " AND pnc_numreg = " & lNumreg

            Execute(strSQL, , cn)

            strSQL = "DELETE FROM pnnote WHERE codditt = " & CStrSQL(strDitta) & _
                " AND py_datreg = " & CDataSQL(strDatreg) & _
                " AND py_numreg = " & lNumreg

            Execute(strSQL, , cn)

            strSQL = "DELETE FROM priana WHERE codditt = " & CStrSQL(strDitta) & _
                                              " AND pa_datreg = " & CDataSQL(strDatreg) & _
                                              " AND pa_numreg = " & lNumreg & _
                                              " AND pa_integr = " & CStrSQL(strPnInt)

            Execute(strSQL, , cn)

            ' Receives the open connection, so its changes join the same transaction. It is not
            ' given the integr flag.
            CancellaRegistrazione_CA2(cn, strDitta, strDatreg, lNumreg)

            ' bChiudiCG becomes True when any line of the registration has document type 'C' with
            ' document number 0. It decides how the testmag and testpar updates below find their
            ' headers.
            strSQL = "SELECT TOP 1 pn_datreg FROM prinot WHERE codditt = " & CStrSQL(strDitta) & _
                " AND pn_datreg = " & CDataSQL(strDatreg) & _
                " AND pn_numreg = " & lNumreg.ToString & _
                " AND pn_integr = " & CStrSQL(strPnInt) & _
                " AND pn_tmtipork = 'C'" & _
                " AND pn_tmnumdoc = 0"
            rs1 = OpenRecordset(strSQL, , cn)
            If rs1.Rows.Count > 0 Then bChiudiCG = True

            ' Three passes each clear one pair of registration references on testmag, selected by
            ' the journal line's pn_tmtipreg: 'F' clears the ef pair and sets tm_flcont to 'N',
            ' 'I' clears the in pair, 'O' clears the om pair. For example, pass 2 builds "UPDATE
            ' testmag SET tm_datregin = NULL, tm_numrgin = 0 FROM prinot INNER JOIN testmag ...".
            For nPass = 1 To 3

                strSQL = "UPDATE testmag SET"
                If nPass = 1 Then
                    strSQL = strSQL & " tm_flcont = 'N', tm_datregef = NULL" & _
                            ", tm_numregef = 0"
                ElseIf nPass = 2 Then
                    strSQL = strSQL & " tm_datregin = NULL" & _
                            ", tm_numrgin = 0"
                ElseIf nPass = 3 Then
                    strSQL = strSQL & " tm_datregom = NULL" & _
                            ", tm_numregom = 0"
                End If

                ' The UPDATE ... FROM join needs the prinot rows, so these passes must run before
                ' prinot is deleted.
                strSQL = strSQL & " FROM prinot"
                '*** febbraio 2007 - su oracle non andava, perchè ai join nn si possono mettere le parentesi, quini metto le due select come se fossero inner join x fare join prima il prinot
                '*** con il testmag e poi il testmag 

                If bChiudiCG Then
                    ' With bChiudiCG, headers are matched on their ef registration date and
                    ' number, not on the document key.
                    strSQL = strSQL & " INNER JOIN testmag ON prinot.codditt = testmag.codditt" & _
                            " AND prinot.pn_datreg = testmag.tm_datregef" & _
                            " AND prinot.pn_numreg = testmag.tm_numregef"
                Else
                    ' Otherwise headers are matched on document type, year, series and number, and
                    ' the WHERE keeps only lines with a nonzero document number.
                    strSQL = strSQL & " INNER JOIN testmag ON prinot.codditt = testmag.codditt" & _
                            " AND prinot.pn_tmtipork = testmag.tm_tipork" & _
                            " AND prinot.pn_tmanno = testmag.tm_anno" & _
                            " AND prinot.pn_tmserie = testmag.tm_serie" & _
                            " AND prinot.pn_tmnumdoc = testmag.tm_numdoc"
                End If

                ' The filter uses the registration date and number but not pn_integr.
                strSQL = strSQL & " WHERE prinot.codditt = " & CStrSQL(strDitta) & _
                    " AND pn_datreg = " & CDataSQL(strDatreg) & _
                    " AND pn_numreg = " & lNumreg.ToString & IIf(bChiudiCG = False, " AND pn_tmnumdoc <> 0", "").ToString & _
                    " AND pn_tmtipreg = "

                If nPass = 1 Then
                    strSQL = strSQL & "'F'"
                ElseIf nPass = 2 Then
                    strSQL = strSQL & "'I'"
                ElseIf nPass = 3 Then
                    strSQL = strSQL & "'O'"
                End If


                Execute(strSQL, , cn)

            Next

            ' Same scheme on testpar, with two passes only: 'F' clears the ef pair and tm_flcont,
            ' and 'I' clears the in pair.
            For nPass = 1 To 2

                strSQL = "UPDATE testpar SET"
                If nPass = 1 Then
                    strSQL = strSQL & " tm_flcont = 'N', tm_datregef = NULL" & _
                            ", tm_numregef = 0"
                Else
                    strSQL = strSQL & " tm_datregin = NULL" & _
                            ", tm_numrgin = 0"
                End If

                strSQL = strSQL & " FROM prinot"

                '*** febbraio 2007 - su oracle non andava, perchè ai join nn si possono mettere le parentesi, quini metto le due select come se fossero inner join x fare join prima il prinot
                '*** con il testmag e poi il testmag 

                If bChiudiCG Then
                    strSQL = strSQL & " INNER JOIN testpar ON prinot.codditt = testpar.codditt" & _
                            " AND prinot.pn_datreg = testpar.tm_datregef" & _
                            " AND prinot.pn_numreg = testpar.tm_numregef"
                Else
                    strSQL = strSQL & " INNER JOIN testpar ON prinot.codditt = testpar.codditt" & _
                            " AND prinot.pn_tmtipork = testpar.tm_tipork" & _
                            " AND prinot.pn_tmanno = testpar.tm_anno" & _
                            " AND prinot.pn_tmserie = testpar.tm_serie" & _
                            " AND prinot.pn_tmnumdoc = testpar.tm_numdoc"
                End If

                strSQL = strSQL & " WHERE prinot.codditt = " & CStrSQL(strDitta) & _
                    " AND pn_datreg = " & CDataSQL(strDatreg) & _
                    " AND pn_numreg = " & lNumreg.ToString & IIf(bChiudiCG = False, " AND pn_tmnumdoc <> 0", "").ToString & _
                    "AND pn_tmtipreg = "

                If nPass = 1 Then
                    strSQL = strSQL & "'F'"
                Else
                    strSQL = strSQL & "'I'"
                End If

                Execute(strSQL, , cn)

            Next

            '*************************************************+

            If bModDII Then

                ' Also reads prinot before its deletion. Only the first returned line is
                ' consulted, joined to anagra for the account type.
                Dim rs_cli As New DataTable

                strSQL = " SELECT pn_dianno, pn_dinumero, an_tipo FROM prinot INNER JOIN anagra ON prinot.codditt = anagra.codditt AND prinot.pn_conto = anagra.an_conto WHERE prinot.codditt = " & CStrSQL(strDitta) & _
                                " AND pn_datreg = " & CDataSQL(strDatreg) & _
                                " AND pn_numreg = " & lNumreg & _
                                " AND pn_integr = " & CStrSQL(strPnInt)

                rs_cli = OpenRecordset(strSQL, , cn)

                If rs_cli.Rows.Count > 0 Then

                    ' Comparing with Nothing means comparing with 0, so GestisciFlagChiusura is
                    ' called only when both the year and the number are nonzero.
                    If NTSCInt(rs_cli.Rows(0).Item("pn_dianno")) <> Nothing And NTSCInt(rs_cli.Rows(0).Item("pn_dinumero")) <> Nothing Then

                        GestisciFlagChiusura("C", strDitta, rs_cli.Rows(0).Item("an_tipo").ToString, NTSCInt(rs_cli.Rows(0).Item("pn_dianno")), NTSCInt(rs_cli.Rows(0).Item("pn_dinumero")), cn)

                    End If

                End If

            End If

            ' The journal rows go last, because the moviva, testmag, testpar and bModDII steps
            ' above all depend on them.
            strSQL = "DELETE FROM prinot WHERE codditt = " & CStrSQL(strDitta) & _
                " AND pn_datreg = " & CDataSQL(strDatreg) & _
                " AND pn_numreg = " & lNumreg & _
                " AND pn_integr = " & CStrSQL(strPnInt)

            Execute(strSQL, , cn)

            If strPnInt = "N" Then
                InvalidaLiqIVA(strDitta, strDatreg, cn)
            End If

            ' Commits every change made on cn since ApriTrans. The connection is closed
            ' afterwards.
            ChiudiTrans()

            cn.Close()

            Return True

        Catch exc As Exception
            ' Rollback happens only if a transaction is open, and the connection is closed only if
            ' it was opened. The last strSQL is passed to GestError, so the error carries the
            ' statement that was being built or run.
            rs.Clear()
            If IsInTrans Then Call AnnullaTrans()
            If cn IsNot Nothing Then cn.Close()
            Throw New NTSException(GestError(exc, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
