' Builds the filter parts of an analysis query from the rows of the DWFILT table, and maps a
' scenario number to a three-letter code. For each filter row QueryGenericaWhere may add a join to
' an article classification view, turns the row's condition into SQL text, and appends it to the
' WHERE fragment or, for group-5 dimensions, to the HAVING fragment. All shared state passes
' through named entries of dttPar (strWHERE2, strStringaHaving, strSQLARTICO, strSQLONARTICO,
' strSQLONANAGRA, nTipoScenario, bLikeNonOttimistico), so the join entries must hold their base
' text before the call, and the results are read back from the same table.
Option Strict Off
Option Explicit On


Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns True when every filter row has been processed; any exception is rethrown as an
    ''' NTSException, so no path returns False. dsAggiorna must contain the DWFILT and TABDIME
    ''' tables, and dttPar must already hold nTipoScenario, bLikeNonOttimistico and the join
    ''' entries.
    ''' </summary>
    Public Overridable Function QueryGenericaWhere(ByVal dsAggiorna As DataSet, ByRef dttPar As DataTable) As Boolean

        Dim intIndice As Integer
        Dim StrOperatore As String = ""
        Dim StrCampoWhere As String = ""
        Dim strCampoHaving As String = ""
        Dim strCampo As String = ""
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Dim sWhereDettNull As String = ""
        Dim strData As String = ""
        Dim sHaving As String = ""
        Dim dtrDwfilt() As DataRow
        Dim dtrCodDimd As DataRow()
        Dim drDwfilt As DataRow
        Dim nGruppo As Integer = 0
        Dim nDime As Integer = 0

        Dim openpar As Boolean
        Dim scond As String


        Try

            ' Both fragments are reset here, so each call rebuilds them from scratch rather than
            ' adding to an earlier run.
            ScrividttPar(dttPar, "strWHERE2", "")

            sHaving = ""
            openpar = False

            ' The bare " HAVING " text is also the marker used below to tell whether any measure
            ' condition has been written yet.
            ScrividttPar(dttPar, "strStringaHaving", " HAVING ")

            ' Sorting by fi_coddimd puts every filter on the same dimension next to each other.
            ' The grouping logic depends on this, because it only compares each row with the row
            ' just before it (through nDime).
            dtrDwfilt = dsAggiorna.Tables("DWFILT").Select("", "fi_coddimd")


            ' nDime holds the dimension code of the previous row. It starts at 0, so the first row
            ' always opens a new group.
            For intIndice = 0 To dtrDwfilt.Length - 1

                drDwfilt = dtrDwfilt(intIndice)
                ' The join blocks run before the TABDIME lookup, so a classification join is added
                ' even for a row that has no matching dimension for this scenario.
                If NTSCStr(drDwfilt("fi_alias")) = "Classificazione_art_liv1" Then
                    Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                        Case 9, 10

                            ' CreaQuery has already copied the table list, so the join goes at the
                            ' end of the chain without parentheses. A view that QueryGenerica already
                            ' joined there for the dimension is not joined again.
                            If LeggidttPar(dttPar, "strSQLONANAGRA").Contains("busvw_artico_cla1") = False Then AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla1 ON artico.ar_codart = busvw_artico_cla1.ar_codart AND artico.codditt = busvw_artico_cla1.codditt")
                        Case Else

                            ' The opening " ( " is added first, and its test must come before the
                            ' join is appended. Both lines check strSQLONARTICO, and if the order
                            ' were reversed, the second check would already find the view and the
                            ' bracket would never open, leaving the ")" at the end of the join
                            ' unmatched.
                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla1") = False Then ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla1") = False Then AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla1 ON artico.ar_codart = busvw_artico_cla1.ar_codart AND artico.codditt = busvw_artico_cla1.codditt)")
                    End Select
                End If

                If NTSCStr(drDwfilt("fi_alias")) = "Classificazione_art_liv2" Then
                    Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                        Case 9, 10
                            If LeggidttPar(dttPar, "strSQLONANAGRA").Contains("busvw_artico_cla2") = False Then AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla2 ON artico.ar_codart = busvw_artico_cla2.ar_codart AND artico.codditt = busvw_artico_cla2.codditt")
                        Case Else
                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla2") = False Then ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla2") = False Then AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla2 ON artico.ar_codart = busvw_artico_cla2.ar_codart AND artico.codditt = busvw_artico_cla2.codditt)")
                    End Select
                End If

                If NTSCStr(drDwfilt("fi_alias")) = "Classificazione_art_liv3" Then
                    Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                        Case 9, 10

                            If LeggidttPar(dttPar, "strSQLONANAGRA").Contains("busvw_artico_cla3") = False Then AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla3 ON artico.ar_codart = busvw_artico_cla3.ar_codart AND artico.codditt = busvw_artico_cla3.codditt")
                        Case Else

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla3") = False Then ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla3") = False Then AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla3 ON artico.ar_codart = busvw_artico_cla3.ar_codart AND artico.codditt = busvw_artico_cla3.codditt)")
                    End Select
                End If

                If NTSCStr(drDwfilt("fi_alias")) = "Classificazione_art_liv4" Then
                    Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                        Case 9, 10

                            If LeggidttPar(dttPar, "strSQLONANAGRA").Contains("busvw_artico_cla4") = False Then AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla4 ON artico.ar_codart = busvw_artico_cla4.ar_codart AND artico.codditt = busvw_artico_cla4.codditt")
                        Case Else

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla4") = False Then ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla4") = False Then AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla4 ON artico.ar_codart = busvw_artico_cla4.ar_codart AND artico.codditt = busvw_artico_cla4.codditt)")
                    End Select
                End If

                If NTSCStr(drDwfilt("fi_alias")) = "Classificazione_art_liv5" Then
                    Select Case NTSCInt(LeggidttPar(dttPar, "nTipoScenario"))
                        Case 9, 10

                            If LeggidttPar(dttPar, "strSQLONANAGRA").Contains("busvw_artico_cla5") = False Then AccodadttPar(dttPar, "strSQLONANAGRA", " LEFT JOIN busvw_artico_cla5 ON artico.ar_codart = busvw_artico_cla5.ar_codart AND artico.codditt = busvw_artico_cla5.codditt")
                        Case Else

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla5") = False Then ScrividttPar(dttPar, "strSQLARTICO", " ( " & LeggidttPar(dttPar, "strSQLARTICO"))

                            If LeggidttPar(dttPar, "strSQLONARTICO").Contains("busvw_artico_cla5") = False Then AccodadttPar(dttPar, "strSQLONARTICO", " LEFT JOIN busvw_artico_cla5 ON artico.ar_codart = busvw_artico_cla5.ar_codart AND artico.codditt = busvw_artico_cla5.codditt)")
                    End Select
                End If


                ' With fi_not = "S" the stored condition is replaced by its logical opposite. For
                ' example, " > " becomes " <= " and " Compreso " becomes " Not Between". Without
                ' negation, only "Compreso" is translated, and every other fi_tipocond is used as
                ' stored.
                If NTSCStr(drDwfilt("fi_not")) = "S" Then

                    scond = NTSCStr(drDwfilt("fi_tipocond"))

                    If scond = " = " Then
                        StrOperatore = " <> "
                    ElseIf scond = " <> " Then
                        StrOperatore = " = "
                    ElseIf scond = " > " Then
                        StrOperatore = " <= "
                    ElseIf scond = " < " Then
                        StrOperatore = " >= "
                    ElseIf scond = " >= " Then
                        StrOperatore = " < "
                    ElseIf scond = " <= " Then
                        StrOperatore = " > "
                    ElseIf scond = " Like " Then
                        StrOperatore = " Not Like "
                    ElseIf scond = " Compreso " Then
                        StrOperatore = " Not Between"
                    End If

                Else

                    If Trim(NTSCStr(drDwfilt("fi_tipocond"))) = "Compreso" Then
                        StrOperatore = "Between"

                    Else
                        StrOperatore = NTSCStr(drDwfilt("fi_tipocond"))
                    End If

                End If
                ' Finds the dimension definition for this filter's code within the current
                ' scenario. The codes are concatenated straight into the Select filter expression,
                ' so both are expected to be numeric.
                dtrCodDimd = dsAggiorna.Tables("TABDIME").Select("tb_coddimd = " & NTSCStr(drDwfilt("fi_coddimd")) & " AND tb_scenario = " & LeggidttPar(dttPar, "nTipoScenario"))

                ' A filter with no dimension definition adds no condition at all. It may still
                ' have added a join above.
                If dtrCodDimd.Length > 0 Then

                    nGruppo = NTSCInt(dtrCodDimd(0)("tb_gruppo"))

                    ' Group 5 dimensions are aggregated measures, so their conditions go into
                    ' HAVING as SUM(field) comparisons. Every other group goes into WHERE.
                    If nGruppo = 5 Then

                        'STRINGA HAVING
                        ' Like a dimension's group in WHERE, the conditions on one measure stand in
                        ' brackets of their own, each ending in ")".
                        If nDime = NTSCInt(drDwfilt("fi_coddimd")) Then
                            ' The first measure condition opens with " (SUM (". Later rows on a
                            ' new measure start with " AND (SUM (", and each row's text is closed
                            ' with the ")" appended at the end of the loop.
                            If LeggidttPar(dttPar, "strStringaHaving") = " HAVING " Then
                                sHaving = " (SUM ("
                            Else
                                ' Reopens the bracket that the previous filter on this measure closed.
                                ScrividttPar(dttPar, "strStringaHaving", Left(LeggidttPar(dttPar, "strStringaHaving"), Len(LeggidttPar(dttPar, "strStringaHaving")) - 1))
                                ' Repeated conditions on one measure are joined with OR, except
                                ' "<>" conditions, which are joined with AND. For example, with
                                ' the same measure and "> 100" followed by "> 200", the result is
                                ' " HAVING  (SUM (f) > 100 OR SUM (f) > 200)".
                                If Trim(StrOperatore) = "<>" Then
                                    sHaving = " AND SUM ("
                                Else
                                    sHaving = " OR SUM ("
                                End If
                            End If
                        Else
                            If LeggidttPar(dttPar, "strStringaHaving") = " HAVING " Then
                                sHaving = " (SUM ("
                            Else
                                sHaving = " AND (SUM ("
                            End If

                        End If

                        ' For Like, the value has single quotes doubled and is wrapped in "%" on
                        ' both sides unless bLikeNonOttimistico is true. With the flag false, "ab"
                        ' becomes '%ab%'.
                        If Trim(StrOperatore) = "Like" Or Trim(StrOperatore) = "Not Like" Then

                            strCampoHaving = sHaving & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & ") " & StrOperatore & " '" & NTSCStr(IIf(Not CBool(LeggidttPar(dttPar, "bLikeNonOttimistico")), "%", "")) & Replace(NTSCStr(drDwfilt("fi_val1")), "'", "''") & NTSCStr(IIf(Not CBool(LeggidttPar(dttPar, "bLikeNonOttimistico")), "%", "")) & "'"

                        Else
                            ' tb_tipo picks how the value is formatted: "N" through CDblSQL, "D"
                            ' through ConvertiInData and then CDataSQL, and anything else through
                            ' CStrSQL. The second value of a Between uses the same rule.
                            If NTSCStr(dtrCodDimd(0)("tb_tipo")) = "N" Then
                                strCampoHaving = sHaving & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & ") " & StrOperatore & " " & CDblSQL(NTSCStr(drDwfilt("fi_val1")))
                            ElseIf NTSCStr(dtrCodDimd(0)("tb_tipo")) = "D" Then
                                strData = ConvertiInData(dttPar, NTSCStr(drDwfilt("fi_val1")), "")
                                strCampoHaving = sHaving & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & ") " & StrOperatore & " " & CDataSQL(strData)
                            Else
                                strCampoHaving = sHaving & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & ") " & StrOperatore & " " & CStrSQL(NTSCStr(drDwfilt("fi_val1")))
                            End If

                            If Trim(StrOperatore) = "Between" Or Trim(StrOperatore) = "Not Between" Then
                                If NTSCStr(dtrCodDimd(0)("tb_tipo")) = "N" Then
                                    strCampoHaving = strCampoHaving & " AND " & CDblSQL(NTSCStr(drDwfilt("fi_val2")))
                                ElseIf NTSCStr(dtrCodDimd(0)("tb_tipo")) = "D" Then
                                    strData = ConvertiInData(dttPar, NTSCStr(drDwfilt("fi_val2")), "")

                                    strCampoHaving = strCampoHaving & " AND " & CDataSQL(strData)
                                Else
                                    strCampoHaving = strCampoHaving & " AND " & CStrSQL(NTSCStr(drDwfilt("fi_val2")))
                                End If
                            End If

                        End If
                        ' Recording the measure code here is what lets the next row with the same
                        ' code reopen this bracket instead of starting a new one.
                        nDime = NTSCInt(drDwfilt("fi_coddimd"))
                    Else

                        'CALCOLO DELLA STRINGA WHERE
                        If nDime = NTSCInt(drDwfilt("fi_coddimd")) Then

                            ' Reopens the bracket that the previous filter on this dimension
                            ' closed. That clause ended in its NULL alternatives and " ) ", and
                            ' cutting them and the last two characters drops the parenthesis.
                            ' Example: " AND (cod = 1 ) " becomes " AND (cod = 1 ", so " OR cod = 2",
                            ' this row's NULL alternatives and the later " ) " fall inside the
                            ' same group, and the alternatives come out once.
                            If Len(LeggidttPar(dttPar, "strWHERE2")) > 0 Then
                                ScrividttPar(dttPar, "strWHERE2", Left(LeggidttPar(dttPar, "strWHERE2"), Len(LeggidttPar(dttPar, "strWHERE2")) - 2 - Len(sWhereDettNull)))

                            End If
                            If Trim(StrOperatore) = "<>" Then
                                sWhere = " AND "
                            Else
                                sWhere = " OR "
                            End If
                        Else
                            ' Before a new dimension opens " AND (", the previous group is closed
                            ' if the text does not already end in a parenthesis. The test trims
                            ' the last three characters so that the " ) " suffix is recognised.
                            If Trim(Right(LeggidttPar(dttPar, "strWHERE2"), 3)) <> ")" Then
                                If LeggidttPar(dttPar, "strWHERE2") <> "" Then
                                    AccodadttPar(dttPar, "strWHERE2", " ) ")
                                End If
                            End If
                            ' Each new dimension starts its own bracketed group, and the groups
                            ' are ANDed together. For example, two dimensions give " AND (a = 1 )
                            ' " followed by " AND (b = 2 ) ".
                            sWhere = " AND ("

                        End If

                        ' Like conditions skip the type-based formatting and always compare
                        ' against a quoted pattern.
                        If Trim(StrOperatore) = "Like" Or Trim(StrOperatore) = "Not Like" Then


                            strCampo = NTSCStr(dtrCodDimd(0)("tb_fieldname"))

                            ' For a string dimension whose tb_fieldnamd and xx_valcombo are both
                            ' set and not blank, Like is applied to tb_fieldnamd unless
                            ' xx_valcombo is "C". The NULL alternatives below still use
                            ' tb_fieldname.
                            If NTSCStr(dtrCodDimd(0)("tb_tipo")) = "S" And Not dtrCodDimd(0)("tb_fieldnamd").Equals(DBNull.Value) And Not dtrCodDimd(0)("xx_valcombo").Equals(DBNull.Value) Then
                                If NTSCStr(dtrCodDimd(0)("tb_fieldnamd")).Trim <> "" And NTSCStr(dtrCodDimd(0)("xx_valcombo")).Trim <> "" Then

                                    If NTSCStr(dtrCodDimd(0)("xx_valcombo")).ToUpper <> "C" Then
                                        strCampo = NTSCStr(dtrCodDimd(0)("tb_fieldnamd"))
                                    End If

                                End If

                            End If
                            StrCampoWhere = sWhere & strCampo & " " & StrOperatore & " '" & NTSCStr(IIf(Not CBool(LeggidttPar(dttPar, "bLikeNonOttimistico")), "%", "")) & Replace(NTSCStr(drDwfilt("fi_val1")), "'", "''") & NTSCStr(IIf(Not CBool(LeggidttPar(dttPar, "bLikeNonOttimistico")), "%", "")) & "'"


                        Else
                            ' Outside Like, the field is always tb_fieldname, and only the value
                            ' formatting depends on tb_tipo.
                            If NTSCStr(dtrCodDimd(0)("tb_tipo")) = "N" Then
                                StrCampoWhere = sWhere & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & " " & StrOperatore & " " & CDblSQL(NTSCStr(drDwfilt("fi_val1")))
                            ElseIf NTSCStr(dtrCodDimd(0)("tb_tipo")) = "D" Then
                                strData = ConvertiInData(dttPar, NTSCStr(drDwfilt("fi_val1")), "")

                                StrCampoWhere = sWhere & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & " " & StrOperatore & " " & CDataSQL(strData)
                            Else
                                StrCampoWhere = sWhere & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & " " & StrOperatore & " " & CStrSQL(NTSCStr(drDwfilt("fi_val1")))
                            End If


                            If Trim(StrOperatore) = "Between" Or Trim(StrOperatore) = "Not Between" Then
                                If NTSCStr(dtrCodDimd(0)("tb_tipo")) = "N" Then
                                    StrCampoWhere = StrCampoWhere & " AND " & CDblSQL(NTSCStr(drDwfilt("fi_val2")))

                                ElseIf NTSCStr(dtrCodDimd(0)("tb_tipo")) = "D" Then
                                    strData = ConvertiInData(dttPar, NTSCStr(drDwfilt("fi_val2")), "")

                                    StrCampoWhere = StrCampoWhere & " AND " & CDataSQL(strData)
                                Else
                                    StrCampoWhere = StrCampoWhere & " AND " & CStrSQL(NTSCStr(drDwfilt("fi_val2")))

                                End If
                            End If

                        End If

                        ' With fi_null = "S", rows where the field is NULL or an empty string also
                        ' match. This text is kept in sWhereDettNull after the row is done,
                        ' because the next row on the same dimension uses its length to cut it off
                        ' again. That trim happens before this line overwrites it.
                        If NTSCStr(drDwfilt("fi_null")) = "S" Then
                            sWhereDettNull = " OR (" & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & " IS NULL) " & "OR (" & NTSCStr(dtrCodDimd(0)("tb_fieldname")) & " = '' ) "
                        Else
                            sWhereDettNull = ""
                        End If

                        ' A repeated dimension leaves its group open so the IS NULL alternatives
                        ' can go in before the closing parenthesis. A new dimension's group is
                        ' closed at once, after its IS NULL alternatives, and may be reopened
                        ' by the next row.
                        If nDime = NTSCInt(drDwfilt("fi_coddimd")) Then
                            openpar = True

                        Else
                            StrCampoWhere = StrCampoWhere & sWhereDettNull & " ) "
                        End If

                        nDime = NTSCInt(drDwfilt("fi_coddimd"))

                    End If

                    ' openpar is set only for a repeated dimension. It closes that group with this
                    ' row's NULL alternatives and " ) ", and is then cleared so the next row
                    ' starts fresh.
                    If openpar Then

                        If nGruppo = 5 Then
                            StrCampoWhere = StrCampoWhere & " ) "
                        Else
                            StrCampoWhere = StrCampoWhere & sWhereDettNull & " ) "
                        End If
                        openpar = False

                    Else

                        If nGruppo = 5 Then
                            StrCampoWhere = StrCampoWhere & sWhereDettNull
                        End If


                    End If

                    ' Each HAVING condition is appended together with its closing ")", which the
                    ' next row on the same measure strips off again. WHERE conditions already
                    ' carry their closing text.
                    If nGruppo = 5 Then
                        AccodadttPar(dttPar, "strStringaHaving", strCampoHaving & ")")
                    Else
                        AccodadttPar(dttPar, "strWHERE2", StrCampoWhere)
                    End If

                End If
                drDwfilt = Nothing
            Next

            Return True

        Catch ex As Exception
            ' sSQL stays empty throughout this method, so the error details passed on carry no SQL
            ' text.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Returns the three-letter code for the scenario number, as the Select below lists it.
    ''' Scenario 6, and any number not listed, gives an empty string, so callers need to handle ""
    ''' as "no code".
    ''' </summary>
    Public Overridable Function Analisi(ByVal nTipoScenario As Integer) As String

        Dim sAnalisi As String = ""
        Try

            ' Scenarios 9 and 10 map to "CS1" and "MOF". These are also the two scenarios that
            ' QueryGenericaWhere treats separately when it adds its classification joins to
            ' strSQLONANAGRA.
            Select Case nTipoScenario
                Case 1
                    Return "VEN"
                Case 2
                    Return "LEA"
                Case 3
                    Return "OPP"
                Case 4
                    Return "CRA"
                Case 5
                    Return "OFF"
                Case 7
                    Return "COA"
                Case 8
                    Return "COG"
                Case 9
                    Return "CS1"
                Case 10
                    Return "MOF"
                Case 11
                    Return "SCA"
                Case 12
                    Return "CAE"
                Case 13
                    Return "CAT"
                Case 14
                    Return "FLF"

                Case Else
                    Return ""

            End Select

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sAnalisi, oApp.InfoError, "", False))

        End Try
    End Function


End Class
