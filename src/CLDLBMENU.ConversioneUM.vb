Imports SytaVan.CLN__STD
Imports System.Runtime.InteropServices
Imports System.Data.Common
Imports SytaVan.CLE__LOG
Imports SytaVan.CLE__APP

Partial Public Class CLDLBMENU
    Inherits CLD__BASE


    ''' <summary>
    ''' Converte una quantità da un'unità di misura all'altra usando le mis articolo e tabella conv um
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="strCodart">
    ''' Articolo. 
    ''' </param>
    ''' <param name="strUM">Unità di misura in cui è espressa dQtaUM</param>
    ''' <param name="dQtaUM">Quantità espressa in strUM</param>
    ''' <param name="dMis1">Mis 1 dell'articolo</param>
    ''' <param name="dMis2">Mis 2 dell'articolo</param>
    ''' <param name="dMis3">Mis 3 dell'articolo</param>
    ''' <param name="strUM2">Unità di misura destinazione</param>
    ''' <param name="dQtaUM2">[out] Quantità espressa in strUM2</param>
    ''' <param name="strError">[out] Messaggio di errore</param>
    ''' <param name="nRound">[Optionale] Arrotondamento, default da impo</param>
    ''' <param name="strUnmis">[Optionale] Unità di misura 1 dell'articolo</param>
    ''' <param name="strConfez2">[Optionale] Unità di misura 2 dell'articolo</param>
    ''' <param name="dQtacon2">[Optionale] Quantità per la confezione 2 dell'articolo</param>
    ''' <param name="strUnmis2">[Optionale] Unità di misura 3 dell'articolo</param>
    ''' <param name="dConver">[Optionale] Conversione x Unità di misura 3 dell'articolo</param>
    ''' <param name="strFormula">[Optionale]Formula per convertire la 'Unità di misura 4' e il pezzo di formula da usare nella gestione separata </param>
    ''' <param name="strUnmis4">[Optionale]Unità di misura 4 dell'articolo</param>
    ''' <remarks></remarks>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal _
                                            , ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByVal strUM2 As String _
                                            , ByRef dQtaUM2 As Decimal, ByRef strError As String, Optional ByVal nRound As Integer = -1 _
                                            , Optional ByVal strUnmis As String = ".", Optional ByVal strConfez2 As String = "." _
                                            , Optional ByVal dQtacon2 As Decimal = -1, Optional ByVal strUnmis2 As String = "." _
                                            , Optional ByVal dConver As Decimal = -1 _
                                            , Optional ByVal strFormula As String = ".", Optional ByVal strUnmis4 As String = ".") As Boolean

        Dim dMis As Decimal
        Dim dRis As Decimal
        Dim ds As DataTable
        Dim strSQL As String = ""

        Try

            ' -1 means no rounding was passed: the application's default number of quantity
            ' decimals is used.
            If nRound = -1 Then nRound = oApp.NDecQta

            'Impostazione della quantità "dQtaUM2" a zero come default
            dQtaUM2 = 0

            'Se l'unità di misura di destinazione è uguale a quella di origine 
            'la dQtaUM2 si imposta uguale a dQtaUM e la funzione esce subito
            strCodart = UCase(strCodart)
            ' Upper-casing makes every unit comparison below case-insensitive.
            strUM = UCase(strUM)
            strUM2 = UCase(strUM2)
            If strUM = strUM2 Then
                ' Equal units return at once without reading the article, so an unknown article
                ' code still succeeds here.
                dQtaUM2 = ArrDbl(dQtaUM, nRound)
                Return True
            End If

            ' Article codes "D" and "M" pass the quantity through as is, without the rounding
            ' applied to equal units.
            If strCodart = "D" Or strCodart = "M" Then
                dQtaUM2 = dQtaUM
                Return True
            End If


            'Routine affinchè vengano sempre passati i valori, naturalmente se si passa il codice articolo non serve:
            'è possibile passare o il codice articolo "tv_codart" oppure i dati dell'articolo
            'Se non è passato alcun codice articolo viene controllato il passaggio obbligatorio dei parametri opzionali
            If strCodart = "" And (strConfez2 = "." Or dQtacon2 = -1 Or strUnmis2 = "." Or dConver = -1 Or strFormula = "." Or strUnmis4 = ".") Then
                ' "." and -1 mark a parameter that was not passed, so these exact values cannot be
                ' passed as real data.
                Throw New NTSException("Funzione ConvQuantUM: se non è passato il Codice dell'articolo sono obbligatori tutti i parametri opzionali.")
            End If
            'I parametri opzionali non passati vengono impostati ai valori vuoti
            If strConfez2 = "." Then strConfez2 = ""
            If strUnmis2 = "." Then strUnmis2 = ""
            If strFormula = "." Then strFormula = ""
            If strUnmis4 = "." Then strUnmis4 = ""
            If dQtacon2 = -1 Then dQtacon2 = 0
            If dConver = -1 Then dConver = 0

            'Se è passato il codice articolo le unità di misura e le conversioni vengono lette 
            'dall'articolo
            If strCodart <> "" Then
                strSQL = "SELECT ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4 FROM artico WHERE codditt = " & _
                          CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)

                ds = OpenRecordset(strSQL, , "snaArti").Tables(0)

                ' A missing article is reported through strError and False, not by an exception.
                If ds.Rows.Count = 0 Then
                    ds.Clear()
                    ' The message returns to the caller through strError and False, and the caller
                    ' decides how to report it.
                    strError = oApp.Tr(Me, 127792186092968750, "Articolo '|" & strCodart & "|' inesistente.")
                    Return False
                End If

                strUnmis = ds.Rows(0).Item("ar_unmis").ToString
                strConfez2 = ds.Rows(0).Item("ar_confez2").ToString
                dQtacon2 = NTSCDec(ds.Rows(0).Item("ar_qtacon2"))
                strUnmis2 = ds.Rows(0).Item("ar_unmis2").ToString
                dConver = NTSCDec(ds.Rows(0).Item("ar_conver"))
                strFormula = ds.Rows(0).Item("ar_formula").ToString
                strUnmis4 = ds.Rows(0).Item("ar_um4").ToString

                ds.Clear()
            End If

            ' Trimming makes a formula of only blanks count as absent.
            strFormula = Trim(strFormula)

            strUnmis = UCase(strUnmis)
            strConfez2 = UCase(strConfez2)
            strUnmis2 = UCase(strUnmis2)
            strUnmis4 = UCase(strUnmis4)


            'Controlla l'esistenza dell'unità di misura di origine: se non esiste genera errore
            'e esce
            If Not (strUM = strUnmis Or strUM = strConfez2 Or strUM = strUnmis2 Or strUM = strUnmis4) Then
                ' A source unit that is none of the article's four units cannot be converted.
                strError = oApp.Tr(Me, 127792187173437500, "Articolo '|" & strCodart & "|': l'unità di misura di origine |" & _
                       strUM & "| non consentita.")
                Return False
            End If

            'Controlla l'esistenza dell'unità di misura di destinazione : se non esiste genera errore
            'e esce
            If Not (strUM2 = strUnmis Or strUM2 = strConfez2 Or strUM2 = strUnmis2 Or strUM2 = strUnmis4) Then
                ' The destination unit must also be one of the article's four units.
                strError = oApp.Tr(Me, 127792187214843750, "Articolo '|" & strCodart & "|': l'unità di misura di destinazione |" & _
                       strUM2 & "| non consentita.")
                Return False
            End If

            ' Select Case takes the first Case that matches, so if two units of the article share
            ' a code, the earlier branch wins.
            Select Case strUM
                'Se l'unità di misura di origine è quella di default

                Case strUnmis

                    Select Case strUM2
                        'Se l'unità di misura di destinazione è quella della confezione 2
                        Case strConfez2
                            'Quantità per confezione e Conversione unità di misura devono essere diversi da 0
                            If dQtacon2 = 0 Then
                                strError = oApp.Tr(Me, 127792187273593750, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                Return False
                            Else
                                ' dQtacon2 is the number of base units in one package. Example:
                                ' dQtacon2 12 turns 24 base units into 2 packages.
                                dQtaUM2 = ArrDbl(dQtaUM / dQtacon2, nRound)
                            End If

                            'Se l'unità di misura di destinazione è quella della confezione 3 
                        Case strUnmis2
                            ' dConver is the number of third units per base unit. A zero dConver
                            ' gives zero here, not an error.
                            dQtaUM2 = ArrDbl(dQtaUM * dConver, nRound)

                            'Se l'unita di misura di destinazione è uguale alla 4° riga
                        Case Else
                            If Not strFormula = "" Then
                                ' FormulaVal turns a quantity of the fourth unit into the base
                                ' unit, as the branch from the fourth unit shows. It is run on a
                                ' sample of 10 and inverted, which relies on the result being
                                ' proportional to the quantity. Example: if 10 fourth units give
                                ' 25 base units, dRis = 10 / 25 = 0.4, so 5 base units become 2.
                                dMis = FormulaVal(strFormula, dMis1, dMis2, dMis3, 10, dConver)
                                ' A formula that yields zero gives a zero quantity instead of a
                                ' division error.
                                If dMis = 0 Then
                                    dRis = 0
                                Else
                                    dRis = 10 / dMis
                                End If
                                dQtaUM2 = ArrDbl(dQtaUM * dRis, nRound)
                            Else
                                strError = oApp.Tr(Me, 127792187304062500, "Articolo '|" & strCodart & "|': formula obbligatoria se si usa l'unità di misura 4.")
                                Return False
                            End If
                    End Select

                    'Se l'unità di misura di origine è quella della confezione 2
                Case strConfez2

                    Select Case strUM2
                        'Se l'unità di misura di destinazione è quella di default 
                        Case strUnmis
                            ' Only a multiplication, so a zero dQtacon2 gives zero without an
                            ' error.
                            dQtaUM2 = ArrDbl(dQtaUM * dQtacon2, nRound)

                            'Se l'unità di misura di destinazione è quella della confezione 3 
                        Case strUnmis2
                            ' Package to base, then base to third unit. Example: dQtacon2 12 and
                            ' dConver 1000 turn 2 packages into 24000.
                            dQtaUM2 = ArrDbl(dQtaUM * dQtacon2 * dConver, nRound)

                            'Se l'unità di misura di destinazione è quella della 4° riga del dettaglio tabella mis e gestione prezzi
                        Case Else

                            If Not strFormula = "" Then
                                If dQtacon2 = 0 Then
                                    strError = oApp.Tr(Me, 127792187385625000, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                    Return False
                                End If
                                ' Dividing the base-unit result by dQtacon2 gives packages per 10
                                ' fourth units. Example: formula 25 and dQtacon2 5 give dMis = 5
                                ' and dRis = 2, so 3 packages become 6 fourth units.
                                dMis = FormulaVal(strFormula, dMis1, dMis2, dMis3, 10, dConver) / dQtacon2
                                If dMis = 0 Then
                                    dRis = 0
                                Else
                                    dRis = 10 / dMis
                                End If
                                dQtaUM2 = ArrDbl(dQtaUM * dRis, nRound)
                            Else
                                strError = oApp.Tr(Me, 127792187433750000, "Articolo '|" & strCodart & "|': formula obbligatoria se si usa l'unità di misura 4.")
                                Return False
                            End If

                    End Select

                    'Se l'unità di misura di origine è quella della confezione 3 
                Case strUnmis2

                    Select Case strUM2
                        'Se l'unità di misura di destinazione è quella di default
                        Case strUnmis

                            'Quantità per confezione e Conversione unità di misura devono essere diversi da 0
                            If dConver = 0 Then
                                strError = oApp.Tr(Me, 127792187482968750, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                Return False
                            Else
                                dQtaUM2 = ArrDbl(dQtaUM / dConver, nRound)
                            End If

                            'Se l'unità di misura di destinazione è quella della confezione 2 
                        Case strConfez2
                            'Quantità per confezione e Conversione unità di misura devono essere diversi da 0
                            If dQtacon2 = 0 Or dConver = 0 Then
                                strError = oApp.Tr(Me, 127792187518125000, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                Return False
                            Else
                                ' Inverse of the package-to-third path. Example: dConver 1000 and
                                ' dQtacon2 12 turn 24000 into 2 packages.
                                dQtaUM2 = ArrDbl(dQtaUM / dConver / dQtacon2, nRound)
                            End If

                            'Se l'unità di misura di destinazione è quella della 4° riga del dettaglio tabella mis e gestione prezzi / UMi0=4
                        Case Else

                            If Not strFormula = "" Then
                                'Quantità per confezione e Conversione unità di misura devono essere diversi da 0
                                If dConver = 0 Then
                                    ' Checked before the formula because the result divides by
                                    ' dConver.
                                    strError = oApp.Tr(Me, 127792187566875000, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                    Return False

                                End If
                                dMis = FormulaVal(strFormula, dMis1, dMis2, dMis3, 10, dConver)
                                If dMis = 0 Then
                                    dRis = 0
                                Else
                                    dRis = 10 / dMis
                                End If
                                ' dQtaUM / dConver first brings the quantity back to the base
                                ' unit, then dRis applies. Example: dConver 1000 and dRis 0.4 turn
                                ' 5000 third units into 5 base units, then into 2 fourth units.
                                dQtaUM2 = ArrDbl(dQtaUM / dConver * dRis, nRound)
                            Else
                                strError = oApp.Tr(Me, 127792187610312500, "Articolo '|" & strCodart & "|': formula obbligatoria se si usa l'unità di misura 4.")
                                Return False
                            End If
                    End Select

                    'Se l'unità di misura di origine è quella della 4° riga della tabella mis e gestione prezzi / UMi0=4
                Case Else

                    'Senza formula non è ammessa la conversione dall'unità di misura 4
                    If strFormula = "" Then
                        ' Any conversion out of the fourth unit needs the formula, whatever the
                        ' destination.
                        strError = oApp.Tr(Me, 127792187645000000, "Articolo '|" & strCodart & "|': formula obbligatoria se si usa l'unità di misura 4.")
                        Return False
                    End If

                    Select Case strUM2
                        'Se l'unità di misura di destinazione è quella di default
                        Case strUnmis
                            ' The formula applied to the quantity itself gives base units
                            ' directly.
                            dQtaUM2 = ArrDbl(FormulaVal(strFormula, dMis1, dMis2, dMis3, dQtaUM, dConver), nRound)

                            'Se l'unità di misura di destinazione è quella della confezione 2 
                        Case strConfez2
                            'Quantità per confezione e Conversione unità di misura devono essere diversi da 0
                            If dQtacon2 = 0 Then
                                strError = oApp.Tr(Me, 127792187685937500, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                                Return False
                            Else
                                ' Base units from the formula divided by units per package.
                                ' Example: a formula result of 24 with dQtacon2 12 gives 2
                                ' packages.
                                dQtaUM2 = ArrDbl(FormulaVal(strFormula, dMis1, dMis2, dMis3, dQtaUM, dConver) / dQtacon2, nRound)
                            End If

                            'Se l'unità di misura di destinazione è quella della confezione 3 
                        Case Else
                            ' After the earlier checks, and with the source being the fourth unit,
                            ' the only destination left here is the third unit. The base quantity
                            ' from the formula is multiplied by dConver.
                            dQtaUM2 = ArrDbl(FormulaVal(strFormula, dMis1, dMis2, dMis3, dQtaUM, dConver) * dConver, nRound)
                    End Select
            End Select

            Return True

        Catch ex As Exception
            'Splitto le eventuali eccezioni dell'applicazione dal resto delle eccezioni
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        End Try

    End Function


    ''' <summary>
    ''' Converte una quantità da un'unità di misura all'altra usando le mis articolo
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="strCodart">
    ''' Articolo : i parametri che seguono non devono svere valore di default. 
    ''' </param>
    ''' <param name="strUM">Unità di misura in cui è espressa dQtaUM</param>
    ''' <param name="dQtaUM">Quantità espressa in strUM</param>
    ''' <param name="dMis1">Mis 1 dell'articolo</param>
    ''' <param name="dMis2">Mis 2 dell'articolo</param>
    ''' <param name="dMis3">Mis 3 dell'articolo</param>
    ''' <param name="dQtaUM2">[out] Quantità espressa nell'unità di misura del peso fiscale</param>
    ''' <param name="nRound">[Optionale] Arrotondamento, default 3 se non viene passato</param>
    ''' <remarks></remarks>
    Public Overridable Function ConvQuantUMIntra2(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal _
                                            , ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal _
                                            , ByRef dQtaUM2 As Decimal, Optional ByVal nRound As Integer = 3) As Boolean

        Dim strSQL As String = ""
        Dim ds As New DataTable
        Dim strUMintra2 As String
        Dim dQtacon2 As Decimal
        Dim dConver As Decimal = 0
        Dim strUnmis As String
        Dim strConfez2 As String
        Dim strUnmis2 As String

        Dim strFORMULA As String
        Dim strError As String = ""
        Dim strUM4 As String

        Try
            'Impostazione della quantità "dQtaUM2" a zero come default
            dQtaUM2 = 0

            strCodart = UCase(strCodart)

            'Controlla che sia obbligatorio il codice articolo
            If strCodart = "" Then Throw New NTSException(oApp.Tr(Me, 128678680445468750, "Funzione ConvQuantUMIntra2: codice articolo obbligatorio."))

            'Se il codice articolo è D o M la dQtaUM2 si imposta uguale a dQtaUM e la funzione esce subito
            If strCodart = "D" Or strCodart = "M" Then
                ' Same pass-through for "D" and "M" as in ConvQuantUM: the quantity is not rounded
                ' and no article is read.
                dQtaUM2 = dQtaUM
                Return True
            End If

            strSQL = "SELECT ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_umintra2, ar_formula, ar_um4 FROM artico WHERE codditt = " & CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)
            ds = OpenRecordset(strSQL)

            ' Unlike ConvQuantUM, a missing article here raises an exception instead of returning
            ' False.
            If ds.Rows.Count = 0 Then Throw New NTSException(oApp.Tr(Me, 128678681191250000, "Funzione ConvQuantUMIntra2: articolo '|" & strCodart & "|' inesistente."))
            ' Unit codes are upper-cased so they compare with the upper-cased strUM below.
            strUnmis = UCase(NTSCStr(ds.Rows(0).Item("ar_unmis"))) : strConfez2 = UCase(NTSCStr(ds.Rows(0).Item("ar_confez2"))) : dQtacon2 = NTSCDec(ds.Rows(0).Item("ar_qtacon2")) : strUnmis2 = UCase(NTSCStr(ds.Rows(0).Item("ar_unmis2"))) : dConver = NTSCDec(ds.Rows(0).Item("ar_conver"))
            strFORMULA = Trim(NTSCStr(ds.Rows(0).Item("ar_formula")))
            strUMintra2 = UCase(NTSCStr(ds.Rows(0).Item("ar_umintra2")))
            strUM4 = UCase(NTSCStr(ds.Rows(0).Item("ar_um4")))

            ds.Clear()

            strUM = UCase(strUM)

            'Controlla l'esistenza dell'unità di misura di origine: se non esiste genera errore e esce
            If Not (strUM = strUnmis Or strUM = strConfez2 Or strUM = strUnmis2 Or strUM = strUM4) Then
                Throw New NTSException(oApp.Tr(Me, 128678682904062500, "Funzione ConvQuantUMIntra2: articolo '|" & strCodart & "|', unità di misura di origine |" & strUM & "| non consentita."))
            End If


            'Impostazione della Im nel field Intra2Mag
            Select Case strUMintra2
                ' The Select has no Case Else. "N" and any code not listed leave dQtaUM2 at zero
                ' and still return True.
                Case "N"
                    'Se nell'articolo è richiesto non calcolare il peso fiscale si esce dalla funzione 
                Case "P"
                    'Nel caso di articolo con peso fiscale
                    'Calcolo della Im nella tabella RDoc campo Intra2Mag 
                    If strUM = strUnmis Then
                        ' The source is already in the fiscal unit, so the quantity is only
                        ' rounded to nRound.
                        dQtaUM2 = ArrDbl(dQtaUM, nRound)
                    Else
                        'Converto sempre nell'unità di misura di default (in questo caso caso = strUnmis)
                        If Not ConvQuantUM(strDitta, "", strUM, dQtaUM, dMis1, dMis2, dMis3 _
                            , strUnmis, dQtaUM2, strError, 3, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFORMULA, strUM4) Then
                            ' The article data already read is passed with an empty code, so
                            ' ConvQuantUM does not query the table again. The converted value is
                            ' rounded to 3 decimals whatever nRound is.
                            Return False
                        Else
                            If strError <> "" Then Throw New NTSException(strError)
                        End If
                    End If

                ' If the article has no second package, the fiscal quantity stays zero and the
                ' call still succeeds.
                Case "C"
                    'Se nell'articolo è richiesto calcolare il peso fiscale con unità di misura confezione 2
                    'Dipende se c'è la confezione 2: se non c'è sulla riga della tabella non si mette niente
                    If strConfez2 = "" Then Return True
                    If strUM = strConfez2 Then
                        'Calcolo della Im nella tabella RDoc campo Intra2Mag 
                        dQtaUM2 = ArrDbl(dQtaUM, nRound)
                    Else
                        'Converto nell'unità di misura della confezione 2
                        If Not ConvQuantUM(strDitta, "", strUM, dQtaUM, dMis1, dMis2, dMis3 _
                            , strConfez2, dQtaUM2, strError, 3, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFORMULA, strUM4) Then
                            Return False
                        Else
                            If strError <> "" Then Throw New NTSException(strError)
                        End If
                    End If

                ' If the article has no third unit, the fiscal quantity stays zero and the call
                ' still succeeds.
                Case "S"
                    'Se nell'articolo è richiesto calcolare il peso fiscale con unità di misura confezione 3
                    'Dipende se c'è la confezione 3: se non c'è sulla riga della tabella non si mette niente
                    If strUnmis2 = "" Then Return True
                    If strUM = strUnmis2 Then
                        'Calcolo della Im nella tabella RDoc campo Intra2Mag 
                        dQtaUM2 = ArrDbl(dQtaUM, nRound)
                    Else
                        'Converto nell'unità di misura della confezione 3
                        If Not ConvQuantUM(strDitta, "", strUM, dQtaUM, dMis1, dMis2, dMis3 _
                            , strUnmis2, dQtaUM2, strError, 3, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFORMULA, strUM4) Then
                            Return False
                        Else
                            If strError <> "" Then Throw New NTSException(strError)
                        End If
                    End If

                ' If the article has no fourth unit, the fiscal quantity stays zero and the call
                ' still succeeds.
                Case "Q"
                    'Se nell'articolo è richiesto calcolare il peso fiscale con unità di misura 4
                    'Dipende se c'è l'unità di misura 4: se non c'è sulla riga della tabella non si mette niente
                    If strUM4 = "" Then Return True
                    If strUM = strUM4 Then
                        'Calcolo della Im nella tabella RDoc campo Intra2Mag 
                        dQtaUM2 = ArrDbl(dQtaUM, nRound)
                    Else
                        'Converto nell'unità di misura 4
                        If Not ConvQuantUM(strDitta, "", strUM, dQtaUM, dMis1, dMis2, dMis3 _
                            , strUM4, dQtaUM2, strError, 3, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFORMULA, strUM4) Then
                            Return False
                        Else
                            If strError <> "" Then Throw New NTSException(strError)
                        End If
                    End If


            End Select

            Return True

        Catch ex As Exception
            'Splitto le eventuali eccezioni dell'applicazione dal resto delle eccezioni
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        Finally
            ' Finally also runs on the early Return paths and when an exception is thrown.
            ds.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Converte un prezzo arrotondandolo in funzione della N. Dec Pezzo di CodValu per le unita di misura 2 e 3
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="strCodart">Articolo.</param>
    ''' <param name="strUnMisin">Unità di misura in cui è espresso il prezzo articolo</param>
    ''' <param name="dPrezzo">Quantità espressa in strUnMisin</param>
    ''' <param name="nCodValu">Codice Valuta per determinare il N. di Dec sul Prz. Unitario</param>
    ''' <remarks></remarks>
    Public Overridable Sub ConvertiPrezzoperUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnMisin As String, ByRef dPrezzo As Decimal, ByVal nCodValu As Integer)
        Dim dsMis As DataSet
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT ar_confez2, ar_qtacon2, ar_unmis2, ar_conver FROM artico WHERE codditt = " & _
                      CStrSQL(strDitta) & " AND ar_codart = " & CStrSQL(strCodart)
            dsMis = OpenRecordset(strSQL, , "ARTICO")

            ' A missing article, or a unit other than the second package and the third unit,
            ' leaves dPrezzo unchanged.
            If dsMis.Tables("ARTICO").Rows.Count > 0 Then

                ' strUnMisin is compared exactly as passed, with no upper-casing as in
                ' ConvQuantUM.
                Select Case strUnMisin

                    'Se l'unita di misura di origine è quella della confezione 2
                    Case dsMis.Tables("ARTICO").Rows(0).Item("ar_confez2").ToString
                        'converte in unità di misura 1
                        dPrezzo = ArrDbl(dPrezzo * NTSCDec(dsMis.Tables("ARTICO").Rows(0).Item("ar_qtacon2")), TrovaNdecSuPrzUn(nCodValu))

                        'Se l'unita di misura di origine è quella della confezione 3
                    Case dsMis.Tables("ARTICO").Rows(0).Item("ar_unmis2").ToString
                        'converte in unità di misura 1
                        dPrezzo = ArrDbl(dPrezzo / NTSCDec(dsMis.Tables("ARTICO").Rows(0).Item("ar_conver")), TrovaNdecSuPrzUn(nCodValu))

                End Select

            End If

            dsMis.Tables.Clear()
            dsMis.Dispose()


        Catch ex As Exception
            'Splitto le eventuali eccezioni dell'applicazione dal resto delle eccezioni
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        End Try

    End Sub


End Class
