' Builds SQL text and runs it through the base class's Execute and OpenRecordset helpers against
' either the company database or the registry database. The methods clear mail settings, write CRM
' activities, leads and operator links, and read contracts and promotions. Methods that write more
' than one statement open a connection and a transaction, commit and close on success, and roll
' back and close on failure; the others pass Nothing as the connection. Every caught exception is
' rethrown as an NTSException built by GestError with the SQL text being run. WherePromozione
' appends article filters to a query string passed by reference, and both promotion-overlap checks
' build their queries from it.
Imports System.Data.Common

Partial Public Class CLDLBMENU
	Inherits CLD__BASE

  ''' <summary>
  ''' Resets the mail server fields of organig by setting text fields to NULL, ports to 0 and flags
  ''' to 'N'; returns True once the statement has run.
  ''' </summary>
  Public Overridable Function SvuotaConfigurazionePostaSuOrganig() As Boolean
    Dim strSQL As String = ""

    Try

      ' There is no WHERE clause, so every organig row of every company is cleared in one
      ' statement.
      strSQL = "UPDATE organig SET og_nomeserv = NULL, " & _
                "   og_portaserv = 0, " & _
                "   og_nomeservu = NULL, " & _
                "   og_portaservu = 0, " & _
                "   og_pwdmail = NULL, " & _
                "   og_securec = 'N', " & _
                "   og_ultaggmail = NULL, " & _
                "   og_securecu = 'N', " & _
                "   og_firmamail = NULL, " & _
                "   og_exchuser = NULL, " & _
                "   og_configu = NULL, " & _
                "   og_exchuseru = NULL, " & _
                "   og_pwdmailu = NULL, " & _
                "   og_authsecure = NULL, " & _
                "   og_useimap = 'N'"

      Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

      Return True

    Catch ex As Exception
      ' strSQL goes to GestError so the error report carries the statement that failed; it is
      ' still "" if the failure happens before the assignment.
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Deletes the AUTHSECURE, AUTH, LOG and PWD entries under OPZIONIUT for the two listed rp_liv1
  ''' keys; these rows live in the registry database, not the company database.
  ''' </summary>
  Public Overridable Function CancellaOpzioniRegistroConfigurazionePosta() As Boolean
    Dim strSQL As String = ""

    Try
      strSQL = "DELETE FROM REGPROP " & _
               " WHERE rp_liv1 IN ('BSEMGMAI', 'BSXXWMAI') " & _
               "   AND rp_liv2 = 'OPZIONIUT' " & _
               "   AND rp_nomprop IN ('AUTHSECURE', 'AUTH', 'LOG', 'PWD') "
      Execute(strSQL, CLE__APP.DBTIPO.DBREGISTRO, Nothing)
      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Returns tb_codtaco of the company's tabtaco row whose tb_def&lt;type&gt; column is 'S', or 0
  ''' when no row matches.
  ''' </summary>
  Public Overridable Function RitornaTipoAttivitaDefault(strDitta As String, strTipoAttivita As String) As Integer
    Dim dttTabtaco As New DataTable
    Dim strSQL As String = ""

    Try
      ' The type becomes part of a column name, so every character other than letters, digits and
      ' underscore is removed and Nothing becomes "". For example "X-1" becomes "X1" and the
      ' column tested is tb_defX1; an empty type tests tb_def itself.
      strTipoAttivita = System.Text.RegularExpressions.Regex.Replace(If(strTipoAttivita, ""), "[^A-Za-z0-9_]", "")
      strSQL = "SELECT tb_codtaco FROM tabtaco " & _
               " WHERE codditt = " & CStrSQL(strDitta) & _
               "   AND tb_def" & strTipoAttivita & " = 'S'"

      dttTabtaco = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
      ' With no ORDER BY, when several rows are flagged the code comes from whichever row the
      ' database returns first.
      If dttTabtaco.Rows.Count > 0 Then
        Return NTSCInt(dttTabtaco.Rows(0)("tb_codtaco"))
      End If
    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
    Return 0
  End Function

  '---------------------------------------------------------------------------------------
  ' Procedure : SalvaNuovaAttivita
  ' DateTime  : 19/09/2008
  '---------------------------------------------------------------------------------------
  Public Overridable Function SalvaNuovaAttivita(dttCract As DataTable) As Boolean
    ' Saves the first row of dttCract as a new cract record with a freshly numbered code, then
    ' adds one cractopp row for it; other rows of the table are ignored.
    Dim conn As DbConnection = Nothing
    Dim lCodCracAtt As Integer
    Dim strSQL As String = ""

    Try

      ' The connection and transaction are opened before numbering, so the number update and both
      ' inserts commit together or are all rolled back.
      conn = ApriDB(CLE__APP.DBTIPO.DBAZIENDA)
      ApriTrans(conn)

      ' Autonumerazione attivita
      lCodCracAtt = LegNuma(NTSCStr(dttCract.Rows(0)("codditt")),
                            "C7",
                            " ",
                            0,
                            True,
                            conn)
      ' The value read by LegNuma for series "C7" of the row's company is passed to AggNuma, and
      ' AggNuma's return value is the code that is used.
      lCodCracAtt = AggNuma(NTSCStr(dttCract.Rows(0)("codditt")),
                            "C7",
                            " ",
                            0,
                            lCodCracAtt,
                            True,
                            False,
                            "",
                            conn)
      ' The code is written into the caller's row before the INSERT is built, so
      ' GetQueryInsertValue picks it up; the caller sees the new code in its own DataTable.
      dttCract.Rows(0)("ca_codcrac") = lCodCracAtt

      ' INSERT
      strSQL = "INSERT INTO cract " & _
                        GetQueryInsertField(dttCract, "ca_", "") & " VALUES " & _
                        GetQueryInsertValue(dttCract, dttCract.Rows(0), "ca_", "")

      Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)

      ' The cractopp row pairs the new activity code with ca_opnome, status 'E', and the row's
      ' ca_dataes and ca_oraes converted through NTSCDate and NTSCDec.
      With dttCract.Rows(0)
        ' INSERT DAL RESPONSABILE PASSATO
        strSQL = "INSERT INTO cractopp (cap_codcrac, cap_opcrmincpr, cap_status, cap_dataes, cap_oraes) " & _
                " VALUES (" & lCodCracAtt & ", " & CStrSQL(.Item("ca_opnome")) & ", 'E', " & _
                CDataSQL(NTSCDate(.Item("ca_dataes"))) & ", " & _
                "         " & CDblSQL(NTSCDec(.Item("ca_oraes"))) & ")"
        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)
      End With

      ' The transaction is committed before the connection is closed.
      ChiudiTrans()
      conn.Close()

      Return True

    Catch ex As Exception
      ' Rollback runs only while a transaction is open, and the connection is closed only if it
      ' was opened; the error is then rethrown.
      If IsInTrans Then AnnullaTrans()
      If conn IsNot Nothing Then conn.Close()
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Adds a lead with code -1 for each company in tabanaz that has none yet; the NOT EXISTS test
  ''' means repeat calls insert nothing. GetDate() is evaluated by SQL Server.
  ''' </summary>
  Public Overridable Function GeneraLeadFittizio() As Boolean
    Dim strSQL As String = ""

    Try

      strSQL = "INSERT INTO leads (codditt, le_codlead, le_descr1, le_ultagg, le_privacy) " & _
                  " SELECT codditt, -1, 'Lead Fittizio', GetDate(), 'S'   " & _
                  "FROM tabanaz " & _
                  " WHERE NOT EXISTS (SELECT leads.codditt FROM leads " & _
                  "                   WHERE le_codlead = -1 " & _
                  "                     AND leads.codditt = tabanaz.codditt)"

      Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function


  ''' <summary>
  ''' Returns the acclead rows of one company whose opcr_codlead equals the lead; the vbTab inside
  ''' the text only acts as whitespace in the SQL.
  ''' </summary>
  Public Overridable Function TrovaAccessiLeadDaLead(strDitta As String, lLead As Integer) As DataTable
    Dim strSQL As String = ""

    Try

      strSQL = "SELECT DISTINCT acclead.* FROM acclead" & vbTab & _
              " WHERE acclead.codditt = " & CStrSQL(strDitta) & _
              "   AND opcr_codlead = " & lLead

      Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Returns acclead rows for the CRM user joined to organig rows with the same company and lead
  ''' code and a non-empty og_coperat; no company filter is applied.
  ''' </summary>
  Public Overridable Function TrovaOperatoriGuestDaAccessiLead(strUtenteCRM As String) As DataTable
    Dim strSQL As String = ""

    Try

      strSQL = "SELECT DISTINCT og_coperat, acclead.* FROM acclead" & vbTab & _
              " INNER JOIN organig ON organig.codditt = acclead.codditt AND og_codlead = opcr_codlead " & _
              " WHERE opcr_opnome = " & CStrSQL(strUtenteCRM) & _
              "   AND og_coperat <> ''"

      Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Links two operators in surelaz in both directions, or reactivates an existing link; returns
  ''' False without touching the company database when the check below fails.
  ''' </summary>
  Public Overridable Function CreaRelazione(strUser1 As String, strUser2 As String) As Boolean
    Dim conn As DbConnection = Nothing
    Dim dttRelazione As New DataTable
    Dim lId As Integer
    Dim strSQL As String = ""

    lId = 0

    Try

      ' Controllo che siano operatori validi
      strSQL = "SELECT * FROM operat " & _
               " WHERE OpNome IN (" & CStrSQL(strUser1) & ", " & CStrSQL(strUser2) & ") " & _
               "   AND OpSuTipoUser <> 'N'"

      ' Exactly two rows are required, so the method returns False when either name is missing,
      ' when either has OpSuTipoUser 'N', or when the same name is passed twice.
      If OpenRecordset(strSQL, CLE__APP.DBTIPO.DBREGISTRO, Nothing).Rows.Count <> 2 Then
        Return False
      End If

      conn = ApriDB(CLE__APP.DBTIPO.DBAZIENDA)
      ApriTrans(conn)

      ' Controllo se ci sia già la relazione
      strSQL = "SELECT TOP 1 * FROM surelaz " & _
               " WHERE sur_opnome  = " & CStrSQL(strUser2) & _
               "   AND sur_opnome2 = " & CStrSQL(strUser1)

      ' Only the user2→user1 row is tested; when it is found, the update below reactivates both
      ' directions together.
      If OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn).Rows.Count = 0 Then
        ' Non c'è ancora, aggiungo allora i record

        ' Prendo l'ID piu alto
        strSQL = "SELECT MAX(sur_relid) AS sur_relid FROM surelaz"
        ' Ids come from the highest sur_relid in the whole table. For example, if the maximum is
        ' 10, the user1→user2 row gets 11 and the reverse row gets 12.
        dttRelazione = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)
        If dttRelazione.Rows.Count = 0 Then
          lId = 1
        Else
          lId = NTSCInt(dttRelazione.Rows(0)("sur_relid")) + 1
        End If

        'Aggiungo la relazione
        strSQL = "INSERT INTO surelaz (sur_relid, sur_opnome, sur_opnome2) " & _
                 " VALUES (" & lId & ", " & CStrSQL(strUser1) & ", " & CStrSQL(strUser2) & ")"
        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)

        ' The second row stores the reverse direction with the next id, so the pair can be found
        ' starting from either user.
        strSQL = "INSERT INTO surelaz (sur_relid, sur_opnome, sur_opnome2) " & _
                 " VALUES (" & (lId + 1) & ", " & CStrSQL(strUser2) & ", " & CStrSQL(strUser1) & ")"
        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)

      Else
        ' C'è già, quindi rendo tutto attivo
        strSQL = "UPDATE surelaz SET sur_attiva = 'S' " & _
                 " WHERE sur_opnome  IN (" & CStrSQL(strUser1) & ", " & CStrSQL(strUser2) & ") " & _
                 "   AND sur_opnome2 IN (" & CStrSQL(strUser1) & ", " & CStrSQL(strUser2) & ")"
        ' Both columns are limited to the two names, so the rows in both directions get sur_attiva
        ' 'S'.
        Execute(strSQL, CLE__APP.DBTIPO.DBAZIENDA, conn)
      End If

      ChiudiTrans()
      conn.Close()

      Return True

    Catch ex As Exception
      If IsInTrans Then AnnullaTrans()
      If conn IsNot Nothing Then conn.Close()
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Returns at most six refites rows for the account and destination that are valid on dtDatPromo,
  ''' with rows for a specific destination listed first.
  ''' </summary>
  Public Overridable Function CaricaContrattiCliente(strDitta As String, lConto As Integer, lCoddest As Integer, dtDatPromo As Date, dOraPromo As Decimal) As DataTable
    Dim strSQL As String = ""
    Dim strDestinazione As String = ""
    Dim dttContoFatt As DataTable

    Try

      ' When a positive destination is given and the SoloPromozioniDestinazione setting is "0",
      ' destination 0 is also accepted. For example, destination 5 gives "IN (0, 5)" with the
      ' setting at "0" and "IN (5)" otherwise; a destination of 0 or less gives IN with that value
      ' alone.
      If lCoddest > 0 Then
        If GetSettingBus("BSREPROM", "OPZIONI", ".", "SoloPromozioniDestinazione", "0", ".", "0") = "0" Then
          strDestinazione = "0, "
        End If
      End If

      ' When the global flag is set, the account is replaced by its invoicing account if that
      ' value is positive. For example, account 1001 with an_contfatt 2002 is queried as 2002,
      ' while an_contfatt 0 keeps 1001.
      If oApp.oGvar.bRilevaContrattiDaContoFatt AndAlso lConto > 0 Then
        strSQL = "SELECT an_contfatt FROM anagra WHERE codditt = " & CStrSQL(strDitta) & " AND an_conto = " & lConto
        dttContoFatt = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
        ' Se trovato il cliente
        If dttContoFatt.Rows.Count > 0 Then
          ' Prendo il suo conto fatturazione
          If NTSCInt(dttContoFatt.Rows(0)("an_contfatt")) > 0 Then
            lConto = NTSCInt(dttContoFatt.Rows(0)("an_contfatt"))
          End If
        End If
      End If

      ' The date must fall between ret_dtiniz and ret_dtscad, and tabrett's tb_dtscad must not be
      ' earlier; types with tb_sologpv 'S' are excluded. ret_coddest DESC puts a specific
      ' destination before 0 before TOP 6 cuts the list.
      strSQL = "SELECT TOP 6 refites.* FROM refites " & _
               " INNER JOIN tabrett ON tabrett.codditt = refites.codditt AND tb_codrett = ret_codrett " & _
               " WHERE refites.codditt = " & CStrSQL(strDitta) & _
               "   AND ret_conto = " & lConto & _
               "   AND ret_coddest IN (" & strDestinazione & lCoddest & ") " & _
               "   AND tb_sologpv <> 'S'" & _
               "   AND " & CDataSQL(dtDatPromo) & " BETWEEN ret_dtiniz AND ret_dtscad" & _
               "   AND tb_dtscad >= " & CDataSQL(dtDatPromo) & " ORDER BY ret_coddest DESC, ret_codtes"

      Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Same date checks and ordering as CaricaContrattiCliente, but selected by agent through
  ''' ret_codcage, with no destination or tb_sologpv filter and no account substitution.
  ''' </summary>
  Public Overridable Function CaricaContrattiAgente(strDitta As String, lAgente As Integer, dtDatPromo As Date, dOraPromo As Decimal) As DataTable
    Dim strSQL As String = ""

    Try

      strSQL = "SELECT TOP 6 refites.* FROM refites " & _
               " INNER JOIN tabrett ON tabrett.codditt = refites.codditt AND tb_codrett = ret_codrett " & _
               " WHERE refites.codditt = " & CStrSQL(strDitta) & _
               "   AND ret_codcage = " & lAgente & _
               "   AND " & CDataSQL(dtDatPromo) & " BETWEEN ret_dtiniz AND ret_dtscad" & _
               "   AND tb_dtscad >= " & CDataSQL(dtDatPromo) & " ORDER BY ret_coddest DESC, ret_codtes"

      Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Loads every listsar row of the list into dttOut and returns True; failures throw instead of
  ''' returning False.
  ''' </summary>
  Public Overridable Function ArticoliInListaSelezionata(strDitta As String, lCodlsar As Integer, ByRef dttOut As DataTable) As Boolean
    Dim strSQL As String = ""

    Try
      strSQL = "SELECT listsar.* FROM listsar" & _
               " WHERE codditt = " & CStrSQL(strDitta) & _
               " AND lsa_codlsar = " & lCodlsar

      dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
      Return True
    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Returns True when no article of the company satisfies the filters of both promotions together,
  ''' and False when at least one article falls under both.
  ''' </summary>
  Public Overridable Function ControllaPromoArticoli(strDitta As String, dtrPromo1 As DataRow, dtrPromo2 As DataRow) As Boolean
    Dim strSQL As String = ""
    Dim dttArticoli As DataTable

    Try

      ' Both filters are appended with AND, so the query finds the articles the two promotions
      ' share. For example, group 3 in one promotion and article A1 in the other matches only when
      ' A1 belongs to group 3.
      strSQL = "SELECT ar_codart FROM artico " & _
               " WHERE artico.codditt = " & CStrSQL(strDitta)
      If Not WherePromozione(strDitta, dtrPromo1, strSQL) Then Return False
      If Not WherePromozione(strDitta, dtrPromo2, strSQL) Then Return False

      dttArticoli = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

      If dttArticoli.Rows.Count > 0 Then
        Return False
      End If

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Same overlap test as ControllaPromoArticoli, limited to the single article strCodart.
  ''' </summary>
  Public Overridable Function ControllaPromoSingoloArticolo(strDitta As String, dtrPromo1 As DataRow, dtrPromo2 As DataRow, strCodart As String) As Boolean
    Dim strSQL As String = ""
    Dim dttArticoli As DataTable

    Try

      strSQL = "SELECT ar_codart FROM artico " & _
               " WHERE artico.codditt = " & CStrSQL(strDitta) & _
               " AND artico.ar_codart = " & CStrSQL(strCodart)
      If Not WherePromozione(strDitta, dtrPromo1, strSQL) Then Return False
      If Not WherePromozione(strDitta, dtrPromo2, strSQL) Then Return False

      dttArticoli = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)

      If dttArticoli.Rows.Count > 0 Then
        Return False
      End If

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function


  ''' <summary>
  ''' Appends the article filter of one promotion row to strSQL. A specific article takes
  ''' precedence, then an article list, then any mix of group, subgroup and family; when none is set
  ''' nothing is appended and every article matches.
  ''' </summary>
  Public Overridable Function WherePromozione(strDitta As String, dtrPromo As DataRow, ByRef strSQL As String) As Boolean

    Try

      If NTSCStr(dtrPromo("tb_codart")) <> "" Then
        strSQL &= " AND ar_codart = " & CStrSQL(dtrPromo("tb_codart"))
      Else
        If NTSCInt(dtrPromo("tb_codlsar")) > 0 Then
          strSQL &= " AND ar_codart IN (SELECT lsa_codart FROM listsar" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND lsa_codlsar = " & NTSCInt(dtrPromo("tb_codlsar")) & ")"

        Else
          ' Group, subgroup and family add up. For example, tb_gruppo 2, tb_sotgru 0 and
          ' tb_codcfam "F" append ar_gruppo = 2 and ar_famprod equal to CStrSQL("F").
          If NTSCInt(dtrPromo("tb_gruppo")) > 0 Then
            strSQL &= " AND ar_gruppo = " & NTSCInt(dtrPromo("tb_gruppo"))
          End If
          If NTSCInt(dtrPromo("tb_sotgru")) > 0 Then
            strSQL &= " AND ar_sotgru = " & NTSCInt(dtrPromo("tb_sotgru"))
          End If
          If NTSCStr(dtrPromo("tb_codcfam")).Trim <> "" Then
            strSQL &= " AND ar_famprod = " & CStrSQL(dtrPromo("tb_codcfam"))
          End If
        End If
      End If

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Restituisce il tipo di tessera dalla tessera inserita
  ''' </summary>
  Public Overridable Function CaricaTipoTesseraDaTessera(strDitta As String,
                                     lTessera As Integer,
                                     ByRef dttTipoTessera As DataTable) As Boolean
    Dim strSQL As String = ""

    Try

      ' Code 0 loads the company's tabrett rows with tb_tipo 'N'; any other code loads the tabrett
      ' row linked through refites to that ret_codtes.
      If lTessera = 0 Then
        strSQL = "SELECT tabrett.* FROM tabrett " & _
                 " WHERE codditt = " & CStrSQL(strDitta) & _
                 " AND tb_tipo = 'N'"
      Else
        strSQL = "SELECT tabrett.* FROM tabrett " & _
                 " INNER JOIN refites ON tabrett.codditt = refites.codditt AND tb_codrett = ret_codrett " & _
                 " WHERE tabrett.codditt = " & CStrSQL(strDitta) & _
                 " AND refites.ret_codtes = " & lTessera
      End If

      dttTipoTessera = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Carica le promozioni relative al tipo di tessera passato
  ''' </summary>
  Public Overridable Function CaricaPromoDaTipoTessera(strDitta As String,
                                   lTipoTessera As Integer,
                                   lReparto As Integer,
                                   lStabilimento As Integer,
                                   bApplicabiliAdesso As Boolean,
                                   dtDate As Date,
                                   dOra As Decimal,
                                   ByRef dttPromo As DataTable) As Boolean
    Dim strSQL As String = ""

    Try
      ' The constant xx_ columns and backcolor_row -1 give the returned table extra columns for
      ' its user to fill, and xx_prior carries rel_prior. Only enabled links to the given type are
      ' returned.
      strSQL = "SELECT tabrepr.*, 0 AS xx_npromo, 0 AS xx_nprclie, 0 AS xx_contratto, 0 AS xx_agente, 0 AS xx_nagente, rel_prior AS xx_prior, -1 AS backcolor_row " & _
               " FROM tabrepr " & _
               " LEFT JOIN relinkpt ON tabrepr.codditt = relinkpt.codditt AND tabrepr.tb_codrepr = relinkpt.rel_codrepr " & _
               " WHERE tabrepr.codditt = " & CStrSQL(strDitta) & _
               " AND relinkpt.rel_codrett = " & lTipoTessera & _
               " AND rel_abilitato = 'S'"
      ' When either code is non-zero, a promotion qualifies if it has no reparto and no rereprom
      ' rows, if tb_codrere equals the reparto, or if a rereprom row matches the reparto or the
      ' stabilimento with rp_codrere 0. When both codes are 0 no such filter is applied.
      If lReparto <> 0 Or lStabilimento <> 0 Then
        strSQL &= " AND ((tb_codrere = 0 AND (SELECT count(*)" & _
                              "               FROM rereprom" & _
                              "              WHERE rereprom.codditt = tabrepr.codditt" & _
                              "                AND rp_codrepr = tb_codrepr) = 0)" & _
                  "      OR tb_codrere = " & lReparto & _
                  " OR (SELECT count(*)" & _
                                              "            FROM rereprom" & _
                                              "           WHERE rereprom.codditt = tabrepr.codditt" & _
                                              "             AND rp_codrepr = tb_codrepr" & _
                                              "             AND (rp_codrere = " & lReparto & _
                                              "              OR (rp_codstab = " & lStabilimento & _
                                              "              AND rp_codrere = 0))) > 0)"

      End If
      ' Only when bApplicabiliAdesso is set, the date must fall within tb_datini..tb_datfin, the
      ' time within tb_orini..tb_orfin, and the weekday flag must be 'S'.
      If bApplicabiliAdesso Then
        strSQL &= " AND " & CDataSQL(dtDate) &
                       " BETWEEN tb_datini AND tb_datfin " &
                       " AND " & CDblSQL(dOra) &
                       " BETWEEN tb_orini AND tb_orfin "

        ' The weekday picks the flag column; for example, a Wednesday date adds tb_flmer = 'S'.
        Select Case dtDate.DayOfWeek
          Case DayOfWeek.Monday
            strSQL &= " AND tb_fllun = 'S'"
          Case DayOfWeek.Tuesday
            strSQL &= " AND tb_flmar = 'S'"
          Case DayOfWeek.Wednesday
            strSQL &= " AND tb_flmer = 'S'"
          Case DayOfWeek.Thursday
            strSQL &= " AND tb_flgio = 'S'"
          Case DayOfWeek.Friday
            strSQL &= " AND tb_flven = 'S'"
          Case DayOfWeek.Saturday
            strSQL &= " AND tb_flsab = 'S'"
          Case DayOfWeek.Sunday
            strSQL &= " AND tb_fldom = 'S'"
        End Select
      End If
      ' Results are ordered by link priority, so the highest-priority promotions come first.
      strSQL &= " ORDER BY rel_prior "

      dttPromo = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

  Public Overridable Function CaricaPromoSpecificheCliente(strDitta As String,
                                 lConto As Integer,
                                 lReparto As Integer,
                                 dtDate As Date,
                                 dOra As Decimal,
                                 ByRef dttPromo As DataTable) As Boolean
    Dim strSQL As String = ""

    Try
      ' tb_npromo is multiplied by the number of relinkpc links between this promotion and this
      ' account; for example, 2 with 3 links gives 6. The link's dates are returned under the
      ' names tb_datini and tb_datfin.
      strSQL = "SELECT (tb_npromo * (SELECT COUNT(codditt) FROM relinkpc AS relinkpc_2 " &
                       " WHERE(relinkpc_2.codditt = tabrepr.codditt And relinkpc_2.rel_codrepr = tb_codrepr) " &
                       " AND relinkpc_2.rel_conto = " & lConto & ")) AS tb_npromo, " &
               "  rel_datini AS tb_datini, rel_datfin AS tb_datfin, " &
               " tabrepr.*, 0 AS xx_npromo, 0 AS xx_nprclie, 0 AS xx_contratto, 0 AS xx_prior " &
               " FROM tabrepr " &
               " LEFT JOIN relinkpc ON tabrepr.codditt = relinkpc.codditt AND tabrepr.tb_codrepr = relinkpc.rel_codrepr " &
               " WHERE tabrepr.codditt = " & CStrSQL(strDitta) &
               " AND relinkpc.rel_conto = " & lConto &
               " AND relinkpc.rel_progr = (SELECT Min(rel_progr) FROM relinkpc AS relinkpc_3" &
                           " WHERE relinkpc_3.codditt = tabrepr.codditt And relinkpc_3.rel_codrepr = tb_codrepr" &
                           " AND relinkpc_3.rel_conto = " & lConto & ") "
      ' A reparto of 0 skips this filter; otherwise promotions with no reparto or with the given
      ' reparto both qualify.
      If lReparto <> 0 Then
        strSQL &= " AND (tb_codrere = 0 OR tb_codrere = " & lReparto & ")"
      End If
      ' The date is checked against the link's own period, while the time range still comes from
      ' tabrepr.
      strSQL &= " AND " & CDataSQL(dtDate) &
                     " BETWEEN rel_datini AND rel_datfin " &
                     " AND " & CDblSQL(dOra) &
                     " BETWEEN tb_orini AND tb_orfin "

      ' Unlike CaricaPromoDaTipoTessera, the weekday flag is always checked here because there is
      ' no bApplicabiliAdesso switch.
      Select Case dtDate.DayOfWeek
        Case DayOfWeek.Monday
          strSQL &= " AND tb_fllun = 'S'"
        Case DayOfWeek.Tuesday
          strSQL &= " AND tb_flmar = 'S'"
        Case DayOfWeek.Wednesday
          strSQL &= " AND tb_flmer = 'S'"
        Case DayOfWeek.Thursday
          strSQL &= " AND tb_flgio = 'S'"
        Case DayOfWeek.Friday
          strSQL &= " AND tb_flven = 'S'"
        Case DayOfWeek.Saturday
          strSQL &= " AND tb_flsab = 'S'"
        Case DayOfWeek.Sunday
          strSQL &= " AND tb_fldom = 'S'"
      End Select

      dttPromo = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
    End Try
  End Function

End Class
