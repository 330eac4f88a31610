' Reads article units, payment code, location and stock quantities from the company database. Each
' method builds SQL text with CStrSQL-quoted values and uses the first row of the result. The
' longer LeggiDisponibilita overload first lets CheckInvokeCustomFunction supply its results.
' Otherwise it reads the last cost and chooses per-commessa totals through TrovaEsistDaXpro or
' warehouse totals through LeggiArtpro. From these it derives gross and net availability. Every
' method wraps failures in an NTSException built by GestError, passing the SQL text being run
' where there is one.
Option Strict Off
Option Explicit On

Imports System.Data.Common


Partial Public Class CLDLBMENU
	Inherits CLD__BASE


    ''' <summary>
    ''' Returns the units of measure usable for an article as one "§"-separated string. For codes
    ''' "D" or "M", in any case, it returns the whole list loaded by CaricaUmMis instead of one
    ''' article's units. Otherwise it appends the four unit columns of the artico row in the order
    ''' ar_unmis, ar_unmis2, ar_confez2, ar_um4 and skips empty ones. For example, "PZ", "", "CF",
    ''' "" gives "PZ§CF". An unknown article raises a translated NTSException, which the Catch wraps
    ''' again through GestError.
    ''' </summary>
    Public Overridable Function TrovaArticoUnMis(ByVal strDitta As String, _
                                                 ByVal strCodart As String) As String

        Dim strSQLcode As String = ""
        Dim dsArtico As DataSet
        Dim strUnmis As String = ""
        Dim dttBuffer As New DataTable
        Dim drwBuffer As DataRow = Nothing

        Try

            If strCodart.ToUpper = "D" Or strCodart.ToUpper = "M" Then
                CaricaUmMis(strDitta, dttBuffer)
                For Each drwBuffer In dttBuffer.Rows
                    strUnmis = strUnmis & drwBuffer("tb_codumis").ToString & "§"
                Next
                ' Drops the trailing "§". When CaricaUmMis returns no rows the string stays empty
                ' and this step is skipped, since Substring with length -1 would throw.
                If strUnmis.Length > 0 Then
                    strUnmis = strUnmis.Substring(0, strUnmis.Length - 1)
                End If
                ' Empties the buffer filled by CaricaUmMis before returning; the string already
                ' holds all codes.
                dttBuffer.Clear()
                Return strUnmis
            End If

            strSQLcode = "SELECT ar_unmis, ar_unmis2, ar_confez2, ar_um4 " & _
                             " FROM artico WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND ar_codart = " & CStrSQL(strCodart)

            dsArtico = Me.OpenRecordset(strSQLcode, DBTIPO.DBAZIENDA, "CODARFO")

            ' The exception is raised inside the Try, so it reaches the caller through the Catch
            ' and GestError rather than directly.
            If dsArtico.Tables("CODARFO").Rows.Count = 0 Then
                Throw New NTSException(oApp.Tr(Me, 127791221367343750, "Codice articolo '|" & strCodart & "|' non presente nella ditta '|" & strDitta & "|'"))
            End If

            'Restituisco le unità di misura dell'articolo
            If dsArtico.Tables("CODARFO").Rows(0).Item("ar_unmis").ToString <> "" Then _
                strUnmis = strUnmis & dsArtico.Tables("CODARFO").Rows(0).Item("ar_unmis").ToString & "§"
            ' The unit columns are appended in a fixed order, so callers that split on "§" can
            ' rely on the primary unit coming first whenever it is set.
            If dsArtico.Tables("CODARFO").Rows(0).Item("ar_unmis2").ToString <> "" Then _
                        strUnmis = strUnmis & dsArtico.Tables("CODARFO").Rows(0).Item("ar_unmis2").ToString & "§"
            If dsArtico.Tables("CODARFO").Rows(0).Item("ar_confez2").ToString <> "" Then _
                        strUnmis = strUnmis & dsArtico.Tables("CODARFO").Rows(0).Item("ar_confez2").ToString & "§"
            If dsArtico.Tables("CODARFO").Rows(0).Item("ar_um4").ToString <> "" Then _
                        strUnmis = strUnmis & dsArtico.Tables("CODARFO").Rows(0).Item("ar_um4").ToString & "§"

            If strUnmis.Length > 0 Then
                strUnmis = strUnmis.Substring(0, strUnmis.Length - 1)
            End If
            Return strUnmis

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQLcode, oApp.InfoError))
        End Try

    End Function


    ''' <summary>
    ''' Returns ctp_codpaga from clitipb for the given company, account and type code, converted
    ''' with NTSCInt. When no row matches, the function ends without a Return, so the caller
    ''' receives the Integer default 0.
    ''' </summary>
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, _
                                                   ByVal lConto As Integer, _
                                                   ByVal nTpbf As Integer) As Integer

        Dim strSQL As String = ""
        Dim dtsX As DataSet

        Try

            strSQL = "SELECT ctp_codpaga FROM clitipb " & _
                            "WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND ctp_conto = " & lConto.ToString & _
                            " AND ctp_codtpbf = " & nTpbf.ToString
            dtsX = Me.OpenRecordset(strSQL, DBTIPO.DBAZIENDA, "CLITPBF")

            ' Only the first row is used if several match.
            If dtsX.Tables("CLITPBF").Rows.Count > 0 Then
                Return NTSCInt(dtsX.Tables("CLITPBF").Rows(0).Item("ctp_codpaga"))
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function


    ''' <summary>
    ''' Returns am_ubicaz for an article in one warehouse, at the phase stored in the article's
    ''' ar_ultfase. If ValCodiceDb does not validate the article, the phase stays 0 and the lookup
    ''' uses am_fase = 0. With no matching artmaga row the function returns the String default,
    ''' Nothing. The Finally clears and disposes the buffer on every path, including the early
    ''' Return.
    ''' </summary>
    Public Overridable Function TrovaUbicazionePerMagazzino(ByVal strDitta As String, _
                                                            ByVal strCodart As String, _
                                                            ByVal nMagaz As Integer) As String

        Dim nFase As Integer = 0
        Dim strSelect As String = ""
        Dim strUbic As String = ""
        Dim dttBuffer As New DataTable

        Try

            ' The same buffer first receives the artico row from ValCodiceDb and is then replaced
            ' by the artmaga result below.
            If ValCodiceDb(strCodart, strDitta, "ARTICO", "S", , dttBuffer) Then nFase = NTSCInt(dttBuffer.Rows(0).Item("ar_ultfase"))

            strSelect = "SELECT am_ubicaz FROM artmaga WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND am_codart = " & CStrSQL(strCodart) & _
                            " AND am_codmaga = " & nMagaz.ToString & _
                            " AND am_fase = " & nFase & " ORDER BY codditt, am_codart, am_codmaga, am_fase"

            dttBuffer = Me.OpenRecordset(strSelect)
            If dttBuffer.Rows.Count > 0 Then
                Return NTSCStr(dttBuffer.Rows(0).Item("am_ubicaz"))
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSelect, oApp.InfoError))

        Finally
            dttBuffer.Clear()
            dttBuffer.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Delegates to the full overload and passes literal 0 for the ordered, committed and reserved
    ''' outputs. Those quantities are computed but discarded, and only availability, net
    ''' availability and last cost reach the caller.
    ''' </summary>
    Public Overridable Sub LeggiDisponibilita(ByVal strDitta As String, _
                                              ByVal strCodart As String, _
                                              ByVal nMagaz As Integer, _
                                              ByVal nFase As Integer, _
                                              ByVal lCommeca As Integer, _
                                              ByRef dDisponibilita As Decimal, _
                                              ByRef dDisponibilitaNetta As Decimal, _
                                              ByRef dUltCost As Decimal, _
                                              ByVal bRilevaDisponibPerCommessa As Boolean, _
                                              ByVal strDispMultiMag As String, _
                                              ByVal strTestScominCome As String, _
                                              Optional ByVal strGescomm As String = "?")

        Try
            LeggiDisponibilita(strDitta, strCodart, nMagaz, nFase, lCommeca, _
                               dDisponibilita, dDisponibilitaNetta, dUltCost, 0, 0, 0, _
                               bRilevaDisponibPerCommessa, _
                               strDispMultiMag, strTestScominCome, _
                               strGescomm)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try

    End Sub


    ''' <summary>
    ''' Fills availability, net availability and last cost, plus ordered, committed and reserved
    ''' quantities. Availability is normally existence + ordered - committed, and net availability
    ''' is existence - reserved. Both are rounded to oApp.NDecQta decimals. Outputs keep the
    ''' caller's values when the article code is blank or the warehouse is 0. The same holds for
    ''' last cost when artprox has no row, and for the quantities when LeggiArtpro finds no row.
    ''' </summary>
    Public Overridable Sub LeggiDisponibilita(ByVal strDitta As String, _
                                              ByVal strCodart As String, _
                                              ByVal nMagaz As Integer, _
                                              ByVal nFase As Integer, _
                                              ByVal lCommeca As Integer, _
                                              ByRef dDisponibilita As Decimal, _
                                              ByRef dDisponibilitaNetta As Decimal, _
                                              ByRef dUltCost As Decimal, _
                                              ByRef dOrdin As Decimal, _
                                              ByRef dImpeg As Decimal, _
                                              ByRef dPrenot As Decimal, _
                                              ByVal bRilevaDisponibPerCommessa As Boolean, _
                                              ByVal strDispMultiMag As String, _
                                              ByVal strTestScominCome As String, _
                                              Optional ByVal strGescomm As String = "?")

        Dim strSQL As String = ""
        Dim dtsX As DataSet
        Dim dDisponib As Decimal = 0
        Dim dttArtPro As New DataTable
        Dim bValoriPuliti As Boolean = False
        
        Try
            ' The order of collPar matters. Indices 5 to 10 are read back after a custom function
            ' runs, so inserting a parameter before them shifts every read below.
            Dim collPar As New ArrayList(New Object() {strDitta, strCodart, nMagaz, _
                                                       nFase, lCommeca, _
                                                       dDisponibilita, dDisponibilitaNetta, dUltCost, _
                                                       dOrdin, dImpeg, dPrenot, _
                                                       bRilevaDisponibPerCommessa, _
                                                       strDispMultiMag, strTestScominCome, _
                                                       strGescomm})

            Dim retval As Object = Nothing
            ' When a custom implementation handles the call, its values in collPar become the
            ' outputs and the standard logic below is skipped entirely.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, collPar, retval) Then
                dDisponibilita = NTSCDec(collPar(5))
                dDisponibilitaNetta = NTSCDec(collPar(6))
                dUltCost = NTSCDec(collPar(7))
                dOrdin = NTSCDec(collPar(8))
                dImpeg = NTSCDec(collPar(9))
                dPrenot = NTSCDec(collPar(10))
                Exit Sub
            End If

            ' Returns with every ByRef output as the caller passed it.
            If strCodart.Trim = "" Or nMagaz = 0 Then Exit Sub

            'leggo l'ultimo costo proposto
            strSQL = "SELECT apx_ultcos FROM artprox WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND apx_codart = " & CStrSQL(strCodart)
            dtsX = Me.OpenRecordset(strSQL, DBTIPO.DBAZIENDA, "ARTPROX")
            If dtsX.Tables("ARTPROX").Rows.Count > 0 Then _
                dUltCost = NTSCDec(dtsX.Tables("ARTPROX").Rows(0).Item("apx_ultcos"))
            ' Drops the ARTPROX table so the same DataSet variable can be reused for the next
            ' query.
            dtsX.Tables.Clear()

            ' "?" means the caller did not supply the article's ar_gescomm flag, so it is read
            ' only when per-commessa tracking is requested for a real commessa. If the article row
            ' is missing, the flag stays "?" and the warehouse branch below is taken.
            If bRilevaDisponibPerCommessa And lCommeca > 0 And strGescomm = "?" Then
                strSQL = "SELECT ar_gescomm FROM artico WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ar_codart = " & CStrSQL(strCodart)
                dtsX = Me.OpenRecordset(strSQL, DBTIPO.DBAZIENDA, "ARTICO")
                If dtsX.Tables("ARTICO").Rows.Count > 0 Then _
                    strGescomm = dtsX.Tables("ARTICO").Rows(0).Item("ar_gescomm").ToString
                dtsX.Tables.Clear()
            End If

            ' Per-commessa path: TrovaEsistDaXpro sums lotcpro for this commessa and phase and
            ' fills ordered, committed and reserved. For example, existence 10, ordered 5,
            ' committed 3 and reserved 2 give availability 12 and net availability 8.
            If bRilevaDisponibPerCommessa And lCommeca > 0 And strGescomm = "S" Then
                dDisponib = TrovaEsistDaXpro(strDitta, strCodart, nMagaz, lCommeca, 0, nFase, "", dOrdin, dImpeg, dPrenot)
                dDisponibilita = ArrDbl(dDisponib + dOrdin - dImpeg, oApp.NDecQta)
                dDisponibilitaNetta = ArrDbl(dDisponib - dPrenot, oApp.NDecQta)
            Else
                ' Warehouse path. The four quantities come from artpro, for either one warehouse
                ' or the warehouse list in strDispMultiMag.
                If LeggiArtpro(strDitta, strCodart, nFase, nMagaz, strDispMultiMag, dttArtPro) Then
                    dDisponib = NTSCDec(dttArtPro.Rows(0).Item("Esistenza"))
                    dPrenot = NTSCDec(dttArtPro.Rows(0).Item("Prenotato"))
                    dImpeg = NTSCDec(dttArtPro.Rows(0).Item("Impegnato"))
                    dOrdin = NTSCDec(dttArtPro.Rows(0).Item("Ordinato"))
                    ' Ordered quantity is left out when strTestScominCome is not "A" and
                    ' strDispMultiMag is not "N". With existence 10, ordered 5 and committed 3,
                    ' availability is 7 instead of 12. A blank strDispMultiMag counts as not "N"
                    ' here, although LeggiArtpro treats blank as a single warehouse.
                    If strTestScominCome <> "A" And strDispMultiMag <> "N" Then
                        dDisponibilita = ArrDbl(dDisponib - dImpeg, oApp.NDecQta)
                    Else
                        dDisponibilita = ArrDbl(dDisponib + dOrdin - dImpeg, oApp.NDecQta)
                    End If
                    dDisponibilitaNetta = ArrDbl(dDisponib - dPrenot, oApp.NDecQta)
                End If

                ' dtsX still holds the DataSet of the last query run above, from artprox or
                ' artico.
                dtsX.Clear()
                dtsX.Dispose()


            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Sub

    ''' <summary>
    ''' Loads existence, reserved, committed and ordered quantities for one article phase into
    ''' dttArtPro, aliased Esistenza, Prenotato, Impegnato and Ordinato. When strDispMultiMag is "N"
    ''' or blank, it reads the single row for nMagaz. Otherwise strDispMultiMag is a list of
    ''' warehouse codes, the columns are summed across them, and nMagaz is not used. Returns True
    ''' when the result has a row. A summed query without GROUP BY yields one row even when nothing
    ''' matches, with null sums, so it returns True then.
    ''' </summary>
    Public Overridable Function LeggiArtpro(ByVal strDitta As String, _
                                            ByVal strCodart As String, _
                                            ByVal nFase As Integer, _
                                            ByVal nMagaz As Integer, _
                                            ByVal strDispMultiMag As String, _
                                            ByRef dttArtPro As DataTable) As Boolean

        Dim strSQL = ""
        Try
            If strDispMultiMag = "N" Or strDispMultiMag.Trim = "" Then
                strSQL = "SELECT ap_esist As Esistenza, " & _
                         "ap_prenot As Prenotato, ap_impeg As Impegnato, ap_ordin As Ordinato " & _
                         "FROM artpro WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ap_codart = " & CStrSQL(strCodart) & _
                         " AND ap_magaz = " & nMagaz.ToString & _
                         " AND ap_fase = " & nFase.ToString

            Else
                ' Codes may be separated by ";" or ",", and each is passed through NTSCInt so only
                ' integer text reaches the IN list. For example, "1;3,5" becomes "ap_magaz IN
                ' (1,3,5)".
                strSQL = "SELECT Sum(ap_esist) As Esistenza, Sum(ap_prenot) As Prenotato, " & _
                         "Sum(ap_impeg) As Impegnato, Sum(ap_ordin) As Ordinato " & _
                         "FROM artpro WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ap_codart = " & CStrSQL(strCodart) & _
                         " AND ap_fase = " & nFase & _
                         " AND ap_magaz IN (" & _
                         String.Join(",", Array.ConvertAll(strDispMultiMag.Trim.Split(New Char() {";"c, ","c}), _
                                                           Function(strMag As String) NTSCInt(strMag).ToString)) & ")"

            End If
            ' The result replaces whatever table the caller passed ByRef.
            dttArtPro = Me.OpenRecordset(strSQL, DBTIPO.DBAZIENDA, "ARTPRO").Tables(0)
            If dttArtPro.Rows.Count = 0 Then Return False
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns the existence of an article in a warehouse and fills ordered, committed and reserved
    ''' quantities, each rounded to oApp.NDecQta decimals. With no commessa, lot, phase or location
    ''' filter it reads the artpro row directly. Otherwise it sums lotcpro rows and adds only the
    ''' filters that are set. The outputs are reset to 0 first, so a missing row yields zeros for
    ''' all four values.
    ''' </summary>
    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, _
                                                 ByVal strCodart As String, _
                                                 ByVal nCodmaga As Integer, _
                                                 Optional ByVal lCommeca As Integer = 0, _
                                                 Optional ByVal lLotto As Integer = 0, _
                                                 Optional ByVal nFase As Integer = 0, _
                                                 Optional ByVal strUbicaz As String = " ", _
                                                 Optional ByRef dOrdin As Decimal = 0, _
                                                 Optional ByRef dImpeg As Decimal = 0, _
                                                 Optional ByRef dPrenot As Decimal = 0) As Decimal

        Dim strSelect As String = ""
        Dim dtsX As DataSet
        Dim dEsist As Decimal = 0

        Try

            dOrdin = 0
            dImpeg = 0
            dPrenot = 0

            ' Treats "" like the default " ", so either value means no location filter.
            If strUbicaz = "" Then strUbicaz = " "

            ' Each filter is independent. Passing only commessa 12 sums lotcpro rows with
            ' lp_commeca = 12 across all lots, phases and locations of the warehouse.
            If lCommeca = 0 And lLotto = 0 And nFase = 0 And strUbicaz = " " Then

                strSelect = "SELECT ap_esist as Esist, ap_ordin as Ordin, ap_impeg as Impegn, ap_prenot as Prenot " & _
                            "FROM artpro WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND ap_codart = " & CStrSQL(strCodart) & _
                            " AND ap_magaz = " & nCodmaga.ToString

            Else

                strSelect = "SELECT Sum(lp_esist) As Esist, Sum(lp_ordin) As Ordin, " & _
                              " Sum(lp_impeg) As Impegn, Sum(lp_prenot) As Prenot" & _
                              " FROM lotcpro WHERE codditt = " & CStrSQL(strDitta) & _
                              " AND lp_codart = " & CStrSQL(strCodart) & _
                              " AND lp_magaz = " & nCodmaga.ToString

                If lCommeca <> 0 Then strSelect = strSelect & " AND lp_commeca = " & lCommeca.ToString
                If lLotto <> 0 Then strSelect = strSelect & " AND lp_lotto = " & lLotto.ToString
                If nFase <> 0 Then strSelect = strSelect & " AND lp_fase = " & nFase.ToString
                If strUbicaz <> " " Then strSelect = strSelect & " AND lp_ubicaz = " & CStrSQL(strUbicaz)

            End If

            ' The table is named "ARTPRO" for both queries, so the reading code below works the
            ' same whether artpro or lotcpro was queried.
            dtsX = Me.OpenRecordset(strSelect, DBTIPO.DBAZIENDA, "ARTPRO")
            If dtsX.Tables("ARTPRO").Rows.Count > 0 Then
                dEsist = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Esist")), oApp.NDecQta)
                dOrdin = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Ordin")), oApp.NDecQta)
                dImpeg = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Impegn")), oApp.NDecQta)
                dPrenot = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Prenot")), oApp.NDecQta)
            End If

            Return (dEsist)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSelect, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Same as TrovaEsistDaXpro, but for one size of the article. It finds the position 01 to 24 of
    ''' strTaglia among the tb_destNN columns of the size table named by ar_codtagl. That two-digit
    ''' position is appended to every quantity column name; a size in tb_dest03 reads apt_esist03,
    ''' apt_ordin03 and so on. Returns 0 with zeroed outputs when the article is not found.
    ''' </summary>
    Public Overridable Function TrovaEsistDaXproTC(ByVal strDitta As String, _
                                                   ByVal strCodart As String, _
                                                   ByVal nCodmaga As Integer, _
                                                   ByVal strTaglia As String, _
                                                   Optional ByVal lCommeca As Integer = 0, _
                                                   Optional ByVal lLotto As Integer = 0, _
                                                   Optional ByVal nFase As Integer = 0, _
                                                   Optional ByVal strUbicaz As String = " ", _
                                                   Optional ByRef dOrdin As Decimal = 0, _
                                                   Optional ByRef dImpeg As Decimal = 0, _
                                                   Optional ByRef dPrenot As Decimal = 0) As Decimal

        Dim strSelect As String = ""
        Dim dtsX As DataSet
        Dim dEsist As Decimal = 0
        Dim strProgTaglia As String = ""
        Dim dttArtico As New DataTable
        Dim dttArTglT As New DataTable
        Dim nIndxTagl As Integer


        Try

            dOrdin = 0
            dImpeg = 0
            dPrenot = 0

            If strUbicaz = "" Then strUbicaz = " "

            ' The artico row is needed for ar_codtagl, which selects the size table loaded next.
            ValCodiceDb(strCodart, strDitta, "ARTICO", "S", , dttArtico)
            If dttArtico.Rows.Count = 0 Then Return 0

            ValCodiceDb(NTSCStr(dttArtico.Rows(0).Item("ar_codtagl")), strDitta, _
                        "TABTAGL", "N", , dttArTglT)

            ' The scan stops at the first tb_destNN equal to strTaglia, so a size listed twice
            ' resolves to its lower position.
            For nIndxTagl = 1 To 24
                If NTSCStr(dttArTglT.Rows(0).Item("tb_dest" & nIndxTagl.ToString("00"))) = strTaglia Then
                    strProgTaglia = nIndxTagl.ToString("00")
                    Exit For
                End If
            Next

            ' The unfiltered case reads artprotc directly, while any commessa, lot, phase or
            ' location filter sums the matching lotcpro size columns instead.
            If lCommeca = 0 And lLotto = 0 And nFase = 0 And strUbicaz = " " Then

                strSelect = "SELECT apt_esist" & strProgTaglia & " as Esist, " & _
                            "apt_ordin" & strProgTaglia & " as Ordin, " & _
                            " apt_impeg" & strProgTaglia & " as Impegn, " & _
                            "apt_prenot" & strProgTaglia & " as Prenot " & _
                            "FROM artprotc WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND apt_codart = " & CStrSQL(strCodart) & _
                            " AND apt_magaz = " & nCodmaga.ToString

            Else

                strSelect = "SELECT Sum(lp_esist" & strProgTaglia & ") As Esist, " & _
                            "Sum(lp_ordin" & strProgTaglia & ") As Ordin, " & _
                            " Sum(lp_impeg" & strProgTaglia & ") As Impegn, " & _
                            "Sum(lp_prenot" & strProgTaglia & ") As Prenot" & _
                              " FROM lotcpro WHERE codditt = " & CStrSQL(strDitta) & _
                              " AND lp_codart = " & CStrSQL(strCodart) & _
                              " AND lp_magaz = " & nCodmaga.ToString

                If lCommeca <> 0 Then strSelect = strSelect & " AND lp_commeca = " & lCommeca.ToString
                If lLotto <> 0 Then strSelect = strSelect & " AND lp_lotto = " & lLotto.ToString
                If nFase <> 0 Then strSelect = strSelect & " AND lp_fase = " & nFase.ToString
                If strUbicaz <> " " Then strSelect = strSelect & " AND lp_ubicaz = " & CStrSQL(strUbicaz)

            End If

            ' The results are rounded and assigned as in TrovaEsistDaXpro, and a missing row
            ' leaves every value at 0.
            dtsX = Me.OpenRecordset(strSelect, DBTIPO.DBAZIENDA, "ARTPRO")
            If dtsX.Tables("ARTPRO").Rows.Count > 0 Then
                dEsist = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Esist")), oApp.NDecQta)
                dOrdin = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Ordin")), oApp.NDecQta)
                dImpeg = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Impegn")), oApp.NDecQta)
                dPrenot = ArrDbl(NTSCDec(dtsX.Tables("ARTPRO").Rows(0).Item("Prenot")), oApp.NDecQta)
            End If

            Return (dEsist)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSelect, oApp.InfoError))
        End Try

    End Function


End Class
