' Checks whether a series code may be used by a company, either in server mode or by one shop,
' reports whether a shop is connected, and keeps organizations (organig) linked to contacts
' (contatti). Each method builds a SQL string, runs it through OpenRecordset or Execute, and turns
' any failure into an NTSException that carries the SQL text being run. CreaNuovoContatto is the
' only method that opens its own connection and transaction. It passes that connection to
' RitornaNumeratoreContatti, so the new contact number is read inside the same transaction that
' inserts the contact and updates the organization.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
#End Region

Partial Public Class CLDLBMENU
	Inherits CLD__BASE


	''' <summary>
	''' Returns False as soon as a shop with a reoffconf row claims the series, either as its
	''' default (tb_seriedef) or through the repcrkconf rows reached via tabrepc and tabrere. It
	''' returns True only when neither query finds a row. GPVCheckNegozioDisconnesso treats a
	''' reoffconf row as "connected", so a series is allowed in server mode only when no connected
	''' shop uses it.
	''' </summary>
	Public Overridable Function GPVSerieAmmessaServer(ByVal strDitta As String, ByVal strSerie As String) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Controllo se serie ammessa all'interno della ditta collegata in modalità server
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Dim dtbTemp As DataTable


		Try
			strSQL = "SELECT tb_seriedef " _
					& "FROM tabstab " _
					& "   INNER JOIN reoffconf ON tabstab.codditt = reoffconf.codditt AND rc_codstab = tb_codstab " _
					& " WHERE tabstab.codditt = " & CStrSQL(strDitta) _
					& " AND tb_seriedef = " & CStrSQL(strSerie)

			' Only the row count matters here. Which shop matched is not read.
			dtbTemp = OpenRecordset(strSQL)

			If dtbTemp.Rows.Count > 0 Then
				Return False
			End If

			' The joins lead from a repcrkconf series to a shop code, and that shop must also
			' appear in reoffconf for the company, as in the first query.
			strSQL = "SELECT rc_serie " _
					& "FROM repcrkconf " _
					& "   INNER JOIN tabrepc ON repcrkconf.codditt = tabrepc.codditt AND rc_codrepc = tabrepc.tb_codrepc " _
					& "   INNER JOIN tabrere ON repcrkconf.codditt = tabrere.codditt AND tabrere.tb_codrere = tabrepc.tb_codrere " _
					& "   INNER JOIN reoffconf ON repcrkconf.codditt = reoffconf.codditt AND reoffconf.rc_codstab = tb_codstab " _
					& " WHERE repcrkconf.codditt = " & CStrSQL(strDitta) _
					& " AND rc_serie = " & CStrSQL(strSerie)

			dtbTemp = OpenRecordset(strSQL)

			If dtbTemp.Rows.Count > 0 Then
				Return False
			End If

			Return True

		Catch ex As Exception
			' strSQL still holds whichever of the two queries failed, so the error reports that
			' exact statement.
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try

	End Function


	''' <summary>
	''' Uses the opposite logic to GPVSerieAmmessaServer: True when this shop owns the series. For
	''' example, if shop 3 has tb_seriedef "A", asking for "A" with lNegozio 3 returns True from the
	''' first query, and the second query never runs.
	''' </summary>
	Public Overridable Function GPVSerieAmmessaNegozio(ByVal strDitta As String, ByVal strSerie As String, ByVal lNegozio As Integer) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Controllo se serie ammessa nella ditta/negozio selezionate
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Dim dtbTemp As DataTable


		Try
			strSQL = "SELECT tb_seriedef " _
					& "FROM tabstab " _
					& " WHERE codditt = " & CStrSQL(strDitta) _
					& " AND tb_codstab = " & lNegozio _
					& " AND tb_seriedef = " & CStrSQL(strSerie)

			dtbTemp = OpenRecordset(strSQL)

			If dtbTemp.Rows.Count > 0 Then
				Return True
			End If

			' This query has no join to reoffconf, so the shop's connection state plays no part in
			' this check.
			strSQL = "SELECT rc_serie " _
					& "FROM repcrkconf " _
					& "   INNER JOIN tabrepc ON repcrkconf.codditt = tabrepc.codditt AND rc_codrepc = tabrepc.tb_codrepc " _
					& "   INNER JOIN tabrere ON repcrkconf.codditt = tabrere.codditt AND tabrere.tb_codrere = tabrepc.tb_codrere " _
					& " WHERE repcrkconf.codditt = " & CStrSQL(strDitta) _
					& " AND tb_codstab = " & lNegozio _
					& " AND rc_serie = " & CStrSQL(strSerie)

			dtbTemp = OpenRecordset(strSQL)

			If dtbTemp.Rows.Count > 0 Then
				Return True
			End If

			Return False

		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try

	End Function

	''' <summary>
	''' Always returns True when no exception occurs. The real result is in strTipo: "S" when the
	''' company has no reoffconf row for the shop, "C" when it has one.
	''' </summary>
	Public Overridable Function GPVCheckNegozioDisconnesso(ByVal strDitta As String, ByVal lCodStab As Integer, ByRef strTipo As String) As Boolean
		' -----------------------------------------------------------------------------------------------
		'	Controllo se il negozio passato è connesso o disconnesso alla ditta passata
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Dim dtbTemp As DataTable

		Try
			strSQL = "SELECT rc_codstab FROM reoffconf" _
					 & " WHERE codditt = " & CStrSQL(strDitta) _
					 & " AND rc_codstab = " & lCodStab
			dtbTemp = OpenRecordset(strSQL)

			If dtbTemp.Rows.Count = 0 Then
				strTipo = "S"	'Non trovato, il negozio è disconnesso
			Else
				strTipo = "C"
			End If

			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try

	End Function


