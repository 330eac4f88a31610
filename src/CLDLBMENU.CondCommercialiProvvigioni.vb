' Looks up commission conditions for up to two agents on a document line and writes the
' commission, value and level found into OutputProvvAgente1 and OutputProvvAgente2. The main
' search changes the input for its own use: agent codes are redirected through tabcage, discounts
' are zeroed by global flags and variant article codes are reduced. It then reads each agent's
' management code and loads the candidate condition rows once through
' CercaCondCommerciali_TrovaDati. For each agent it either runs the article-based RelScPr search
' or walks the levels in EseguiA to EseguiF, which then call EseguiG. Each level filters the
' shared DataTable in memory, writes its best row through ImpostaValoriRitorno and then either
' stops or hands off to another level, in an order that depends on whether the agent's management
' code is "C". At the end, Input is assigned back from the value saved on entry.
Option Strict Off
Option Explicit On

Imports System.Linq

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

#Region "Cerca provvigioni"
    ''' <summary>
    ''' Returns True when the search finishes or is not needed, and False only when the fallback
    ''' article search fails. Exceptions are rethrown as NTSException. Agent 1 is handled at j = 0
    ''' and agent 2 at j = 1, separately, so one agent can get a condition while the other keeps the
    ''' reset values.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni(oCondCommerciali As NTSCondCommerciali) As Boolean

        ' Input is changed below for the search. The Finally block assigns this saved value back
        ' on every exit path, including the early Return True and Return False branches.
        Dim SavInput As NTSCondCommerciali.DatiInput = oCondCommerciali.Input

        Dim rs_CondCommerciali As System.Data.DataTable
        Dim rs As System.Data.DataTable
        Dim strSQL As String = ""
        Dim bRitorno As Boolean = False
        Dim strSQLArtico As String = ""

        Try

            With oCondCommerciali
                ' An nCodpromo of -1 becomes 0 with bRetail set, so the searches below see
                ' promotion 0 in retail mode.
                If .Input.nCodpromo = -1 Then
                    .Input.nCodpromo = 0
                    .Input.bRetail = True
                End If


                ' Both outputs are reset before any early exit, so the caller always gets zero
                ' values on those paths. The blank strTipoval is also the marker checked later to
                ' tell that no condition was found for an agent.
                .OutputProvvAgente1.strError = ""
                .OutputProvvAgente1.dProvv = 0
                .OutputProvvAgente1.dVprovv = 0
                .OutputProvvAgente1.strTipoval = " "
                .OutputProvvAgente1.nPromo = 0
                .OutputProvvAgente1.strDescrCalcolo = ""

                .OutputProvvAgente2.strError = ""
                .OutputProvvAgente2.dProvv = 0
                .OutputProvvAgente2.dVprovv = 0
                .OutputProvvAgente2.strTipoval = " "
                .OutputProvvAgente2.nPromo = 0
                .OutputProvvAgente2.strDescrCalcolo = ""

                ' Both agent codes are 0: there is nothing to search, and the outputs keep the
                ' reset values.
                If Not (.Input.nCodage1 <> 0 OrElse .Input.nCodage2 <> 0) Then
                    Return True
                End If

                ' When commission handling is switched off globally ("N"), the search also ends
                ' here with success.
                If oApp.oGvar.strGestioneProvv = "N" Then
                    Return True
                End If

                ' Each enabled flag zeroes one discount for the searches below. For example, with
                ' bIgnoraScontR2CercaProvv set, a dSconto2 of 10 is read as 0 by them.
                If oApp.oGvar.bIgnoraScontR1CercaProvv Then .Input.dSconto1 = 0
                If oApp.oGvar.bIgnoraScontR2CercaProvv Then .Input.dSconto2 = 0
                If oApp.oGvar.bIgnoraScontR3CercaProvv Then .Input.dSconto3 = 0
                If oApp.oGvar.bIgnoraScontR4CercaProvv Then .Input.dSconto4 = 0
                If oApp.oGvar.bIgnoraScontR5CercaProvv Then .Input.dSconto5 = 0
                If oApp.oGvar.bIgnoraScontR6CercaProvv Then .Input.dSconto6 = 0
                If oApp.oGvar.bIgnoraScontT1CercaProvv Then .Input.dScontT1 = 0
                If oApp.oGvar.bIgnoraScontT2CercaProvv Then .Input.dScontT2 = 0

                ' This must run before CercaGestioneAgente and TrovaDati, because it may replace
                ' nCodage1 or nCodage2 and everything after works on the replaced codes.
                Call CercaCondCommerciali_CercaAgenteTipo(oCondCommerciali)

                ' When there is an article code, its artico row supplies both the code to search
                ' under and the unit used by the article-based search. A missing row leaves
                ' strCodart as it is and strSQLArtico empty.
                If .Input.strCodart <> "" Then
                    strSQL = "SELECT ar_gesvar, ar_prevar, ar_codroot, ar_codvar1, ar_unmis" & _
                             " FROM artico " & _
                             " WHERE ar_codart = " & CLN__STD.CStrSQL(.Input.strCodart) & _
                             "   AND codditt = " & CLN__STD.CStrSQL(.Input.strDitta) & " "
                    rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

                    If rs.Rows.Count <> 0 Then
                        ' Variant-managed articles are searched under a reduced code. With
                        ' ar_prevar "N" only ar_codroot is kept; with "1", ar_codvar1 is appended
                        ' (root ABC with variant 01 gives ABC01). Any other value leaves the code
                        ' as typed.
                        If CLN__STD.NTSCStr(rs.Rows(0).Item("ar_gesvar")) = "S" Then
                            Dim strPrevar As String = CLN__STD.NTSCStr(rs.Rows(0).Item("ar_prevar"))
                            If strPrevar = "N" Then
                                .Input.strCodart = CLN__STD.NTSCStr(rs.Rows(0).Item("ar_codroot"))
                            ElseIf strPrevar = "1" Then
                                .Input.strCodart = CLN__STD.NTSCStr(rs.Rows(0).Item("ar_codroot")) & CLN__STD.NTSCStr(rs.Rows(0).Item("ar_codvar1"))
                            End If
                        End If
                        ' This extra condition is passed only to RelScPr and matches rows with a
                        ' blank unit or the article's own unit. It stays empty when there is no
                        ' article code or no artico row, so no unit filter applies then.
                        strSQLArtico = " And (lc_unmis = ' ' Or lc_unmis = " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(rs.Rows(0).Item("ar_unmis"))) & ")"
                    End If
                End If


                ' Holds one management code per agent: slot 0 for agent 1 and slot 1 for agent 2,
                ' taken for the codes already redirected above.
                Dim aGestioneAgente() As String = CercaCondCommerciali_CercaGestioneAgente(oCondCommerciali)

                ' Loaded once and shared by both agents and all levels; the Esegui methods only
                ' filter it in memory.
                rs_CondCommerciali = CercaCondCommerciali_TrovaDati(oCondCommerciali)

                Dim j As Integer
                For j = 0 To 1
                    ' Empty branch: an agent with code 0 is skipped, and its output keeps the
                    ' reset values.
                    If (j = 0 AndAlso .Input.nCodage1 = 0) OrElse (j = 1 AndAlso .Input.nCodage2 = 0) Then
                    ElseIf aGestioneAgente(j) = "T" And Not oApp.oGvar.bScPrconDerogaCliArt Then
                        Call CercaCondCommerciali_CercaProvvigioni_RelScPr(oCondCommerciali, j, strSQLArtico)
                    Else
                        ' strTipoval picks the starting level. A level stops the chain after its
                        ' own attempt when strTipoval names it, so a value from A to G searches
                        ' that single level. Any other value, blank included, starts at A and
                        ' follows the whole cascade.
                        Select Case .Input.strTipoval
                            Case "B" : Call CercaCondCommerciali_CercaProvvigioni_EseguiB(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case "C" : Call CercaCondCommerciali_CercaProvvigioni_EseguiC(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case "D" : Call CercaCondCommerciali_CercaProvvigioni_EseguiD(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case "E" : Call CercaCondCommerciali_CercaProvvigioni_EseguiE(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case "F" : Call CercaCondCommerciali_CercaProvvigioni_EseguiF(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case "G" : Call CercaCondCommerciali_CercaProvvigioni_EseguiG(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                            Case Else : Call CercaCondCommerciali_CercaProvvigioni_EseguiA(oCondCommerciali, j, aGestioneAgente(j), rs_CondCommerciali)
                        End Select

                        ' With management "T" and bScPrconDerogaCliArt, the levels run first, and
                        ' the article-based search is used only when they left the agent's
                        ' strTipoval blank. A failed fallback ends the whole search with False, so
                        ' for agent 1 it also skips agent 2.
                        If aGestioneAgente(j) = "T" And oApp.oGvar.bScPrconDerogaCliArt Then
                            If j = 0 Then
                                If oCondCommerciali.OutputProvvAgente1.strTipoval = " " Then
                                    'non ho trovato condizioni per l'agente 1... applico quelle dell'articolo e aggiorno la variabile tipo valore
                                    If Not CercaCondCommerciali_CercaProvvigioni_RelScPr(oCondCommerciali, j, strSQLArtico) Then
                                        Return False
                                    End If
                                End If
                            Else
                                If oCondCommerciali.OutputProvvAgente2.strTipoval = " " Then
                                    'non ho trovato condizioni per l'agente 2... applico quelle dell'articolo e aggiorno la variabile tipo valore
                                    If Not CercaCondCommerciali_CercaProvvigioni_RelScPr(oCondCommerciali, j, strSQLArtico) Then
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next


                bRitorno = True
            End With

        Catch ex As Exception
            ' The last SQL text built, if any, is passed into the error report.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        Finally
            ' Runs after every Return, so each exit path leaves the saved value in Input.
            oCondCommerciali.Input = SavInput

        End Try

        Return bRitorno
    End Function

    ''' <summary>
    ''' Redirects agent codes: for each non-zero agent whose tabcage row has a positive
    ''' tb_agetipodir, that value replaces the code in Input. For example, agent 12 with
    ''' tb_agetipodir 40 is searched as agent 40. Codes with no row, or with 0 or less, stay as they
    ''' are.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaAgenteTipo(oCondCommerciali As NTSCondCommerciali) As Boolean

        Dim rs As System.Data.DataTable
        Dim strSQL As String = ""
        Dim bRitorno As Boolean

        Try

            With oCondCommerciali
                ' One query covers both agents. A 0 in the IN list does no harm, because rows are
                ' picked below only for non-zero codes.
                strSQL = "SELECT tb_codcage, tb_agetipodir" & _
                         " FROM tabcage " & _
                         " WHERE codditt = " & CLN__STD.CStrSQL(.Input.strDitta) & _
                         "   AND tb_codcage IN (" & .Input.nCodage1 & ", " & .Input.nCodage2 & ")"
                rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

                If rs.Rows.Count > 0 Then
                    If .Input.nCodage1 <> 0 Then
                        Dim rowsRes() As System.Data.DataRow = rs.Select("tb_codcage = " & .Input.nCodage1)
                        ' Only the first matching row is read.
                        If rowsRes.Length > 0 AndAlso CLN__STD.NTSCInt(rowsRes(0).Item("tb_agetipodir")) > 0 Then
                            .Input.nCodage1 = CLN__STD.NTSCInt(rowsRes(0).Item("tb_agetipodir"))
                        End If
                    End If
                    If .Input.nCodage2 <> 0 Then
                        Dim rowsRes() As System.Data.DataRow = rs.Select("tb_codcage = " & .Input.nCodage2)
                        If rowsRes.Length > 0 AndAlso CLN__STD.NTSCInt(rowsRes(0).Item("tb_agetipodir")) > 0 Then
                            .Input.nCodage2 = CLN__STD.NTSCInt(rowsRes(0).Item("tb_agetipodir"))
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

        Return bRitorno
    End Function

    ''' <summary>
    ''' Returns each agent's tb_tiptab for the codes as redirected by CercaAgenteTipo. An agent code
    ''' of 0 or a missing row leaves its slot Nothing, which the callers' string comparisons treat
    ''' as matching neither "T" nor "C".
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaGestioneAgente(oCondCommerciali As NTSCondCommerciali) As String()

        ' Bounds 0 to 2 give three slots, of which only 0 and 1 are filled.
        Dim aRet(2) As String
        Dim rs As System.Data.DataTable
        Dim strSQL As String = ""

        Try

            With oCondCommerciali
                strSQL = "SELECT tb_codcage, tb_tiptab" & _
                         " FROM tabcage " & _
                         " WHERE tb_codcage IN (" & .Input.nCodage1 & ", " & .Input.nCodage2 & ")" & _
                         "    AND codditt = " & CLN__STD.CStrSQL(.Input.strDitta)
                rs = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

                If rs.Rows.Count > 0 Then
                    If .Input.nCodage1 <> 0 Then
                        Dim rowsRes() As System.Data.DataRow = rs.Select("tb_codcage = " & .Input.nCodage1)
                        If rowsRes.Length > 0 Then aRet(0) = CLN__STD.NTSCStr(rowsRes(0).Item("tb_tiptab"))
                    End If
                    If .Input.nCodage2 <> 0 Then
                        Dim rowsRes() As System.Data.DataRow = rs.Select("tb_codcage = " & .Input.nCodage2)
                        If rowsRes.Length > 0 Then aRet(1) = CLN__STD.NTSCStr(rowsRes(0).Item("tb_tiptab"))
                    End If
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

        Return aRet
    End Function

    ''' <summary>
    ''' Level A looks for a condition for this article and this customer account, optionally for the
    ''' delivery destination, valid on the document date. If nothing is found, the chain continues
    ''' at C when the agent's management code is "C", and at B otherwise.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiA(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        'cercare cc per codart&conto abbinati al cliente
        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                ' The agent code for slot lPos (0 or 1), as rewritten in Input by CercaAgenteTipo.
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' Uses And, not AndAlso, so all tests are evaluated. The level is skipped when it
                ' is disabled globally ("N") or when the account or article code is missing.
                If oApp.oGvar.strTrattaPrA <> "N" And .Input.lConto <> 0 And .Input.strCodart.Trim <> "" Then
                    ' Sorting puts the most specific row first. For a positive agent code, that
                    ' agent's rows come before the generic agent 0, then higher per_codtpro first,
                    ' a specific destination before destination 0, and the latest per_datagg
                    ' first. Unlike the other levels, this filter also checks the validity dates
                    ' and the company.
                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0) " & _
                                                    " AND per_codart = " & CLN__STD.CStrSQL(.Input.strCodart) & _
                                                    " AND per_conto = " & .Input.lConto & _
                                                    " AND (per_coddest = 0 OR per_coddest = " & .Input.lDestdiv & ")" & _
                                                    " AND per_datagg <= " & CLN__STD.CDataSQL(.Input.dtDatdoc) & _
                                                    " AND per_datscad >= " & CLN__STD.CDataSQL(.Input.dtDatdoc) & _
                                                    " AND codditt = " & CLN__STD.CStrSQL(.Input.strDitta), _
                                                    "per_codcage DESC, per_codtpro DESC, per_coddest DESC, per_datagg DESC")
                    ' Only the first row after sorting is used, and ImpostaValoriRitorno fills the
                    ' output of agent lPos with type "A".
                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "A")
                        strTipoTrovato = "A"
                    End If
                End If

                ' When the caller asked for level A exactly, the search stops here even with no
                ' match, leaving the output at its reset values.
                If .Input.strTipoval = "A" Then
                    Return True
                ElseIf strTipoTrovato = "A" Then
                    Return True
                End If

                ' With management "C" the full order is A, C, B, D, F, E, G; without it, the order
                ' is A, B, C, D, E, F, G. Each step is taken only when the previous level found
                ' nothing and was not the level requested.
                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiC(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If

            End With

            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiB(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Level B looks for a condition for this article and the customer price class nClpran, with no
    ''' specific account (per_conto = 0). If nothing is found, it goes to D when management is "C",
    ''' since on that path B is reached from C, and to C otherwise.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiB(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        'cercare cc per codart&clpran
        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' The level is skipped without a customer class or an article code. There is no
                ' destination or date condition here, and ranking is by agent, per_codtpro, then
                ' the latest per_datagg.
                If oApp.oGvar.strTrattaPrB <> "N" And .Input.nClpran <> 0 And .Input.strCodart.Trim <> "" Then
                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0)" & _
                                                    " AND per_codart = " & CLN__STD.CStrSQL(.Input.strCodart) & _
                                                    " AND per_clpran = " & .Input.nClpran & _
                                                    " AND per_conto = 0 ", _
                                                    "per_codcage DESC, per_codtpro DESC, per_datagg DESC")

                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "B")
                        strTipoTrovato = "B"
                    End If

                End If

                ' When asked exactly for B, the search stops here whether or not a row matched.
                If .Input.strTipoval = "B" Then
                    Return True
                ElseIf strTipoTrovato = "B" Then
                    Return True
                End If

                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiD(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If

            End With

            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiC(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Level C looks for a condition for the article price class nClprar and this customer account,
    ''' with a blank article code and optionally the destination. With management "C" it is reached
    ''' straight from A and falls back to B; otherwise it follows B and falls back to D.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiC(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        'cercare cc per clprar&art=' '
        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' The level needs both an article class and an account. The blank per_codart below
                ' selects rows written for a class rather than for a single article.
                If oApp.oGvar.strTrattaPrC <> "N" And .Input.nClprar <> 0 And .Input.lConto <> 0 Then

                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0)" & _
                                                    " AND per_codart = ' ' " & _
                                                    " AND per_clprar = " & .Input.nClprar & _
                                                    " AND per_conto = " & .Input.lConto & _
                                                    " AND (per_coddest = 0 OR per_coddest = " & .Input.lDestdiv & ")", _
                                                    " per_codcage DESC, per_codtpro DESC, per_coddest DESC, per_datagg DESC")

                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "C")
                        strTipoTrovato = "C"
                    End If

                End If

                If .Input.strTipoval = "C" Then
                    Return True
                ElseIf strTipoTrovato = "C" Then
                    Return True
                End If

                ' This backward step to B is safe from looping, because B hands off to D, not back
                ' to C, when management is "C".
                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiB(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If

            End With

            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiD(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Level D looks for a condition for the pair of classes, article nClprar and customer nClpran,
    ''' with a blank article and no account. It hands off to F when management is "C", and to E
    ''' otherwise.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiD(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        'sottoartico
        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' Both classes must be non-zero; otherwise, unless D was requested, the search
                ' moves on without a lookup.
                If oApp.oGvar.strTrattaPrD <> "N" And .Input.nClprar <> 0 And .Input.nClpran <> 0 Then
                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0)" & _
                                                    " AND per_codart = ' ' " & _
                                                    " AND per_clprar = " & .Input.nClprar & _
                                                    " AND per_clpran = " & .Input.nClpran & _
                                                    " AND per_conto = 0", _
                                                    "per_codcage DESC, per_codtpro DESC, per_datagg DESC")

                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "D")
                        strTipoTrovato = "D"
                    End If

                End If

                If .Input.strTipoval = "D" Then
                    Return True
                ElseIf strTipoTrovato = "D" Then
                    Return True
                End If

                ' This skips E for now, because with management "C" E is reached later from F.
                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiF(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If

            End With

            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiE(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Level E looks for a condition for this article alone, with both classes and the account at
    ''' 0. With management "C" it is reached from F and hands off to G; otherwise it follows D and
    ''' hands off to F.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiE(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' Only an article code is needed. Ranking is by agent, per_codtpro and the latest
                ' per_datagg, with no destination.
                If oApp.oGvar.strTrattaPrE <> "N" And .Input.strCodart.Trim <> "" Then
                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0)" & _
                                                    " AND per_codart = " & CLN__STD.CStrSQL(.Input.strCodart) & _
                                                    " AND per_clprar = 0 " & _
                                                    " AND per_clpran = 0 " & _
                                                    " AND per_conto = 0", _
                                                    "per_codcage DESC, per_codtpro DESC, per_datagg DESC")
                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "E")
                        strTipoTrovato = "E"
                    End If
                End If

                If .Input.strTipoval = "E" Then
                    Return True
                ElseIf strTipoTrovato = "E" Then
                    Return True
                End If

                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiG(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If


            End With

            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiF(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Level F looks for a condition for the customer account alone, optionally for the
    ''' destination, with a blank article and both classes at 0. With management "C" it follows D
    ''' and falls back to E; otherwise it follows E and falls back to G.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaProvvigioni_EseguiF(oCondCommerciali As NTSCondCommerciali, lPos As Integer, strTipo As String, dttProvvigioni As System.Data.DataTable) As Boolean

        Dim strSQL As String = ""
        Dim rowsRes() As System.Data.DataRow
        Dim lAgente As Integer
        Dim strTipoTrovato As String = ""

        Try

            With oCondCommerciali
                lAgente = CercaCondCommerciali_CercaProvvigioni_RitornaAgenteCorrente(oCondCommerciali, lPos)

                ' Only an account is needed. As in levels A and C, ranking also prefers a specific
                ' destination over destination 0.
                If oApp.oGvar.strTrattaPrF <> "N" And .Input.lConto <> 0 Then
                    rowsRes = dttProvvigioni.Select("(per_codcage = " & lAgente & " OR per_codcage = 0)" & _
                                                    " AND per_codart = ' ' " & _
                                                    " AND per_clprar = 0 " & _
                                                    " AND per_clpran = 0 " & _
                                                    " AND per_conto = " & .Input.lConto & _
                                                    " AND (per_coddest = 0 OR per_coddest = " & .Input.lDestdiv & ")", _
                                                   " per_codcage DESC, per_codtpro DESC, per_coddest DESC, per_datagg DESC")
                    If rowsRes.Length > 0 Then
                        Call CercaCondCommerciali_CercaProvvigioni_ImpostaValoriRitorno(oCondCommerciali, lPos, rowsRes(0), "F")
                        strTipoTrovato = "F"
                    End If
                End If

                If .Input.strTipoval = "F" Then
                    Return True
                ElseIf strTipoTrovato = "F" Then
                    Return True
                End If

                ' With management "C", E is tried after F and then goes on to G, so no level is
                ' visited twice.
                If strTipo = "C" Then
                    Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiE(oCondCommerciali, lPos, strTipo, dttProvvigioni)
                End If


            End With

            ' Default handoff to the last level, G.
            Return Me.CercaCondCommerciali_CercaProvvigioni_EseguiG(oCondCommerciali, lPos, strTipo, dttProvvigioni)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
