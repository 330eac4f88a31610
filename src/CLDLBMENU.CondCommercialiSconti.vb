' Works out the discounts for an article sale by running six lookup steps, A to F, over one
' in-memory table of discount rows. Each step filters the table by a different mix of article,
' account, destination and class codes and takes Row(0) of the sorted result. It hands that row to
' CercaCondCommerciali_CercaSconti_ImpostaSconti, which writes into oCondCommerciali.OutputSconti,
' and then either stops or calls the next step. With strPriorSconti equal to "ACBDFE" the steps
' run A, C, B, D, F, E; with any other value they run A, B, C, D, E, F. OutputSconti is the shared
' state: a strTipoval of a single space counts as no discount found yet, and that decides whether
' later rows replace earlier values or add to them.
Option Strict Off
Option Explicit On

Partial Public Class CLDLBMENU
	Inherits CLD__BASE
	
    ''' <summary>
    ''' Step A is the entry of the chain and looks for a row tied to both this article and this
    ''' account. The lConto test passes for any nonzero account, since under Option Strict Off True
    ''' And lConto yields lConto. Every path through the chain returns True; errors surface only as
    ''' exceptions.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiA(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean
        Dim Row() As DataRow
        Try
            With oCondCommerciali
                'e' abilitato il trattamento A
                If oApp.oGvar.strTrattaScA <> "N" And .Input.lConto Then
                    'cerco in tabella sconto per art-conto considerando lo scaglione
                    Row = dttSconti.Select("so_codart = " & CStrSQL(.Input.strCodart) & " AND so_conto = " & .Input.lConto & " AND (so_coddest = 0 OR so_coddest = " & .Input.lDestdiv & ")", "so_codart DESC, so_conto DESC, so_coddest DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    ' The filter accepts rows for the given lDestdiv or for destination 0, and
                    ' so_coddest DESC ranks them. With lDestdiv 5, a row with so_coddest 5 wins
                    ' over one with 0. After that, rows with a higher so_codtpro come first, then
                    ' the latest so_datagg, then the lowest so_daquant.
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "A")
                        ' With strSconSpecNoCum set to "S", a found article-account discount ends
                        ' the search at once, even when bCumulativi is True.
                        If oApp.oGvar.strSconSpecNoCum = "S" Then Return True
                    End If
                End If
                'Se e' stato trovato uno sconto con tipo 'A', esco per non fare altri spreconi
                If .Input.strTipoval = "A" Then
                    ' The chain ends at the step named by Input.strTipoval, whether or not that
                    ' step found a row.
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    ' In non-cumulative mode, the chain ends as soon as any row has set
                    ' OutputSconti.strTipoval away from the single space.
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    ' Under the ACBDFE priority C follows A; in any other priority B does.
                    Return CercaCondCommerciali_CercaSconti_EseguiC(oCondCommerciali, dttSconti, bCumulativi)
                Else
                    Return CercaCondCommerciali_CercaSconti_EseguiB(oCondCommerciali, dttSconti, bCumulativi)
                End If
            End With
        Catch ex As Exception
            ' Any failure is passed to GestError and rethrown as an NTSException, the same way in
            ' every method here.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Step B matches the article together with the customer class nClscan, only on rows with
    ''' account 0 and destination 0, and it runs only for a nonzero nClscan.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiB(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean

        Dim Row() As DataRow
        Try
            With oCondCommerciali
                'e' abilitato il trattamento B
                If oApp.oGvar.strTrattaScB <> "N" And .Input.nClscan Then
                    'cerco in tabella sconto per art-classe-cliente
                    Row = dttSconti.Select("so_codart = " & CStrSQL(.Input.strCodart) & " AND so_conto = 0 " & _
                                                " AND so_coddest = 0 " & _
                                                " AND so_clscan = " & .Input.nClscan, _
                                                "so_codart DESC, so_clscan DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    ' Article and class are fixed by the filter, so the promo code, the latest
                    ' so_datagg and then the lowest so_daquant decide Row(0).
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "B")
                    End If
                End If

                'Se e' stato trovato uno sconto con tipo 'B', esco
                If .Input.strTipoval = "B" Then
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    ' In ACBDFE order B comes after C and hands over to D; in the default order C
                    ' follows B.
                    Return CercaCondCommerciali_CercaSconti_EseguiD(oCondCommerciali, dttSconti, bCumulativi)
                Else
                    Return CercaCondCommerciali_CercaSconti_EseguiC(oCondCommerciali, dttSconti, bCumulativi)
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Step C needs both a nonzero account and a nonzero article class nClscar. It matches rows
    ''' whose so_codart is a single space, that is, rows not bound to one article.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiC(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean

        Dim Row() As DataRow
        Try
            With oCondCommerciali
                'e' abilitato il trattamento C
                If oApp.oGvar.strTrattaScC <> "N" And .Input.lConto <> 0 And .Input.nClscar <> 0 Then
                    'cerco in tabella sconto per cliente-classe per articoli generici articoli
                    Row = dttSconti.Select("so_codart = ' ' " & " AND so_conto = " & .Input.lConto & _
                                                " AND (so_coddest = 0 OR so_coddest = " & .Input.lDestdiv & ")" & _
                                                " AND so_clscar = " & .Input.nClscar, _
                                                "so_conto DESC, so_coddest DESC, so_clscar DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    ' As in step A, a row for the given lDestdiv is preferred over one for
                    ' destination 0 because of so_coddest DESC.
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "C")
                    End If
                End If

                'Se e' stato trovato uno sconto con tipo 'C', esco
                If .Input.strTipoval = "C" Then
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    ' In ACBDFE order C runs second, so B comes next; in the default order D
                    ' follows C.
                    Return CercaCondCommerciali_CercaSconti_EseguiB(oCondCommerciali, dttSconti, bCumulativi)
                Else
                    Return CercaCondCommerciali_CercaSconti_EseguiD(oCondCommerciali, dttSconti, bCumulativi)
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Step D matches only the pair of classes, nClscan with nClscar, on rows with no article,
    ''' account or destination, and it runs only when both classes are nonzero.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiD(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean

        Dim Row() As DataRow
        Try
            With oCondCommerciali
                'e' abilitato il trattamento D
                If oApp.oGvar.strTrattaScD <> "N" And .Input.nClscar <> 0 And .Input.nClscan <> 0 Then
                    'cerco in tabella sconto per articolo-classe-cliente-classe-articolo
                    Row = dttSconti.Select("so_codart = ' ' " & _
                                                " AND so_conto = 0 " & _
                                                " AND so_coddest = 0" & _
                                                " AND so_coddest = 0 " & _
                                                " AND so_clscan = " & .Input.nClscan & _
                                                " AND so_clscar = " & .Input.nClscar, _
                                                "so_codart DESC, so_conto DESC, so_coddest DESC, so_clscan DESC, so_clscar DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "D")
                    End If
                End If

                'Se e' stato trovato uno sconto con tipo 'D', esco
                If .Input.strTipoval = "D" Then
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    ' In ACBDFE order F follows D; in the default order E does.
                    Return CercaCondCommerciali_CercaSconti_EseguiF(oCondCommerciali, dttSconti, bCumulativi)
                Else
                    Return CercaCondCommerciali_CercaSconti_EseguiE(oCondCommerciali, dttSconti, bCumulativi)
                End If
            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Step E takes the row bound only to this article, with account, destination and both classes
    ''' at 0. Apart from strTrattaScE it has no guard on the input codes.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiE(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean

        Const NOME_SR As String = ""

        Dim Row() As DataRow
        Try
            With oCondCommerciali

                'e' abilitato il trattamento E
                If oApp.oGvar.strTrattaScE <> "N" Then
                    Row = dttSconti.Select("so_codart = " & CStrSQL(.Input.strCodart) & " AND so_conto = 0 " & _
                                                " AND so_coddest = 0 " & _
                                                " AND so_clscan = 0 " & _
                                                " AND so_clscar = 0 ", _
                                                "so_codart DESC, so_conto DESC, so_coddest DESC, so_clscan DESC, so_clscar DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "E")
                    End If
                End If

                'se è stato trovato uno sconto con tipo 'E', esco
                If .Input.strTipoval = "E" Then
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    ' Under ACBDFE E is the last step, so the chain ends here.
                    Return True
                Else
                    Return CercaCondCommerciali_CercaSconti_EseguiF(oCondCommerciali, dttSconti, bCumulativi)
                End If

            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, NOME_SR, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Step F takes the customer-only row, with a single-space article and both classes at 0, for a
    ''' nonzero lConto. It prefers a row for lDestdiv over one for destination 0.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_EseguiF(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dttSconti As DataTable, ByVal bCumulativi As Boolean) As Boolean

        Dim Row() As DataRow
        Try
            With oCondCommerciali
                'e' abilitato il trattamento F
                If oApp.oGvar.strTrattaScF <> "N" And .Input.lConto Then
                    'cerco in tabella sconto per cliente 
                    Row = dttSconti.Select("so_codart = ' '  AND so_conto = " & .Input.lConto & _
                                                " AND (so_coddest = 0 OR so_coddest = " & .Input.lDestdiv & ")" & _
                                                " AND so_clscan = 0 " & _
                                                " AND so_clscar = 0", _
                                                "so_codart DESC, so_conto DESC, so_coddest DESC, so_clscan DESC, so_clscar DESC, so_codtpro DESC, so_datagg DESC, so_daquant")
                    If Row.Length > 0 Then
                        CercaCondCommerciali_CercaSconti_ImpostaSconti(oCondCommerciali, Row(0), "F")
                    End If
                End If

                ' In the ACBDFE order E runs after F; in the other order F is the last step.
                If .Input.strTipoval = "F" Then
                    Return True
                ElseIf oCondCommerciali.OutputSconti.strTipoval <> " " And bCumulativi = False Then
                    Return True
                ElseIf oApp.oGvar.strPriorSconti = "ACBDFE" Then
                    Return CercaCondCommerciali_CercaSconti_EseguiE(oCondCommerciali, dttSconti, bCumulativi)
                Else
                    Return True
                End If
            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Applies one found row to OutputSconti. When nothing is set yet, or the row is of type A,
    ''' each of the six discounts is replaced if its strTrattaScN is "S" and added to otherwise. The
    ''' row then also takes over promo, quantity range, unit, type and dates. When a discount is
    ''' already set and the row is not A, only discounts whose mode is "C" are added, and the
    ''' earlier type, promo, range and dates stay.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali_CercaSconti_ImpostaSconti(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrSconti As DataRow, ByVal strTipo As String) As Boolean

        Const NOME_SR As String = ""

        Try
            With oCondCommerciali
                'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                If .OutputSconti.strTipoval = " " Or strTipo = "A" Then

                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc1 = "S" Then
                        ' Example: dSconto1 is already 10 and the row's so_scont1 is 5; mode "S"
                        ' gives 5, and any other mode gives 15.
                        .OutputSconti.dSconto1 = NTSCDec(dtrSconti("so_scont1"))
                    Else
                        .OutputSconti.dSconto1 = .OutputSconti.dSconto1 + NTSCDec(dtrSconti("so_scont1"))
                    End If

                    'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc2 = "S" Then
                        .OutputSconti.dSconto2 = NTSCDec(dtrSconti("so_scont2"))
                    Else
                        .OutputSconti.dSconto2 = .OutputSconti.dSconto2 + NTSCDec(dtrSconti("so_scont2"))
                    End If

                    'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc3 = "S" Then
                        .OutputSconti.dSconto3 = NTSCDec(dtrSconti("so_scont3"))
                    Else
                        .OutputSconti.dSconto3 = .OutputSconti.dSconto3 + NTSCDec(dtrSconti("so_scont3"))
                    End If

                    'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc4 = "S" Then
                        .OutputSconti.dSconto4 = NTSCDec(dtrSconti("so_scont4"))
                    Else
                        .OutputSconti.dSconto4 = .OutputSconti.dSconto4 + NTSCDec(dtrSconti("so_scont4"))
                    End If

                    'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc5 = "S" Then
                        .OutputSconti.dSconto5 = NTSCDec(dtrSconti("so_scont5"))
                    Else
                        .OutputSconti.dSconto5 = .OutputSconti.dSconto5 + NTSCDec(dtrSconti("so_scont5"))
                    End If

                    'Se e' stato trovato un nuovo principio attivo attivo, tolgo quello precedente
                    'Solo se si e' in modalita' di sostituzione
                    If oApp.oGvar.strTrattaSc6 = "S" Then
                        .OutputSconti.dSconto6 = NTSCDec(dtrSconti("so_scont6"))
                    Else
                        .OutputSconti.dSconto6 = .OutputSconti.dSconto6 + NTSCDec(dtrSconti("so_scont6"))
                    End If

                    'costruisco la descrizione
                    'descrizione per parametro
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont1")), strTipo, .OutputSconti.strDescrCalcoloScont1)
                    ' Descriptions are appended to rather than reset, even where the values above
                    ' were replaced, so text from an earlier row stays in front. A zero percentage
                    ' adds nothing.
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont2")), strTipo, .OutputSconti.strDescrCalcoloScont2)
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont3")), strTipo, .OutputSconti.strDescrCalcoloScont3)
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont4")), strTipo, .OutputSconti.strDescrCalcoloScont4)
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont5")), strTipo, .OutputSconti.strDescrCalcoloScont5)
                    CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont6")), strTipo, .OutputSconti.strDescrCalcoloScont6)

                    'PROMO - Me ne sbatto che non e' il suo sconto
                    .OutputSconti.nPromo = NTSCInt(dtrSconti("so_codtpro"))

                    ' Any range other than so_daquant 0 to so_aquant 9999999999 sets nPerqta to 2.
                    ' nPerqta is left as it was when the row has that default range.
                    If NTSCDec(dtrSconti("so_daquant")) <> 0 Or NTSCDec(dtrSconti("so_aquant")) <> 9999999999D Then
                        .OutputSconti.nPerqta = 2
                    End If

                    .OutputSconti.dDaQuant = NTSCDec(dtrSconti("so_daquant"))
                    .OutputSconti.dAquant = NTSCDec(dtrSconti("so_aquant"))
                    .OutputSconti.strUnmis = dtrSconti("so_unmis").ToString
                    ' Storing strTipo is what sends later rows in the chain to the add-only branch
                    ' below, unless they are of type A.
                    .OutputSconti.strTipoval = strTipo
                    .OutputSconti.dtDaData = NTSCDate(dtrSconti("so_datagg"))
                    .OutputSconti.dtAData = NTSCDate(dtrSconti("so_datscad"))
                Else
                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc1 = "C" Then
                        ' Add-only branch: only discounts in mode "C" take part. Those in "S" or
                        ' any other mode keep their earlier value and description.
                        .OutputSconti.dSconto1 = .OutputSconti.dSconto1 + NTSCDec(dtrSconti("so_scont1"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont1")), strTipo, .OutputSconti.strDescrCalcoloScont1)
                    End If

                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc2 = "C" Then
                        ' Example: dSconto2 is 10, the mode is "C" and so_scont2 is 5; the result
                        ' is 15, and " + 5% " with the step text is appended to its description.
                        .OutputSconti.dSconto2 = .OutputSconti.dSconto2 + NTSCDec(dtrSconti("so_scont2"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont2")), strTipo, .OutputSconti.strDescrCalcoloScont2)
                    End If

                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc3 = "C" Then
                        .OutputSconti.dSconto3 = .OutputSconti.dSconto3 + NTSCDec(dtrSconti("so_scont3"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont3")), strTipo, .OutputSconti.strDescrCalcoloScont3)
                    End If

                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc4 = "C" Then
                        .OutputSconti.dSconto4 = .OutputSconti.dSconto4 + NTSCDec(dtrSconti("so_scont4"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont4")), strTipo, .OutputSconti.strDescrCalcoloScont4)
                    End If

                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc5 = "C" Then
                        .OutputSconti.dSconto5 = .OutputSconti.dSconto5 + NTSCDec(dtrSconti("so_scont5"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont5")), strTipo, .OutputSconti.strDescrCalcoloScont5)
                    End If

                    'Tratta solo se abilitato
                    If oApp.oGvar.strTrattaSc6 = "C" Then
                        .OutputSconti.dSconto6 = .OutputSconti.dSconto6 + NTSCDec(dtrSconti("so_scont6"))
                        CercaCondCommerciali_CercaSconti_DescrCalcolo(dtrSconti, NTSCDec(dtrSconti("so_scont6")), strTipo, .OutputSconti.strDescrCalcoloScont6)
                    End If

                End If
                ' No path returns False; the caller learns of problems only through the rethrown
                ' exception.
                Return True
            End With
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, NOME_SR, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Adds one entry to the running description passed ByRef: the percentage, the text for the
    ''' step type and any range or promo notes. Example: empty text, 10 and "E" give "10% " followed
    ''' by the text oApp.Tr returns for the E key. A second call with 5 and "C" then appends " + 5%
    ''' " and the C text.
    ''' </summary>
    Public Overridable Sub CercaCondCommerciali_CercaSconti_DescrCalcolo(ByVal dtrSconti As DataRow, ByVal dScontoTrovato As Decimal, ByVal strTipo As String, ByRef strDescrSconto As String)
        '================================================================
        ' Descrizione: costruisce la descrizione dei calcoli dello sconto
        '================================================================

        Try
            ' Skipping zero percentages lets ImpostaSconti pass all six discounts without checking
            ' each one first.
            If dScontoTrovato = 0 Then Exit Sub

            If strDescrSconto <> "" Then
                strDescrSconto = strDescrSconto & " + "
            End If
            strDescrSconto = strDescrSconto & dScontoTrovato & "% "

            ' A strTipo outside A to F adds no type text, leaving only the percentage.
            Select Case strTipo
                Case "A"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552477135018609, "specifico cliente\articolo")
                Case "B"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552477713640424, "per articolo\classe conto")
                Case "C"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552478441922597, "per cliente\classe articolo")
                Case "D"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552478504124046, "per classe articolo\classe conto")
                Case "E"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552478524195235, "generico per l'articolo")
                Case "F"
                    strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552478548208935, "generico per il cliente")
            End Select

            ' This is the same default-range test as in ImpostaSconti. The two bounds are placed
            ' between "|" marks in the text handed to oApp.Tr.
            If NTSCDec(dtrSconti("so_daquant")) <> 0 Or NTSCDec(dtrSconti("so_aquant")) <> 9999999999D Then
                strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552479781462907, _
                                        (", per lo scaglione di quantità da |" & NTSCDec(dtrSconti("so_daquant")) & "| a |" & NTSCDec(dtrSconti("so_aquant"))) & "|")
            End If

            'Codice promo
            If NTSCInt(dtrSconti("so_codtpro")) <> 0 Then
                ' A nonzero so_codtpro adds the promotion number, again placed between "|" marks
                ' in the text passed to oApp.Tr.
                strDescrSconto = strDescrSconto & oApp.Tr(Me, 130552483947946121, _
                                                (", sulla promozione |" & NTSCInt(dtrSconti("so_codtpro"))) & "|")
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub
	
End Class
