Option Strict Off
Option Explicit On
Imports SytaVan.CLN__STD
Imports System.Data
Imports System.CodeDom.Compiler
Imports System.CodeDom
Partial Public Class CLDLBMENU
    Inherits CLD__BASE


    ''' <summary>
    ''' Evaluates a formula expression in which a, b and c stand for the three measures, n for
    ''' dNpezzi and k for dConver, and returns the result as a Decimal. It does this either through
    ''' the VBScript ScriptControl or by compiling the expression in FormulaValNET.
    ''' </summary>
    Public Overridable Function FormulaVal(ByVal strFormula As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal dNpezzi As Decimal, ByVal dConver As Decimal) As Decimal



        Dim dRisNum As New Decimal
        Dim scrScript As MSScriptControl.ScriptControl = Nothing
        Dim objRet As Object = Nothing
        Dim strLog As String
        strLog = ""
        Dim val As Decimal = 0

        Try
            ' Or does not short-circuit, so IsWin64Bit runs even when the setting is False. Either
            ' condition sends the call to the compiled .NET path, and Exit Try skips the script
            ' path so that val is returned at the end.
            If oApp.oGvar.bUm4UsaMSScriptControl = False Or IsWin64Bit() = True Then
                val = FormulaValNET(strFormula, dMisura1, dMisura2, dMisura3, dNpezzi, dConver)
                Exit Try
            End If

            ' A new ScriptControl is created on every call, so no variable or function survives
            ' from one evaluation to the next.
            scrScript = New MSScriptControl.ScriptControl
            scrScript.AllowUI = True
            scrScript.Language = "VBScript"
            ' The log text is built before evaluation so that every later error message can show
            ' the variable values that were in force. Its trailing note says the formula result
            ' will be set to 0, which matches the overflow and division handling below.
            strLog = "a (misura1) = " & CDblSQL(dMisura1.ToString) & vbNewLine & "b (misura2) = " & CDblSQL(dMisura2.ToString) & vbNewLine & "c (misura3) = " & CDblSQL(dMisura3.ToString) & vbNewLine & "n (colli) = " & CDblSQL(dNpezzi.ToString) & vbNewLine & "k (Anag.artic. MU second.) = " & CDblSQL(dConver.ToString) & vbNewLine & "Verrà impostato come risultato formula 0°°°"
            ' NTSIIf is defined inside the script under the same name as the helper in the
            ' generated .NET class. This lets the same formula text call NTSIIf(condition, then,
            ' else) on either path.
            scrScript.AddCode("Function NTSIIf(i, j, k)" & vbCrLf & "If i Then NTSIIf = j Else NTSIIf = k" & vbCrLf & "End Function")

            ' Each variable is set by adding an assignment statement whose right-hand side is the
            ' text returned by CDblSQL. The script therefore sees whatever literal that function
            ' produces for the value.
            scrScript.AddCode("a=" & CDblSQL(dMisura1.ToString))
            scrScript.AddCode("b=" & CDblSQL(dMisura2.ToString))
            scrScript.AddCode("c=" & CDblSQL(dMisura3.ToString))

            scrScript.AddCode("k=" & CDblSQL(dConver.ToString))
            scrScript.AddCode("n=" & CDblSQL(dNpezzi.ToString))
            Try
                ' Eval treats strFormula as a single VBScript expression over a, b, c, k, n and
                ' NTSIIf, and returns its value boxed as an Object.
                objRet = scrScript.Eval(strFormula)
            Catch ex As Exception
                ' Only errors whose ScriptControl description mentions overflow or division (in
                ' Italian or English wording) turn into a result of 0. Any other script error goes
                ' on to the outer handler.
                If scrScript.Error.Description.ToUpper.Contains("OVERFLOW") Or scrScript.Error.Description.ToUpper.Contains("DIVISIONE PER") Or scrScript.Error.Description.ToUpper.Contains("DIVISION BY") Then
                    objRet = 0
                Else
                    Throw ex
                End If
            End Try
            ' The result is accepted only if its runtime type name is one of these numeric types.
            ' A string or Boolean result falls through to the non-numeric error.
            If objRet.GetType.ToString.ToLower = "system.double" Or objRet.GetType.ToString.ToLower = "system.long" Or objRet.GetType.ToString.ToLower = "system.integer" Or objRet.GetType.ToString.ToLower = "system.decimal" Or objRet.GetType.ToString.ToLower = "system.int16" Or objRet.GetType.ToString.ToLower = "system.int32" Then
                '21-08-2018: 12- aggiustamento sulle misure
                dRisNum = NTSCDec(objRet)
            Else
                ' The message carries the formula text and the variable log between pipe
                ' characters.
                Throw New NTSException(oApp.Tr(Me, 130415203587786867, "Errore : risultato formula non numerico , verificatosi quando era corrente la Formula |" & strFormula & vbNewLine & strLog & "|"))

            End If
            val = dRisNum

        Catch ex As Exception
            ' Every failure on either path reaches the caller as an NTSException built by
            ' GestError, with the formula and variable log attached.
            Throw New NTSException(GestError(ex, Me, "°°°Errore verificatosi in fase di valutazione Formula '" & strFormula & "'" & vbNewLine & strLog, oApp.InfoError, ""))
        End Try

        Return val
    End Function


    ''' <summary>
    ''' Compiles the formula into an in-memory VB class FORMULAEVAL with a Shared EXEC(a, b, c, k,
    ''' n) As Double, calls it, and returns the result as a Decimal. The compiled object, its
    ''' formula text and the time of last use are kept in oScriptFormulaNet, strFormulaNetFormula
    ''' and dtLastScriptNet, so that repeated calls can skip compilation.
    ''' </summary>
    Public Overridable Function FormulaValNET(ByVal strFormula As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal dNpezzi As Decimal, ByVal dConver As Decimal) As Decimal
        Dim Res As Object
        Dim strLog As String
        Dim dRis As Decimal = 0

        ' TEST DELLA FORMULA'
        Res = Nothing
        strLog = ""

        Dim CompParams As New CompilerParameters()


        Try
            strLog = "a (misura1) = " & dMisura1.ToString & vbNewLine & "b (misura2) = " & dMisura2.ToString & vbNewLine & "c (misura3) = " & dMisura3.ToString & vbNewLine & "n (colli) = " & dNpezzi.ToString & vbNewLine & "k (Anag.artic. MU second.) = " & dConver.ToString & vbNewLine & "Verrà impostato come risultato formula 0°°°"

            ' The cache is reused only for the same formula, compared without regard to case.
            ' Because And does not short-circuit, strFormulaNetFormula is lowercased even when no
            ' compiled object is cached.
            If Not oScriptFormulaNet Is Nothing And strFormulaNetFormula.ToLower = strFormula.ToLower Then
                Dim dtDiff As TimeSpan = Date.Now.Subtract(dtLastScriptNet)
                ' The age counts from the last use, because dtLastScriptNet is refreshed after
                ' each evaluation. For example, a call 4 seconds after the previous one jumps
                ' straight to CalcoloAttuale, while one 12 seconds later drops the object and
                ' recompiles. Calls every 5 seconds keep reusing the same object.
                If dtDiff.TotalSeconds > 10 Then
                    oScriptFormulaNet = Nothing
                Else
                    GoTo CalcoloAttuale
                End If


            End If
            ' The assembly is built as an in-memory library, so no file is written and the code is
            ' reached only through cr.CompiledAssembly.
            CompParams.GenerateInMemory = True
            CompParams.GenerateExecutable = False
            CompParams.IncludeDebugInformation = True

            CompParams.ReferencedAssemblies.Add("mscorlib.dll")
            CompParams.ReferencedAssemblies.Add("system.dll")
            CompParams.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

            Dim EvalCode As String


            ' The formula is placed after "return", so it must be one VB expression convertible to
            ' Double, written in terms of a, b, c, k and n. Importing System.Math lets it call
            ' functions such as Sqrt or Round without qualification.
            EvalCode = "Imports Microsoft.VisualBasic" & vbCrLf & "Imports System" _
            & vbCrLf & "imports System.Math" & vbCrLf & "Public class FORMULAEVAL " _
            & vbCrLf & "Shared Function NTSIIf(" & "ByVal i As Boolean, ByVal j As Object, ByVal k As Object) As Object" _
            & vbCrLf & " Return IIf(i, j, k)" _
            & vbCrLf & "End Function " _
            & vbCrLf & "Public Shared Function EXEC(ByVal a as Double, ByVal b as Double, ByVal c as Double, ByVal k as Double, ByVal n as Double) as Double" _
            & vbCrLf & " return " & strFormula & vbCrLf & "End Function " _
            & vbCrLf & "End Class"


            Try
                Dim Comp As VBCodeProvider
                Dim cr As CompilerResults
                Comp = New VBCodeProvider()

                cr = Comp.CompileAssemblyFromSource(CompParams, New String() {EvalCode})

                Dim ce As CompilerError
                Dim strErr As String
                strErr = ""

                ' Warnings are ignored. Each compile error is listed with its line and column,
                ' which refer to the generated EvalCode, where the formula sits on the "return"
                ' line.
                For Each ce In cr.Errors
                    If ce.IsWarning = False Then
                        strErr = strErr & "Linea " & ce.Line.ToString & " colonna " & ce.Column & ": errore " & ce.ErrorNumber.ToString & " - " & ce.ErrorText & vbCrLf
                    End If
                Next
                If strErr.Trim <> "" Then
                    ' The full generated source is appended to the message so that the reported
                    ' positions can be matched to it.
                    Throw New Exception(strErr & vbCrLf & EvalCode)
                End If

                Dim oTipoFormula As Object
                If cr.Errors.Count = 0 And Not cr.CompiledAssembly Is Nothing Then
                    ' The class is looked up without a namespace because the generated source
                    ' declares none.
                    oTipoFormula = cr.CompiledAssembly.GetType("FORMULAEVAL")

                    Try

                        ' An instance is created even though EXEC is Shared. The late-bound call
                        ' below, allowed by Option Strict Off, resolves EXEC through this object.
                        oScriptFormulaNet = System.Activator.CreateInstance(oTipoFormula)

                    Catch ex As Exception
                        Throw ex
                    End Try
                End If
            Catch ex As Exception
                Throw ex
            End Try
CalcoloAttuale:
            ' The arguments follow EXEC's parameter order a, b, c, k, n, which is why dConver is
            ' passed before dNpezzi. The Decimal values are converted to Double for the call, and
            ' the Double result is converted back with CDec.
            Res = CDec(oScriptFormulaNet.exec(dMisura1, dMisura2, dMisura3, dConver, dNpezzi))
            ' The formula text and time are recorded only after a successful call, so a failing
            ' evaluation does not refresh the cache window.
            strFormulaNetFormula = strFormula
            dtLastScriptNet = Now

            If Res.GetType.ToString.ToLower = "system.double" Or Res.GetType.ToString.ToLower = "system.long" Or Res.GetType.ToString.ToLower = "system.integer" Or Res.GetType.ToString.ToLower = "system.decimal" Or Res.GetType.ToString.ToLower = "system.int16" Or Res.GetType.ToString.ToLower = "system.int32" Then
                dRis = NTSCDec(Res)
            Else
                Throw New NTSException(oApp.Tr(Me, 127791221367187500, "Errore : risultato formula non numerico , verificatosi quando era corrente la Formula |" & strFormula & vbNewLine & strLog & "|"))

            End If

            Return dRis
        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, "°°°Errore verificatosi in fase di valutazione Formula '" & strFormula & "'" & vbNewLine & strLog, oApp.InfoError, ""))

        End Try

    End Function

    ''' <summary>
    ''' This convenience overload supplies its own DataSet and clears it in Finally, so the caller
    ''' gets the article code and ByRef outputs but not the barcode rows.
    ''' </summary>
    Public Overridable Function TrovaCodartDaBarcode(ByVal strChild As String, ByVal strBarcode As String, ByVal strDitta As String, ByRef strUnmis As String, ByRef dQuant As Decimal, ByRef dColli As Decimal, ByRef nFaseBC As Integer, ByRef strError As String) As String
        Dim dsBarcode As New DataSet
        Try
            Return TrovaCodartDaBarcode(strChild, strBarcode, strDitta, strUnmis, dQuant, dColli, nFaseBC, strError, dsBarcode)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))

        Finally
            dsBarcode.Clear()
        End Try

    End Function
    ''' <summary>
    ''' Looks up a barcode for a company by joining barcode with artico, and returns the linked
    ''' article code. It also sets the unit, quantity, packs and phase through ByRef parameters. An
    ''' empty string means no match, and only strError explains why.
    ''' </summary>
    Public Overridable Function TrovaCodartDaBarcode(ByVal strChild As String, ByVal strBarcode As String, ByVal strDitta As String, ByRef strUnmis As String, ByRef dQuant As Decimal, ByRef dColli As Decimal, ByRef nFaseBC As Integer, ByRef strError As String, ByRef dsBarcode As DataSet) As String
        Dim strCodart As String = ""
        Dim strSQL As String = ""
        Dim bBarcodeConQta As Boolean
        Dim bBarcodeDerogaQta As Boolean

        bBarcodeDerogaQta = False

        Try
            Dim oRetButtonDef As Object = Nothing

            ' The parameters are packed in declaration order because a custom override, when
            ' CheckInvokeCustomFunction finds one, reads and writes them by index. The ByRef
            ' values are then copied back from positions 3 to 8, and the custom result is returned
            ' in place of the standard lookup.
            Dim ValProp As New ArrayList(New Object() {strChild, strBarcode, strDitta, strUnmis, dQuant, dColli, nFaseBC, strError, dsBarcode})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, ValProp, oRetButtonDef) Then
                strUnmis = NTSCStr(ValProp(3))
                dQuant = NTSCDec(ValProp(4))
                dColli = NTSCDec(ValProp(5))
                nFaseBC = NTSCInt(ValProp(6))
                strError = NTSCStr(ValProp(7))
                dsBarcode = ValProp(8)

                Return NTSCStr(oRetButtonDef)
            End If

            strError = ""

            'NF-V.3.1.0-20180111-Inizio
            '
            'Funzioni RFID

            'Il codice a barre può essere piu complesso, in quel caso il barcode completo viene scartato, 
            'e viene selezionata un sotto-parte. Ovviamente deve essere impostato anche il prodotto associato, inoltre è possibile
            'valorizzare un segmento del codice per identificare un lotto
            'Le impostazioni si trovano in Impostazioni->Codice a barre

            'Gestione del consumo lotto.
            '1 Impostare in NTSDITTE->Settaggi->Opzioni->Attiva gestione Barcode->Si
            '2 Inserire il settaggio BarcodeConQta = 1 su setup.ini
            '3 Impostare il contratore sul codice a barre tramite Configurazione->Campi extra tabelle->Contatori anagrafiche
            'Questo contatore periodico andrà ricalcolato tramite Manutenzione->Inizializza Contatori

            strSQL = "SELECT bc_unmis, bc_codart, bc_quant, bc_fase, bc_tagl, bc_tipo, ar_unmis, ar_confez2, ar_unmis2, ar_qtacon2, ar_conver, ar_um4, ar_codtagl" _
                   + " FROM barcode INNER JOIN artico ON barcode.codditt = artico.codditt AND barcode.bc_codart = artico.ar_codart " _
                   + " WHERE barcode.codditt = " & CStrSQL(strDitta) _
                   + " AND bc_code = " & CStrSQL(strBarcode)

            dsBarcode = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "BARCODE")

            ' When there is no row, strCodart stays empty and strUnmis, dQuant, dColli and nFaseBC
            ' keep the values the caller passed in.
            If dsBarcode.Tables("BARCODE").Rows.Count = 0 Then
                strError = oApp.Tr(Me, 127792188743750000, "Codice a barre inserito non presente o articolo associato al codice a barre inesistente")
            Else

                ' Both company settings default to "0" and are converted to Boolean when assigned.
                ' When both are set, BarcodeConQta takes precedence because it is tested first.
                bBarcodeConQta = GetSettingBusDitt(strDitta, strChild, "Opzioni", ".", "BarcodeConQta", "0", " ", "0")
                bBarcodeDerogaQta = GetSettingBusDitt(strDitta, strChild, "Opzioni", ".", "BarcodeDerogaQta", "0", " ", "0")

                ' Only the first matching row is used if the barcode appears more than once.
                With dsBarcode.Tables("BARCODE").Rows(0)

                    strCodart = .Item("bc_codart").ToString
                    nFaseBC = NTSCInt(.Item("bc_fase"))

                    'UM4
                    strUnmis = .Item("bc_unmis").ToString


                    ' The barcode's unit is accepted if it equals any of the article's four units.
                    ' Otherwise a warning is placed in strError, but the article code is still
                    ' returned with the main unit, so a non-empty strError does not by itself mean
                    ' failure.
                    If .Item("bc_unmis").ToString = .Item("ar_unmis").ToString Or _
                        .Item("bc_unmis").ToString = .Item("ar_unmis2").ToString Or _
                        .Item("bc_unmis").ToString = .Item("ar_confez2").ToString Or _
                        .Item("bc_unmis").ToString = .Item("ar_um4").ToString Then
                        'NF-V.3.1.96-20190319-03-Gestione del consumo lotto Inizio
                        'analogamente al codice precedente sarebbe possibile impostare l'umisura2
                        'NF-V.3.1.96-20190319-03-Gestione del consumo lotto Fine
                    Else
                        strError = oApp.Tr(Me, 127792188799843750, "L'unità di misura associata al codice a barre |" & strBarcode & "| non è una di quelle consentite per l'articolo. Verrà utilizzata l'unità di misura principale")
                        strUnmis = .Item("ar_unmis").ToString
                    End If
                    ' In the main unit there are three modes. Take bc_quant = 6 and ar_codtagl =
                    ' 0: with BarcodeConQta both dColli and dQuant become 6. With
                    ' BarcodeDerogaQta, dColli becomes 1 and dQuant 6. With neither, both become
                    ' 1. When ar_codtagl is not 0, dColli is left alone in the second and third
                    ' modes, and dQuant is left alone in the first.
                    If strUnmis = .Item("ar_unmis").ToString Then
                        If bBarcodeConQta Then
                            'abbiamo qta espressa gia in um4
                            dColli = NTSCDec(.Item("bc_quant"))
                            If NTSCInt(.Item("ar_codtagl")) = 0 Then
                                dQuant = NTSCDec(.Item("bc_quant"))
                            End If
                        Else
                            If bBarcodeDerogaQta Then
                                If NTSCInt(.Item("ar_codtagl")) = 0 Then
                                    dColli = Decimal.One
                                End If
                                dQuant = NTSCDec(.Item("bc_quant"))
                            Else

                                If NTSCInt(.Item("ar_codtagl")) = 0 Then


                                    dColli = Decimal.One
                                End If

                                dQuant = Decimal.One

                            End If
                        End If

                    Else

                        ' In any other unit, dQuant is changed only in deroga mode. Otherwise it
                        ' keeps the caller's value, and only dColli is set.
                        If bBarcodeConQta Then
                            dColli = NTSCDec(.Item("bc_quant"))
                        Else
                            If bBarcodeDerogaQta Then
                                dColli = Decimal.One
                                dQuant = NTSCDec(.Item("bc_quant"))
                            Else
                                dColli = Decimal.One
                            End If

                        End If
                    End If
                End With
            End If

            Return strCodart

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, ""))

        End Try

    End Function

    ''' <summary>
    ''' The barcode is matched with LIKE, so any SQL wildcard characters in strBarcode take effect.
    ''' The function returns True whenever the query runs, so callers must check the row count of
    ''' dsBarcode to know whether anything matched.
    ''' </summary>
    Public Overridable Function TrovaBarcodeEAN14(ByVal strDitta As String, ByVal strBarcode As String, ByRef dsBarcode As DataSet) As Boolean
        Dim strSQL As String = ""


        Try
            strSQL = "SELECT * FROM barcode " _
                   + " WHERE barcode.codditt = " & CStrSQL(strDitta) _
                   + "   AND bc_code LIKE " & CStrSQL(strBarcode)


            dsBarcode = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "BARCODE")


            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, ""))

        End Try

    End Function

    ''' <summary>
    ''' Maps a customer or supplier article code (caf_codarfo) for account lContoCli to the internal
    ''' article code. The join with artico makes a code whose article no longer exists count as not
    ''' found. strError is set only on a miss and is not cleared on a hit.
    ''' </summary>
    Public Overridable Function TrovaCodartDaCodarfo(ByVal strCodarfo As String, ByVal lContoCli As Integer, ByVal strDitta As String, ByRef strError As String) As String
        Dim dsCodarfo As DataSet
        Dim strCodart As String = ""
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT caf_codart, caf_codarfo " _
                   + " FROM codarfo INNER JOIN artico ON codarfo.codditt = artico.codditt AND codarfo.caf_codart = artico.ar_codart " _
                   + " WHERE codarfo.codditt = " & CStrSQL(strDitta) _
                   + " AND caf_codarfo = " & CStrSQL(strCodarfo) _
                   + " and caf_conto = " & lContoCli


            dsCodarfo = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "CODARFO")

            If dsCodarfo.Tables("CODARFO").Rows.Count = 0 Then
                strError = oApp.Tr(Me, 127792189506250000, "Codice art. del cliente/forn. inserito non presente o articolo associato al codice cliente inesistente ")
            Else
                strCodart = dsCodarfo.Tables("CODARFO").Rows(0)("caf_codart").ToString
            End If

            Return strCodart

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, ""))

        End Try

    End Function
    ''' <summary>
    ''' Fetches the description, internal description and notes of an article for language nLingua
    ''' from ARTVAL. Language 0 returns False without querying. On False, the three ByRef strings
    ''' keep their incoming values.
    ''' </summary>
    Public Overridable Function TrovaCodartDescrLingua(ByVal strDitta As String, ByVal strCodart As String, ByVal nLingua As Integer, ByRef strDescr As String, ByRef strDesint As String, ByRef strNote As String) As Boolean
        Dim dsArticoloLingua As DataSet
        Dim strSQL As String = ""

        Try
            If nLingua = 0 Then Return False

            strSQL = "SELECT ax_descr, ax_desint, ax_note" _
                   + " FROM ARTVAL" _
                   + " WHERE codditt = " & CStrSQL(strDitta) _
                   + " AND ax_codart = " & CStrSQL(strCodart) _
                   + " AND ax_codvalu = " & nLingua

            dsArticoloLingua = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "ARTVAL")

            If dsArticoloLingua.Tables("ARTVAL").Rows.Count = 0 Then
                Return False
            Else
                strDescr = dsArticoloLingua.Tables("ARTVAL").Rows(0)("ax_descr").ToString
                strDesint = dsArticoloLingua.Tables("ARTVAL").Rows(0)("ax_desint").ToString
                strNote = dsArticoloLingua.Tables("ARTVAL").Rows(0)("ax_note").ToString
                Return True
            End If


        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, ""))

        End Try

    End Function
    ''' <summary>
    ''' Finds the customer's or supplier's own code for an internal article and account. When
    ''' bCodarfoDaBarcode is set, it additionally requires caf_desnote to equal the given barcode.
    ''' </summary>
    Public Overridable Function TrovaCodarfoDaCodart(ByVal strCodArt As String, ByVal lContoCli As Integer, ByVal strDitta As String, ByVal bCodarfoDaBarcode As Boolean, ByVal strBarcode As String) As String
        Dim dsCodarfo As DataSet
        Dim strCodarfo As String = ""
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT caf_codarfo" _
                   + " FROM codarfo " _
                   + " WHERE codditt = " & CStrSQL(strDitta) _
                   + " AND caf_codart = " & CStrSQL(strCodArt) _
                   + " AND caf_conto = " & lContoCli.ToString

            If bCodarfoDaBarcode Then
                strSQL += " AND caf_desnote=" & CStrSQL(strBarcode)
            End If


            dsCodarfo = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "CODARFO")

            If dsCodarfo.Tables("CODARFO").Rows.Count > 0 Then
                strCodarfo = dsCodarfo.Tables("CODARFO").Rows(0)("caf_codarfo").ToString
            End If
            ' A miss returns a single space rather than an empty string, so the result is never
            ' empty.
            If strCodarfo = "" Then
                strCodarfo = " "
            End If

            Return strCodarfo

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, ""))

        End Try

    End Function

End Class
