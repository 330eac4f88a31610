' Keeps organisation rows (organig) and contact rows (contatti) in step, and copies mail settings
' from organig into emailconf. Linking an organisation to a contact fills the contact's blank
' fields from the organisation, stores the contact key in og_contatto, then pushes the merged
' contact data back to every organisation linked to that contact. AggiornaContattoDaOrganizzazione
' overwrites the contact from one organisation and ends with the same back-propagation. The two
' public entry points open their own connection and transaction and undo it on failure.
' AggiornaOrganizzazioniDaContatto and EliminaOrganizzazioniLeadFittizio run on the caller's
' connection and leave the transaction to the caller.
Imports System.data.oleDb

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE
Imports SytaVan.CLDUTDB

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

#Region "Organizzazione"


    ''' <summary>
    ''' Collega una Organizzazione a un Contatto
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function CollegaOrganizzazioneAContatto(ByVal dtrOrganig As DataRow, ByVal dtrContatto As DataRow) As Boolean

        ' Starts as Nothing so the Catch closes the connection only if ApriDB returned one.
        Dim dbConn As Common.DbConnection = Nothing

        ' Passed to GestError in the Catch to describe the failing statement.
        Dim strSQL As String = ""
        ' Collects "column = value, " fragments; every fragment ends with a comma and a space, and
        ' those two characters are stripped before the UPDATE is built.
        Dim strUPD As String = ""

        Try

            dbConn = ApriDB()

            ' The contact update, the organig link and the back-propagation all run in this one
            ' transaction, so they succeed or are undone together.
            ApriTrans(dbConn)

            ' A field is copied only when the organisation value is not empty and the contact
            ' value is blank after trimming. The organisation value is not trimmed, so a value of
            ' only spaces still counts as filled. Example: og_citta "Roma" with co_citta "  "
            ' appends "co_citta = " plus CStrSQL of "Roma".
            If NTSCStr(dtrOrganig("og_descont")) <> "" And NTSCStr(dtrContatto("co_descont")).Trim = "" Then
                strUPD &= "co_descont = " & CStrSQL(dtrOrganig("og_descont")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_descont2")) <> "" And NTSCStr(dtrContatto("co_descont2")).Trim = "" Then
                strUPD &= "co_descont2 = " & CStrSQL(dtrOrganig("og_descont2")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_titolo")) <> "" And NTSCStr(dtrContatto("co_titolo")).Trim = "" Then
                strUPD &= "co_titolo = " & CStrSQL(dtrOrganig("og_titolo")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_indir")) <> "" And NTSCStr(dtrContatto("co_indir")).Trim = "" Then
                strUPD &= "co_indir = " & CStrSQL(dtrOrganig("og_indir")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_cap")) <> "" And NTSCStr(dtrContatto("co_cap")).Trim = "" Then
                strUPD &= "co_cap = " & CStrSQL(dtrOrganig("og_cap")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_citta")) <> "" And NTSCStr(dtrContatto("co_citta")).Trim = "" Then
                strUPD &= "co_citta = " & CStrSQL(dtrOrganig("og_citta")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_prov")) <> "" And NTSCStr(dtrContatto("co_prov")).Trim = "" Then
                strUPD &= "co_prov = " & CStrSQL(dtrOrganig("og_prov")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_stato")) <> "" And NTSCStr(dtrContatto("co_stato")).Trim = "" Then
                strUPD &= "co_stato = " & CStrSQL(dtrOrganig("og_stato")) & ", "
            End If

            ' The date is tested as text, then converted with NTSCDate and CDataSQL to build the
            ' SQL literal.
            If NTSCStr(dtrOrganig("og_datnasc")) <> "" And NTSCStr(dtrContatto("co_datnasc")).Trim = "" Then
                strUPD &= "co_datnasc = " & CDataSQL(NTSCDate(dtrOrganig("og_datnasc"))) & ", "
            End If

            If NTSCStr(dtrOrganig("og_sesso")) <> "" And NTSCStr(dtrContatto("co_sesso")).Trim = "" Then
                strUPD &= "co_sesso = " & CStrSQL(dtrOrganig("og_sesso")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_coperat")) <> "" And NTSCStr(dtrContatto("co_coperat")).Trim = "" Then
                strUPD &= "co_coperat = " & CStrSQL(dtrOrganig("og_coperat")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_fbuser")) <> "" And NTSCStr(dtrContatto("co_fbuser")).Trim = "" Then
                strUPD &= "co_fbuser = " & CStrSQL(dtrOrganig("og_fbuser")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_fbpwd")) <> "" And NTSCStr(dtrContatto("co_fbpwd")).Trim = "" Then
                strUPD &= "co_fbpwd = " & CStrSQL(dtrOrganig("og_fbpwd")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_twitteruser")) <> "" And NTSCStr(dtrContatto("co_twitteruser")).Trim = "" Then
                strUPD &= "co_twitteruser = " & CStrSQL(dtrOrganig("og_twitteruser")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_twitterpwd")) <> "" And NTSCStr(dtrContatto("co_twitterpwd")).Trim = "" Then
                strUPD &= "co_twitterpwd = " & CStrSQL(dtrOrganig("og_twitterpwd")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_skypeuser")) <> "" And NTSCStr(dtrContatto("co_skypeuser")).Trim = "" Then
                strUPD &= "co_skypeuser = " & CStrSQL(dtrOrganig("og_skypeuser")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_skypepwd")) <> "" And NTSCStr(dtrContatto("co_skypepwd")).Trim = "" Then
                strUPD &= "co_skypepwd = " & CStrSQL(dtrOrganig("og_skypepwd")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_telefpers")) <> "" And NTSCStr(dtrContatto("co_telefpers")).Trim = "" Then
                strUPD &= "co_telefpers = " & CStrSQL(dtrOrganig("og_telefpers")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_faxpers")) <> "" And NTSCStr(dtrContatto("co_faxpers")).Trim = "" Then
                strUPD &= "co_faxpers = " & CStrSQL(dtrOrganig("og_faxpers")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_emailpers")) <> "" And NTSCStr(dtrContatto("co_emailpers")).Trim = "" Then
                strUPD &= "co_emailpers = " & CStrSQL(dtrOrganig("og_emailpers")) & ", "
            End If

            If NTSCStr(dtrOrganig("og_cellpers")) <> "" And NTSCStr(dtrContatto("co_cellpers")).Trim = "" Then
                strUPD &= "co_cellpers = " & CStrSQL(dtrOrganig("og_cellpers")) & ", "
            End If

            ' Numeric fields treat 0 as empty. Example: og_codstco 5 with co_codstco 0 appends
            ' "co_codstco = 5, ", while co_codstco 3 keeps 3.
            If NTSCInt(dtrOrganig("og_codstco")) <> 0 And NTSCInt(dtrContatto("co_codstco")) = 0 Then
                strUPD &= "co_codstco = " & NTSCInt(dtrOrganig("og_codstco")) & ", "
            End If

            If NTSCInt(dtrOrganig("og_referente")) <> 0 And NTSCInt(dtrContatto("co_referente")) = 0 Then
                strUPD &= "co_referente = " & NTSCInt(dtrOrganig("og_referente")) & ", "
            End If

            'Se sono stati valorizzati campi del contatto da quelli dell'organizzazione...
            If strUPD <> "" Then

                'aggiorno il contatto con i dati provenienti dall'organizzazione
                strUPD = "UPDATE contatti SET " & strUPD.Remove(strUPD.Length - 2) & " WHERE co_progr = " & NTSCInt(dtrContatto("co_progr"))

                ' Runs on dbConn so it belongs to the open transaction.
                Execute(strUPD, , dbConn)

            End If

            'Imposta l'organizzazione collegata al contatto.
            strSQL = "UPDATE organig SET og_contatto = " & NTSCInt(dtrContatto("co_progr")) & _
                     " WHERE codditt = " & CStrSQL(dtrOrganig("codditt")) & _
                     "   AND og_progr = " & NTSCInt(dtrOrganig("og_progr"))

            Execute(strSQL, , dbConn)

            ' Copies the merged contact data back into every organisation linked to this contact,
            ' including this one. Where both rows already held different non-blank values, the
            ' contact's value ends up in the organisation. Before that, it deletes the surplus
            ' rows with og_codlead -1.
            AggiornaOrganizzazioniDaContatto(NTSCInt(dtrContatto("co_progr")), dbConn)

            ' The transaction is ended before the connection is closed.
            ChiudiTrans()

            dbConn.Close()

            Return True

        Catch ex As Exception
            ' The rollback runs only if a transaction is still open. The error is then rethrown as
            ' an NTSException built by GestError.
            If IsInTrans() Then AnnullaTrans()
            If dbConn IsNot Nothing Then dbConn.Close()
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Aggiorna Contatto da Organizzazione
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function AggiornaContattoDaOrganizzazione(ByVal strDitta As String, ByVal lOrganig As Integer) As Boolean

        Dim dttOrganig As DataTable = Nothing

        Dim oConn As Common.DbConnection = Nothing

        Dim strSQL As String = ""

        Try

            ' Reads the organisation before the connection and transaction are opened. Its
            ' og_contatto is used after the UPDATE. If no row matches, Rows(0) throws there and
            ' the Catch undoes the UPDATE.
            RitornaOrganizzazioneDaProgressivo(strDitta, lOrganig, dttOrganig)

            oConn = ApriDB()

            ApriTrans(oConn)

            ' Unlike the link step, this overwrites every listed contact field, even with empty
            ' organisation values. The contact is reached through og_contatto = co_progr, so an
            ' organisation without a matching contact updates nothing. co_coperat is taken from
            ' the organisation only when og_codlead and og_conto are both 0; otherwise the contact
            ' keeps its own value.
            strSQL = "UPDATE contatti SET co_descont = og_descont, " & _
                     "                    co_descont2 = og_descont2, " & _
                     "                    co_titolo = og_titolo, " & _
                     "                    co_indir = og_indir, " & _
                     "                    co_cap = og_cap, " & _
                     "                    co_citta = og_citta, " & _
                     "                    co_prov = og_prov, " & _
                     "                    co_stato = og_stato, " & _
                     "                    co_datnasc = og_datnasc, " & _
                     "                    co_sesso = og_sesso, " & _
                     "                    co_coperat = CASE WHEN og_codlead = 0 AND og_conto = 0 THEN og_coperat ELSE co_coperat END, " & _
                     "                    co_fbuser = og_fbuser, " & _
                     "                    co_fbpwd = og_fbpwd, " & _
                     "                    co_twitteruser = og_twitteruser, " & _
                     "                    co_twitterpwd = og_twitterpwd, " & _
                     "                    co_skypeuser = og_skypeuser, " & _
                     "                    co_skypepwd = og_skypepwd, " & _
                     "                    co_telefpers = og_telefpers, " & _
                     "                    co_faxpers = og_faxpers, " & _
                     "                    co_emailpers = og_emailpers, " & _
                     "                    co_cellpers = og_cellpers, " & _
                     "                    co_codstco = og_codstco, " & _
                     "                    co_referente = og_referente " & _
                     " FROM organig INNER JOIN contatti ON og_contatto = co_progr " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     "   AND og_progr = " & lOrganig

            Execute(strSQL, , oConn)

            ' Round trip: the contact now carries this organisation's data, and the call copies it
            ' into every other organisation linked to the same contact.
            AggiornaOrganizzazioniDaContatto(NTSCInt(dttOrganig.Rows(0)("og_contatto")), oConn)

            ' Reached only when both statements succeeded, so the contact and its organisations
            ' are committed together.
            ChiudiTrans()

            oConn.Close()

            Return True

        Catch ex As Exception
            If IsInTrans() Then AnnullaTrans()
            If oConn IsNot Nothing Then oConn.Close()
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Aggiorna Organizzazioni collegate a Contatto
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function AggiornaOrganizzazioniDaContatto(ByVal lContatto As Integer, ByVal dbConn As Common.DbConnection) As Boolean

        Dim strSQL As String = ""

        Try

            ' Runs before the UPDATE, so the deleted rows are never updated.
            EliminaOrganizzazioniLeadFittizio(lContatto, dbConn)

            ' Mirror of the contact update, in the other direction. It has no codditt filter, so
            ' organisation rows of every codditt linked to this contact are rewritten. og_coperat
            ' is replaced only where og_codlead and og_conto are both 0.
            strSQL = "UPDATE organig SET og_descont = co_descont, " & _
                     "                   og_descont2 = co_descont2, " & _
                     "                   og_titolo = co_titolo, " & _
                     "                   og_indir = co_indir, " & _
                     "                   og_cap = co_cap, " & _
                     "                   og_citta = co_citta, " & _
                     "                   og_prov = co_prov, " & _
                     "                   og_stato = co_stato, " & _
                     "                   og_datnasc = co_datnasc, " & _
                     "                   og_sesso = co_sesso, " & _
                     "                   og_coperat = CASE WHEN og_codlead = 0 AND og_conto = 0 THEN co_coperat ELSE og_coperat END, " & _
                     "                   og_fbuser = co_fbuser, " & _
                     "                   og_fbpwd = co_fbpwd, " & _
                     "                   og_twitteruser = co_twitteruser, " & _
                     "                   og_twitterpwd = co_twitterpwd, " & _
                     "                   og_skypeuser = co_skypeuser, " & _
                     "                   og_skypepwd = co_skypepwd, " & _
                     "                   og_telefpers = co_telefpers, " & _
                     "                   og_faxpers = co_faxpers, " & _
                     "                   og_emailpers = co_emailpers, " & _
                     "                   og_cellpers = co_cellpers, " & _
                     "                   og_codstco = co_codstco, " & _
                     "                   og_referente = co_referente " & _
                     " FROM organig INNER JOIN contatti ON og_contatto = co_progr " & _
                     " WHERE og_contatto = " & lContatto

            ' Uses the caller's connection and opens no transaction. On failure it rethrows
            ' without rolling back, leaving that to the caller's Catch.
            Execute(strSQL, , dbConn)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Elimina le Organizzazioni Fittizie collegate ai Contatti
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function EliminaOrganizzazioniLeadFittizio(ByVal lContatto As Integer, ByVal dbConn As Common.DbConnection) As Boolean

        Dim strSQL As String = ""

        Try

            ' Deletes this contact's rows with og_codlead -1, but only when the correlated count
            ' finds more than one organig row for the same codditt and contact. Example: within
            ' one codditt, contact 12 has a -1 row and an ordinary row, so the count is 2 and the
            ' -1 row is removed. A -1 row that stands alone has a count of 1 and is kept.
            strSQL = "DELETE FROM organig " & _
                     " WHERE og_contatto = " & lContatto & _
                     "   AND og_codlead = -1 " & _
                     "   AND 1 < (SELECT COUNT(codditt) FROM organig AS o2 " & _
                     "             WHERE o2.codditt = organig.codditt " & _
                     "               AND o2.og_contatto = organig.og_contatto) "

            Execute(strSQL, , dbConn)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ritorna Organizzazioni collegate a un Contatto
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function RitornaOrganizzazioniCollegateAContatto(ByVal lContatto As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' Returns all organisation rows linked to the contact across every codditt. The table
            ' is empty when none are linked, and dttOut is replaced.
            strSQL = "SELECT * FROM organig " & _
                     " WHERE og_contatto = " & lContatto

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ritorna Organizzazione in base al progressivo
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function RitornaOrganizzazioneDaProgressivo(ByVal strDitta As String, ByVal lOrganig As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' Selects by codditt and og_progr. The result can be empty, and
            ' AggiornaContattoDaOrganizzazione reads Rows(0) without checking.
            strSQL = "SELECT * FROM organig " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     "   AND og_progr = " & lOrganig

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region

#Region "Scripts Posta standard da Organig"

    ''' <summary>
    ''' Returns True as soon as emailconf holds at least one row of any kind. It checks no
    ''' particular organisation or user.
    ''' </summary>
    Public Overridable Function VerificaDatiTrasferiti() As Boolean

        Dim dttTmp As DataTable = Nothing

        Dim strSQL As String = ""

        Try

            strSQL = "SELECT TOP 1 * FROM emailconf "

            dttTmp = OpenRecordset(strSQL)

            Return (dttTmp.Rows.Count > 0)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ritorna un Datatable contenente le organizzazioni di ORGANIG con configurazione di posta
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Overridable Function RitornaConfigurazioniPostaOrganig() As DataTable

        Dim strSQL As String = ""

        Try

            ' Keeps organisations that have an email and at least one of the two server names,
            ' without filtering by codditt.
            strSQL = "SELECT * FROM organig " & _
                     " WHERE (og_nomeserv IS NOT NULL OR og_nomeservu IS NOT NULL)" & _
                     " AND og_email IS NOT NULL "

            Return OpenRecordset(strSQL)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Aggiunge i campi alla tabella EMAILCONF partendo dai campi presenti in ORGANIG
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overridable Function AggiungiConfigurazioneEmailDaOrganig(ByVal dtrOrganig As DataRow) As Boolean

        Dim strSQL As String = ""

        Try

            With dtrOrganig

                ' Looks for an existing configuration with the same user and email pair. If one
                ' exists, the method returns True without inserting, so repeated runs add no
                ' duplicates.
                strSQL = "SELECT * FROM emailconf " & _
                         " WHERE em_user = " & CStrSQL(.Item("og_coperat")) & _
                         "   AND em_email = " & CStrSQL(.Item("og_email"))

                Dim dttEmaiconf As DataTable = OpenRecordset(strSQL)

                If dttEmaiconf.Rows.Count > 0 Then Return True

                ' The values must stay in the same order as the column list. Ports go through
                ' NTSCInt, the last-update date through NTSCDate and CDataSQL, and all other
                ' fields through CStrSQL.
                strSQL = "INSERT INTO emailconf (em_user, em_email, em_exchuser, em_pwdmail, em_authsecure, em_useimap, em_nomeserv, em_portaserv, " & _
                         "                       em_securec, em_configu, em_nomeservu, em_portaservu, em_securecu, em_exchuseru, em_pwdmailu, em_ultaggmail, " & _
                         "                       em_firmamail) " & _
                         " VALUES (" & CStrSQL(.Item("og_coperat")) & "," & _
                         CStrSQL(.Item("og_email")) & "," & _
                         CStrSQL(.Item("og_exchuser")) & "," & _
                         CStrSQL(.Item("og_pwdmail")) & "," & _
                         CStrSQL(.Item("og_authsecure")) & "," & _
                         CStrSQL(.Item("og_useimap")) & "," & _
                         CStrSQL(.Item("og_nomeserv")) & "," & _
                         NTSCInt(.Item("og_portaserv")) & ", " & _
                         CStrSQL(.Item("og_securec")) & "," & _
                         CStrSQL(.Item("og_configu")) & ", " & _
                         CStrSQL(.Item("og_nomeservu")) & ", " & _
                         NTSCInt(.Item("og_portaservu")) & ", " & _
                         CStrSQL(.Item("og_securecu")) & ", " & _
                         CStrSQL(.Item("og_exchuseru")) & ", " & _
                         CStrSQL(.Item("og_pwdmailu")) & ", " & _
                         CDataSQL(NTSCDate(.Item("og_ultaggmail"))) & ", " & _
                         CStrSQL(.Item("og_firmamail")) & ")"

            End With

            ' Called without a connection argument, because this method opens no connection or
            ' transaction of its own.
            Execute(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region

End Class
