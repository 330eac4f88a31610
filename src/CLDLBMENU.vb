Option Strict Off
Option Explicit On

#If TRIAL Then
imports SytaVan.CLN__STD
#Else
Imports System.Data.SqlClient
imports SytaVan.CLN__STD
#End If

Partial Public Class CLDLBMENU

    Inherits CLD__BASE


#Region " Constructors "
    Public Sub New()
        MyBase.New()

    End Sub

#End Region

#Region " Declarations"
    Private oScriptFormulaNet As Object = Nothing
    Private dtLastScriptNet As DateTime = DateTime.Now
    Private strFormulaNetFormula As String = ""

#End Region

#Region " Standard Code "

    Public Overrides Sub Init(ByVal Applic As CLE__APP)
        MyBase.Init(Applic)
    End Sub

#End Region


#Region "Funzione relativa alla gestione della UM del prezzo d'acquisto"
    ''' <summary>
    ''' Returns True only when the line's unit equals the article unit chosen by its price-unit
    ''' flag: "C" selects ar_confez2, "S" ar_unmis2 and "Q" ar_um4. Any other flag, a missing
    ''' article, or an unlisted program or document type gives False.
    ''' </summary>
    Public Overridable Function GestioneUMPrezzo(ByVal bGestisciPrezzi As Boolean, ByVal strNomeprog As String, _
                                            ByVal strTipork As String, ByVal bTerzista As Boolean, _
                                            ByVal strCodart As String, ByVal strUnmis As String, ByVal strDitta As String) As Boolean

        Dim m_Rs As DataSet
        Dim m_Sql As String = ""

        GestioneUMPrezzo = False

        Try
            'Se non piace, basta mettere solo i rapporti nella tabrdee
            If Not bGestisciPrezzi Then Return False
            'Per le distinte o commesse non si gestisce la UM differente
            If strCodart = "D" Or strCodart = "M" Then
                Return False
            End If


            ' The query is built once but only run by the branches that need it; other branches
            ' return without touching the database.
            m_Sql = " SELECT ar_umpdapr, ar_umpdapra, ar_confez2, ar_unmis2, ar_um4" & _
                    " FROM artico " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " And ar_codart = " & CStrSQL(strCodart)

            ' The program name is upper-cased, but strTipork is compared exactly as passed.
            Select Case strNomeprog.ToUpper
                Case "BSORGSOR" 'Ordine fornitore
                    'Per gli ordini definitivi
                    Select Case strTipork
                        ' Which flag is read depends on the document type. These types read
                        ' ar_umpdapra, while the returns and receipts below read ar_umpdapr.
                        Case "$", "O" 'Ordini spesa interni, esecutivo
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            ' With no matching article the result stays False.
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then

                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                    Case "C"
                                        ' The entered unit must match the stored code exactly,
                                        ' including case.
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "Q"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()

                        Case "#", "R", "Q", "V" 'Resi, ricezioni, ricezioni da ordine
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then

                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapr").ToString
                                    Case "C"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "Q"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()

                        Case "H" 'Fattura lavoro terzista
                            ' Only subcontractor lines consult the article; otherwise the result
                            ' stays False without a query. In this branch the "Q" flag is not
                            ' handled, so ar_um4 never enables the price unit.
                            If bTerzista Then
                                m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                                If m_Rs.Tables("ARTICO").Rows.Count > 0 Then
                                    Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                        Case "C"
                                            If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                                GestioneUMPrezzo = True
                                            End If

                                        Case "S"
                                            If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                                GestioneUMPrezzo = True
                                            End If

                                    End Select
                                End If
                                'Valori mancanti
                                m_Rs.Tables.Clear()
                                m_Rs.Dispose()
                            End If
                    End Select

                ' Always False for this program, whatever the document type.
                Case "BSORGNOR"
                    Return False 'Si impedisce a questo punto di entrare nell'internodocumento

                Case "BSORGSOL"  'Preventivi a fornitore
                    Select Case strTipork
                        Case "O" 'Ordine spesa
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then
                                ' Only "C" and "S" are handled for quotes, so a "Q" flag gives
                                ' False here.
                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                    Case "C"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()

                        Case "H" 'Fattura lavoro terzista
                            If bTerzista Then
                                m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                                If m_Rs.Tables("ARTICO").Rows.Count > 0 Then
                                    Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                        Case "C"
                                            If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                                GestioneUMPrezzo = True
                                            End If

                                        Case "S"
                                            If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                                GestioneUMPrezzo = True
                                            End If

                                    End Select
                                End If
                                'Valori mancanti
                                m_Rs.Tables.Clear()
                                m_Rs.Dispose()
                            End If
                    End Select

                Case "BSVEBOLL" 'Vendita
                    Select Case strTipork
                        Case "J", "L", "M" 'Fattura, fattura su deposito
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then

                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                    Case "C"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "Q"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()

                        Case "A", "B", "C", "D", "E", "F", "I", "N", "S", "W", "Z" 'Resi, ricezioni, ecc
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then

                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapr").ToString
                                    Case "C"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "Q"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()

                        Case "T" 'Fattura lavoro terzista
                            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                            If m_Rs.Tables("ARTICO").Rows.Count > 0 Then
                                ' For this type ar_umpdapra is read and "Q" is not handled, so
                                ' ar_um4 never enables the price unit.
                                Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapra").ToString
                                    Case "C"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                    Case "S"
                                        If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                            GestioneUMPrezzo = True
                                        End If

                                End Select
                            End If
                            'Valori mancanti
                            m_Rs.Tables.Clear()
                            m_Rs.Dispose()
                    End Select

                ' Always False for these programs, whatever the document type.
                Case "BSVEFDIN", "BSDBEMRP"
                    Return False 'Si impedisce a questo punto di entrare nell'internodocumento

                Case "BSCRGSOF" ' Scarichi forzati
                    ' Forced unloads ignore strTipork and read ar_umpdapr for every line.
                    m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                    If m_Rs.Tables("ARTICO").Rows.Count > 0 Then
                        Select Case m_Rs.Tables("ARTICO").Rows(0)("ar_umpdapr").ToString
                            Case "C"
                                If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString Then
                                    GestioneUMPrezzo = True
                                End If

                            Case "S"
                                If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString Then
                                    GestioneUMPrezzo = True
                                End If

                            Case "Q"
                                If strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString Then
                                    GestioneUMPrezzo = True
                                End If

                        End Select
                    End If
                    'Valori mancanti
                    m_Rs.Tables.Clear()
                    m_Rs.Dispose()

            End Select

            Return GestioneUMPrezzo

        Catch ex As Exception
            ' Any failure is rethrown as an NTSException carrying the SQL text.
            Throw New NTSException(GestError(ex, Me, m_Sql, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' True only when the warehouse flag tb_flclavo is "F" or "X". An unknown warehouse gives
    ''' False.
    ''' </summary>
    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMaga As Integer) As Boolean

        Dim m_Rs As DataSet
        Dim m_Sql As String = ""

        IsTerzista = False

        Try
            ' The company code goes through CStrSQL, while the warehouse number is written in as
            ' an integer literal.
            m_Sql = "SELECT tb_flclavo FROM tabmaga WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND tb_codmaga = " & nMaga.ToString
            m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "TMP", Nothing, Nothing)
            If m_Rs.Tables("TMP").Rows.Count > 0 Then
                If m_Rs.Tables("TMP").Rows(0)("tb_flclavo").ToString = "F" Or m_Rs.Tables("TMP").Rows(0)("tb_flclavo").ToString = "X" Then
                    IsTerzista = True
                End If
            End If
            m_Rs.Tables.Clear()
            m_Rs.Dispose()

            Return IsTerzista


        Catch ex As Exception
            ' Failures are rethrown as an NTSException carrying the query.
            Throw New NTSException(GestError(ex, Me, m_Sql, oApp.InfoError, "", False))
        End Try


    End Function

    ''' <summary>
    ''' Funzione che permette il calcolo del rapporto di conversione tra l'unità di misura passata e l'unità di misura principale in base al rapporto presente in anagrafica.
    ''' E' possibile passare o meno i dati necessari alla gestione della formula;
    ''' in caso non vengano passati e invece siano necessari al calcoli tali dati verranno presi dall'anagrafica.
    ''' Nessun parametro tranne la ditta, il codice articolo, la UM e la quantita e un booleano di errore è quindi OBBLIGATORIO!
    ''' </summary>
    ''' <param name="strDitta">codice della ditta</param>
    ''' <param name="strCodart">codice dell'articolo</param>
    ''' <param name="strUM">unità di misura inserita dall'operatore</param>
    ''' <param name="dQtaUM">quantita nell'unità di misura inserita dall'operatore</param>
    ''' <param name="dQtaUMP">quantita nell'unità di misura principale</param>
    ''' <param name="bDaMisure">booleano che verrà valorizzato a true solo se per la conversione vegono usate delle formule dipendenti dalle misure</param>
    ''' <param name="strError">stringa contenente eventuali errori rilevatinell'esecuzione</param>
    ''' <param name="nRound">Numero di decimali per gli arrotondamenti (Default attributo NDecQta della classe disco -AP e AZ-)</param>
    ''' <param name="strUnmis">Descrizione dell'unità di misura principale (Default valore attributo szAr_Unmis dal database AZIENDALE)</param>
    ''' <param name="strConfez2">Descrizione dell'unità di misura di confezione (Default valore attributo szAr_Confez2 dal database AZIENDALE)</param>
    '''<param name="dQtacon2">Quantità nell'unità di misura di confezione (Default valore attributo dAr_Qtacon2 dal database AZIENDALE)</param>
    ''' <param name="strUnmis2">Descrizione di una delle unità di misura dell'articolo (Default valore attributo szAr_Unmis2 dal database AZIENDALE)</param>
    ''' <param name="dConver">Fattore di conversione della UM2 dell'articolo (Default valore attributo dAr_Conver dal database AZIENDALE)</param>
    ''' <param name="strFormula">Eventuale formula associata all'unità di misura per la seconda conversione)</param>
    ''' <param name="strUnmis4">Descrizione dell'unità di misura associata alla formula (Default valore attributo szAr_Um4 dal database AZIENDALE</param>
    ''' <returns>Un booleano che indicherà se la funzione è andata a buon fine o meno. Se ritorna false vedere il parametro ErrorString per i relativi dettagli</returns>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUM As String, ByVal dQtaUM As Decimal, _
                                            ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByRef dQtaUMP As Decimal, _
                                            ByRef bDaMisure As Boolean, ByRef strError As String, Optional ByVal nRound As Integer = -1, _
                                            Optional ByVal strUnmis As String = ".", Optional ByVal strConfez2 As String = ".", _
                                            Optional ByVal dQtacon2 As Decimal = -1, Optional ByVal strUnmis2 As String = ".", _
                                            Optional ByVal dConver As Decimal = -1, Optional ByVal strFormula As String = ".", _
                                            Optional ByVal strUnmis4 As String = ".") As Boolean

        Dim m_Rs As DataSet
        Dim m_Sql As String = ""

        ConvQuantUMP = False

        Try
            ' Outputs are reset first, so on every False return the caller gets a zero quantity,
            ' bDaMisure False and, where a message is set, the reason in strError.
            strError = ""
            dQtaUMP = 0
            ' Upper-cased before the "D"/"M" test, so lower-case codes also take the pass-through
            ' path.
            strCodart = strCodart.ToUpper
            bDaMisure = False

            'se non è stato passato il codice dell'articolo è OBBLIGATORIO passare le opzionali
            If strCodart = "D" Or strCodart = "M" Then
                ' For these codes the quantity is returned unchanged, with no lookup and no
                ' rounding.
                dQtaUMP = dQtaUM
                Return True
            ElseIf strCodart = "" And (strConfez2 = "." Or dQtacon2 = -1 Or strUnmis2 = "." Or dConver = -1 Or strFormula = "." Or strUnmis4 = ".") Then
                strError = oApp.Tr(Me, 127792184730781250, "Funzione ConvQuantUMP: se non è passato il Codice dell'articolo sono obbligatori tutti i parametri opzionali.")
                Return False
            End If

            ' -1 means not passed, and the application's quantity decimals are used instead.
            If nRound = -1 Then
                nRound = oApp.NDecQta 'Arrotondamento di default
            End If

            ' The "." and -1 markers only mean "not passed". They are turned into empty strings
            ' and zero here so that the comparisons and the zero check below work on real values.
            If strConfez2 = "." Then : strConfez2 = "" : End If
            If strUnmis2 = "." Then : strUnmis2 = "" : End If
            If strFormula = "." Then : strFormula = "" : End If
            If strUnmis4 = "." Then : strUnmis4 = "" : End If

            If dQtacon2 = -1 Then : dQtacon2 = 0 : End If
            If dConver = -1 Then : dConver = 0 : End If

            'se non mi ha passato l'unità di misura principale se la va a leggere
            If strCodart <> "" Then

                'se non mi arriva qualche parametro ( opzionale ) me li va a leggere dal database
                m_Sql = "SELECT ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4 " & _
                        "FROM artico WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ar_codart = " & CStrSQL(strCodart)
                m_Rs = OpenRecordset(m_Sql, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
                If m_Rs.Tables("ARTICO").Rows.Count = 0 Then
                    ' An unknown article returns False with a message rather than throwing.
                    strError = oApp.Tr(Me, 127792185334531250, "Funzione ConvQuantUMP: Articolo '|" & strCodart & "|' inesistente.")
                    Return False
                End If

                strUnmis = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis").ToString
                strConfez2 = m_Rs.Tables("ARTICO").Rows(0)("ar_confez2").ToString
                dQtacon2 = NTSCDec(m_Rs.Tables("ARTICO").Rows(0)("ar_qtacon2"))
                strUnmis2 = m_Rs.Tables("ARTICO").Rows(0)("ar_unmis2").ToString
                dConver = NTSCDec(m_Rs.Tables("ARTICO").Rows(0)("ar_conver"))
                strFormula = m_Rs.Tables("ARTICO").Rows(0)("ar_formula").ToString
                strUnmis4 = m_Rs.Tables("ARTICO").Rows(0)("ar_um4").ToString

                m_Rs.Tables.Clear()
                m_Rs.Dispose()

            End If

            ' Both the entered unit and the article units are upper-cased, so the match below
            ' ignores case. The formula is trimmed so that a blank formula counts as none.
            strUM = strUM.ToUpper
            strFormula = strFormula.Trim
            strUnmis = strUnmis.ToUpper
            strConfez2 = strConfez2.ToUpper
            strUnmis2 = strUnmis2.ToUpper
            strUnmis4 = strUnmis4.ToUpper

            'Dipende dal tipo di unita' di misura
            Select Case strUM
                Case strUnmis
                    dQtaUMP = dQtaUM
                Case strConfez2
                    ' A package quantity is multiplied by the units per package: 3 packages of 12
                    ' give 36 in the main unit, rounded to nRound decimals.
                    dQtaUMP = ArrDbl(dQtaUM * dQtacon2, nRound)
                Case strUnmis2
                    ' Checked before dividing so that a zero factor gives a readable error and a
                    ' False result, instead of a division exception that the Catch would turn into
                    ' an NTSException.
                    If dConver = 0 Then
                        strError = oApp.Tr(Me, 127792185379531250, "Articolo '|" & strCodart & "|': quantità per confezione e Conversione unità di misura devono essere diversi da 0.")
                        Return False
                    End If
                    ' UM2 is converted by division: 10 in UM2 with a factor of 2.5 gives 4 in the
                    ' main unit, rounded to nRound decimals.
                    dQtaUMP = ArrDbl(dQtaUM / dConver, nRound)
                Case strUnmis4
                    If strFormula <> "" Then 'calcolo tramite formula
                        ' Only this path sets bDaMisure, telling the caller that the result
                        ' depends on the three measures passed in.
                        dQtaUMP = ArrDbl(FormulaVal(strFormula, dMis1, dMis2, dMis3, dQtaUM, dConver), nRound)
                        bDaMisure = True
                    Else
                        ' A UM4 with no formula is taken one to one with the main unit.
                        dQtaUMP = dQtaUM
                    End If
                Case Else
                    ' Any unit the article does not define is refused, and dQtaUMP stays 0.
                    strError = oApp.Tr(Me, 127792185421718750, "Articolo '|" & strCodart & "|': l'unità di misura |" & strUM & "| non consentita.")
                    Return False
            End Select

            Return True

        Catch ex As Exception
            ' The error context carries the article code and the formula, not the SQL text.
            Throw New NTSException(GestError(ex, Me, strCodart & " - " & strFormula, oApp.InfoError, "", False))
        End Try

    End Function



#End Region


End Class
