' Keeps records in the allole table for documents whose author is tagged with a 'BUSINESS-'
' prefix, and copies a company's staged budget into a job's budget tables. GetAllole finds the
' ao_progress of an existing allole row that matches a document, using key fields chosen by the
' record type. SovrascriviAllole either inserts a new row numbered from the 'OO' counter or
' updates the existing row named by lProgresl. The 'BUSINESS-' plus user name that
' SovrascriviAllole writes into ao_redattore is the same prefix GetAllole filters on.
' GeneraNumcommeca_CreaBudget copies every 'C' row of probudget and probudgetd into budget and
' budgetd under one job number.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLN__CFG
Imports System.Windows.Forms
Imports SytaVan.CLD__BASE

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' Returns only ao_progress, through the ByRef ds, for rows matching the company, type, tipork
    ''' and file name plus the type-specific keys; arguments that the chosen type does not use are
    ''' ignored.
    ''' </summary>
    Public Overridable Function GetAllole(ByVal strDitta As String, ByVal strTipo As String _
              , ByVal strTipork As String, ByVal strNomedoc As String _
              , ByVal strStrcod As String, ByVal lCodice As Integer _
              , ByVal lCommeca As Integer, ByVal lLotto As Integer _
              , ByVal strTipodoc As String, ByVal nAnnoDoc As Integer _
              , ByVal strSerieDoc As String, ByVal lNumdoc As Integer _
              , ByVal strMatric As String, ByVal lRigadoc As Integer _
              , ByVal lCodlead As Integer, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""
        Try

            ' Left(ao_redattore, 9) covers exactly the nine characters of 'BUSINESS-', and UPPER
            ' makes the prefix match case-insensitive, so rows whose author is written as
            ' 'BUSINESS-' plus a user name are found for any user.
            strSQL = "SELECT ao_progress FROM allole WHERE codditt = " & CStrSQL(strDitta) _
                        & " AND ao_tipo = " & CStrSQL(strTipo) _
                        & " AND ao_tipork = " & CStrSQL(strTipork) _
                        & " AND UPPER(Left(ao_redattore, 9)) = 'BUSINESS-' AND ao_nomedoc = " & CStrSQL(strNomedoc)

            'prendo un record che assomigli al documento selezionato 
            Select Case strTipo
                ' Each type adds its own key columns; for example strTipo "C" with lCodice 123
                ' appends " AND ao_codice = 123". A type not listed here adds nothing, so only the
                ' base filter applies and several rows may come back.
                Case "A", "D"
                    strSQL = strSQL & " AND ao_strcod = " & CStrSQL(strStrcod)
                Case "C"
                    strSQL = strSQL & " AND ao_codice = " & lCodice
                Case "K"
                    strSQL = strSQL & " AND ao_commeca = " & lCommeca
                Case "L"
                    strSQL = strSQL & " AND ao_lotto = " & lLotto
                Case "M", "O"
                    strSQL = strSQL & " AND ao_codice = " & lCodice _
                        & " AND ao_tipodoc = " & CStrSQL(strTipodoc) _
                        & " AND ao_annodoc = " & nAnnoDoc _
                        & " AND ao_seriedoc = " & CStrSQL(strSerieDoc) _
                        & " AND ao_numdoc = " & lNumdoc

                ' Same as "M"/"O" except that the document type is not part of the key.
                Case "P"
                    strSQL = strSQL & " AND ao_codice = " & lCodice _
                        & " AND ao_annodoc = " & nAnnoDoc _
                        & " AND ao_seriedoc = " & CStrSQL(strSerieDoc) _
                        & " AND ao_numdoc = " & lNumdoc
                Case "N"
                    strSQL = strSQL & " AND ao_strcod = " & CStrSQL(strStrcod) _
                        & " AND ao_matric = " & CStrSQL(strMatric)
                ' The most specific key: the document fields of "M"/"O" plus the row number and
                ' ao_codlead.
                Case "!"
                    strSQL = strSQL & " AND ao_codice = " & lCodice _
                         & " AND ao_tipodoc = " & CStrSQL(strTipodoc) _
                         & " AND ao_annodoc = " & nAnnoDoc _
                         & " AND ao_seriedoc = " & CStrSQL(strSerieDoc) _
                         & " AND ao_numdoc = " & lNumdoc _
                         & " AND ao_rigadoc = " & lRigadoc _
                         & " AND ao_codlead = " & lCodlead
            End Select

            ' The function returns True whenever the query runs, whether or not any row matched,
            ' so callers must check the rows in ds to know if a record exists.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "ALLOLE", Nothing, Nothing)

            GetAllole = True
        Catch ex As Exception
            ' The SQL built so far is passed to GestError, so the error report includes the
            ' statement that failed.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' bEsisteAllole chooses between INSERT and UPDATE. lProgresl is read only by the UPDATE, and
    ''' most other arguments only by the INSERT.
    ''' </summary>
    Public Overridable Function SovrascriviAllole(ByVal strDitta As String, ByVal bEsisteAllole As Boolean _
                                    , ByVal strTipo As String, ByVal lCodice As Integer _
                                    , ByVal strStrcod As String, ByVal strTipodoc As String, ByVal nAnnoDoc As Integer _
                                    , ByVal strSerieDoc As String, ByVal lNumdoc As Integer _
                                    , ByVal lRigadoc As Integer, ByVal lCommeca As Integer, ByVal lLotto As Integer _
                                    , ByVal strMatric As String, ByVal strDescr As String _
                                    , ByVal strCartella As String, ByVal strNomedoc As String _
                                    , ByVal strTipork As String, ByVal lControp As Integer _
                                    , ByVal lCodlead As Integer, ByVal lCodoppo As Integer _
                                    , ByVal lCodchia As Integer, ByVal lNumcontr As Integer _
                                    , ByVal lProgresl As Integer) As Boolean
        Dim lAoProgress As Integer
        Dim sqlField As String
        Dim strSQL As String = ""
        Try
            ' Columns are matched to the VALUES list by position (32 of each), so a column added
            ' here needs a value in the same place below.
            sqlField = "codditt, ao_tipo, ao_codice, ao_progress, ao_strcod" & _
                                     ", ao_tipodoc, ao_annodoc, ao_seriedoc, ao_numdoc, ao_rigadoc" & _
                                     ", ao_commeca, ao_lotto, ao_matric, ao_descr, ao_classe" & _
                                     ", ao_classeole, ao_descr2, ao_argom, ao_ultagg, ao_datins" & _
                                     ", ao_ubicaz, ao_autore, ao_redattore, ao_progresl, ao_cartella" & _
                                     ", ao_nomedoc, ao_tipork, ao_controp, ao_codlead, ao_codoppo" & _
                                     ", ao_codchia, ao_numcontr"

            If Not bEsisteAllole Then
                ' The number read from counter "OO" by LegNuma goes to AggNuma, and the value
                ' AggNuma returns becomes both ao_progress and ao_progresl of the new row.
                lAoProgress = LegNuma(strDitta, "OO", "", 0, True)
                lAoProgress = AggNuma(strDitta, "OO", "", 0, lAoProgress, False, True, "", Nothing)
                ' Empty strcod, tipodoc, seriedoc and matric are written as a single space, so
                ' strSerieDoc "" is stored as ' '. ao_ultagg and ao_datins both receive the
                ' current time. ao_classe and ao_classeole are blank, and ao_descr2, ao_argom,
                ' ao_ubicaz and ao_autore are NULL.
                strSQL = "INSERT INTO allole" & _
                        " (" & sqlField & ")" & _
                        " VALUES (" & _
                            CStrSQL(strDitta) & _
                            ", " & CStrSQL(strTipo) & _
                            ", " & lCodice & _
                            ", " & lAoProgress & _
                            ", " & CStrSQL(IIf(strStrcod = "", " ", strStrcod)) & _
                            ", " & CStrSQL(IIf(strTipodoc = "", " ", strTipodoc)) & _
                            ", " & nAnnoDoc & _
                            ", " & CStrSQL(IIf(strSerieDoc = "", " ", strSerieDoc)) & _
                            ", " & lNumdoc & _
                            ", " & lRigadoc & _
                            ", " & lCommeca & _
                            ", " & lLotto & _
                            ", " & CStrSQL(IIf(strMatric = "", " ", strMatric)) & _
                            ", " & CStrSQL(strDescr) & _
                            ", ' '" & _
                            ", ' '" & _
                            ", NULL" & _
                            ", NULL" & _
                            ", " & CDataOraSQL(Now) & _
                            ", " & CDataOraSQL(Now) & _
                            ", NULL" & _
                            ", NULL" & _
                            ", " & CStrSQL("BUSINESS-" & oApp.User.Nome) & _
                            ", " & lAoProgress & _
                            ", " & CStrSQL(strCartella) & _
                            ", " & CStrSQL(strNomedoc) & _
                            ", " & CStrSQL(strTipork) & _
                            ", " & lControp & _
                            ", " & lCodlead & _
                            ", " & lCodoppo & _
                            ", " & lCodchia & _
                            ", " & lNumcontr & _
                        ")"

            Else
                ' Only the timestamp, author, folder and file name change. The row is found by
                ' matching ao_progress to lProgresl, and the type and key arguments play no part
                ' here.
                strSQL = "UPDATE allole SET" & _
                            " ao_ultagg = " & CDataOraSQL(Now) & _
                            ", ao_redattore = " & CStrSQL("BUSINESS-" & oApp.User.Nome) & _
                            ", ao_cartella = " & CStrSQL(strCartella) & _
                            ", ao_nomedoc = " & CStrSQL(strNomedoc) & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND ao_progress = " & lProgresl
            End If

            ' Both branches run through the same Execute call on the company database.
            Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

            SovrascriviAllole = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function
    ''' <summary>
    ''' Reads the company's probudget and probudgetd rows with tipork 'C' and writes each one into
    ''' budget and budgetd with tipork 'C', escomp 0, codcena 0, codcfam ' ' and commeca set to
    ''' lComme. This method does not remove the probudget rows.
    ''' </summary>
    Public Overridable Function GeneraNumcommeca_CreaBudget(ByVal strDitta As String, ByVal lComme As Integer) As Boolean
        Dim idx As Integer = 0
        Dim strSQL As String = ""
        Dim dtt As New DataTable
        Try
            'Le righe che ho inserito,
            'devono essermi associate il numero commessa che mi è ritornato
            strSQL = "SELECT pb_riga, pb_subcommeca, pb_conto, pb_origine, pb_darave, pb_unmis " & _
                "FROM probudget " & _
                "WHERE pb_tipork = 'C' AND codditt = " & CStrSQL(strDitta) _
                & " ORDER BY codditt, pb_tipork, pb_riga"

            ' The ORDER BY makes the budget rows go in by increasing pb_riga.
            dtt = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
            If dtt.Rows.Count > 0 Then
                idx = 0
                For idx = 0 To dtt.Rows.Count - 1

                    Dim rigaB As DataRow = dtt.Rows(idx)

                    ' The row number is converted with NTSCDec and written through CDblSQL, and
                    ' the account with NTSCInt. The other probudget columns are copied as quoted
                    ' strings.
                    strSQL = "INSERT INTO budget (codditt, bu_tipork, bu_escomp, bu_commeca, bu_codcena, bu_codcfam, bu_riga, bu_subcommeca, bu_conto, bu_origine, bu_darave, bu_unmis) VALUES (" & _
                        CStrSQL(strDitta) & " " & _
                        ", 'C'" & _
                        ", 0" & _
                        ", " & lComme & _
                        ", 0" & _
                        ", ' '" & _
                        ", " & CDblSQL(NTSCDec(rigaB("pb_riga"))) & _
                        ", " & CStrSQL(rigaB("pb_subcommeca")) & _
                        ", " & NTSCInt(rigaB("pb_conto")) & _
                        ", " & CStrSQL(rigaB("pb_origine")) & _
                        ", " & CStrSQL(rigaB("pb_darave")) & _
                        ", " & CStrSQL(rigaB("pb_unmis")) & _
                        ")"

                    rigaB = Nothing

                    ' A failed insert, for example a row already present for this job, is ignored
                    ' and the loop moves on to the next row.
                    Try
                        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
                    Catch
                    End Try

                Next
            End If
            ' The first table is released before dtt is reused for the detail rows; the Finally
            ' releases the second one.
            dtt.Clear()
            dtt.Dispose()
            ' The detail rows are read without ORDER BY, so their insert order follows whatever
            ' the database returns.
            strSQL = "SELECT * " & _
               "FROM probudgetd WHERE pbd_tipork = 'C' AND codditt = " & CStrSQL(strDitta)

            dtt = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
            If dtt.Rows.Count > 0 Then
                idx = 0
                For idx = 0 To dtt.Rows.Count - 1

                    Dim rigaB As DataRow = dtt.Rows(idx)

                    ' Row numbers, article and process codes and descriptions are copied from
                    ' probudgetd, and the same fixed key values as in the header copy are used.
                    strSQL = "INSERT INTO budgetd (codditt, bud_tipork, bud_escomp, bud_commeca, bud_codcena, bud_codcfam, bud_riga, bud_rigaa, bud_codart, bud_desart, bud_codlavo, bud_deslavo, bud_unmis) VALUES (" & _
                        CStrSQL(strDitta) & _
                        ", 'C'" & _
                        ", 0" & _
                        ", " & lComme & _
                        ", 0" & _
                        ", ' '" & _
                        ", " & CDblSQL(NTSCDec(rigaB("pbd_riga"))) & _
                        ", " & NTSCInt(rigaB("pbd_rigaa")) & _
                        ", " & CStrSQL(rigaB("pbd_codart")) & _
                        ", " & CStrSQL(rigaB("pbd_desart")) & _
                        ", " & NTSCInt(rigaB("pbd_codlavo")) & _
                        ", " & CStrSQL(rigaB("pbd_deslavo")) & _
                        ", " & CStrSQL(rigaB("pbd_unmis")) & _
                        ")"

                    rigaB = Nothing

                    ' As in the header loop, each detail insert's failure is ignored on its own.
                    Try
                        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
                    Catch
                    End Try

                Next
            End If

            ' The result is True even if some single inserts were ignored above. Only errors
            ' outside those inner Try blocks reach the Catch.
            GeneraNumcommeca_CreaBudget = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Runs on success and on error, and releases whichever table dtt points to at that
            ' moment.
            dtt.Clear()
            dtt.Dispose()
        End Try
    End Function
End Class
