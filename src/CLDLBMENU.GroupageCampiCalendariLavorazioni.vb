' Updates and reads production-related tables for the CLDLBMENU data layer, building each SQL
' statement by concatenation with CStrSQL quoting string values. CraePickingGroupage marks a
' picking row, and LeggiCampiPerHlvl lists a table's fields with a language-dependent description.
' CaricaCalCentro walks a center's calendar day by day, skipping days marked "F", to find a
' shifted date. The two TrovaFiglieLav wrappers chain TrattaDb_TrovaFigli and TrattaDb_TrovaLavEx
' so that components and cycles are loaded together. The methods share no state beyond the
' inherited connection helpers.
Option Strict Off
Option Explicit On

Imports System.Data.Common

Partial Public Class CLDLBMENU
	Inherits CLD__BASE
	
	Public Overridable Function CraePickingGroupage(ByVal strDitta As String, ByVal lIdPick As Integer) As Boolean
		
		Dim strSQL As String = ""
		
		Try
			
			' Sets tp_tiporkp to "G" for one picking of one company; True is returned whether or
			' not any row matched, since the result of Execute is not checked.
			strSQL = "UPDATE testpic SET tp_tiporkp = " & CStrSQL("G")
			strSQL = strSQL & " WHERE codditt = " & CStrSQL(strDitta)
			strSQL = strSQL & " AND tp_idpick = " & lIdPick
			
			Execute(strSQL)
			
			CraePickingGroupage = True
			
		Catch ex As System.Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
		
	End Function
	
	Public Overridable Function LeggiCampiPerHlvl(ByVal strTabella As String, ByRef dttOut As DataTable) As Boolean
		Dim strSQL As String = ""
		Try
			
			' Language 0 takes the description straight from CAMPI; any other language prefers a
			' non-empty CAMPLIN translation and falls back to the CAMPI text.
			Select Case oApp.User.Lingua
				Case 0
					
					' The substring drops the first len(cb_nomtab)+3 characters, e.g. table "ABC"
					' with a 10-character description starts at position 7 and keeps the last 4
					' characters; type 11 fields are excluded and the two empty xx_valore columns
					' are placeholders for the caller.
					strSQL = "SELECT cb_nomcampo, substring(cb_descampo, len(cb_nomtab) + 4, len(cb_descampo) - (len(cb_nomtab) + 3)) as xx_nome, cb_tipocampo, cb_size, '' as xx_valoreda, '' as xx_valorea " & "FROM CAMPI WHERE cb_nomtab = " & CStrSQL(strTabella) & " AND cb_tipocampo <> 11 ORDER BY xx_nome"
					
				Case Else
					
					strSQL = "SELECT CAMPI.cb_nomcampo, CASE WHEN CAMPLIN.cb_descampo IS NOT NULL AND CAMPLIN.cb_descampo <> '' THEN  CAMPLIN.cb_descampo  " & " ELSE substring(CAMPI.cb_descampo, len(cb_nomtab) + 4, len(CAMPI.cb_descampo) - (len(cb_nomtab) + 3)) " & " END AS xx_nome, cb_tipocampo, cb_size, '' as xx_valoreda, '' as xx_valorea " & "FROM CAMPI LEFT JOIN CAMPLIN ON CAMPI.cb_nomcampo = CAMPLIN.cb_nomcampo AND CAMPLIN.cb_codling = " & oApp.User.Lingua & " WHERE cb_nomtab = " & CStrSQL(strTabella) & " AND cb_tipocampo <> 11 ORDER BY xx_nome "
					
			End Select
			
			dttOut = OpenRecordset(strSQL)
			
			Return True
			
		Catch ex As Exception
			' Errors are swallowed here, unlike the other methods, so the caller only sees False
			' and dttOut keeps its previous value.
			Return False
		End Try
	End Function
	
	
	' funzione che restituisce la data nel calendario dello stabilimento dopo la data
	' iniziale in base al numero di giorni speficiati
	Public Overridable Function CaricaCalCentro(ByVal strDitta As String, ByVal nCodCentro As Integer, ByVal lNumber As Integer, ByVal dtData As Date, ByRef dtTemp As Date) As Boolean
		Dim strSQL As String = ""
		
		Dim rs As DataTable = New DataTable
		Dim dttCalop As DataTable = New DataTable
		Dim dttCalend As DataTable = New DataTable
		Dim nCont As Integer = 0
		Dim nInc As Integer = 0
		Dim nGiorno As Integer = 0
		Dim nCodCal As Integer
		Dim nCodStdColl As Integer
		Dim bCodCalSup As Boolean
		
		Try
			
			strSQL = "SELECT tb_codcale FROM tabcent WHERE tb_codcent = " & nCodCentro & " AND codditt = " & CStrSQL(strDitta) & " ORDER BY tb_codcale"
			rs = OpenRecordset(strSQL)

            ' A center with no tabcent row uses calendar 1; with several rows the lowest
            ' tb_codcale wins because of the ORDER BY.
            If rs.Rows.Count = 0 Then
                nCodCal = 1
            Else
                nCodCal = NTSCInt(rs.Rows(0).Item("tb_codcale"))
            End If
            rs.Clear()
			
			' Takes the calop row for the latest year not after the start date; if the center's
			' calendar has none, it retries once with calendar 1, and the loop exits once calendar
			' 1 has been tried.
			Do 
				
				strSQL = "SELECT * FROM calop WHERE tb_codcal = " & nCodCal & " AND codditt = " & CStrSQL(strDitta) & " AND tb_anno <= " & Year(dtData) & " ORDER BY tb_anno DESC"
				dttCalop = OpenRecordset(strSQL)
				
				If (dttCalop.Rows.Count = 0 And (nCodCal <> 1)) Then
					nCodCal = 1
					dttCalop.Clear()
				Else
					Exit Do
				End If
			Loop
			
			If dttCalop.Rows.Count = 0 Then
				CaricaCalCentro = False
				Exit Function
			End If
			
			' Any value other than "N" makes the calendar self-contained; "N" means tb_calstdcoll
			' names a linked standard calendar that is checked as well.
			If dttCalop.Rows(0).Item("tb_calbase").ToString = "N" Then
				bCodCalSup = False
			Else
				bCodCalSup = True
			End If
			
			' nInc is the sign of lNumber, so lNumber = 0 skips the For loop and returns dtData
			' unchanged.
			If lNumber < 0 Then
				nInc = -1
			End If
			If lNumber = 0 Then
				nInc = 0
			End If
			If lNumber > 0 Then
				nInc = 1
			End If
			
			dtTemp = dtData
			
			' Each count moves one day in the nInc direction and keeps moving while the day is a
			' holiday, e.g. lNumber = 2 from a Friday with tb_giorno6 and tb_giorno7 set to "F"
			' skips Saturday and Sunday and ends on Tuesday.
			For nCont = 1 To Math.Abs(lNumber)
				Do While True
					nCodCal = dttCalop.Rows(0).Item("tb_codcal")
					If Not bCodCalSup Then
						nCodStdColl = CInt(dttCalop.Rows(0).Item("tb_calstdcoll"))
					Else
						nCodStdColl = 0
					End If
					dtTemp = DateAdd("d", CDbl(nInc), dtTemp)
					
					If Not bCodCalSup Then
						' This check uses the calop row's tb_anno rather than the year of dtTemp,
						' and only row 0 of dttCalop is used even after dtTemp crosses into
						' another year.
						strSQL = "SELECT ca_tipogio FROM calend WHERE ca_codcal = " & nCodCal & " AND ca_mese = " & Month(dtTemp) & " AND ca_giorno = " & dtTemp.Day & " AND ca_anno = " & NTSCInt(dttCalop.Rows(0).Item("tb_anno"))
						strSQL = strSQL & " and codditt = " & CStrSQL(strDitta)
						dttCalend = OpenRecordset(strSQL)
						' Only an explicit "F" skips the day; a missing row or any other day type
						' passes on to the next check.
						If dttCalend.Rows.Count > 0 Then
							If dttCalend.Rows(0).Item("ca_tipogio").ToString = "F" Then
								dttCalend.Clear()
								GoTo Prox
							End If
						End If
						nCodCal = nCodStdColl
						dttCalend.Clear()
					End If
					
					' Checks the linked standard calendar, or the calop calendar itself when it is
					' a base calendar, using the actual year of dtTemp.
					strSQL = "SELECT ca_tipogio FROM calend WHERE ca_codcal = " & nCodCal & " AND ca_mese = " & Month(dtTemp) & " AND ca_giorno = " & dtTemp.Day & " AND ca_anno = " & Year(dtTemp)
					strSQL = strSQL & " and codditt = " & CStrSQL(strDitta)
					dttCalend = OpenRecordset(strSQL)
					If dttCalend.Rows.Count > 0 Then
						If dttCalend.Rows(0).Item("ca_tipogio").ToString = "F" Then
							dttCalend.Clear()
							GoTo Prox
						End If
					End If
					dttCalend.Clear()
					
					' Weekday with vbSunday gives Sunday = 1 to Saturday = 7, and this mapping
					' turns it into Monday = 1 to Sunday = 7 to match the tb_giorno1 to tb_giorno7
					' columns.
					nGiorno = Weekday(dtTemp, vbSunday)
					nGiorno = nGiorno - 1
					If nGiorno = 0 Then
						nGiorno = 7
					End If
					
					If dttCalop.Rows(0).Item("tb_giorno" & nGiorno).ToString = "F" Then GoTo Prox
					Exit Do
				Prox: 
				Loop 
			Next nCont
			Return True
		Catch ex As System.Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
		End Try
		
	End Function

	Public Overridable Function TrattaDbDoc_TrovaFiglieLav(ByVal strDitta As String, ByVal strCodart As String, ByVal strGesvar As String, ByVal dtDatval As Date, ByVal strCodartRoot As String, ByVal strTipoArtConf As String, ByVal bUsaFiltroPadre As Boolean, ByVal bUsaFiltroCommessa As Boolean, ByVal lCodClie As Integer, ByVal lCommeca As Integer, ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer, ByRef dttMovdis As DataTable, ByRef dttCicli As DataTable) As Boolean
		
		'ARRIVA DA DIBA, COME TRATTA_DB_DOC_TROVA_FIGLIE_LAV
		'E DA ADEX, sotto il nome "TrattaDbDoc_TrovaFiglieLav"
		
		Try
			
			' Loads the components into dttMovdis first; if that fails, the cycle lookup is
			' skipped and False is returned.
			If Not TrattaDb_TrovaFigli(strDitta, dttMovdis, strTipoArtConf, strCodart, strCodartRoot, strGesvar, False, bUsaFiltroPadre, " ", dtDatval, 0, True, lCodClie, 0, bUsaFiltroCommessa, lCommeca, strDescrTagliaPadr, nIndiceTagliaPadr, False, 0, True) Then Return False
			
			Return TrattaDb_TrovaLavEx(strDitta, dttCicli, 0, strTipoArtConf, strCodart, strCodartRoot, strGesvar, False, bUsaFiltroPadre, " ", dtDatval, lCodClie, bUsaFiltroCommessa, lCommeca, False, 0, True) 'gestione lavorazioni
			
		Catch ex As System.Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
		End Try
		
	End Function
	
	Public Overridable Function TrattaDbDocFasi_TrovaFiglieLav(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal strGesvar As String, ByVal dtDatval As Date, ByVal strCodartRoot As String, ByVal strTipoArtConf As String, ByVal bUsaFiltroPadre As Boolean, ByVal bUsaFiltroCommessa As Boolean, ByVal lCodClie As Integer, ByVal lCommeca As Integer, ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer, ByRef dttMovdis As DataTable, ByRef dttCicli As DataTable) As Boolean
		
		'ARRIVA DA DIBA, COME TRATTA_DB_DOC_TROVA_FIGLIE_LAV
		'E DA ADEX, sotto il nome "TrattaDbDoc_TrovaFiglieLav"
		
		Try
			
			' Same chain as TrattaDbDoc_TrovaFiglieLav, except that True and nFase are passed in
			' place of False and 0 to both lookups.
			If Not TrattaDb_TrovaFigli(strDitta, dttMovdis, strTipoArtConf, strCodart, strCodartRoot, strGesvar, False, bUsaFiltroPadre, " ", dtDatval, 0, True, lCodClie, 0, bUsaFiltroCommessa, lCommeca, strDescrTagliaPadr, nIndiceTagliaPadr, True, nFase, True) Then Return False
			
			Return TrattaDb_TrovaLavEx(strDitta, dttCicli, 0, strTipoArtConf, strCodart, strCodartRoot, strGesvar, False, bUsaFiltroPadre, " ", dtDatval, lCodClie, bUsaFiltroCommessa, lCommeca, True, nFase, True) 'gestione lavorazioni
			
		Catch ex As System.Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
		End Try
		
	End Function
	
End Class
