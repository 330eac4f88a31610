' Serves a datawarehouse menu in three parts: loading stored snapshot rows, a set of overridable
' query hooks, and price-list (listini) access. The Carica/Get methods load the DWFILSTO,
' DWCAMSTO, DWSEVSTO and DWLAYSTO rows that share one company, one code and one exact date-time.
' The Ridefinisci hooks all receive the same parameter DataTable by reference and return True
' without changing it. A derived class overrides them and uses LeggidttPar, ScrividttPar,
' AccodadttPar, CreaRigadttPar and SvuotaCreaRigadttPar to read and edit that table's rows, which
' are keyed by the "cod" column with the value in "val". Every method wraps any exception in an
' NTSException built by GestError, passing the SQL text when there is one.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports CLNS = SytaVan.CLN__STD

Partial Public Class CLDLBMENU
	Inherits CLD__BASE

    ''' <summary>
    ''' Loads the stored filter rows for one company, code and date-time into ds, replacing whatever
    ''' ds referenced before. It returns True when the query runs; any failure surfaces as an
    ''' exception, never as False.
    ''' </summary>
    Public Overridable Function CaricaDwfilsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""

        Try

            ' The two empty string columns xx_valore and xx_alias exist only in the result set,
            ' not in DWFILSTO, so callers can fill them per row without touching the table.
            strSQL = "SELECT DWFILSTO.*, '' as xx_valore, '' as xx_alias FROM DWFILSTO "
            strSQL = strSQL & "WHERE codditt = " & CLNS.CStrSQL(strDitta)
            strSQL = strSQL & " AND fi_coddwim = " & lCoddwim
            ' The date-time is formatted by CDataOraSQL and compared with equality, so only rows
            ' saved at exactly that instant are returned.
            strSQL = strSQL & " AND fi_dataora = " & CLNS.CDataOraSQL(strDataoraStoricoCarica)
            ' Rows come grouped by fi_coddimd and, within each group, in fi_progr order.
            strSQL = strSQL & " ORDER BY fi_coddimd, fi_progr"
            ds = OpenRecordset(strSQL, , "DWFILSTO")
            Return True

        Catch ex As Exception

            ' strSQL is passed to GestError so the reported error carries the statement that
            ' failed; it is still empty if the failure occurs before the query text is built.
            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as CaricaDwfilsto for the stored field rows, with one blank result column,
    ''' xx_tipocalcolo, added for the caller to fill.
    ''' </summary>
    Public Overridable Function CaricaDwCamsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""
        Try
            strSQL = "SELECT DWCAMSTO.*, '' as xx_tipocalcolo FROM DWCAMSTO "
            strSQL = strSQL & "WHERE codditt = " & CLNS.CStrSQL(strDitta)
            strSQL = strSQL & " AND cc_coddwim = " & lCoddwim
            strSQL = strSQL & " AND cc_dataora = " & CLNS.CDataOraSQL(strDataoraStoricoCarica)
            strSQL = strSQL & " ORDER BY cc_coddwim"
            ds = OpenRecordset(strSQL, , "DWCAMSTO")
            Return True

        Catch ex1 As Exception

            Throw (New NTSException(CLNS.GestError(ex1, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Loads the stored DWSEVSTO rows for the same company, code and date-time key, ordered by
    ''' dsv_coddimd, with no extra columns.
    ''' </summary>
    Public Overridable Function GetDwsevsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""
        Try
            strSQL = "SELECT DWSEVSTO.* FROM DWSEVSTO "
            strSQL = strSQL & "WHERE codditt = " & CLNS.CStrSQL(strDitta)
            strSQL = strSQL & " AND dsv_coddwim = " & lCoddwim
            strSQL = strSQL & " AND dsv_dataora = " & CLNS.CDataOraSQL(strDataoraStoricoCarica)
            strSQL = strSQL & " ORDER BY dsv_coddimd"
            ds = OpenRecordset(strSQL, , "DWSEVSTO")
            Return True


        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Loads the stored layout rows for the same key. It has no ORDER BY, so row order is whatever
    ''' the database returns.
    ''' </summary>
    Public Overridable Function GetDwlaysto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""
        Try
            strSQL = "SELECT dwlaysto.* FROM dwlaysto WHERE codditt = " & CLNS.CStrSQL(strDitta)
            strSQL = strSQL & " AND dl_dataora = " & CLNS.CDataOraSQL(strDataoraStoricoCarica)
            strSQL = strSQL & " AND dl_coddwim = " & lCoddwim
            ds = OpenRecordset(strSQL, , "DWLAYSTO")
            Return True


        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Consente di ridefinire il campo per la query delle combobox di selezione dei file collegati 
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQuerySelectFieldName(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' The base hook leaves dttPar as it is and returns True. An override can edit rows in
            ' place or, because the argument is ByRef, hand back a different table.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Consente di ridefinire la query delle combobox di selezione dei file collegati 
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQuerySelect(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True untouched; any change to the select part is left to an override working
            ' on dttPar.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Consente di ridefinire la query delle combobox di selezione dei file collegati 
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryFrom(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Base behaviour is a no-op. Overrides usually read their inputs with LeggidttPar and
            ' write results with ScrividttPar or AccodadttPar.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Consente di ridefinire la query delle combobox di selezione dei file collegati 
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryOnArtico(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' No-op in the base class; True is returned whether or not dttPar holds any rows.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Tramite l'inner left join viene chiamata la query che riconosce il from della query in esecuzione
    ''' se richiamare o meno una query per ricavare eventuali valori di tabelle collegate
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryInnerLeftJoin(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True without inspecting dttPar. The decision described in the summary
            ' belongs to an override.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Al verificarsi di un evento su un field della query eseguita dall'utente, la funzione permette di 
    ''' inserire le condizioni nella query prima di comporre il from
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryBeforeComponiSelectFrom(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Does nothing here. An override that adds conditions must leave them in dttPar for
            ' the caller to read back.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Permette di modificare la "WHERE" della query
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryWhere(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' No-op. AccodadttPar suits this hook because it appends text to an existing value
            ' instead of replacing it.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Modificare la "From" a stringa già creata
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryWhereGroupbyHavingOrderby(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True with dttPar unchanged.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare la "GROUP BY" della query
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryGroupBy(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True with dttPar unchanged.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare la "HAVING" della query
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryHaving(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True with dttPar unchanged.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare la "ORDER BY" della query
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQueryOrderBy(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns True with dttPar unchanged.
            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Overridable hook with the same contract as the others: it receives the parameter table by
    ''' reference and, in the base class, returns True without changes.
    ''' </summary>
    Public Overridable Function RidefinisciQueryGenericaInizioFrom(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Overridable hook for extra joins; the base version leaves dttPar alone and returns True.
    ''' </summary>
    Public Overridable Function RidefinisciQueryAggiungiJoin(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            Return True
        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Funzione che permette di ridefinire stringa da numerica
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciStringaNumerica(ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' No-op in the base class; the parameter table is returned as received.
            Return True

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Dispatches by name. It looks for a public method called RidefinisciQuery_ followed by the
    ''' alias on the runtime type, so methods added in a derived class are found too. For example,
    ''' alias "Mese" invokes RidefinisciQuery_Mese. When no method matches, nothing is called and
    ''' the result is still True.
    ''' </summary>
    Public Overridable Function RidefinisciQuery_(ByVal strTb_alias As String, ByRef dttPar As DataTable) As Boolean


        Dim strSQL As String = ""

        Try

            ' The target must accept exactly (String, DataTable) in that order, because the
            ' argument array below is built that way.
            Dim nomeMethod As String = "RidefinisciQuery_" & strTb_alias


            ' GetMethod with only a name searches public methods. If several public overloads
            ' share the composed name, it raises an ambiguity exception, which the Catch turns
            ' into an NTSException.
            Dim infoMethod As Reflection.MethodInfo = Me.[GetType]().GetMethod(nomeMethod)

            ' The empty-alias test matters: with "" the composed name is RidefinisciQuery_, which
            ' matches this very method, and invoking it would recurse.
            If (Not infoMethod Is Nothing) And strTb_alias <> "" Then
                Dim objArgs() As Object = New Object() {strTb_alias, dttPar}
                ' An exception thrown inside the invoked method arrives wrapped by reflection
                ' before reaching the Catch below.
                infoMethod.Invoke(Me, objArgs)

                ' Reflection writes ByRef results back into the argument array, so reading slot 1
                ' picks up a table the target replaced, not just edits made to the original.
                dttPar = objArgs(1)
            End If

            Return True

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Modifica del field "mese" della popup
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RidefinisciQuery_Mese(ByVal strTb_alias As String, ByRef dttPar As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Reached through RidefinisciQuery_ with alias "Mese". The base version returns True
            ' and leaves dttPar unchanged.
            Return True

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Legge il valore di una variabile dataTable Par al nome impostato come parametro in input
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <param name="strNomevar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function LeggidttPar(ByRef dttPar As DataTable, ByVal strNomevar As String) As String

        Dim drArrayPar() As DataRow
        Dim strSQL As String = ""

        Try

            ' The name is turned into a quoted literal for the DataTable filter expression on the
            ' "cod" column.
            drArrayPar = dttPar.Select("cod = " & CLNS.CStrSQL(strNomevar))

            ' Only the first matching row is used. A missing name gives "", the same as a present
            ' row with an empty value; ControllaPresenzadttPar tells the two apart.
            If drArrayPar.Length > 0 Then
                Return CLNS.NTSCStr(drArrayPar(0).Item("val"))
            Else
                Return ""

            End If

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Scrive il datatable Par nella variabile all' interno del datatable comparando la variabile strNomevar
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <param name="strNomevar"></param>
    ''' <param name="strValorevar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ScrividttPar(ByRef dttPar As DataTable, ByVal strNomevar As String, ByVal strValorevar As String) As Boolean

        Dim drArrayPar() As DataRow
        Dim strSQL As String = ""

        Try

            ' Finds the row by name exactly as LeggidttPar does.
            drArrayPar = dttPar.Select("cod = " & CLNS.CStrSQL(strNomevar))

            ' Only the first match is written. If the name is absent, no row is created and False
            ' is returned, so new names need CreaRigadttPar first.
            If drArrayPar.Length > 0 Then
                ' The edit is not followed by AcceptChanges, so the row stays in the Modified
                ' state until something commits the table.
                drArrayPar(0).Item("val") = CLNS.NTSCStr(strValorevar)
                Return True
            End If

            Return False

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Appends text to an existing value instead of replacing it. For example, val "A" plus " B"
    ''' becomes "A B". An absent name returns False and adds nothing.
    ''' </summary>
    Public Overridable Function AccodadttPar(ByRef dttPar As DataTable, ByVal strNomevar As String, ByVal strValorevar As String) As Boolean

        Dim drArrayPar() As DataRow
        Dim strSQL As String = ""

        Try

            drArrayPar = dttPar.Select("cod = " & CLNS.CStrSQL(strNomevar))

            If drArrayPar.Length > 0 Then
                drArrayPar(0).Item("val") = CLNS.NTSCStr(drArrayPar(0).Item("val")) & strValorevar
                Return True
            End If

            Return False

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Verifico che esista una riga con una determinata variabile all'interno del datatable 
    ''' e se esiste scrivo e non ricreo
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <param name="strNomevar"></param>
    ''' <param name="strValorevar"></param>
    ''' <param name="strTipoVar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function CreaRigadttPar(ByRef dttPar As DataTable, ByVal strNomevar As String, ByVal strValorevar As String, ByVal strTipoVar As String) As Boolean

        Dim strSQL As String = ""

        Try

            ' Values are placed by column position, so the table's first three columns must be
            ' name, value and type in that order. No lookup is done, so calling it twice with the
            ' same name adds two rows, and the lookup helpers then see only the first.
            dttPar.Rows.Add(New Object() {strNomevar, strValorevar, strTipoVar})
            ' AcceptChanges commits the whole table, which also marks earlier ScrividttPar or
            ' AccodadttPar edits as Unchanged.
            dttPar.AcceptChanges()
            Return True

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function


    ''' <summary>
    ''' Verifica la presenza di un valore nel datatable Par in input in una determinata riga con 
    ''' qualsiasi valore nel campo "val"
    ''' </summary>
    ''' <param name="dttpar"></param>
    ''' <param name="strNomevar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ControllaPresenzadttPar(ByRef dttPar As DataTable, ByVal strNomevar As String) As Boolean

        Dim drArrayPar() As DataRow

        Dim strSQL As String = ""


        Try

            ' Presence is decided by the "cod" column alone; the row's value may be empty or
            ' anything else.
            drArrayPar = dttPar.Select("cod = " & CLNS.CStrSQL(strNomevar))

            If drArrayPar.Length > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Verifica la presenza di una variabile , se non esiste la crea altrimenti ne svuota il valore
    ''' </summary>
    ''' <param name="dttPar"></param>
    ''' <param name="strNomevar"></param>
    ''' <param name="strValorevar"></param>
    ''' <param name="strTipoVar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SvuotaCreaRigadttPar(ByRef dttPar As DataTable, ByVal strNomevar As String, ByVal strValorevar As String, ByVal strTipoVar As String) As Boolean


        Dim strSQL As String = ""


        Try
            ' An existing row is blanked, and strValorevar and strTipoVar are ignored. A missing
            ' row is created with strValorevar. For example, called with "X", "5", the result is
            ' "" if X already existed and "5" if it did not.
            If ControllaPresenzadttPar(dttPar, strNomevar) Then
                ScrividttPar(dttPar, strNomevar, "")
            Else
                CreaRigadttPar(dttPar, strNomevar, strValorevar, strTipoVar)
            End If
            Return True

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try


    End Function

    ''' <summary>
    ''' Returns the day before the next later start date of the matching price list, so a caller can
    ''' close the list in force at strDatavalidita. If the next row starts on the 15th, the result
    ''' is the 14th. The customer, product-type and from-quantity fields are fixed at 0 here.
    ''' </summary>
    Public Overridable Function DataListinoPosteriore(strDitta As String, strCodart As String, nCodvalu As Integer, strDatavalidita As String, nListino As Integer, nCodlavo As Integer, strUnitaMisura As String, nFase As Integer) As String

        Dim strSQL As String = ""

        Dim mydttListini As New DataTable
        Try

            ' Every ORDER BY column before lc_datagg is fixed by the WHERE, so lc_datagg ASC
            ' decides, and TOP 1 yields the earliest date strictly after strDatavalidita.
            strSQL = "SELECT TOP 1 lc_datagg FROM listini WHERE codditt = " & CLNS.CStrSQL(strDitta) & " AND lc_codart = " & CLNS.CStrSQL(strCodart) & _
                     " AND lc_codlavo = " & nCodlavo & " AND lc_conto = 0 AND lc_codvalu = " & nCodvalu & " AND lc_codtpro = 0" & _
                     " AND lc_listino = " & nListino & " AND lc_datagg > " & CLNS.CDataSQL(strDatavalidita) & " AND lc_daquant = 0" & _
                     " AND lc_unmis = " & CLNS.CStrSQL(strUnitaMisura) & " AND lc_fase = " & nFase & _
                     " ORDER BY codditt, lc_codart, lc_codlavo, lc_conto, lc_codvalu, lc_codtpro, lc_listino, lc_datagg ASC" & _
                     ", lc_daquant, lc_unmis, lc_fase"
            mydttListini = OpenRecordset(strSQL)
            If mydttListini.Rows.Count > 0 Then
                ' This branch formats the date with Date.ToString, so its text format can differ
                ' from the IntSetDate result returned in the other branch.
                Return (DateAdd("d", -1, CLNS.NTSCDate(mydttListini.Rows(0)("lc_datagg")))).ToString
            Else
                ' With no later row, the far-future date in the code is returned through
                ' IntSetDate, leaving the list open-ended.
                Return CLNS.IntSetDate("31/12/2099")
            End If

        Catch ex As System.Exception
            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))
        Finally
            ' The Finally runs after the return value has been computed, so clearing the table
            ' cannot affect the result.
            mydttListini.Clear()
            mydttListini.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload that forwards everything to the full version with lCoddest 0.
    ''' </summary>
    Public Overridable Function InsertLISTINI(strDitta As String, strCodart As String, nCodlavo As Integer, lConto As Integer, nCodvalu As Integer, nCodtpro As Integer, nListino As Integer, _
                                              strDatagg As String, strTipo As String, dPrezzo As Decimal, _
                                              strDatscad As String, dDaquant As Decimal, dAquant As Decimal, dPerqta As Decimal, strUnmis As String, strNote As String, strNetto As String, nFase As Integer) As Boolean

        Try
            Return InsertLISTINI(strDitta, strCodart, nCodlavo, lConto, nCodvalu, nCodtpro, nListino, strDatagg, strTipo, _
                                 dPrezzo, strDatscad, dDaquant, dAquant, dPerqta, strUnmis, strNote, strNetto, nFase, 0)

        Catch ex As Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    Public Overridable Function InsertLISTINI(strDitta As String, strCodart As String, nCodlavo As Integer, lConto As Integer, nCodvalu As Integer, nCodtpro As Integer, nListino As Integer, _
                                              strDatagg As String, strTipo As String, dPrezzo As Decimal, _
                                              strDatscad As String, dDaquant As Decimal, dAquant As Decimal, dPerqta As Decimal, strUnmis As String, strNote As String, strNetto As String, nFase As Integer, lCoddest As Integer) As Boolean

        Dim strSQL As String = ""

        Dim objRis As Object = Nothing
        Try

            ' The list order must match the full signature, because it is handed to the
            ' custom-function check along with the current method.
            Dim objParamList As New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, nCodvalu, nCodtpro, nListino, strDatagg, strTipo, _
                                                            dPrezzo, strDatscad, dDaquant, dAquant, dPerqta, strUnmis, strNote, strNetto, nFase, lCoddest})
            ' When a custom class handles this method, its result converted with CBool is returned
            ' and the built-in insert is skipped entirely.
            If CLNS.CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, objParamList, objRis) Then Return CBool(objRis)


            ' The 20 column names and the 20 values built below must stay aligned one to one;
            ' adding a column means adding its value in the same position.
            strSQL = "INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_codvalu, lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo" & _
                     ", lc_datscad, lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_note, lc_netto, lc_fase, lc_ultagg, lc_coddest) VALUES (" & _
                     CLNS.CStrSQL(strDitta) & ", " & CLNS.CStrSQL(strCodart) & ", " & nCodlavo & ", " & lConto & ", " & _
                     nCodvalu & ", " & nCodtpro & ", " & nListino & ", "

            ' Decimal amounts go through CDblSQL and dates through CDataSQL. lc_ultagg is stamped
            ' with the current date-time rather than a parameter.
            strSQL = strSQL & CLNS.CDataSQL(strDatagg) & ", " & _
                              CLNS.CStrSQL(strTipo) & ", " & CLNS.CDblSQL(dPrezzo) & ", " & CLNS.CDataSQL(strDatscad) & ", " & _
                               CLNS.CDblSQL(dDaquant) & ", " & CLNS.CDblSQL(dAquant) & ", " & CLNS.CDblSQL(dPerqta) & ", " & CLNS.CStrSQL(strUnmis) & ", " & _
                               CLNS.CStrSQL(strNote) & ", " & CLNS.CStrSQL(strNetto) & ", " & nFase & ", " & CLNS.CDataOraSQL(Now) & ", " & _
                               lCoddest & ")"
            ' No check for an existing row is made here; ListinoGiaPresente tests the key fields.
            Execute(strSQL)
            Return True

        Catch ex As System.Exception

            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Note the parameter order: nListino comes before nCodvalu here, the reverse of InsertLISTINI.
    ''' This overload forwards with lCoddest 0.
    ''' </summary>
    Public Overridable Function ListinoGiaPresente(strDitta As String, strCodart As String, nCodlavo As Integer, lConto As Integer, nListino As Integer, nCodvalu As Integer, nCodtpro As Integer, strDatagg As String, dDaquant As Decimal, nFase As Integer) As Boolean

        Try
            Return ListinoGiaPresente(strDitta, strCodart, nCodlavo, lConto, nListino, nCodvalu, nCodtpro, strDatagg, dDaquant, nFase, 0)

        Catch ex As Exception
            Throw (New NTSException(CLNS.GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    Public Overridable Function ListinoGiaPresente(strDitta As String, strCodart As String, nCodlavo As Integer, lConto As Integer, nListino As Integer, nCodvalu As Integer, nCodtpro As Integer, strDatagg As String, dDaquant As Decimal, nFase As Integer, lCoddest As Integer) As Boolean

        Dim strSQL As String = ""
        Dim mydttListini As New DataTable

        Try

            Dim objRis As Object = Nothing
            ' The custom function receives these values in this order.
            Dim objParamList As New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, nListino, nCodvalu, nCodtpro, strDatagg, dDaquant, nFase, lCoddest})
            ' A custom class can take over the check; its answer, converted with CBool, is
            ' returned as is.
            If CLNS.CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, objParamList, objRis) Then Return CBool(objRis)

            ' The key covers company, article, processing code, customer, destination, list,
            ' currency, product type, start date, from-quantity and phase; the unit of measure is
            ' not part of it. A row matching all of these makes the result True.
            strSQL = "SELECT lc_progr FROM listini WHERE codditt = " & CLNS.CStrSQL(strDitta) & " AND lc_codart = " & CLNS.CStrSQL(strCodart) & _
              " AND lc_codlavo = " & nCodlavo & " AND lc_conto = " & lConto & _
              " AND lc_coddest = " & lCoddest & _
              " AND lc_listino = " & nListino & " AND lc_codvalu = " & nCodvalu & " AND lc_codtpro = " & nCodtpro & _
              " AND lc_datagg = " & CLNS.CDataSQL(strDatagg) & " AND lc_daquant = " & CLNS.CDblSQL(dDaquant) & " AND lc_fase = " & nFase
            mydttListini = OpenRecordset(strSQL)
            If mydttListini.Rows.Count > 0 Then Return True
            Return False
        Catch ex As Exception
            Throw (New NTSException(CLNS.GestError(ex, Me, strSQL, oApp.InfoError, "", False)))
        Finally
            mydttListini.Clear()
            mydttListini.Dispose()
        End Try

    End Function

End Class