#Region "Gestione Organizzazioni"

	''' <summary>
	''' Loads every column of every organization, with no company filter.
	''' </summary>
	Public Overridable Function CaricaOrganizzazioni(ByRef dttOut As DataTable) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Carica tabella delle organizzazioni
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			strSQL = "SELECT * FROM organig "
			dttOut = OpenRecordset(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function VerificaPresenzaOrganizzazioni() As Boolean
		' -----------------------------------------------------------------------------------------------
		' Verifica presenza organizzazioni
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Dim dttTemp As DataTable

		Try

			' TOP 1 limits the read to at most one row, which is enough to learn whether the table
			' is empty.
			strSQL = "SELECT TOP 1 * FROM organig"

			dttTemp = OpenRecordset(strSQL)
			If dttTemp.Rows.Count > 0 Then
				Return True
			End If

			Return False
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function VerificaPresenzaContatti() As Boolean
		' -----------------------------------------------------------------------------------------------
		' Verifica presenza contatti 
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Dim dttTemp As DataTable

		Try

			' Same single-row existence test, applied to contatti.
			strSQL = "SELECT TOP 1 * FROM contatti"

			dttTemp = OpenRecordset(strSQL)
			If dttTemp.Rows.Count > 0 Then
				Return True
			End If

			Return False
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function


	Public Overridable Function RitornaOrganizzazioniOrfane(ByRef dttOut As DataTable) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Carica tabella delle organizzazioni che non hanno contatti collegati
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			' An og_contatto of 0 marks an organization with no linked contact. This is also the
			' value AzzeraContattiSuOrganizzazioni writes.
			strSQL = "SELECT * FROM organig " _
					& " WHERE og_contatto = 0"
			dttOut = OpenRecordset(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function RitornaOrganizzazioniCollegamentiInesistenti(ByRef dttOut As DataTable) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Carica tabella delle organizzazioni con contatto collegato inesistente
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			' Returns organizations whose og_contatto matches no co_progr. Rows with og_contatto 0
			' are returned as well, unless some contact has co_progr 0.
			strSQL = "SELECT * FROM organig " _
					& " WHERE NOT EXISTS (SELECT co_progr FROM contatti WHERE co_progr = og_contatto)"
			dttOut = OpenRecordset(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function AzzeraContattiSuOrganizzazioni() As Boolean
		' -----------------------------------------------------------------------------------------------
		' Azzera contatto collegato
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			' There is no WHERE clause, so every organization in every company loses its link.
			' After this, RitornaOrganizzazioniOrfane returns the whole table.
			strSQL = "UPDATE organig" _
					& " SET og_contatto = 0"
			Execute(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function CercaContattiPerNomeCognome(ByVal strCognome As String, ByVal strNome As String, ByRef dttOut As DataTable) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Carica tabella dei contatti
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			' Trimming first means input made only of spaces is handled like a blank field in the
			' tests below.
			strCognome = strCognome.Trim
			strNome = strNome.Trim
			If strCognome = "" And strNome = "" Then
				' With both fields blank, no filter is applied and the whole contatti table is
				' returned.
				strSQL = "SELECT * FROM contatti"
			Else
				If strCognome = "" Then
					' A single given value is compared by exact equality against both name
					' columns. For example, strNome "Rossi" finds rows whose co_descont or
					' co_descont2 is "Rossi".
					strSQL = "SELECT * FROM contatti " _
									& " WHERE " & CStrSQL(strNome) & " IN (co_descont, co_descont2)"

				ElseIf strNome = "" Then
					strSQL = "SELECT * FROM contatti " _
									& " WHERE " & CStrSQL(strCognome) & " IN (co_descont, co_descont2)"
				Else
					' Each column must equal one of the two values, so the order in which they
					' were stored does not matter. For example, co_descont "Mario" with
					' co_descont2 "Rossi" matches strCognome "Rossi" and strNome "Mario". A row
					' with "Rossi" in both columns also matches.
					strSQL = "SELECT * FROM contatti " _
									& " WHERE co_descont IN (" & CStrSQL(strCognome) & ", " & CStrSQL(strNome) & ") " _
									& "   AND co_descont2 IN  (" & CStrSQL(strCognome) & ", " & CStrSQL(strNome) & ")"
				End If
			End If
			dttOut = OpenRecordset(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	Public Overridable Function CercaContattiPerNomeCognomeEsatto(ByVal strCognome As String, ByVal strNome As String, ByRef dttOut As DataTable) As Boolean
		' -----------------------------------------------------------------------------------------------
		' Carica tabella dei contatti
		' -----------------------------------------------------------------------------------------------
		Dim strSQL As String = ""
		Try
			strCognome = strCognome.Trim
			strNome = strNome.Trim
			' Unlike CercaContattiPerNomeCognome, this always applies the two-column condition,
			' even when one input is blank.
			strSQL = "SELECT * FROM contatti " _
					& " WHERE co_descont IN (" & CStrSQL(strCognome) & ", " & CStrSQL(strNome) & ") " _
					& "   AND co_descont2 IN  (" & CStrSQL(strCognome) & ", " & CStrSQL(strNome) & ")"
			dttOut = OpenRecordset(strSQL)
			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Copies the personal fields of an organig row into a new contatti row, then stores the new
	''' number in that organization's og_contatto, and returns the number. Both statements run on
	''' one connection inside one transaction, so either both are saved or both are rolled back.
	''' </summary>
	Public Overridable Function CreaNuovoContatto(ByVal dtrOrganig As DataRow) As Integer
		' -----------------------------------------------------------------------------------------------
		' Crea il nuovo contatto a partire dall'organizzazione
		' -----------------------------------------------------------------------------------------------
		Dim dbTemp As DbConnection = Nothing
		Dim lContatto As Integer
		Dim strSQL As String = ""
		Try
			dbTemp = ApriDB()
			' The transaction must be open before the number is read, so that the MAX read and the
			' INSERT happen on the same connection and transaction.
			ApriTrans(dbTemp)
			'Ritorno numero più grande + 1
			lContatto = RitornaNumeratoreContatti(dbTemp)

			With dtrOrganig
				strSQL = "INSERT INTO contatti (co_progr , co_descont, co_descont2, co_titolo, co_indir, co_cap, co_citta, co_prov, co_stato, co_datnasc, " _
								& "                      co_sesso, co_coperat, co_fbuser, co_fbpwd, co_twitteruser, co_twitterpwd, co_skypeuser, co_skypepwd, " _
								& "                      co_telefpers, co_faxpers, co_emailpers, co_cellpers, co_codstco, co_referente) " _
							 & " VALUES (" & lContatto _
								 & ", " & CStrSQL(.Item("og_descont")) _
								 & ", " & CStrSQL(.Item("og_descont2")) _
								 & ", " & CStrSQL(.Item("og_titolo")) _
								 & ", " & CStrSQL(.Item("og_indir")) _
							  & ", " & CStrSQL(.Item("og_cap")) _
							  & ", " & CStrSQL(.Item("og_citta")) _
							  & ", " & CStrSQL(.Item("og_prov")) _
							  & ", " & CStrSQL(.Item("og_stato")) _
							  & ", " & IIf(.Item("og_datnasc") Is DBNull.Value, "Null", CDataSQL(NTSCDate(.Item("og_datnasc")))) _
							  & ", " & CStrSQL(.Item("og_sesso")) _
							  & ", " & CStrSQL(.Item("og_coperat")) _
							  & ", " & CStrSQL(.Item("og_fbuser")) _
							  & ", " & CStrSQL(.Item("og_fbpwd")) _
							  & ", " & CStrSQL(.Item("og_twitteruser")) _
							  & ", " & CStrSQL(.Item("og_twitterpwd")) _
							  & ", " & CStrSQL(.Item("og_skypeuser")) _
							  & ", " & CStrSQL(.Item("og_skypepwd")) _
							  & ", " & CStrSQL(.Item("og_telefpers")) _
							  & ", " & CStrSQL(.Item("og_faxpers")) _
							  & ", " & CStrSQL(.Item("og_emailpers")) _
							  & ", " & CStrSQL(.Item("og_cellpers")) _
							  & ", " & NTSCInt(.Item("og_codstco")) _
							  & ", " & NTSCInt(.Item("og_referente")) _
							& ")"
				' Passing dbTemp makes the INSERT run on the transactional connection rather than
				' a default one.
				Execute(strSQL, , dbTemp)

				' The organization is found by the codditt and og_progr of the row passed in, so
				' that row must include both columns.
				strSQL = "UPDATE organig " _
								 & " SET og_contatto = " & lContatto _
								& " WHERE codditt = " & CStrSQL(.Item("codditt")) _
								& "   AND og_progr = " & NTSCInt(.Item("og_progr"))
				Execute(strSQL, , dbTemp)

			End With

			' Commits, then closes the connection. The Catch block closes it on the failure path.
			ChiudiTrans()
			dbTemp.Close()

		Catch ex As Exception
			' The IsInTrans check covers failures that happen before ApriTrans ran, such as in
			' ApriDB.
			If IsInTrans Then AnnullaTrans()
			If dbTemp IsNot Nothing Then dbTemp.Close()
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try

		' Reached only on success, because the Catch block always throws.
		Return lContatto

	End Function

	''' <summary>
	''' Computes the next co_progr as the current maximum plus 1. For example, a maximum of 41 gives
	''' 42. The maximum is taken over the whole table with no company filter.
	''' </summary>
	Public Overridable Function RitornaNumeratoreContatti(ByVal dbConn As DbConnection) As Integer
		' -----------------------------------------------------------------------------------------------
		' Ritorna il numeratore dei contatti
		' -----------------------------------------------------------------------------------------------
		Dim dtbTemp As New DataTable
		Dim strSQL As String = ""
		Dim lNumerator As Integer = 1

		Try
			strSQL = "SELECT MAX(co_progr) AS NUM FROM contatti"

			' Running on the caller's dbConn keeps the read inside the caller's transaction.
			dtbTemp = OpenRecordset(strSQL, , dbConn)

			If dtbTemp.Rows.Count > 0 Then
				lNumerator = NTSCInt(dtbTemp.Rows(0).Item("NUM")) + 1
			End If
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try

		Return lNumerator
	End Function

#End Region

End Class
