' Reads manufacturing cycle rows and child size and colour variants from the database for one
' company, and forwards RiempiTTStMatr requests through a chain of overloads. Each lookup builds a
' single SQL string, runs it with OpenRecordset and turns any failure into an NTSException that
' carries the SQL text built so far. Shorter overloads fill in default values and call longer
' ones: TrattaDb_TrovaLav ends in TrattaDb_TrovaLavEx, and each RiempiTTStMatr passes its
' arguments to a wider form. The 31-argument RiempiTTStMatr first offers the call to a custom
' class through CheckInvokeCustomFunction and uses the built-in path only when that class does not
' handle it.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CLIENTE
Imports SytaVan.CLE__DOCU
Imports SytaVan.CLE__STAT
Imports SytaVan.CLN_SCONTO

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    '-------------------------------------------------------------------------------
    '   Creata il 27/06/02
    '   Ottiene il dataset che contiene il dettaglio dei cicli
    '-------------------------------------------------------------------------------
    Public Overridable Function TrattaDb_TrovaLav( _
                strDitta As String, _
                ByRef dttCicli As DataTable, _
                nTipoOp As Integer, _
                strTipoArtConf As String, _
                strCodart As String, _
                strCodRoot As String, _
                strGesvarPadr As String, _
                bNoFiltroDataVal As Boolean, _
                bUsaFiltroPadre As Boolean, _
                strTipoRoot As String, _
                dtDatValConv As Date, _
                lCodclie As Integer, _
                bUsaFiltroCommessa As Boolean, _
                lCommeca As Integer, _
                bGestFase As Boolean,
                nFase As Integer) As Boolean

        ' Passes False for bDbDoc. In the "K" branch of TrattaDb_TrovaLavEx, compchi.cch_codart is
        ' therefore compared with strCodRoot, not with a code built from the article code.
        Return TrattaDb_TrovaLavEx(strDitta,
                        dttCicli,
                        nTipoOp,
                        strTipoArtConf,
                        strCodart,
                        strCodRoot,
                        strGesvarPadr,
                        bNoFiltroDataVal,
                        bUsaFiltroPadre,
                        strTipoRoot,
                        dtDatValConv,
                        lCodclie,
                        bUsaFiltroCommessa,
                        lCommeca,
                        bGestFase,
                        nFase,
                        False)

    End Function

    '-------------------------------------------------------------------------------
    '   Creata il 27/06/02
    '   Ottiene il dataset che contiene il dettaglio dei cicli
    '-------------------------------------------------------------------------------
    Public Overridable Function TrattaDb_TrovaLavEx( _
                strDitta As String, _
                ByRef dttCicli As DataTable, _
                nTipoOp As Integer, _
                strTipoArtConf As String, _
                strCodart As String, _
                strCodRoot As String, _
                strGesvarPadr As String, _
                bNoFiltroDataVal As Boolean, _
                bUsaFiltroPadre As Boolean, _
                strTipoRoot As String, _
                dtDatValConv As Date, _
                lCodclie As Integer, _
                bUsaFiltroCommessa As Boolean, _
                lCommeca As Integer, _
                bGestFase As Boolean,
                nFase As Integer,
                Optional bDbDoc As Boolean = False) As Boolean

        ' Declared before the Try so that the Catch can hand the partly or fully built statement
        ' to GestError for the error report.
        Dim strSQL As String = ""

        Try

            ' tabcove is joined with a LEFT JOIN below, so a cycle row whose work centre has no
            ' tabcove match is still returned, with tb_concova null.
            strSQL = "SELECT cicli.*, tabcent.*, tabcove.tb_concova"

            ' With "K" the cycle rows are reached through ciclichi and compchi. The customer and
            ' commessa filters of the other branch are not added here, while the phase,
            ' validity-date and parent filters further down apply to both branches.
            If strGesvarPadr = "K" Then

                'si appoggia su una db della ditta
                If bDbDoc = True Then
                    ' The key code is built from the article code itself: the character eighth
                    ' from the end is replaced by strTipoArtConf. For example, ar_codart
                    ' "ABCDEFGHIJK" (length 11) gives Left 3 "ABC" + strTipoArtConf + Right 7
                    ' "EFGHIJK".
                    strSQL = strSQL & " FROM compchi INNER JOIN " _
                           & "((distbas INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " _
                           & "INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " _
                           & "LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove) " _
                           & "ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_riga = cicli.dd_riga) AND (ciclichi.ddc_coddb = cicli.dd_coddb)) " _
                           & "ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb) " _
                           & "ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_valchia = ciclichi.ddc_valchia) AND (compchi.cch_codchia = ciclichi.ddc_codchia) " _
                           & " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart) _
                           & " AND cch_codart = Left(artico.ar_codart, Len(artico.ar_codart) - 8) + " & CStrSQL(strTipoArtConf) & "  + Right(artico.ar_codart, 7)"
                Else
                    ' Here compchi.cch_codart must equal strCodRoot exactly, and strTipoArtConf is
                    ' not used.
                    strSQL = strSQL & " FROM compchi INNER JOIN " _
                           & "((distbas INNER JOIN artico ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb) " _
                           & "INNER JOIN (ciclichi INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent) " _
                           & "LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove) " _
                           & "ON (ciclichi.codditt = cicli.codditt) AND (ciclichi.ddc_riga = cicli.dd_riga) AND (ciclichi.ddc_coddb = cicli.dd_coddb)) " _
                           & "ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb) " _
                           & "ON (compchi.codditt = ciclichi.codditt) AND (compchi.cch_valchia = ciclichi.ddc_valchia) AND (compchi.cch_codchia = ciclichi.ddc_codchia) " _
                           & " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart) _
                           & " AND cch_codart = " & CStrSQL(strCodRoot)

                End If


            Else

                ' The article is linked to its bill through ar_coddb, and the cycle rows of that
                ' bill are taken. Each cycle row needs a matching tabcent work centre because of
                ' the INNER JOIN.
                strSQL = strSQL & " FROM (distbas INNER JOIN artico" _
                                    & " ON distbas.codditt = artico.codditt AND distbas.db_coddb = artico.ar_coddb)" _
                                    & " INNER JOIN ((cicli INNER JOIN tabcent ON cicli.codditt = tabcent.codditt AND cicli.dd_codcent = tabcent.tb_codcent)" _
                                    & " LEFT JOIN tabcove ON tabcent.codditt = tabcove.codditt AND tabcent.tb_ccodcontr = tabcove.tb_codcove)" _
                                    & " ON distbas.codditt = cicli.codditt AND distbas.db_coddb = cicli.dd_coddb" _
                                   & " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)

                ' A zero customer code keeps only generic cycle rows, those with dd_coclie = 0.
                If lCodclie = 0 Then
                    strSQL = strSQL & " AND dd_coclie = 0"
                Else
                    ' For a given customer, the query keeps that customer's rows plus those
                    ' generic rows whose phase has no row for the customer on the same article, so
                    ' customer rows replace generic ones phase by phase. Example: generic phases
                    ' 10, 20 and 30 with a customer row for phase 20 return generic 10, customer
                    ' 20 and generic 30.
                    strSQL = strSQL & " AND (( dd_coclie = " & lCodclie _
                                    & ") OR ( dd_coclie = 0 AND dd_fase NOT IN (SELECT T1.dd_fase" _
                                    & " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb)" _
                                    & " INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" _
                                    & " WHERE T3.codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)
                    ' The validity window is also applied inside the subquery. A customer row that
                    ' is out of date at dtDatValConv then does not hide the generic row for that
                    ' phase.
                    If Not bNoFiltroDataVal Then
                        strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv)
                    End If
                    ' Closes the subquery, the NOT IN, the OR group and the outer parenthesis
                    ' opened for the customer condition.
                    strSQL = strSQL _
                        & " AND T1.dd_coclie = " & lCodclie & ")))"
                End If

                ' The commessa filter is applied only on request. It follows the same pattern as
                ' the customer filter and is added to it with AND.
                If bUsaFiltroCommessa Then
                    If lCommeca = 0 Then
                        ' A zero commessa keeps only rows not tied to any commessa.
                        strSQL = strSQL & " AND dd_commeca = 0"

                    Else
                        ' Rows for this commessa replace generic (commessa 0) rows phase by phase,
                        ' like the customer override above. The subquery here checks only the
                        ' commessa and does not check the customer.
                        strSQL = strSQL & " AND (( dd_commeca = " & lCommeca _
                                        & ") OR ( dd_commeca = 0 AND dd_fase NOT IN (SELECT T1.dd_fase" _
                                        & " FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb)" _
                                        & " INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb" _
                                        & " WHERE T3.codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)
                        ' Keeps out-of-date commessa rows from hiding generic phases, as in the
                        ' customer subquery.
                        If Not bNoFiltroDataVal Then
                            strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv)
                        End If
                        strSQL = strSQL _
                            & " AND T1.dd_commeca = " & lCommeca & ")))"
                    End If
                End If

            End If

            ' Limits the result to one phase when phase handling is on. Both branches get this
            ' filter because it is added after the If.
            If bGestFase Then strSQL = strSQL & " AND cicli.dd_fase = " & nFase

            ' Validity is inclusive at both ends: a row is kept when dd_dtinval <= date <=
            ' dd_dtfival. Setting bNoFiltroDataVal drops this test here and in both subqueries.
            If Not bNoFiltroDataVal Then
                strSQL = strSQL & " AND dd_dtinval <=" & CDataSQL(dtDatValConv) & " AND dd_dtfival >=" & CDataSQL(dtDatValConv)
            End If

            If bUsaFiltroPadre Then
                ' Even when bUsaFiltroPadre is set, the parent-pattern filter is added only for a
                ' root type of " " or "O".
                If strTipoRoot = " " Or strTipoRoot = "O" Then
                    If oapp.Db.SQLUnicode Then
                        ' The article code and the root code are literals on the left of LIKE,
                        ' matched against the stored patterns dd_filtart and dd_filtart2. Each
                        ' code is padded with spaces, or cut, to exactly CodartMaxLen characters
                        ' so that patterns stored at that full width can match. With CodartMaxLen
                        ' 10, "AB" becomes "AB" plus 8 spaces. The cast gives the literal an
                        ' nvarchar type on Unicode databases.
                        strSQL = strSQL & " AND cast(" & CStrSQL(Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " as nvarchar(" & CodartMaxLen & ")) like dd_filtart"
                        strSQL = strSQL & " AND cast(" & CStrSQL(Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " as nvarchar(" & CodartMaxLen & ")) like dd_filtart2"
                    Else
                        ' Same padded comparison as above, without the nvarchar cast, for
                        ' non-Unicode databases.
                        strSQL = strSQL & " AND " & CStrSQL(Left(strCodart & "".PadRight(CodartMaxLen), CodartMaxLen)) & " like dd_filtart"
                        strSQL = strSQL & " AND " & CStrSQL(Left(strCodRoot & "".PadRight(CodartMaxLen), CodartMaxLen)) & " like dd_filtart2"
                    End If
                End If
            End If

            ' Phases are in ascending order only when nTipoOp is 3; any other value returns them
            ' in descending phase order.
            If nTipoOp = 3 Then
                strSQL = strSQL & " ORDER BY dd_fase"
            Else
                strSQL = strSQL & " ORDER BY dd_fase DESC"
            End If

            ' The caller's table is replaced through ByRef. The method returns True whenever the
            ' query runs, even if no rows come back.
            dttCicli = OpenRecordset(strSQL)

            Return True


        Catch ex As Exception
            ' Failures are never returned as False; they surface as NTSException with the SQL
            ' attached.
            Throw New NTSException(GestError(ex, Me, strSQL, oapp.InfoError))
        End Try

    End Function


    '-------------------------------------------------------------------------------
    ' 20110309
    ' Torna la variantecolore di quello che viene piazzato sotto la riga padre
    '-------------------------------------------------------------------------------
    Public Overridable Function TrattaDbDoc_GetVarianteColorefiglio( _
                strDitta As String, _
                strCodDb As String, _
                lRiga As Integer, _
                strColorePadr As String) As String

        ' Converts the row number to text and reuses the string overload, which turns it back into
        ' a numeric SQL literal with CDblSQL.
        Return TrattaDb_GetVarianteColorefiglio(strDitta, strCodDb, lRiga.ToString, strColorePadr)

    End Function
    '-------------------------------------------------------------------------------
    ' 20110309
    ' Torna la variantecolore di quello che viene piazzato sotto la riga padre
    '-------------------------------------------------------------------------------
    Public Overridable Function TrattaDb_GetVarianteColorefiglio( _
                strDitta As String, _
                strCodDb As String, _
                strRiga As String, _
                strColorePadr As String) As String

        Dim dttMovdistc As New DataTable
        Dim strSQL As String = ""

        Try

            ' The default result is an empty string, returned when no mapping row exists for this
            ' parent colour variant.
            TrattaDb_GetVarianteColorefiglio = ""
            ' Looks up which child colour variant goes with the parent's colour variant, for one
            ' bill row. The row arrives as text and is written as a numeric literal through
            ' CDblSQL.
            strSQL = " SELECT mdc_tccodvarf" _
                   & " FROM movdistc" _
                   & " WHERE codditt = " & CStrSQL(strDitta) & " AND mdc_coddb = " & CStrSQL(strCodDb) & " AND mdc_riga = " & CDblSQL(strRiga) & " AND mdc_tccodvarp = " & CStrSQL(strColorePadr)
            dttMovdistc = OpenRecordset(strSQL)
            ' If several rows match, only the first is used.
            If dttMovdistc.Rows.Count > 0 Then TrattaDb_GetVarianteColorefiglio = NTSCStr(dttMovdistc.Rows(0).Item("mdc_tccodvarf"))

        Catch ex As Exception

            ' The SQL text goes into the error so the failing lookup can be traced.
            Throw New NTSException(GestError(ex, Me, strSQL, oapp.InfoError))
        Finally
            ' The table is cleared in Finally. The result has already been copied out as a string.
            dttMovdistc.Clear()
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' 20080602
    ' Torna la Variantetaglia di quello che viene piazzato sotto la riga padre
    '-------------------------------------------------------------------------------
    Public Overridable Function TrattaDb_GetVarianteTagliafiglio( _
                strDitta As String, _
                strCodDb As String, _
                strRiga As String, _
                nIndTagliaPadr As Integer) As String

        Dim dttMovdistt As New DataTable
        Dim strSQL As String = ""

        Try

            ' Empty string when no child size variant is mapped to this parent size index.
            TrattaDb_GetVarianteTagliafiglio = ""
            ' Same lookup as the colour variant, but in movdistt and keyed by the parent's size
            ' index rather than a variant code.
            strSQL = " SELECT mdt_tccodvarf" _
                   & " FROM movdistt" _
                   & " WHERE codditt = " & CStrSQL(strDitta) & " AND mdt_coddb = " & CStrSQL(strCodDb) & " AND mdt_riga = " & CDblSQL(strRiga) & " AND mdt_tcindtaglp = " & nIndTagliaPadr
            dttMovdistt = OpenRecordset(strSQL)
            ' Only the first matching row is read.
            If dttMovdistt.Rows.Count > 0 Then TrattaDb_GetVarianteTagliafiglio = NTSCStr(dttMovdistt.Rows(0).Item("mdt_tccodvarf"))

        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, strSQL, oapp.InfoError))
        Finally
            dttMovdistt.Clear()
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' 20080602
    ' Torna la Tagli e Indice di quello che viene piazzato sotto la riga padre
    '-------------------------------------------------------------------------------
    Public Overridable Sub TrattaDb_GetTagliafiglio( _
                strDitta As String, _
                strCodDb As String, _
                strRiga As String, _
                nIndTagliaPadr As Integer, _
                ByRef strTagliaFigl As String, _
                ByRef nIndTagliaFigl As Integer)

        Dim dttMovdistt As New DataTable
        Dim strSQL As String = ""

        Try

            ' The outputs are reset before the query, so a caller that gets no match sees "" and
            ' 0, not values left from an earlier call.
            strTagliaFigl = ""
            nIndTagliaFigl = 0

            ' Reads the child size and its index together from the same movdistt row that
            ' TrattaDb_GetVarianteTagliafiglio uses.
            strSQL = " SELECT mdt_tctagliaf, mdt_tcindtaglf" _
                   & " FROM movdistt" _
                   & " WHERE codditt = " & CStrSQL(strDitta) & " AND mdt_coddb = " & CStrSQL(strCodDb) & " AND mdt_riga = " & CDblSQL(strRiga) & " AND mdt_tcindtaglp = " & nIndTagliaPadr

            dttMovdistt = OpenRecordset(strSQL)
            ' Both outputs come from the first matching row only.
            If dttMovdistt.Rows.Count > 0 Then
                strTagliaFigl = NTSCStr(dttMovdistt.Rows(0).Item("mdt_tctagliaf"))
                nIndTagliaFigl = NTSCInt(dttMovdistt.Rows(0).Item("mdt_tcindtaglf"))
            End If

        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, strSQL, oapp.InfoError))
        Finally
            dttMovdistt.Clear()
        End Try

    End Sub

    '-------------------------------------------------------------------------------
    '   Creata il 22/07/03
    '   29/7/2009 aggiunte le prime 5 stringhe di classificazione, solo se vale qualcosa
    '-------------------------------------------------------------------------------
    Public Overridable Function RiempiTTStMatr( _
                strDitta As String, _
                strSTMTTStMatr As String, _
                lSTMIITTStMatr As Integer, _
                strSTMDaMatr As String, _
                strSTMAMatr As String, _
                strSTMDatIni As String, _
                strSTMDatFin As String, _
                nSTMDaMagaz As Integer, _
                nSTMAMagaz As Integer, _
                strSTMDaCodart As String, _
                strSTMACodart As String, _
                nSTMDaFase As Integer, _
                nSTMAFase As Integer, _
                lSTMDaConto As Integer, _
                lSTMAConto As Integer, _
                strSTMTipork As String, _
                strSTMSerie As String, _
                nSTMCausale As Integer, _
                nSTMGruppo As Integer, _
                nSTMSotGru As Integer, _
                nSTMCodmarcini As Integer, _
                nSTMCodmarcfin As Integer, _
                strSTMCodcfam As String, _
                nSTMQualeMatr As Integer, _
                ByRef strError As String, _
                strQuery As String) As Boolean


        Try

            ' Delegates to the overload with five classification levels, passing an empty string
            ' for each level.
            RiempiTTStMatr = RiempiTTStMatr(strDitta, _
                            strSTMTTStMatr, _
                            lSTMIITTStMatr, _
                            strSTMDaMatr, _
                            strSTMAMatr, _
                            strSTMDatIni, _
                            strSTMDatFin, _
                            nSTMDaMagaz, _
                            nSTMAMagaz, _
                            strSTMDaCodart, _
                            strSTMACodart, _
                            nSTMDaFase, _
                            nSTMAFase, _
                            lSTMDaConto, _
                            lSTMAConto, _
                            strSTMTipork, _
                            strSTMSerie, _
                            nSTMCausale, _
                            nSTMGruppo, _
                            nSTMSotGru, _
                            nSTMCodmarcini, _
                            nSTMCodmarcfin, _
                            strSTMCodcfam, _
                            nSTMQualeMatr, _
                            strError, _
                            strQuery, _
                            "",
                            "",
                            "",
                            "",
                            "")

        Catch ex As Exception
            ' The exception is logged through GestError and not rethrown. The function then
            ' returns its default False because no result was assigned.
            Dim strErr As String = GestError(ex, Me, "", oapp.InfoError, oapp.ErrorLogFile, True)
        End Try

    End Function


    '-------------------------------------------------------------------------------
    '   Creata il 22/07/03
    '   29/7/2009 aggiunte le prime 5 stringhe di classificazione, solo se vale qualcosa
    '-------------------------------------------------------------------------------
    Public Overridable Function RiempiTTStMatr( _
                strDitta As String, _
                strSTMTTStMatr As String, _
                lSTMIITTStMatr As Integer, _
                strSTMDaMatr As String, _
                strSTMAMatr As String, _
                strSTMDatIni As String, _
                strSTMDatFin As String, _
                nSTMDaMagaz As Integer, _
                nSTMAMagaz As Integer, _
                strSTMDaCodart As String, _
                strSTMACodart As String, _
                nSTMDaFase As Integer, _
                nSTMAFase As Integer, _
                lSTMDaConto As Integer, _
                lSTMAConto As Integer, _
                strSTMTipork As String, _
                strSTMSerie As String, _
                nSTMCausale As Integer, _
                nSTMGruppo As Integer, _
                nSTMSotGru As Integer, _
                nSTMCodmarcini As Integer, _
                nSTMCodmarcfin As Integer, _
                strSTMCodcfam As String, _
                nSTMQualeMatr As Integer, _
                ByRef strError As String, _
                strQuery As String, _
                strClassificazioneLivello1 As String, _
                strClassificazioneLivello2 As String, _
                strClassificazioneLivello3 As String, _
                strClassificazioneLivello4 As String, _
                strClassificazioneLivello5 As String) As Boolean


        Try
            Dim ret As Object = Nothing


            ' The order must follow the parameter list exactly. CheckInvokeCustomFunction passes
            ' these values positionally, and strError is read back from index 24 afterwards.
            Dim args As New ArrayList(New Object() _
                            {strDitta, _
                            strSTMTTStMatr, _
                            lSTMIITTStMatr, _
                            strSTMDaMatr, _
                            strSTMAMatr, _
                            strSTMDatIni, _
                            strSTMDatFin, _
                            nSTMDaMagaz, _
                            nSTMAMagaz, _
                            strSTMDaCodart, _
                            strSTMACodart, _
                            nSTMDaFase, _
                            nSTMAFase, _
                            lSTMDaConto, _
                            lSTMAConto, _
                            strSTMTipork, _
                            strSTMSerie, _
                            nSTMCausale, _
                            nSTMGruppo, _
                            nSTMSotGru, _
                            nSTMCodmarcini, _
                            nSTMCodmarcfin, _
                            strSTMCodcfam, _
                            nSTMQualeMatr, _
                            strError, _
                            strQuery, _
                            strClassificazioneLivello1, _
                            strClassificazioneLivello2, _
                            strClassificazioneLivello3, _
                            strClassificazioneLivello4, _
                            strClassificazioneLivello5})


            ' If a custom class handles the call, its return value and its changes to args are
            ' used and the built-in path is skipped.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, MethodBase.GetCurrentMethod, args, ret) Then

                ' ByRef is not carried through the ArrayList, so strError has to be copied back
                ' from its slot (index 24) after the custom call.
                strError = NTSCStr(args(24))
                ' ret is an Object assigned to a Boolean result, which relies on Option Strict Off
                ' for the implicit conversion.
                RiempiTTStMatr = ret

            Else


                ' With no custom handler, the call goes on to the overload that takes four more
                ' trailing values, passed as "", 0, "" and 0.
                RiempiTTStMatr = RiempiTTStMatr(strDitta, _
                                strSTMTTStMatr, _
                                lSTMIITTStMatr, _
                                strSTMDaMatr, _
                                strSTMAMatr, _
                                strSTMDatIni, _
                                strSTMDatFin, _
                                nSTMDaMagaz, _
                                nSTMAMagaz, _
                                strSTMDaCodart, _
                                strSTMACodart, _
                                nSTMDaFase, _
                                nSTMAFase, _
                                lSTMDaConto, _
                                lSTMAConto, _
                                strSTMTipork, _
                                strSTMSerie, _
                                nSTMCausale, _
                                nSTMGruppo, _
                                nSTMSotGru, _
                                nSTMCodmarcini, _
                                nSTMCodmarcfin, _
                                strSTMCodcfam, _
                                nSTMQualeMatr, _
                                strError, _
                                strQuery, _
                                strClassificazioneLivello1, _
                                strClassificazioneLivello2, _
                                strClassificazioneLivello3, _
                                strClassificazioneLivello4, _
                                strClassificazioneLivello5, _
                                "",
                                0,
                                "",
                                0)

            End If

        Catch ex As Exception
            ' As in the shorter overload, the error is logged and swallowed, and False is returned
            ' when no result was set.
            Dim strErr As String = GestError(ex, Me, "", oapp.InfoError, oapp.ErrorLogFile, True)
        End Try

    End Function

End Class
