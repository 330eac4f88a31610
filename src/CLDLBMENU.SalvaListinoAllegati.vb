' Reads and writes business tables by building SQL text and running it through the inherited
' OpenRecordset and Execute helpers. One method reads the scaden rows of a distinta that share a
' given row's bank coordinates. Another keeps the listini price timeline ordered: when it adds a
' price starting on a date, it ends the earlier period the day before and limits the new row to
' the day before the next later start. A third reads an organig entry with its tabcont
' descriptions, and a fourth takes the next "OO" progressive and stores an allole row. Every
' method declares strSQL outside its Try, so a failure is rethrown as NTSException carrying the
' statement that was being built or run.
Imports System.Data.Common
Imports System.Reflection
Imports SytaVan.CLN__STD

Partial Public Class CLDLBMENU
    Inherits CLD__BASE


    ''' <summary>
    ''' Selects the scaden rows of distinta nAnndist/nNumdist that have sc_fldis = 'S' and the given
    ''' sc_integr. Each row must also match dtrT on payment type and on every bank field (conto,
    ''' abi, cab, banc1, banc2, numcc, coddest, cin, prefiban, swift). dtrT is only read, so it must
    ''' carry all those columns, and sc_datsca as well when bFiltraDatSca is set.
    ''' </summary>
    Public Overridable Function GetAbiBonifSepaRiferim(ByVal strDitta As String, ByVal bFiltraDatSca As Boolean, _
                                        ByVal nAnndist As Integer, ByVal nNumdist As Integer, ByVal strPnint As String, _
                                        ByRef dtrT As DataRow, ByRef dttOut As DataTable) As Boolean
        ' Declared before the Try so the catch block can hand the partial or failing query text to
        ' GestError.
        Dim strSQL As String = ""
        Try

            ' SE LA SCADENZA NON SI TROVA, CERCO LA RIFERIMENTO...
            strSQL = "SELECT sc_numdoc, sc_alfdoc, sc_numpar, sc_alfpar, sc_datdoc " & _
                     " FROM scaden " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & " AND sc_fldis = 'S' AND sc_integr = " & CStrSQL(strPnint) & _
                     " And sc_tippaga = " & CStrSQL(dtrT.Item("sc_tippaga")) & _
                     " AND sc_anndist = " & nAnndist.ToString & " AND sc_numdist = " & nNumdist.ToString & _
                     " AND sc_conto = " & NTSCStr(dtrT.Item("sc_conto")) & _
                     " AND sc_abi = " & NTSCStr(dtrT.Item("sc_abi")) & _
                     " AND sc_cab = " & NTSCStr(dtrT.Item("sc_cab")) & _
                     " AND sc_banc1 = " & CStrSQL(dtrT.Item("sc_banc1")) & _
                     " AND sc_banc2 = " & CStrSQL(dtrT.Item("sc_banc2")) & _
                     " AND sc_numcc = " & CStrSQL(dtrT.Item("sc_numcc")) & _
                     " AND sc_coddest = " & NTSCStr(dtrT.Item("sc_coddest")) & _
                     " AND sc_cin = " & CStrSQL(dtrT.Item("sc_cin")) & _
                     " AND sc_prefiban = " & CStrSQL(dtrT.Item("sc_prefiban")) & _
                     " AND sc_swift = " & CStrSQL(dtrT.Item("sc_swift"))

            ' When False, no due-date filter is added, and rows with any sc_datsca in the distinta
            ' match.
            If bFiltraDatSca Then
                strSQL &= " AND sc_datsca = " & CDataSQL(NTSCDate(dtrT.Item("sc_datsca")))
            End If

            ' dttOut is replaced by a new table. An empty result is not an error, and the method
            ' still returns True.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch Ex As Exception

            ' Every failure, including a missing column in dtrT, surfaces as NTSException and
            ' never as False.
            Throw New NTSException(GestError(Ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' This overload has no destination argument. It forwards lCoddest = 0, so rows it saves or
    ''' finds always have lc_coddest = 0.
    ''' </summary>
    Public Overridable Function SalvaListino(ByVal strDitta As String, ByVal strCodart As String, _
                ByVal nFase As Integer, ByVal strUnmis As String, ByVal strTipoListino As String, _
                ByVal nListino As Integer, ByVal lConto As Integer, ByVal strDatIni As String, _
                ByVal nCodlavo As Integer, ByVal nCodvalu As Integer, ByVal nCodtpro As Integer, _
                ByVal dPerqta As Decimal, ByVal dPrezzo As Decimal, _
                Optional ByRef dbConn As DbConnection = Nothing) As Boolean
        Try
            Return SalvaListino(strDitta, strCodart, nFase, strUnmis, strTipoListino, nListino, lConto, strDatIni, _
                            nCodlavo, nCodvalu, nCodtpro, dPerqta, dPrezzo, 0, dbConn)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Sets a base-quantity price (lc_daquant = 0) for one listini key, effective from strDatIni.
    ''' The key is ditta, article, fase, codlavo, conto, coddest, tipo, valuta, codtpro, listino and
    ''' unit. The method returns True unless a custom override answers first, and it raises
    ''' NTSException on any error. All statements use dbConn when given, so a caller can run them
    ''' inside its own transaction.
    ''' </summary>
    Public Overridable Function SalvaListino(ByVal strDitta As String, ByVal strCodart As String, _
                ByVal nFase As Integer, ByVal strUnmis As String, ByVal strTipoListino As String, _
                ByVal nListino As Integer, ByVal lConto As Integer, ByVal strDatIni As String, _
                ByVal nCodlavo As Integer, ByVal nCodvalu As Integer, ByVal nCodtpro As Integer, _
                ByVal dPerqta As Decimal, ByVal dPrezzo As Decimal, ByVal lCoddest As Integer, Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        Dim strSQL As String = ""
        Dim dttRigheListino As New DataTable
        Dim dttRigheListinoNext As New DataTable
        ' Open-ended expiry, used for a new row when no later row exists for the same key.
        Dim strDatScad As String = IntSetDate("31/12/2099")
        Dim datAppScad As Date

        Try
            Dim Args As New ArrayList((New Object() {strDitta, strCodart, nFase, strUnmis, strTipoListino, _
                        nListino, lConto, strDatIni, nCodlavo, nCodvalu, nCodtpro, _
                        dPerqta, dPrezzo, lCoddest, dbConn}))
            Dim objRet As Object = Nothing
            ' If a custom class handles this method, its return value is used and none of the
            ' logic below runs.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, Args, objRet) Then
                Return CBool(objRet)
            End If

            ' An empty type is turned into a single space before any query, so lookups and inserts
            ' compare the same stored value.
            If strTipoListino = "" Then strTipoListino = " "

            ' Finds the row valid on strDatIni, meaning lc_datagg <= strDatIni <= lc_datscad. When
            ' more than one row matches, the latest lc_datagg wins. This read goes through
            ' busvw_listini, while every write goes to the listini table.
            strSQL = "SELECT TOP 1 * FROM busvw_listini " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND lc_codart = " & CStrSQL(strCodart) & _
                     " AND lc_fase = " & nFase.ToString & _
                     " AND lc_codlavo = " & nCodlavo.ToString & _
                     " AND lc_conto = " & lConto.ToString & _
                     " AND lc_coddest = " & lCoddest.ToString & _
                     " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                     " AND lc_codvalu = " & nCodvalu.ToString & _
                     " AND lc_codtpro = " & nCodtpro.ToString & _
                     " AND lc_listino = " & nListino.ToString & _
                     " AND lc_datagg <= " & CDataSQL(strDatIni) & _
                     " AND lc_datscad >= " & CDataSQL(strDatIni) & _
                     " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis) & _
                     " ORDER BY lc_codart, lc_fase, lc_codlavo, lc_conto, lc_codvalu, lc_codtpro, lc_listino, lc_datagg DESC, lc_daquant"

            dttRigheListino = OpenRecordset(strSQL, , dbConn)

            ' No period covers strDatIni: the key has no rows, or the date falls before the first
            ' row or in a gap between rows.
            If dttRigheListino.Rows.Count = 0 Then


                ' Looks for the earliest row starting after strDatIni. The new row will end the
                ' day before that row starts: for example, strDatIni 01/03 with a next start of
                ' 01/06 gives strDatScad 31/05.
                strSQL = "SELECT TOP 1 lc_datagg FROM listini " & _
                         "WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND lc_codart = " & CStrSQL(strCodart) & _
                         " AND lc_fase = " & nFase.ToString & _
                         " AND lc_codlavo = " & nCodlavo.ToString & _
                         " AND lc_conto = " & lConto.ToString & _
                         " AND lc_coddest = " & lCoddest.ToString & _
                         " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                         " AND lc_codvalu = " & nCodvalu.ToString & _
                         " AND lc_codtpro = " & nCodtpro.ToString & _
                         " AND lc_listino = " & nListino.ToString & _
                         " AND lc_datagg > " & CDataSQL(strDatIni) & _
                         " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis) & _
                         " ORDER BY lc_datagg ASC"

                dttRigheListinoNext = OpenRecordset(strSQL, , dbConn)

                If dttRigheListinoNext.Rows.Count > 0 Then
                    datAppScad = NTSCDate(dttRigheListinoNext.Rows(0).Item("lc_datagg"))
                    ' If no later row is found, strDatScad keeps the 31/12/2099 default.
                    strDatScad = datAppScad.AddDays(-1).ToShortDateString()
                End If

                dttRigheListinoNext.Clear()

                'Non esiste inserisco una nuova riga con prezzo da riferimento
                strSQL = "INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_codvalu, " & _
                        "lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad, " & _
                        "lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto, lc_fase, lc_coddest ) VALUES (" & _
                         CStrSQL(strDitta) & ", " & _
                         CStrSQL(strCodart) & ", " & _
                         nCodlavo.ToString() & ", " & _
                         lConto.ToString() & ", " & _
                         nCodvalu.ToString() & ", " & _
                         nCodtpro.ToString() & ", " & _
                         nListino.ToString & ", " & _
                         CDataSQL(strDatIni) & "," & _
                         CStrSQL(strTipoListino) & ", " & _
                         CDblSQL(dPrezzo) & ", " & _
                         CDataSQL(strDatScad) & ", " & _
                         "0, 9999999999, " & _
                         CDblSQL(dPerqta) & ", " & _
                         CStrSQL(strUnmis) & ", " & _
                         "NULL, 'N', " & nFase.ToString & ", " & lCoddest & ")"

                ' Inserts the new period with quantity band 0 to 9999999999, lc_note NULL and
                ' lc_netto 'N'.
                Execute(strSQL, , dbConn)

                'Devo aggiornare eventualmente la data di scadenza delle righe listino precedenti

                strSQL = "UPDATE listini SET lc_datscad = " & CDataSQL(NTSCDate(strDatIni).AddDays(-1)) & _
                         " WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND lc_codart = " & CStrSQL(strCodart) & _
                         " AND lc_fase = " & nFase.ToString & _
                         " AND lc_codlavo = " & nCodlavo.ToString & _
                         " AND lc_conto = " & lConto.ToString & _
                         " AND lc_coddest = " & lCoddest.ToString & _
                         " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                         " AND lc_codvalu = " & nCodvalu.ToString & _
                         " AND lc_codtpro = " & nCodtpro.ToString & _
                         " AND lc_listino = " & nListino.ToString & _
                         " AND lc_datagg < " & CDataSQL(strDatIni) & _
                         " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis)

                ' Sets the expiry of every earlier row of the key (lc_datagg < strDatIni) to the
                ' day before strDatIni. For example, 01/03 gives the last day of February. This
                ' applies to all earlier rows, not just the most recent one.
                Execute(strSQL, , dbConn)


            Else

                ' A period covering strDatIni exists. If it starts exactly on strDatIni, only its
                ' price is overwritten, and its dates and lc_perqta stay as they are.
                If NTSCDate(dttRigheListino.Rows(0).Item("lc_datagg")) = NTSCDate(strDatIni) Then

                    'la data esiste gia', aggiorno il prezzo
                    strSQL = "UPDATE listini SET lc_prezzo = " & CDblSQL(dPrezzo) & _
                         " WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND lc_codart = " & CStrSQL(strCodart) & _
                         " AND lc_fase = " & nFase.ToString & _
                         " AND lc_codlavo = " & nCodlavo.ToString & _
                         " AND lc_conto = " & lConto.ToString & _
                         " AND lc_coddest = " & lCoddest.ToString & _
                         " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                         " AND lc_codvalu = " & nCodvalu.ToString & _
                         " AND lc_codtpro = " & nCodtpro.ToString & _
                         " AND lc_listino = " & nListino.ToString & _
                         " AND lc_datagg = " & CDataSQL(NTSCDate(dttRigheListino.Rows(0).Item("lc_datagg"))) & _
                         " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis)

                    ' Matches on the found row's own lc_datagg, which equals strDatIni here, so
                    ' only that period changes.
                    Execute(strSQL, , dbConn)

                Else
                    ' In this branch strDatIni falls inside the found period but after its start,
                    ' so that period is split in two.
                    strSQL = "SELECT TOP 1 lc_datagg FROM listini " & _
                         "WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND lc_codart = " & CStrSQL(strCodart) & _
                         " AND lc_fase = " & nFase.ToString & _
                         " AND lc_codlavo = " & nCodlavo.ToString & _
                         " AND lc_conto = " & lConto.ToString & _
                         " AND lc_coddest = " & lCoddest.ToString & _
                         " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                         " AND lc_codvalu = " & nCodvalu.ToString & _
                         " AND lc_codtpro = " & nCodtpro.ToString & _
                         " AND lc_listino = " & nListino.ToString & _
                         " AND lc_datagg > " & CDataSQL(NTSCDate(dttRigheListino.Rows(0).Item("lc_datagg"))) & _
                         " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis) & _
                         " ORDER BY lc_datagg ASC"
                    dttRigheListinoNext = OpenRecordset(strSQL, , dbConn)

                    If dttRigheListinoNext.Rows.Count > 0 Then
                        datAppScad = NTSCDate(dttRigheListinoNext.Rows(0).Item("lc_datagg"))
                        strDatScad = datAppScad.AddDays(-1).ToShortDateString()
                    End If

                    dttRigheListinoNext.Clear()

                    ' Shortens the found period to end the day before strDatIni. For example, a
                    ' period 01/01–31/12 split at 01/07 becomes 01/01–30/06.
                    strSQL = "UPDATE listini SET lc_datscad = " & CDataSQL(NTSCDate(strDatIni).AddDays(-1)) & _
                                 " WHERE codditt = " & CStrSQL(strDitta) & _
                                 " AND lc_codart = " & CStrSQL(strCodart) & _
                                 " AND lc_fase = " & nFase.ToString & _
                                 " AND lc_codlavo = " & nCodlavo.ToString & _
                                 " AND lc_conto = " & lConto.ToString & _
                                 " AND lc_coddest = " & lCoddest.ToString & _
                                 " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                                 " AND lc_codvalu = " & nCodvalu.ToString & _
                                 " AND lc_codtpro = " & nCodtpro.ToString & _
                                 " AND lc_listino = " & nListino.ToString & _
                                 " AND lc_datagg = " & CDataSQL(NTSCDate(dttRigheListino.Rows(0).Item("lc_datagg"))) & _
                                 " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis)

                    Execute(strSQL, , dbConn)


                    ' Resets the default before the next lookup, so the expiry below depends only
                    ' on that lookup.
                    strDatScad = IntSetDate("31/12/2099")

                    ' Takes the earliest row starting after the found period's start. Its start,
                    ' minus one day, becomes the new row's expiry; with no such row the expiry
                    ' stays 31/12/2099.
                    strSQL = "SELECT TOP 1 lc_datagg FROM listini " & _
                         "WHERE codditt = " & CStrSQL(strDitta) & _
                          " AND lc_codart = " & CStrSQL(strCodart) & _
                         " AND lc_fase = " & nFase.ToString & _
                         " AND lc_codlavo = " & nCodlavo.ToString & _
                          " AND lc_conto = " & lConto.ToString & _
                         " AND lc_coddest = " & lCoddest.ToString & _
                         " AND lc_tipo = " & CStrSQL(strTipoListino) & _
                         " AND lc_codvalu = " & nCodvalu.ToString & _
                         " AND lc_codtpro = " & nCodtpro.ToString & _
                         " AND lc_listino = " & nListino.ToString & _
                         " AND lc_datagg > " & CDataSQL(NTSCDate(dttRigheListino.Rows(0).Item("lc_datagg"))) & _
                         " AND lc_daquant = 0 AND lc_unmis = " & CStrSQL(strUnmis) & _
                          " ORDER BY lc_datagg ASC"

                    dttRigheListinoNext = OpenRecordset(strSQL, , dbConn)

                    If dttRigheListinoNext.Rows.Count > 0 Then
                        datAppScad = NTSCDate(dttRigheListinoNext.Rows(0).Item("lc_datagg"))
                        strDatScad = datAppScad.AddDays(-1).ToShortDateString()
                    End If

                    dttRigheListinoNext.Clear()

                    'Non esiste inserisco una nuova riga con prezzo da riferimento
                    strSQL = "INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_codvalu, " & _
                            "lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad, " & _
                            "lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto, lc_fase, lc_coddest ) VALUES (" & _
                             CStrSQL(strDitta) & ", " & _
                             CStrSQL(strCodart) & ", " & _
                             nCodlavo.ToString() & ", " & _
                             lConto.ToString() & ", " & _
                             nCodvalu.ToString() & ", " & _
                             nCodtpro.ToString() & ", " & _
                             nListino.ToString & ", " & _
                             CDataSQL(strDatIni) & "," & _
                             CStrSQL(strTipoListino) & ", " & _
                             CDblSQL(dPrezzo) & ", " & _
                             CDataSQL(strDatScad) & ", " & _
                             "0, 9999999999, " & _
                             CDblSQL(dPerqta) & ", " & _
                             CStrSQL(strUnmis) & ", " & _
                             "NULL, 'N', " & nFase.ToString & ", " & lCoddest & ")"

                    ' Adds the second half of the split with the new price. The row starts on
                    ' strDatIni and runs until the expiry computed just above.
                    Execute(strSQL, , dbConn)

                End If

            End If

            dttRigheListino.Clear()

            ' Apart from the custom hook, the method has no path that returns False. Any failure
            ' leaves through the catch block instead.
            Return True


        Catch ex As Exception
            ' The reported SQL is whichever statement was built last, which identifies the step
            ' that failed.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Reads one organig row of the company by og_progr, left-joined to tabcont so the contact-code
    ''' descriptions come back even when tabcont has no match. bObbl, strOut and strError are never
    ''' assigned here.
    ''' </summary>
    Public Overridable Function LegOrgaDitt(ByVal strDitta As String, ByVal strValuein As String, ByVal bObbl As Boolean, _
                                            ByRef strOut As String, ByRef strError As String, ByRef ds As DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            'lettura valori
            strSQL = " SELECT og_codcont, tb_descont, tb_descont2, og_descont, og_descont2 " & _
                     " FROM (organig LEFT JOIN tabcont ON organig.codditt = tabcont.codditt AND organig.og_codcont = tabcont.tb_codcont) " & _
                     " WHERE organig.codditt = " & CStrSQL(strDitta) & " And " & _
                     "og_progr = " & CLng(Val(strValuein)).ToString

            ' ds receives the result with its table named ORGANIG. A missing og_progr gives an
            ' empty table, and the method still returns True.
            ds = OpenRecordset(strSQL, tabella:="ORGANIG")

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Inserts one allole row under a new "OO" progressive, stamped with the current time and the
    ''' logged user. Empty strcod, tipodoc, seriedoc and matric are stored as a single space. Descr,
    ''' cartella, nomedoc and tipork are inserted exactly as passed.
    ''' </summary>
    Public Overridable Function SalvaAllole(ByVal strDitta As String, ByVal strTipo As String, _
                                            ByVal lCodice As Integer, ByVal strStrcod As String, _
                                            ByVal strTipodoc As String, ByVal nAnnoDoc As Integer, _
                                            ByVal strSerieDoc As String, ByVal lNumdoc As Integer, _
                                            ByVal lRigadoc As Integer, ByVal lCommeca As Integer, _
                                            ByVal lLotto As Integer, ByVal strMatric As String, _
                                            ByVal strDescr As String, ByVal strCartella As String, _
                                            ByVal strNomedoc As String, ByVal strTipork As String, _
                                            ByVal lControp As Integer, ByVal lCodlead As Integer, _
                                            ByVal lCodoppo As Integer, ByVal lCodchia As Integer, _
                                            ByVal lNumcontr As Integer) As Boolean

        Dim lCodProgress As Integer
        Dim strColumnsName As String
        Dim strSQL As String = ""

        Try
            ' The VALUES list below must follow this 32-column order one to one. Adding or moving
            ' a column means editing both lists in the same position.
            strColumnsName = "codditt, ao_tipo, ao_codice, ao_progress, ao_strcod, ao_tipodoc, " & _
                             "ao_annodoc, ao_seriedoc, ao_numdoc, ao_rigadoc, " & _
                             "ao_commeca, ao_lotto, ao_matric, ao_descr, ao_classe, " & _
                             "ao_classeole, ao_descr2, ao_argom, ao_ultagg, ao_datins, " & _
                             "ao_ubicaz, ao_autore, ao_redattore, ao_progresl, ao_cartella, " & _
                             "ao_nomedoc, ao_tipork, ao_controp, ao_codlead, ao_codoppo, " & _
                             "ao_codchia, ao_numcontr"

            'Recupero progressivo da inserire
            lCodProgress = LegNuma(strDitta, "OO", "", 0, True)
            'Lo aggiorno
            lCodProgress = AggNuma(strDitta, "OO", "", 0, lCodProgress, False, True, "", Nothing)

            ' The value returned by AggNuma is written twice, to ao_progress and to ao_progresl.
            ' Classe and classeole get a space, while descr2, argom, ubicaz and autore get NULL.
            ' Both ultagg and datins get Now, and redattore gets "BUSINESS-" plus the user name.
            strSQL = "INSERT INTO allole (" & strColumnsName & ") VALUES (" & _
                       CStrSQL(strDitta) & ", " & _
                       CStrSQL(strTipo) & ", " & _
                       lCodice & ", " & _
                       lCodProgress & ", " & _
                       CStrSQL(IIf(strStrcod = "", " ", strStrcod)) & ", " & _
                       CStrSQL(IIf(strTipodoc = "", " ", strTipodoc)) & ", " & _
                       nAnnoDoc & ", " & _
                       CStrSQL(IIf(strSerieDoc = "", " ", strSerieDoc)) & ", " & _
                       lNumdoc & ", " & _
                       lRigadoc & ", " & _
                       lCommeca & ", " & _
                       lLotto & ", " & _
                       CStrSQL(IIf(strMatric = "", " ", strMatric)) & ", " & _
                       CStrSQL(strDescr) & ", " & _
                       "' ', ' ', " & _
                       "NULL, NULL, " & _
                       CDataOraSQL(Now) & ", " & _
                       CDataOraSQL(Now) & ", " & _
                       "NULL, NULL, " & _
                       CStrSQL("BUSINESS-" & oApp.User.Nome) & ", " & _
                       lCodProgress & ", " & _
                       CStrSQL(strCartella) & ", " & _
                       CStrSQL(strNomedoc) & ", " & _
                       CStrSQL(strTipork) & ", " & _
                       lControp & ", " & _
                       lCodlead & ", " & _
                       lCodoppo & ", " & _
                       lCodchia & ", " & _
                       lNumcontr & ")"

            ' Runs with no connection argument, unlike SalvaListino, so the insert cannot join a
            ' caller's dbConn transaction.
            Execute(strSQL)

            ' Returns True only after Execute completes; a failed insert raises NTSException
            ' instead.
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

End Class
