' Builds SQL select-list fragments that turn coded columns into readable text, using the parameter
' table dttPar as shared state through ScrividttPar, LeggidttPar and AccodadttPar. StringaNumerica
' chooses a zero-padding width for a numeric code column and appends a CASE expression to
' "strStringa" that shows the code followed by its description. ComponiCaseAnaext reads the
' company's tabaext settings and stores in "strTmpAnaext" a CASE that maps a combo letter to its
' label. Both methods return True, or rethrow any error as NTSException after passing it to
' GestError.
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' dtrTmp supplies tb_fieldname (the code column), tb_fieldnamd (the description column) and
    ''' tb_alias, while dtrTmp2 supplies ds_valcombo. Each call appends one more fragment to
    ''' "strStringa" and overwrites "nZeri" and, on some paths, "strTmp".
    ''' </summary>
    Public Overridable Function StringaNumerica(ByRef dttPar As System.Data.DataTable, ByVal dtrTmp As System.Data.DataRow, ByVal dtrTmp2 As System.Data.DataRow) As Boolean
        Dim strThisFunction As String = ""

        Try

            With dtrTmp

                ' "nZeri" is reset on every call so a width chosen for an earlier column does not
                ' carry over. A width of 0 means the code is shown without padding.
                ScrividttPar(dttPar, "nZeri", "0")

                ' Padding is considered only when ds_valcombo is "E", compared case-insensitively.
                ' For any other value "nZeri" stays 0.
                If UCase(CLN__STD.NTSCStr(dtrTmp2!ds_valcombo)) = "E" Then
                    ' These two full names are matched before the suffix lookup and get width 9.
                    ' Their suffix "controp" would otherwise fall in the width-4 group below.
                    If CLN__STD.NTSCStr(dtrTmp!tb_fieldname) = "prinot.pn_controp" Or CLN__STD.NTSCStr(dtrTmp!tb_fieldname) = "scaden.sc_controp" Then
                        ScrividttPar(dttPar, "nZeri", "9")
                    Else
                        ' Keeps the text after the first underscore, in lower case. For
                        ' "anagra.an_conto", InStr finds "_" at position 10, so Mid starts at 11
                        ' and gives "conto". If there is no underscore, InStr returns 0 and the
                        ' whole name is kept.
                        ScrividttPar(dttPar, "strTmp", LCase(Mid(CLN__STD.NTSCStr(dtrTmp!tb_fieldname), InStr(1, CLN__STD.NTSCStr(dtrTmp!tb_fieldname), "_") + 1)))
                        Select Case LeggidttPar(dttPar, "strTmp")

                            Case "gruppo"
                                ScrividttPar(dttPar, "nZeri", "2")

                            Case "agente", "agente2", "categ", "causale", "claprov", "clascon", "codagen", "codagen2", "codappr" _
                                , "codarea", "codcana", "codcage", "codcage2", "codcamp", "codcena", "codcope", "codcptr" _
                                , "codlavo", "codmarc", "codperv", "codseta", "codstag", "codtipa", "codiva", "codperv", "codtaco" _
                                , "codtchi", "codmast", "codmsos", "codpaga", "codtopp", "codtpro", "codvalu", "controa" _
                                , "controp", "fase", "lotto", "magaz", "magstock", "sotgru", "tipobf", "zona"
                                ScrividttPar(dttPar, "nZeri", "4")

                            Case "codforn", "codlead", "codoppo", "codpartn", "conseg", "contfatt", "conto", "coddest" _
                                    , "coddest2", "contoca", "contocf", "contocg", "contocontr", "forn", "forn2", "opinc" _
                                    , "opinc2", "opinc3", "opinc4", "opresp", "opricc", "commeca", "codmaca"
                                ScrividttPar(dttPar, "nZeri", "9")

                            ' Suffixes not listed above are passed to RidefinisciStringaNumerica,
                            ' which can set "nZeri". If it leaves the value alone, it stays 0 and
                            ' the unpadded form is used.
                            Case Else
                                RidefinisciStringaNumerica(dttPar)

                        End Select
                    End If
                End If

                If CLN__STD.NTSCInt(LeggidttPar(dttPar, "nZeri")) = 0 Then
                    ' STR pads the number with leading spaces, so LTRIM/RTRIM strip them and give
                    ' text such as "123 - Description". A NULL description shows '***' instead.
                    ' Every fragment ends in " , " so the next one can be appended directly.
                    AccodadttPar(dttPar, "strStringa", " CASE WHEN " & CLN__STD.NTSCStr(!tb_fieldnamd) & " IS NULL THEN '***' ELSE LTRIM(RTRIM(STR(" & CLN__STD.NTSCStr(!tb_fieldname) & "))) + ' - ' + " & CLN__STD.NTSCStr(!tb_fieldnamd) & " END AS " & CLN__STD.NTSCStr(!tb_alias) & " , ")
                Else
                    ' The number is prefixed with nZeri zeros and RIGHT keeps the last nZeri
                    ' characters. With nZeri = 4 and a code of 12, this gives RIGHT('0000' + '12',
                    ' 4) = '0012'. A code with more digits than nZeri keeps only its rightmost
                    ' nZeri digits, so 123456 becomes '3456'.
                    AccodadttPar(dttPar, "strStringa", " CASE WHEN " & CLN__STD.NTSCStr(!tb_fieldnamd) & " IS NULL THEN '***' ELSE RIGHT('" & "".PadLeft(CLN__STD.NTSCInt(LeggidttPar(dttPar, "nZeri")), "0"c) & "' + LTRIM(RTRIM(STR(" & CLN__STD.NTSCStr(!tb_fieldname) & "))), " & LeggidttPar(dttPar, "nZeri") & ") + ' - ' + " & CLN__STD.NTSCStr(!tb_fieldnamd) & " END AS " & CLN__STD.NTSCStr(!tb_alias) & " , ")
                End If

            End With

            Return True

        Catch ex As Exception

            Throw New NTSException(CLN__STD.GestError(ex, Me, strThisFunction, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' strCombo selects one of anaext.ax_combo1, ax_combo2 or ax_combo3, and strAlias names the
    ''' resulting column. If no tabaext row is found, or strCombo matches none of the three,
    ''' "strTmpAnaext" is not written and keeps whatever value it already had.
    ''' </summary>
    Public Overridable Function ComponiCaseAnaext(ByRef dttPar As System.Data.DataTable, ByVal strCombo As String, ByVal strAlias As String) As Boolean

        Dim dtsDati As System.Data.DataSet = Nothing
        Dim strSQL As String = ""

        Dim dtrDati As System.Data.DataRow

        Try

            ' The company code is read from "strDitta" in dttPar and quoted by CStrSQL. Only rows
            ' with tb_tipork = 'C' are selected.
            strSQL = "SELECT * FROM tabaext WHERE codditt = " & CLN__STD.CStrSQL(LeggidttPar(dttPar, "strDitta")) & " AND tb_tipork = 'C'"

            dtsDati = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "TABAEXT", Nothing, Nothing)

            If dtsDati.Tables("TABAEXT").Rows.Count <> 0 Then

                ' Only the first returned row is used to supply the labels.
                dtrDati = dtsDati.Tables("TABAEXT").Rows(0)

                If strCombo = "anaext.ax_combo1" Then
                    ScrividttPar(dttPar, "strTmpAnaext", _
                                 "CASE WHEN anaext.ax_combo1 = 'A' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_A)) & _
                                 " WHEN anaext.ax_combo1 = 'B' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_B)) & _
                                 " WHEN anaext.ax_combo1 = 'C' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_C)) & _
                                 " WHEN anaext.ax_combo1 = 'D' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_D)) & _
                                 " WHEN anaext.ax_combo1 = 'E' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_E)) & _
                                 " WHEN anaext.ax_combo1 = 'F' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_F)) & _
                                 " WHEN anaext.ax_combo1 = 'G' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_G)) & _
                                 " WHEN anaext.ax_combo1 = 'H' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_H)) & _
                                 " WHEN anaext.ax_combo1 = 'I' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom1_I)) & _
                                 " END AS " & strAlias & " , ")
                End If

                If strCombo = "anaext.ax_combo2" Then
                    ' The second combo maps only the letters A–E.
                    ScrividttPar(dttPar, "strTmpAnaext", _
                                 "CASE WHEN anaext.ax_combo2 = 'A' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom2_A)) & _
                                 " WHEN anaext.ax_combo2 = 'B' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom2_B)) & _
                                 " WHEN anaext.ax_combo2 = 'C' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom2_C)) & _
                                 " WHEN anaext.ax_combo2 = 'D' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom2_D)) & _
                                 " WHEN anaext.ax_combo2 = 'E' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom2_E)) & _
                                 " END AS " & strAlias & " , ")
                End If

                If strCombo = "anaext.ax_combo3" Then
                    ' The third combo maps A–I, then L–V, with no branches for J or K. Like the
                    ' other combos, any unmatched value gives NULL.
                    ScrividttPar(dttPar, "strTmpAnaext", _
                                 "CASE WHEN anaext.ax_combo3 = 'A' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_A)) & _
                                 " WHEN anaext.ax_combo3 = 'B' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_B)) & _
                                 " WHEN anaext.ax_combo3 = 'C' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_C)) & _
                                 " WHEN anaext.ax_combo3 = 'D' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_D)) & _
                                 " WHEN anaext.ax_combo3 = 'E' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_E)) & _
                                 " WHEN anaext.ax_combo3 = 'F' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_F)) & _
                                 " WHEN anaext.ax_combo3 = 'G' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_G)) & _
                                 " WHEN anaext.ax_combo3 = 'H' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_H)) & _
                                 " WHEN anaext.ax_combo3 = 'I' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_I)) & _
                                 " WHEN anaext.ax_combo3 = 'L' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_L)) & _
                                 " WHEN anaext.ax_combo3 = 'M' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_M)) & _
                                 " WHEN anaext.ax_combo3 = 'N' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_N)) & _
                                 " WHEN anaext.ax_combo3 = 'O' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_O)) & _
                                 " WHEN anaext.ax_combo3 = 'P' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_P)) & _
                                 " WHEN anaext.ax_combo3 = 'Q' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_Q)) & _
                                 " WHEN anaext.ax_combo3 = 'R' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_R)) & _
                                 " WHEN anaext.ax_combo3 = 'S' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_S)) & _
                                 " WHEN anaext.ax_combo3 = 'T' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_T)) & _
                                 " WHEN anaext.ax_combo3 = 'U' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_U)) & _
                                 " WHEN anaext.ax_combo3 = 'V' THEN " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrDati!tb_helpcom3_V)) & _
                                 " END AS " & strAlias & " , ")
                End If

                dtrDati = Nothing
            End If

            Return True

        Catch ex As Exception

            ' The query text is passed to GestError so that the error report shows which statement
            ' failed.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

End Class
