' Turns one supplier catalogue row from artest into a new article, writing every row it creates
' inside a single transaction on the company database. The catalogue row is read first and matched
' on company, supplier article code, supplier and brand. If it has not been imported yet, an
' article code is built according to nCodArtDaCat and checked. The code then inserts artico and,
' depending on the data, artfasi, codarfo, artval, barcode rows and prices through ScriviPrezzo.
' It ends by writing the new code back into artest and committing. After the transaction is open,
' each rejection rolls back, closes the connection, sets strError and returns False, and any
' exception is rolled back the same way and rethrown as NTSException.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports Microsoft.Win32

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLN_SQL_STRING
Imports SytaVan.CLE__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' --------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Crea un articolo dai dati di un artest
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------
    Public Overridable Function CreaArticoDaArtest(ByVal strDitta As String, ByVal strAe_codartf As String, ByVal strAe_forn As String, ByVal strAe_codmarc As String, _
                                                   ByRef strArticoCodArt As String, ByRef strError As String, ByVal nControa As Integer, ByVal nControp As Integer, ByVal nContros As Integer, _
                                                   ByVal nLungRoot As Integer, ByVal nLungExt As Integer, ByVal nCodArtDaCat As Integer, ByVal nCodArtDaCatNListPubb As Integer, ByVal nCodArtDaCatNListIngr As Integer, _
                                                   ByVal bGestFaseDaCatalogo As Boolean, ByVal nFaseDaCatalogo As Integer, ByVal nLavorazioneDaCatalogo As Integer, ByVal strDesFaseDaCatalogo As String) As Boolean
        ' Declared outside the Try so the Catch block can pass the last statement built to
        ' GestError, which shows which insert or query failed.
        Dim strSQLsel As String = ""

        ' Stays Nothing until ApriDB runs, so the Catch block closes it only when it is not
        ' Nothing, for example when the artest read itself throws.
        Dim cn As DbConnection = Nothing

        Dim dtsTmpArtest As DataSet = Nothing, dtsBarcode As DataSet = Nothing
        ' These end up holding either the unquoted keyword NULL or a quoted SQL literal, because
        ' they are pasted as is into the VALUES list.
        Dim strSostituito As String = "", strSostituisce As String = ""
        Dim i As Integer, nCodIva As Integer, lNewNuma As Integer
        Dim strSigla As String, strSuffisso As String, strCodArt As String


        Try

            ' ae_forn and ae_codmarc go through NTSCInt so they appear as numeric literals, while
            ' company and supplier code are quoted with CStrSQL.
            strSQLsel = "SELECT artest.* FROM artest"
            strSQLsel &= " WHERE codditt = " & CStrSQL(strDitta)
            strSQLsel &= " AND ae_codartf = " & CStrSQL(strAe_codartf)
            strSQLsel &= " AND ae_forn = " & NTSCInt(strAe_forn)
            strSQLsel &= " AND ae_codmarc = " & NTSCInt(strAe_codmarc)
            ' This read gets no connection argument and happens before the transaction is opened.
            ' Only the first row of the result is used from here on.
            dtsTmpArtest = OpenRecordset(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, "ARTEST", Nothing, Nothing)
            ' A missing catalogue row returns False before any connection is opened, and strError
            ' is left untouched, so callers cannot tell this case apart by message.
            If dtsTmpArtest.Tables("ARTEST").Rows.Count = 0 Then
                Return (False)
            End If

            ' From here on, every statement, the numerator calls and ScriviPrezzo receive cn. The
            ' transaction state is queried and ended through IsInTrans, AnnullaTrans and
            ' ChiudiTrans, which take no connection.
            cn = ApriDB(CLE__APP.DBTIPO.DBAZIENDA)
            ApriTrans(cn)

            ' A non-blank ae_codart is the mark written by the final UPDATE of an earlier
            ' successful run, so this stops one catalogue row from producing two articles.
            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codart")) <> "" Then
                strError = oApp.Tr(Me, 0, "Codice articolo |" & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf")) & "| già importato.")
                ' Nothing has been written yet, but the open transaction still has to be ended
                ' before the connection is closed.
                If IsInTrans Then AnnullaTrans()
                cn.Close()
                Return (False)
            End If

            'GESTIONE DEL NUMERATORE
            Select Case nCodArtDaCat
                ' Only leading blanks of the supplier prefix are removed, while the supplier code
                ' is fully trimmed. For example, prefix "AB" and code " 123 " give "AB123", but a
                ' prefix "AB " gives "AB 123".
                Case 0 'testa + codice fornitore
                    strSigla = LTrim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_siglaforn")))
                    strSuffisso = Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf")))
                    strArticoCodArt = strSigla & strSuffisso
                ' With this mode the article code is the trimmed supplier code alone, so the later
                ' length check rejects supplier codes longer than CodartMaxLen.
                Case 1 'codice fornitore
                    strSuffisso = Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf")))
                    strArticoCodArt = strSuffisso
                ' LegNuma reads the "AA" numerator and AggNuma stores the advanced value. Both get
                ' cn, so the bump runs on the transaction's connection and is rolled back together
                ' with any later failure.
                Case 2 'numeratore
                    lNewNuma = LegNuma(strDitta, "AA", "D", 0, True, cn)
                    lNewNuma = AggNuma(strDitta, "AA", "D", 0, lNewNuma, True, False, "", cn)
                    strCodArt = ""
                    For i = 0 To nLungExt - 1
                        strCodArt &= "0"
                    Next
                    ' Left pads the number with zeros to nLungExt characters, so nLungExt 6 and
                    ' number 42 give "000042", and equal lengths give a zero width with the number
                    ' unchanged. A number with more digits than nLungExt makes PadLeft get a
                    ' negative width and throw, which ends in the Catch block.
                    strArticoCodArt = "".PadLeft(nLungExt - Len(NTSCStr(lNewNuma)), "0"c) & NTSCStr(lNewNuma)
                ' The prefix is first forced to exactly nLungRoot characters. It is padded with
                ' dashes when shorter and cut when longer, then the zero-padded number is
                ' appended.
                Case 3 'sigla fornitore + numeratore
                    strSigla = LTrim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_siglaforn")))
                    ' The length is measured after LTrim. With nLungRoot 4, prefix "AB" becomes
                    ' "AB--" and "ABCDE" becomes "ABCD", so with nLungExt 5 and number 42 the code
                    ' is "AB--00042".
                    If nLungRoot > Len(strSigla) Then
                        strSuffisso = ""
                        For i = 0 To nLungRoot - Len(strSigla) - 1
                            strSuffisso &= "-"
                        Next
                        strSigla = strSigla & strSuffisso
                    ElseIf nLungRoot < Len(strSigla) Then
                        strSigla = Left(strSigla, nLungRoot)
                    End If
                    lNewNuma = LegNuma(strDitta, "AA", "D", 0, True, cn)
                    lNewNuma = AggNuma(strDitta, "AA", "D", 0, lNewNuma, True, False, "", cn)
                    strCodArt = ""
                    For i = 0 To nLungExt - 1
                        strCodArt &= "0"
                    Next
                    strArticoCodArt = strSigla & "".PadLeft(nLungExt - Len(NTSCStr(lNewNuma)), "0"c) & NTSCStr(lNewNuma)
            End Select

            ' Any other nCodArtDaCat value matches no case, so the code the caller passed in ByRef
            ' is used. Uppercasing happens before the checks so they test the form that is stored.
            strArticoCodArt = UCase(strArticoCodArt)
            ' Too long codes are rejected, not truncated. strArticoCodArt has already been
            ' assigned, so the caller sees the rejected code even though False is returned.
            If Len(strArticoCodArt) > CodartMaxLen Then
                strError = oApp.Tr(Me, 0, "Codice: |" & strArticoCodArt & "| superiore ai |" & CodartMaxLen.ToString & "| caratteri" & vbCrLf & "Generazione articolo non possibile!")
                If IsInTrans Then AnnullaTrans()
                cn.Close()
                Return (False)
            End If

            ' The existence test runs on the final uppercased code, which matters mainly for the
            ' supplier-code based modes, where two catalogue rows can map to the same code.
            If ValCodiceDb(strArticoCodArt, strDitta, "ARTICO", "S", "", Nothing, "", "", "") Then
                'Se il codice generato esiste già non continuo.
                'Caso poco probabile...ma per sicurezza...
                strError = oApp.Tr(Me, 0, "Codice articolo |" & strArticoCodArt & "| già esistente.")
                If IsInTrans Then AnnullaTrans()
                cn.Close()
                Return (False)
            End If

            ' A zero VAT code in the catalogue falls back to the company option CodIva under
            ' BSMGARTI/OPZIONI. That option itself defaults to "0", so zero can still reach
            ' ar_codiva.
            If NTSCInt(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codiva")) = 0 Then
                nCodIva = NTSCInt(GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodIva", "0", " ", "0"))
            Else
                nCodIva = NTSCInt(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codiva"))
            End If

            ' ae_sostit feeds ar_sostit. A blank or all-space value becomes SQL NULL rather than
            ' an empty string.
            strSostituito = NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_sostit"))
            If strSostituito.Trim.Length = 0 Then
                strSostituito = "NULL"
            Else
                strSostituito = CStrSQL(strSostituito)
            End If

            ' ae_sostituito feeds ar_sostituito, using the same blank-to-NULL rule.
            strSostituisce = NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_sostituito"))
            If strSostituisce.Trim.Length = 0 Then
                strSostituisce = "NULL"
            Else
                strSostituisce = CStrSQL(strSostituisce)
            End If

            ' Values are matched to these columns purely by position. They are spread over several
            ' appends and conditional flag pieces below, so adding or moving a column means
            ' finding the matching slot in those pieces.
            strSQLsel = "INSERT INTO artico " & _
                        "(codditt , " & _
                        "ar_codart, " & _
                        "ar_codalt, " & _
                        "ar_descr, " & _
                        "ar_desint, " & _
                        "ar_tipo, " & _
                        "ar_unmis, " & _
                        "ar_unmis2, " & _
                        "ar_conver , " & _
                        "ar_confez2, " & _
                        "ar_qtacon2, " & _
                        "ar_forn, " & _
                        "ar_forn2, " & _
                        "ar_codiva, " & _
                        "ar_gruppo, " & _
                        "ar_sotgru, " & _
                        "ar_controp , " & _
                        "ar_catlifo, " & _
                        "ar_claprov, " & _
                        "ar_clascon, " & _
                        "ar_ubicaz, " & _
                        "ar_scomin, " & _
                        "ar_scomax, " & _
                        "ar_minord , " & _
                        "ar_ggrior, " & _
                        "ar_sostit, " & _
                        "ar_controa, " & _
                        "ar_reparto, " & _
                        "ar_stalist, " & _
                        "ar_ultagg, " & _
                        "ar_contriva, " & _
                        "ar_oragg, " & _
                        "ar_datins, " & _
                        "ar_orins, " & _
                        "ar_tipprom, " & _
                        "ar_famprod, " & _
                        "ar_numecr, " & _
                        "ar_areacm3, " & _
                        "ar_codvuo, " & _
                        "ar_flricmar, " & _
                        "ar_codpdon, " & _
                        "ar_ricar1, " & _
                        "ar_ricar2, " & _
                        "ar_garacq, " & _
                        "ar_garven, " & _
                        "ar_gesvar, " & _
                        "ar_prevar, " & _
                        "ar_prorig, " & _
                        "ar_percvst, " & _
                        "ar_codnomc, " & _
                        "ar_pesolor, " & _
                        "ar_pesonet, " & _
                        "ar_paeorig, " & _
                        "ar_livmindb, " & _
                        "ar_coddb, " & _
                        "ar_stainv, " & _
                        "ar_consmrp, " & _
                        "ar_stasche, " & _
                        "ar_geslotti, " & _
                        "ar_inesaur, " & _
                        "ar_note, " & _
                        "ar_tipoopz, " & _
                        "ar_polriord, " & _
                        "ar_gescomm, " & _
                        "ar_fpfence, " & _
                        "ar_rrfence, " & _
                        "ar_sostituito, " & _
                        "ar_critico, " & _
                        "ar_codroot, " & _
                        "ar_codvar1, " & _
                        "ar_codvar2, " & _
                        "ar_codvar3, " & _
                        "ar_formula, " & _
                        "ar_nummisure, " & _
                        "ar_contros, " & _
                        "ar_pesoca, " & _
                        "ar_gestmatr, " & _
                        "ar_umdapr, " & _
                        "ar_magstock, " & _
                        "ar_magprod, " & _
                        "ar_magvend, " & _
                        "ar_umintra2, " & _
                        "ar_codappr, " & _
                        "ar_codmarc, " & _
                        "ar_tipokit, " & _
                        "ar_perqta, " & _
                        "ar_fcorrlt, " & _
                        "ar_magnoconf, " & _
                        "ar_codtipa, " & _
                        "ar_verdb , " & _
                        "ar_blocco, " & _
                        "ar_um4, " & _
                        "ar_umdapra, " & _
                        "ar_umpdapr, " & _
                        "ar_umpdapra, " & _
                        "ar_opnome, " & _
                        "ar_gif1 , " & _
                        "ar_gif2, " & _
                        "ar_ggant, " & _
                        "ar_ggpost, " & _
                        "ar_gescon, " & _
                        "ar_flmod, " & _
                        "ar_codimba , " & _
                        "ar_misura1, " & _
                        "ar_misura2, " & _
                        "ar_misura3, " & _
                        "ar_gesubic, " & _
                        "ar_gesfasi, " & _
                        "ar_ultfase, " & _
                        "ar_volume, " & _
                        "ar_makebuy, " & _
                        "ar_sublotto, " & _
                        "ar_maxlotto, " & _
                        "ar_ggragg, " & _
                        "ar_ripriord, " & _
                        "ar_perragg, " & _
                        "ar_gestser, " & _
                        "ar_tipitemcp3, " & _
                        "ar_codtagl, " & _
                        "ar_anno, " & _
                        "ar_codstag, " & _
                        "ar_cartric, " & _
                        "ar_cartcanas, " & _
                        "ar_cartcanol, " & _
                        "ar_scosic)"

            ' This first piece covers ar_codditt through ar_reparto. ae_forn, ae_gruppo, ae_sotgru
            ' and ae_clascon are appended unquoted through NTSCStr, so they must hold numeric text
            ' for the statement to parse.
            strSQLsel &= " VALUES (" & _
                   CStrSQL(strDitta) & ", " & _
                   CStrSQL(strArticoCodArt) & ", " & _
                   "NULL, " & _
                   CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descr"))) & ", " & _
                   CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desint"))) & ", " & _
                   "NULL, " & _
                   CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_unmis"))) & ", " & _
                   "NULL, " & _
                   "0, " & _
                   CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_confez2"))) & ", " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_qtacon2"))) & ", " & _
                   NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_forn")) & ", " & _
                   "0, " & _
                   nCodIva & ", " & _
                   NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_gruppo")) & ", " & _
                   NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_sotgru")) & ", " & _
                   nControp & ", " & _
                   "0, " & _
                   "0, " & _
                   NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_clascon")) & ", " & _
                   "NULL, " & _
                   "0, " & _
                   "0, " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_minordin"))) & ", " & _
                   "0, " & _
                   strSostituito & ", " & _
                   nControa & ", " & _
                   "0,"

            ' This value is ar_stalist: 'N' when the catalogue status is D, S or V, and 'S' for
            ' any other status, including blank.
            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "D" Then
                strSQLsel &= " 'N',"
            ElseIf NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "S" Then
                strSQLsel &= " 'N',"
            ElseIf NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "V" Then
                strSQLsel &= " 'N',"
            Else
                strSQLsel &= " 'S',"
            End If

            ' ar_ultagg takes the catalogue's own update date rather than today's date, which is
            ' used by the other tables.
            strSQLsel &= " " & CDataSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_ultagg"))) & ","

            ' This piece runs from ar_contriva to ar_coddb. It holds fixed defaults, for example
            ' ar_flricmar 'R' and ar_gesvar/ar_prevar 'N', with family, customs code and gross and
            ' net weights taken from the catalogue.
            strSQLsel &= " NULL, 0 , NULL, 0, 0, " & _
                   CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_famprod"))) & ", 0, 0, 0, 'R', 0, " & _
                   "0, 0, 0, 0, 'N', 'N', " & _
                   "NULL, 0, " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codnomc"))) & ", " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_pesolor"))) & ", " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_pesonet"))) & ", NULL, 0, NULL,"

            ' This and the next two blocks fill ar_stainv, ar_consmrp and ar_stasche in that
            ' order. Each is 'N' only for status D.
            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "D" Then
                strSQLsel &= " 'N',"
            Else
                strSQLsel &= " 'S',"
            End If

            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "D" Then
                strSQLsel &= " 'N',"
            Else
                strSQLsel &= " 'S',"
            End If

            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "D" Then
                strSQLsel &= " 'N',"
            Else
                strSQLsel &= " 'S',"
            End If

            ' ar_geslotti: lots are always off for imported articles.
            strSQLsel &= " 'N',"

            ' ar_inesaur is 'S' only for status E, which is the only place that status is tested.
            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "E" Then
                strSQLsel &= " 'S',"
            Else
                strSQLsel &= " 'N',"
            End If

            ' This piece runs from ar_note to ar_verdb. ar_rrfence comes unquoted from the
            ' catalogue, ar_contros takes nContros and ar_codmarc takes the catalogue brand, while
            ' ar_codroot and the three variant columns stay NULL.
            strSQLsel &= " " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_note"))) & ", " & _
                   "' ', " & _
                   "'G', " & _
                   "'N', 0, " & _
                   " " & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_rrfence")) & ", " & _
                   strSostituisce & ", " & _
                   "'N', " & _
                   "NULL, NULL, NULL, NULL, " & _
                   "NULL, " & _
                   "0, " & _
                   nContros & ", " & _
                   "1, " & _
                   "'N', " & _
                   "'P', " & _
                   "0, " & _
                   "0, " & _
                   "0, " & _
                   "'N', " & _
                   "0, " & _
                   NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codmarc")) & ", " & _
                   "' ', " & _
                   "1, " & _
                   "0, " & _
                   "0, " & _
                   "1, " & _
                   "0,"

            ' ar_blocco is 'S' only for status V. A V row is therefore both blocked here and given
            ' ar_stalist 'N' above.
            If NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_status")) = "V" Then
                strSQLsel &= " 'S',"
            Else
                strSQLsel &= " 'N',"
            End If

            ' This piece runs from ar_um4 to ar_scosic. ar_gesfasi and ar_ultfase depend on
            ' bGestFaseDaCatalogo ('S' and nFaseDaCatalogo, or 'N' and 0), which keeps them
            ' consistent with the artfasi row and the price phase below. IIf returns Object, hence
            ' the NTSCStr wrapping.
            strSQLsel &= " NULL," & _
                   " 'P', 'P', 'P', NULL, NULL, NULL, 0, 0, 'N', NULL," & _
                   " 0, 0, 0, 0, 'N', " & _
                   NTSCStr(IIf(bGestFaseDaCatalogo, "'S'", "'N'")) & ", " & _
                   NTSCStr(IIf(bGestFaseDaCatalogo, NTSCStr(nFaseDaCatalogo), "0")) & ", " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_volume"))) & ", " & _
                   "' ', " & _
                   CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_sublotto"))) & ", " & _
                   "0, " & _
                   "1, " & _
                   "'N', " & _
                   "'G', " & _
                   "'N', " & _
                   "'R', " & _
                   "0, " & _
                   "0, " & _
                   "0, " & _
                   "NULL, " & _
                   "NULL, " & _
                   "NULL, " & _
                   "0"
            strSQLsel &= ")"

            ' artico is written before the dependent tables, which all refer to strArticoCodArt.
            Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)


            ' The phase row uses the same nFaseDaCatalogo written into ar_ultfase, today's short
            ' date and the current user's name. af_livmindb, af_rrfence and af_fcorrlt are set to
            ' 0 and af_makebuy to blank.
            If bGestFaseDaCatalogo Then
                strSQLsel = "INSERT INTO artfasi (codditt, af_codart, af_fase, af_descr, af_codlavo, af_ultagg, af_opnome, af_livmindb, af_rrfence, af_fcorrlt, af_makebuy) VALUES (" & _
                            CStrSQL(strDitta) & ", " & _
                            CStrSQL(strArticoCodArt) & ", " & _
                            nFaseDaCatalogo & ", " & _
                            CStrSQL(strDesFaseDaCatalogo) & ", " & _
                            nLavorazioneDaCatalogo & ", " & _
                            CDataSQL(Now.ToShortDateString) & ", " & _
                            CStrSQL(oApp.User.Nome) & ", 0, 0, 0, ' ')"
                Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
            End If

            ' The link from supplier (caf_conto = ae_forn) to the supplier code is added only when
            ' the untrimmed supplier code fits CodartMaxLen. In numerator modes a longer code just
            ' leaves this link out, instead of rejecting the article.
            If Len(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf"))) <= CodartMaxLen Then
                strSQLsel = "INSERT INTO codarfo (codditt, caf_conto, caf_codart, caf_codarfo, caf_desnote, caf_rrfence, caf_fcorrlt, caf_ultagg, caf_opnome, caf_percrip) VALUES (" & _
                            CStrSQL(strDitta) & ", " & _
                            NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_forn")) & ", " & _
                            CStrSQL(strArticoCodArt) & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf"))) & ", " & _
                            "NULL, 0, 0," & _
                            " " & CDataSQL(Now.ToShortDateString) & ","
                strSQLsel &= " NULL, 0 )"
                Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
            End If

            ' Each of the three description slots is written only when its description or internal
            ' description is non-blank, and ax_codvalu equals the slot number 1, 2 or 3.
            If Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl1"))) <> "" Or Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl1"))) <> "" Then
                'Inserimento del valore 1 (ax_codvalu = 1) perchè considerato principale!
                strSQLsel = "INSERT INTO artval (codditt, ax_codart, ax_codvalu, ax_descr, ax_desint, ax_ultagg, ax_note) VALUES (" & _
                            CStrSQL(strDitta) & ", " & _
                            CStrSQL(strArticoCodArt) & ", " & _
                            1 & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl1"))) & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl1"))) & ", " & _
                            CDataSQL(Now.ToShortDateString) & ", " & _
                            "NULL)"
                Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
            End If

            ' Second slot, ax_codvalu 2, under the same non-blank rule.
            If Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl2"))) <> "" Or Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl2"))) <> "" Then
                strSQLsel = "INSERT INTO artval (codditt, ax_codart, ax_codvalu, ax_descr, ax_desint, ax_ultagg, ax_note) VALUES (" & _
                            CStrSQL(strDitta) & ", " & _
                            CStrSQL(strArticoCodArt) & ", " & _
                            2 & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl2"))) & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl2"))) & ", " & _
                            CDataSQL(Now.ToShortDateString) & ", " & _
                            "NULL)"
                Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
            End If

            ' Third slot, ax_codvalu 3, under the same non-blank rule.
            If Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl3"))) <> "" Or Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl3"))) <> "" Then
                strSQLsel = "INSERT INTO artval (codditt, ax_codart, ax_codvalu, ax_descr, ax_desint, ax_ultagg, ax_note) VALUES (" & _
                            CStrSQL(strDitta) & ", " & _
                            CStrSQL(strArticoCodArt) & ", " & _
                            3 & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_descrl3"))) & ", " & _
                            CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_desintl3"))) & ", " & _
                            CDataSQL(Now.ToShortDateString) & ", " & _
                            "NULL)"
                Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
            End If

            'BARCODE UMP
            If Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeump"))) <> "" Then

                ' A barcode already present for the company aborts the whole import. The rollback
                ' then also undoes artico, the phase, supplier link and description rows already
                ' executed.
                strSQLsel = "SELECT bc_code " & _
                            "FROM barcode " & _
                            "WHERE bc_code = " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeump"))) & _
                            " AND codditt = " & CStrSQL(strDitta)
                dtsBarcode = OpenRecordset(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, "BARCODE", Nothing, Nothing)
                If dtsBarcode.Tables("BARCODE").Rows.Count > 0 Then
                    strError = oApp.Tr(Me, 0, "Codice barcode: |" & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeump")) & "| già presente per la ditta |" & strDitta & _
                                        vbCrLf & "|Generazione articolo non possibile!")
                    If IsInTrans Then AnnullaTrans()
                    cn.Close()
                    Return (False)
                Else
                    ' The base unit barcode records ae_unmis with quantity 1 and type 'E'. Insert
                    ' and update share today's date, and the time fields are 0.
                    strSQLsel = "INSERT INTO barcode " & _
                                "(codditt, " & _
                                "bc_codart, " & _
                                "bc_datins, " & _
                                "bc_code, " & _
                                "bc_unmis, " & _
                                "bc_quant, " & _
                                "bc_orins, " & _
                                "bc_datagg, " & _
                                "bc_oragg, " & _
                                "bc_tipo, " & _
                                "bc_tagl, " & _
                                "bc_fase) "
                    strSQLsel &= "VALUES (" & _
                                CStrSQL(strDitta) & ", " & _
                                CStrSQL(strArticoCodArt) & "," & _
                                " " & CDataSQL(Now.ToShortDateString) & "," & _
                                " " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeump"))) & ", " & _
                                CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_unmis"))) & ", " & _
                                "1, " & _
                                "0," & _
                                " " & CDataSQL(Now.ToShortDateString) & "," & _
                                " 0, " & _
                                "'E', " & _
                                "NULL, " & _
                                "0)"
                    Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
                End If

            End If

            'BARCODE CONF
            If Trim(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeconf"))) <> "" Then

                ' Same duplicate check for the package barcode, again scoped by company only.
                strSQLsel = "SELECT bc_code " & _
                            "FROM barcode " & _
                            "WHERE bc_code = " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeconf")))
                strSQLsel &= " AND codditt = " & CStrSQL(strDitta)
                dtsBarcode = OpenRecordset(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, "BARCODE", Nothing, Nothing)
                If dtsBarcode.Tables("BARCODE").Rows.Count > 0 Then
                    strError = oApp.Tr(Me, 0, "Codice barcode: |" & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeconf")) & "| già presente per la ditta |" & strDitta & _
                                    vbCrLf & "|Generazione articolo non possibile!")
                    If IsInTrans Then AnnullaTrans()
                    cn.Close()
                    Return (False)
                Else
                    ' Unlike the base unit barcode, this one records the package unit ae_confez2
                    ' and its quantity ae_qtacon2, for example 12 when the package holds 12 base
                    ' units.
                    strSQLsel = "INSERT INTO barcode " & _
                                "(codditt, " & _
                                "bc_codart, " & _
                                "bc_datins, " & _
                                "bc_code, " & _
                                "bc_unmis, " & _
                                "bc_quant, " & _
                                "bc_orins, " & _
                                "bc_datagg, " & _
                                "bc_oragg, " & _
                                "bc_tipo, " & _
                                "bc_tagl, " & _
                                "bc_fase) "
                    strSQLsel &= "VALUES (" & _
                                CStrSQL(strDitta) & ", " & _
                                CStrSQL(strArticoCodArt) & "," & _
                                " " & CDataSQL(Now.ToShortDateString) & "," & _
                                " " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codeconf"))) & ", " & _
                                CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_confez2"))) & ", " & _
                                CDblSQL(NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_qtacon2"))) & ", " & _
                                "0," & _
                                " " & CDataSQL(Now.ToShortDateString) & "," & _
                                " 0, " & _
                                "'E', " & _
                                "NULL, " & _
                                "0)"
                    Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)
                End If
            End If


            'INSERIMENTO PREZZO PUBBLICO
            If NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_prezzopu")) <> 0 Then
                ' A non-zero public price goes to price list nCodArtDaCatNListPubb, valid from
                ' ae_dataggpu, in unit ae_unmis. The phase is nFaseDaCatalogo when phases are
                ' managed and 0 otherwise, matching ar_ultfase.
                ScriviPrezzo(strDitta, strArticoCodArt, NTSCInt(IIf(bGestFaseDaCatalogo, NTSCStr(nFaseDaCatalogo), "0")), 0, " ", nCodArtDaCatNListPubb, 0, 0, _
                             NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_unmis")), 0, 0D, NTSCDate(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_dataggpu")), NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_prezzopu")), _
                             NTSCDate("31/12/2099"), 1D, 9999999999D, "", "N", True, cn)
            End If

            ' The second catalogue price, ae_prezzogr, goes the same way into list
            ' nCodArtDaCatNListIngr, valid from ae_datagggr. A zero price writes no entry.
            If NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_prezzogr")) <> 0 Then
                ScriviPrezzo(strDitta, strArticoCodArt, NTSCInt(IIf(bGestFaseDaCatalogo, NTSCStr(nFaseDaCatalogo), "0")), 0, " ", nCodArtDaCatNListIngr, 0, 0, _
                             NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_unmis")), 0, 0D, NTSCDate(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_datagggr")), NTSCDec(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_prezzogr")), _
                             NTSCDate("31/12/2099"), 1D, 9999999999D, "", "N", True, cn)
            End If

            ' Writing ae_codart marks the catalogue row as imported, which the check near the
            ' start relies on. The key is rebuilt from the row's own values, and because this is
            ' the last statement, a failure anywhere before leaves the row unmarked.
            strSQLsel = "UPDATE artest SET ae_codart = " & CStrSQL(strArticoCodArt) & ", " & _
                        "ae_ultagg = " & CDataOraSQL(Date.Now.ToString) & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ae_codartf = " & CStrSQL(NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codartf"))) & _
                        " AND ae_forn = " & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_forn")) & _
                        " AND ae_codmarc = " & NTSCStr(dtsTmpArtest.Tables("ARTEST").Rows(0)("ae_codmarc"))
            Execute(strSQLsel, CLE__APP.DBTIPO.DBAZIENDA, cn)

            ' The commit happens only after every insert and the artest update have run. On
            ' success strArticoCodArt holds the new code for the caller.
            ChiudiTrans()
            cn.Close()
            Return (True)

        Catch ex As Exception
            ' Any exception, including one raised inside ScriviPrezzo or the numerator calls,
            ' rolls back whatever ran on cn. The connection is closed if it was opened, and
            ' strSQLsel tells GestError which statement was being built or run last.
            If IsInTrans Then AnnullaTrans()
            If cn IsNot Nothing Then cn.Close()

            Throw New NTSException(GestError(ex, Me, strSQLsel, oApp.InfoError, "", False))

        End Try

    End Function

End Class
