''' <summary>Data-warehouse analyses: CreaQuery and its loaders, the parameter table and the hooks.</summary>
Public Class DatawarehouseTests
  Implements IDisposable

  ''' <summary>
  ''' A fresh TestDb per test; the constructor seeds scenario 1 and the data its queries read.
  ''' </summary>
  Private ReadOnly db As New TestDb

  Public Sub New()
    ' Seeds scenario 1 dimensions and the Colli and Valore measures in group 5, plus a dwselect
    ' row marking zone (3) with E. It adds three PROVA customers, customer 3 with no zone, and
    ' five PROVA movements. Customer 1 totals 100 + 50 + 7 = 157, customer 2 has 30 and customer 3
    ' has 0. An ALTRA movement of 999 is also seeded.
    db.Exec("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_gruppo, tb_alias, tb_fieldname, tb_fieldnamd, tb_tipo, tb_flcombo) VALUES " &
            "(1, 1, 1, 'Cliente_forn', 'anagra.an_conto', 'anagra.an_descr1', 'N', 'N'), (1, 3, 1, 'Zona', 'anagra.an_zona', 'tabzone.tb_deszone', 'N', 'S'), " &
            "(1, 50, 1, 'Combo1', 'anaext.ax_combo1', NULL, 'S', 'N'), (1, 203, 2, 'ID_documento', 'dwarehe.dw_numdoc', NULL, 'S', 'N'), " &
            "(1, 212, 2, 'Descr_articolo', 'artico.ar_descr', NULL, 'S', 'N'), (1, 304, 3, 'Data', 'dwarehe.dw_datmov', NULL, 'D', 'N'), " &
            "(1, 400, 5, 'Colli', 'dwarehe.dw_colli', NULL, 'N', 'N'), (1, 412, 5, 'Valore', 'dwarehe.dw_valore', NULL, 'N', 'N');" &
            "INSERT INTO dwselect (codditt, ds_coddwim, ds_coddimd, ds_valcombo) VALUES ('PROVA', 1, 3, 'E');" &
            "INSERT INTO anagra (codditt, an_conto, an_descr1, an_zona) VALUES ('PROVA', 1, 'Rossi', 1), ('PROVA', 2, 'Bianchi', 2), ('PROVA', 3, 'Verdi', NULL), ('ALTRA', 1, 'Neri', 1);" &
            "INSERT INTO tabzone (codditt, tb_codzone, tb_deszone) VALUES ('PROVA', 1, 'Nord'), ('PROVA', 2, 'Sud');" &
            "INSERT INTO artico (codditt, ar_codart, ar_descr) VALUES ('PROVA', 'A1', 'Vite'), ('PROVA', 'B2', 'Bullone'), ('ALTRA', 'A1', 'Vite');" &
            "INSERT INTO dwarehe (codditt, dw_scenario, dw_tipork, dw_anno, dw_serie, dw_numdoc, dw_riga, dw_conto, dw_codart, dw_datmov, dw_colli, dw_valore) VALUES " &
            "('PROVA', 1, 'A', 2023, 'B', 1, 1, 1, 'A1', '2023-01-10T00:00:00', 1, 100), ('PROVA', 1, 'A', 2023, 'B', 1, 2, 1, 'B2', '2023-02-10T00:00:00', 2, 50), " &
            "('PROVA', 1, 'A', 2023, 'B', 2, 1, 2, 'A1', '2023-03-10T00:00:00', 3, 30), ('PROVA', 1, 'A', 2023, 'B', 3, 1, 3, 'A1', '2023-04-10T00:00:00', 0, 0), " &
            "('PROVA', 1, 'A', 2023, 'B', 4, 1, 1, 'A1', '2023-05-10T00:00:00', 1, 7), ('ALTRA', 1, 'A', 2023, 'B', 1, 1, 1, 'A1', '2023-01-10T00:00:00', 9, 999)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>The scenario's TABDIME, DWSELECT and DWFILT in one DataSet, the given aliases chosen.</summary>
  Private Function Modello(ByVal nScenario As Integer, ByVal ParamArray selez() As String) As DataSet
    ' GetTabdime, GetDwselect and CaricaFiltri each refill dsT, and Merge gathers their tables
    ' into one DataSet. The chosen aliases get xx_selez S before merging. Selections and filters
    ' always come from analysis 1, whatever the scenario.
    Dim ds As New DataSet, dsT As DataSet = Nothing
    db.Menu.GetTabdime(nScenario, dsT)
    For Each r As DataRow In dsT.Tables("TABDIME").Rows
      If selez.Contains(CStr(r("tb_alias"))) Then r("xx_selez") = "S"
    Next
    ds.Merge(dsT)
    db.Menu.GetDwselect(TestDb.Ditta, 1, dsT)
    ds.Merge(dsT)
    db.Menu.CaricaFiltri(TestDb.Ditta, 1, dsT)
    ds.Merge(dsT)
    Return ds
  End Function

  ''' <summary>The parameters a caller sets, with "cod=val" pairs replacing the defaults.</summary>
  Private Function Parametri(ByVal nScenario As Integer, ByVal ParamArray valori() As String) As DataTable
    ' Each default is created with CreaRigadttPar. Overrides then go through ScrividttPar, which
    ' returns False and writes nothing for a name not created here, so only listed names can be
    ' overridden. Splitting strSQLH= gives an empty value.
    Dim dtt As New DataTable
    dtt.Columns.Add("cod") : dtt.Columns.Add("val") : dtt.Columns.Add("tipo")
    For Each s As String In {"nTipoScenario=" & nScenario, "strDitta=PROVA", "lCoddwim=1", "strSQLH=", "strSQLV=", "bCellDblClick=0", "bTop0=0",
                             "bEscludiValZero=0", "bGestAnaextC=0", "bGestJoinMov=0", "bGestJoinMov2=0", "bLikeNonOttimistico=0",
                             "strAlimSolofsel=S", "strAlimMultid=N", "strAlimSelwherem="}
      db.Menu.CreaRigadttPar(dtt, s.Split("="c)(0), s.Split("="c)(1), "S")
    Next
    For Each s As String In valori
      db.Menu.ScrividttPar(dtt, s.Split("="c)(0), s.Split("="c)(1))
    Next
    Return dtt
  End Function

  Private Function Analizza(ByVal ds As DataSet, ByVal dttPar As DataTable, Optional ByVal oMenu As CLDLBMENU = Nothing) As DataTable
    Dim dsOut As DataSet = Nothing
    ' If(oMenu, db.Menu) lets a subclass with hooks run the query; CreaQuery must return True, and
    ' the DWAREHE table of dsOut is the result.
    Assert.True(If(oMenu, db.Menu).CreaQuery(ds, dsOut, dttPar))
    Return dsOut.Tables("DWAREHE")
  End Function

  Private Function Righe(ByVal dtt As DataTable) As String
    ' Rows are separated by '; ' and fields by '|', in column order, so expected strings list the
    ' measure before the dimension.
    Return String.Join("; ", dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) Convert.ToString(o)))))
  End Function

  Private Sub Filtro(ByVal nDimd As Integer, ByVal nProgr As Integer, ByVal strCond As String, ByVal strVal1 As String, Optional ByVal strVal2 As String = "",
                     Optional ByVal strNot As String = "N", Optional ByVal strNull As String = "N", Optional ByVal strAlias As String = "")
    ' Writes one dwfilt row for PROVA and analysis 1. nProgr numbers several filters on one
    ' dimension, strNull S lets the dimension's null values through, and the condition text keeps
    ' its surrounding spaces.
    db.Exec("INSERT INTO dwfilt (codditt, fi_coddwim, fi_coddimd, fi_progr, fi_alias, fi_tipocond, fi_not, fi_val1, fi_val2, fi_null) VALUES ('PROVA', 1, " &
            nDimd & ", " & nProgr & ", '" & strAlias & "', '" & strCond & "', '" & strNot & "', '" & strVal1 & "', '" & strVal2 & "', '" & strNull & "')")
  End Sub

#Region " CreaQuery "
  <Fact>
  Public Sub CreaQuery_VenditePerZona()
    ' Zone 1 gets customer 1's 157 and zone 2 gets 30. Customer 3, with no zone, gives 0 under
    ' ***. The ALTRA 999 is left out because it belongs to the other company.
    Dim dtt As DataTable = Analizza(Modello(1, "Zona", "Valore"), Parametri(1))
    Assert.Equal("0|***; 157|0001 - Nord; 30|0002 - Sud", Righe(dtt))
  End Sub

  <Fact>
  Public Sub CreaQuery_IdDocumentoComeSqlServer()
    ' ID_documento joins type, year, series and number into one string padded with trailing
    ' blanks. The two lines of document 1 sum to 100 + 50 = 150.
    Dim dtt As DataTable = Analizza(Modello(1, "ID_documento", "Valore"), Parametri(1))
    Assert.Equal("A2023B1        ", dtt.Rows(0)("ID_documento"))
    Assert.Equal(150.0, CDbl(dtt.Rows(0)("Valore")))
  End Sub

  <Fact>
  Public Sub CreaQuery_FiltriUgualeIntervalloLikeNegato()
    Filtro(3, 1, " = ", "2", strNot:="S")
    Filtro(212, 1, " Like ", "vit")
    Filtro(304, 1, " Compreso ", "01/01/2023", "30/04/2023")
    Assert.Equal("100|0001 - Nord", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1))))
  End Sub

  <Fact>
  Public Sub CreaQuery_FiltroNulliDiUnaDimensione()
    ' Two filters on zone act as alternatives: zone 2, plus the customer without a zone through
    ' the row with strNull S; value 9 matches nothing.
    Filtro(3, 1, " = ", "2")
    Filtro(3, 2, " = ", "9", strNull:="S")
    Assert.Equal("0|***; 30|0002 - Sud", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1))))
  End Sub

  <Fact>
  Public Sub CreaQuery_FiltroNulliSoloSullaDimensione()
    ' A single row with strNull S already adds the null zone beside zone 2.
    Filtro(3, 1, " = ", "2", strNull:="S")
    Assert.Equal("0|***; 30|0002 - Sud", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1))))
  End Sub

  <Fact>
  Public Sub CreaQuery_FiltroMisuraNonPrendeINulliDellaDimensione()
    Filtro(3, 1, " = ", "2")
    Filtro(3, 2, " = ", "9", strNull:="S")
    ' A filter on Valore tests each group's total: the null-zone total of 0 fails > 10, while zone
    ' 2's 30 passes.
    Filtro(412, 1, " > ", "10")
    Assert.Equal("30|0002 - Sud", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1))))
  End Sub

  <Fact>
  Public Sub CreaQuery_PiuFiltriSuUnaMisuraTraParentesi()
    ' Filters are checked on totals, with both Valore rows bracketed as alternatives and then
    ' joined to Colli. Zone 1 (colli 4, value 157 > 100) passes. Zone 2 (value 30) and the null
    ' zone (colli 0) fail.
    Filtro(400, 1, " > ", "0")
    Filtro(412, 1, " > ", "100")
    Filtro(412, 2, " < ", "10")
    Assert.Equal("157|0001 - Nord", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1))))
  End Sub

  <Fact>
  Public Sub CreaQuery_EscludeValoriZeroETop0()
    ' -1 switches the option on: bEscludiValZero drops the null-zone row with total 0.
    Assert.Equal("157|0001 - Nord; 30|0002 - Sud", Righe(Analizza(Modello(1, "Zona", "Valore"), Parametri(1, "bEscludiValZero=-1"))))
    ' bTop0 returns no rows but keeps the columns, measure first.
    Dim dtt As DataTable = Analizza(Modello(1, "Zona", "Valore"), Parametri(1, "bTop0=-1"))
    Assert.Equal(0, dtt.Rows.Count)
    Assert.Equal({"Valore", "Zona"}, dtt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
  End Sub

  <Fact>
  Public Sub CreaQuery_TutteLeDitteEOrdineDiTabscen()
    ' tabscen's tb_order sorts by Valore descending. With strAlimMultid S both companies count, so
    ' customer 1 adds ALTRA's 999 to 157 for 1156. Cliente_forn shows only the code.
    db.Exec("INSERT INTO tabscen (tb_codscen, tb_desscen, tb_order) VALUES (1, 'Vendite', 'Valore DESC')")
    Assert.Equal("1156|1; 30|2; 0|3", Righe(Analizza(Modello(1, "Cliente_forn", "Valore"), Parametri(1, "strAlimMultid=S"))))
  End Sub

  <Fact>
  Public Sub CreaQuery_DrillDownDaSoloLaQuery()
    ' With bCellDblClick on, CreaQuery only builds the SQL: dsOut stays Nothing, strSQLH is
    ' emptied and the whole statement is left in strSQLV.
    Dim dttPar As DataTable = Parametri(1, "bCellDblClick=-1")
    Dim dsOut As DataSet = Nothing
    Assert.True(db.Menu.CreaQuery(Modello(1, "Zona", "Valore"), dsOut, dttPar))
    Assert.Null(dsOut)
    Assert.Equal("", db.Menu.LeggidttPar(dttPar, "strSQLH"))
    Dim strSQL As String = db.Menu.LeggidttPar(dttPar, "strSQLV")
    Assert.StartsWith("SELECT dwarehe.dw_valore As Valore, anagra.an_conto as Cliente_forn , ", strSQL)
    Assert.Contains(" WHERE dw_scenario = 1 AND dwarehe.codditt = 'PROVA'", strSQL)
  End Sub

  <Fact>
  Public Sub CreaQuery_SenzaDimensioniRestituisceFalse()
    Dim dsOut As DataSet = Nothing
    ' A selection with a measure and no dimension yields False and no DataSet.
    Assert.False(db.Menu.CreaQuery(Modello(1, "Valore"), dsOut, Parametri(1)))
    Assert.Null(dsOut)
  End Sub

  <Fact>
  Public Sub CreaQuery_ErroreDiventaNTSException()
    ' An empty bGestAnaextC makes the build fail, and the failure reaches the caller as
    ' NTSException rather than False.
    Assert.Throws(Of NTSException)(Function() db.Menu.CreaQuery(Modello(1, "Zona"), Nothing, Parametri(1, "bGestAnaextC=")))
  End Sub

  <Fact>
  Public Sub CreaQuery_ComboAnaextConLeEtichetteDiTabaext()
    ' Customer 1 has anaext rows for destinations 0 (A) and 5 (B), yet its whole 157 goes to the A
    ' label. Customer 3, with no anaext row, drops out.
    db.Exec("INSERT INTO tabaext (codditt, tb_tipork, tb_helpcom1_A, tb_helpcom1_B) VALUES ('PROVA', 'C', 'Grossista', 'Dettaglio');" &
            "INSERT INTO anaext (codditt, ax_conto, ax_coddest, ax_combo1) VALUES ('PROVA', 1, 0, 'A'), ('PROVA', 1, 5, 'B'), ('PROVA', 2, 0, 'B')")
    Dim dtt As DataTable = Analizza(Modello(1, "Combo1", "Valore"), Parametri(1, "bGestAnaextC=-1"))
    Assert.Equal("157|Grossista; 30|Dettaglio", Righe(dtt))
  End Sub

  <Fact>
  Public Sub CreaQuery_Scenario9FiltroClassificazione()
    ' The seeded chain of attconscd, attconsc and nnchiam gives each of the two scenario 9
    ' documents a call for lead 7. One call is on article A1 (class MET) and the other on B2
    ' (class PLA).
    db.Exec("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_gruppo, tb_alias, tb_fieldname, tb_fieldnamd, tb_tipo, tb_flcombo) VALUES " &
            "(9, 2, 1, 'Lead', 'leads.le_codlead', NULL, 'N', 'N'), (9, 120, 2, 'Classificazione_art_liv1', 'busvw_artico_cla1.cl_codcla', NULL, 'S', 'N'), " &
            "(9, 400, 5, 'Colli', 'dwarehe.dw_colli', NULL, 'N', 'N');" &
            "INSERT INTO dwarehe (codditt, dw_scenario, dw_tipork, dw_anno, dw_serie, dw_numdoc, dw_riga, dw_colli) VALUES ('PROVA', 9, 'A', 2023, '', 1, 1, 5), ('PROVA', 9, 'A', 2023, '', 2, 1, 3);" &
            "INSERT INTO attconscd (codditt, acd_codattc, acd_riga) VALUES ('PROVA', 1, 1), ('PROVA', 2, 1);" &
            "INSERT INTO attconsc (codditt, ac_codattc, ac_codchia) VALUES ('PROVA', 1, 10), ('PROVA', 2, 11);" &
            "INSERT INTO nnchiam (codditt, op_codchia, op_codlead, op_codart) VALUES ('PROVA', 10, 7, 'A1'), ('PROVA', 11, 7, 'B2');" &
            "INSERT INTO leads (codditt, le_codlead) VALUES ('PROVA', 7);" &
            "INSERT INTO busvw_artico_cla1 (codditt, ar_codart, cl_codcla) VALUES ('PROVA', 'A1', 'MET'), ('PROVA', 'B2', 'PLA')")
    ' The class filter keeps only the MET document's 5 colli, whether or not the classification is
    ' among the selected columns.
    Filtro(120, 1, " = ", "MET", strAlias:="Classificazione_art_liv1")
    Assert.Equal("5|7", Righe(Analizza(Modello(9, "Lead", "Colli"), Parametri(9))))
    Assert.Equal("5|MET", Righe(Analizza(Modello(9, "Classificazione_art_liv1", "Colli"), Parametri(9))))
  End Sub
#End Region

#Region " Hooks "
  ''' <summary>A customer's subclass: each hook leaves a mark (an SQL comment) in the query; in a
  ''' scenario of its own (6) it writes the FROM.</summary>
  Private Class Personalizzato
    Inherits CLDLBMENU

    ''' <summary>
    ''' Appends the name as an SQL comment to strVar, strSQLH by default, so the marks' positions in
    ''' the final SQL show when each hook ran.
    ''' </summary>
    Private Sub Segna(ByVal dttPar As DataTable, ByVal strNome As String, Optional ByVal strVar As String = "strSQLH")
      AccodadttPar(dttPar, strVar, " /*" & strNome & "*/ ")
    End Sub
    Public Overrides Function RidefinisciQuerySelectFieldName(ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "FieldName")
      Return True
    End Function
    Public Overrides Function RidefinisciQuerySelect(ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "Select")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryFrom(ByRef dttPar As DataTable) As Boolean
      ' Only in scenario 6 is the FROM text built in strSQLANAGRA by the hooks below appended to
      ' strSQLH; Analisi(6) gives no code for that scenario.
      If LeggidttPar(dttPar, "nTipoScenario") = "6" Then AccodadttPar(dttPar, "strSQLH", LeggidttPar(dttPar, "strSQLANAGRA"))
      Segna(dttPar, "From")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryOnArtico(ByRef dttPar As DataTable) As Boolean
      ' This mark goes to strSQLFINE rather than the select text.
      Segna(dttPar, "OnArtico", "strSQLFINE")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryInnerLeftJoin(ByRef dttPar As DataTable) As Boolean
      ' Replaces strSQLFINE2 with a join to anagra; its trailing bracket matches the one opened
      ' before dwarehe in RidefinisciQueryGenericaInizioFrom.
      ScrividttPar(dttPar, "strSQLFINE2", " INNER JOIN anagra ON dwarehe.codditt = anagra.codditt AND dwarehe.dw_conto = anagra.an_conto)")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryBeforeComponiSelectFrom(ByRef dttPar As DataTable) As Boolean
      ' Appends to strSQLFINE2 after RidefinisciQueryInnerLeftJoin has written it, so the mark
      ' survives only if this hook runs later.
      Segna(dttPar, "BeforeComponi", "strSQLFINE2")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryWhere(ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "Where")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryWhereGroupbyHavingOrderby(ByRef dttPar As DataTable) As Boolean
      ' This mark goes to strWHERE2.
      Segna(dttPar, "WhereGroupbyHavingOrderby", "strWHERE2")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryGroupBy(ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "GroupBy")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryHaving(ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "Having")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryOrderBy(ByRef dttPar As DataTable) As Boolean
      ' Appends DESC to the order-by text; the test expects the SQL to end with it.
      AccodadttPar(dttPar, "strSQLH", " DESC")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryGenericaInizioFrom(ByRef dttPar As DataTable) As Boolean
      ' Starts the FROM text in strSQLANAGRA with an open bracket before dwarehe.
      ScrividttPar(dttPar, "strSQLANAGRA", "(dwarehe ")
      Return True
    End Function
    Public Overrides Function RidefinisciQueryAggiungiJoin(ByRef dttPar As DataTable) As Boolean
      ' Wraps the current strSQLANAGRA in one more bracket and closes it, with a mark, in
      ' strSQLONANAGRA.
      ScrividttPar(dttPar, "strSQLANAGRA", " ( " & LeggidttPar(dttPar, "strSQLANAGRA"))
      AccodadttPar(dttPar, "strSQLONANAGRA", " /*AggiungiJoin*/ )")
      Return True
    End Function
    Public Overrides Function RidefinisciStringaNumerica(ByRef dttPar As DataTable) As Boolean
      ' nZeri 3 pads numeric codes to three digits, giving RIGHT('000' + ..., 3) instead of the
      ' four digits seen in 0001.
      ScrividttPar(dttPar, "nZeri", "3")
      Return True
    End Function
    Public Overrides Function RidefinisciQuery_Mese(ByVal strTb_alias As String, ByRef dttPar As DataTable) As Boolean
      ' Marks strStringa while the Mese dimension is handled.
      Segna(dttPar, "Mese", "strStringa")
      Return True
    End Function
    ''' <summary>
    ''' Declares no Overrides, yet the test expects its Zona mark, placed between the Select and
    ''' Mese marks.
    ''' </summary>
    Public Function RidefinisciQuery_Zona(ByVal strTb_alias As String, ByRef dttPar As DataTable) As Boolean
      Segna(dttPar, "Zona", "strStringa")
      Return True
    End Function
  End Class

  Private Function Personalizzato_() As Personalizzato
    ' The subclass is initialised with the same application object the test database uses.
    Dim m As New Personalizzato
    m.Init(db.App)
    Return m
  End Function

  <Fact>
  Public Sub Hook_CambianoLaQueryNelLoroOrdine()
    ' Adds Riga_doc, marked E in dwselect, and Mese. Neither is selected, yet the built SQL holds
    ' Riga_doc's expression and the Mese mark.
    db.Exec("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_gruppo, tb_alias, tb_fieldname, tb_fieldnamd, tb_tipo, tb_flcombo) VALUES " &
            "(1, 204, 2, 'Riga_doc', 'dwarehe.dw_riga', 'artico.ar_descr', 'N', 'S'), (1, 302, 3, 'Mese', 'dwarehe.dw_datmov', NULL, 'D', 'N');" &
            "INSERT INTO dwselect (codditt, ds_coddwim, ds_coddimd, ds_valcombo) VALUES ('PROVA', 1, 204, 'E')")
    ' Drill-down mode, so the SQL can be read from strSQLV without running it.
    Dim dttPar As DataTable = Parametri(1, "bCellDblClick=-1")
    Assert.True(Personalizzato_().CreaQuery(Modello(1, "Zona", "Valore"), Nothing, dttPar))
    Dim strSQL As String = db.Menu.LeggidttPar(dttPar, "strSQLV")
    Assert.Contains("RIGHT('000' + LTRIM(RTRIM(STR(dwarehe.dw_riga))), 3) + ' - ' + artico.ar_descr", strSQL)
    Dim nPos As Integer = -1
    ' Each mark must appear after the previous one, which fixes the order in which CreaQuery calls
    ' the hooks.
    For Each strNome As String In {"FieldName", "Select", "Zona", "Mese", "From", "OnArtico", "BeforeComponi", "AggiungiJoin", "Where", "WhereGroupbyHavingOrderby", "GroupBy", "Having"}
      Assert.True(strSQL.IndexOf("/*" & strNome & "*/") > nPos, strNome & " in " & strSQL)
      nPos = strSQL.IndexOf("/*" & strNome & "*/")
    Next
    Assert.EndsWith(" DESC", strSQL)
  End Sub

  <Fact>
  Public Sub Hook_ScenarioDelCliente()
    ' Customer 1 moves 4 + 1 = 5 colli and customer 2 moves 6. Cliente shows an_descr1 through the
    ' anagra join that the hooks supply.
    db.Exec("INSERT INTO tabdime (tb_scenario, tb_coddimd, tb_gruppo, tb_alias, tb_fieldname, tb_fieldnamd, tb_tipo, tb_flcombo) VALUES " &
            "(6, 1, 1, 'Cliente', 'anagra.an_descr1', NULL, 'S', 'N'), (6, 400, 5, 'Colli', 'dwarehe.dw_colli', NULL, 'N', 'N');" &
            "INSERT INTO dwarehe (codditt, dw_scenario, dw_tipork, dw_anno, dw_serie, dw_numdoc, dw_riga, dw_conto, dw_colli) VALUES " &
            "('PROVA', 6, 'A', 2023, '', 1, 1, 1, 4), ('PROVA', 6, 'A', 2023, '', 2, 1, 2, 6), ('PROVA', 6, 'A', 2023, '', 3, 1, 1, 1)")
    Assert.Equal("5|Rossi; 6|Bianchi", Righe(Analizza(Modello(6, "Cliente", "Colli"), Parametri(6), Personalizzato_())))
  End Sub
#End Region

#Region " Loaders "
  <Fact>
  Public Sub GetTabdime_ConStatoDellaGrigliaEFriendly()
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.GetTabdime(1, ds))
    ' All eight scenario 1 rows come back with grid-state columns: unselected, no order, blank
    ' combo value, detail S, not hidden.
    Assert.Equal(8, ds.Tables("TABDIME").Rows.Count)
    Dim r As DataRow = ds.Tables("TABDIME").Rows(0)
    Assert.Equal("Cliente_forn|N|| |S|N", String.Join("|", {r("tb_alias"), r("xx_selez"), r("xx_order"), r("xx_valcombo"), r("xx_visdet"), r("xx_nascondi")}))
    ' With FRIENDLY set, four of the eight rows remain.
    db.Menu.FRIENDLY = True
    db.Menu.GetTabdime(1, ds)
    Assert.Equal({"Cliente_forn", "Zona", "Descr_articolo", "Data"}, ds.Tables("TABDIME").Rows.Cast(Of DataRow).Select(Function(x) CStr(x("tb_alias"))))
    ' Scenario 9 has no rows yet; the table still comes back, empty.
    db.Menu.GetTabdime(9, ds)
    Assert.Equal(0, ds.Tables("TABDIME").Rows.Count)
  End Sub

  <Fact>
  Public Sub CaricatoriDellAnalisi()
    db.Exec("INSERT INTO tabdwim (codditt, tb_coddwim, tb_dwscenario) VALUES ('PROVA', 1, 1), ('PROVA', 2, 9);" &
            "INSERT INTO dwcamcal (codditt, cc_coddwim, cc_progr) VALUES ('PROVA', 1, 1), ('PROVA', 2, 1);" &
            "INSERT INTO dwselvis (codditt, dsv_coddwim, dsv_coddimd) VALUES ('PROVA', 1, 412), ('PROVA', 1, 3), ('ALTRA', 1, 3);" &
            "INSERT INTO dwcrus (codditt, dd_coddwim, dd_alias) VALUES ('PROVA', 2, 'Zona'), ('PROVA', 1, 'Valore'), ('PROVA', 1, 'Colli');" &
            "INSERT INTO dwlayoute (codditt, dl_coddwim) VALUES ('PROVA', 1), ('PROVA', 2);" &
            "INSERT INTO tabaext (codditt, tb_tipork, tb_helpcom1_A) VALUES ('PROVA', 'C', 'Grossista'), ('PROVA', 'F', 'Ingrosso')")
    Filtro(412, 2, " > ", "10")
    Filtro(3, 2, " = ", "2")
    Filtro(3, 1, " = ", "1")
    Dim ds As DataSet = Nothing
    ' Analysis 2 has tb_dwscenario 9 and is found when 9 is passed with False.
    Assert.True(db.Menu.GetTabdwim(TestDb.Ditta, 2, 9, False, ds))
    Assert.Equal(1, ds.Tables("TABDWIM").Rows.Count)
    ' The same analysis with 1 and True finds nothing.
    db.Menu.GetTabdwim(TestDb.Ditta, 2, 1, True, ds)
    Assert.Equal(0, ds.Tables("TABDWIM").Rows.Count)
    ' With 0 and True only the tb_coddwim column is returned.
    db.Menu.GetTabdwim(TestDb.Ditta, 2, 0, True, ds)
    Assert.Equal({"tb_coddwim"}, ds.Tables("TABDWIM").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    Assert.True(db.Menu.GetDwselect(TestDb.Ditta, 1, ds))
    Assert.Equal("E", ds.Tables("DWSELECT").Rows(0)("ds_valcombo"))
    Assert.True(db.Menu.CaricaFiltri(TestDb.Ditta, 1, ds))
    ' Filters come back sorted by dimension and then progressive, not in insertion order, each
    ' with an empty xx_valore.
    Assert.Equal("3|1; 3|2; 412|2", String.Join("; ", ds.Tables("DWFILT").Rows.Cast(Of DataRow).Select(Function(x) x("fi_coddimd") & "|" & x("fi_progr"))))
    Assert.Equal("", ds.Tables("DWFILT").Rows(0)("xx_valore"))
    Assert.True(db.Menu.CaricaCalc(TestDb.Ditta, 1, ds))
    Assert.Equal(1, ds.Tables("DWCAMCAL").Rows.Count)
    Assert.True(db.Menu.GetDwselvis(TestDb.Ditta, 1, ds))
    ' Only PROVA rows, sorted by dimension.
    Assert.Equal("3; 412", String.Join("; ", ds.Tables("DWSELVIS").Rows.Cast(Of DataRow).Select(Function(x) x("dsv_coddimd"))))
    Assert.True(db.Menu.GetDwcrus(TestDb.Ditta, 1, False, ds))
    ' False limits the rows to analysis 1 and sorts them by alias; True returns all three rows.
    Assert.Equal("Colli; Valore", String.Join("; ", ds.Tables("DWCRUS").Rows.Cast(Of DataRow).Select(Function(x) x("dd_alias"))))
    db.Menu.GetDwcrus(TestDb.Ditta, 1, True, ds)
    Assert.Equal(3, ds.Tables("DWCRUS").Rows.Count)
    Assert.True(db.Menu.GetDwlayoute(TestDb.Ditta, 2, ds))
    Assert.Equal(1, ds.Tables("DWLAYOUTE").Rows.Count)
    ' Only the F row of tabaext is read.
    Assert.True(db.Menu.GetTabaext(TestDb.Ditta, "F", ds))
    Assert.Equal("Ingrosso", ds.Tables("TABAEXT").Rows(0)("tb_helpcom1_A"))
  End Sub

  <Fact>
  Public Sub CaricatoriDelloStorico()
    For Each strOra As String In {"2023-05-01T10:30:00", "2023-05-01T11:00:00"}
      db.Exec(String.Format("INSERT INTO dwimsto (codditt, tb_coddwim, tb_dataora) VALUES ('PROVA', 1, '{0}');" &
              "INSERT INTO dwselsto (codditt, ds_coddwim, ds_dataora, ds_coddimd) VALUES ('PROVA', 1, '{0}', 3);" &
              "INSERT INTO dwfilsto (codditt, fi_coddwim, fi_dataora, fi_coddimd, fi_progr) VALUES ('PROVA', 1, '{0}', 3, 1);" &
              "INSERT INTO dwcamsto (codditt, cc_coddwim, cc_dataora, cc_progr) VALUES ('PROVA', 1, '{0}', 1);" &
              "INSERT INTO dwsevsto (codditt, dsv_coddwim, dsv_dataora, dsv_coddimd) VALUES ('PROVA', 1, '{0}', 3);" &
              "INSERT INTO dwlaysto (codditt, dl_coddwim, dl_dataora) VALUES ('PROVA', 1, '{0}')", strOra))
    Next
    ' The moment is passed as day/month/year text and matches only the first snapshot in each
    ' history table.
    Dim strOra1 As String = "01/05/2023 10:30:00"
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.GetDwimsto(TestDb.Ditta, 1, strOra1, ds))
    Assert.Equal(New Date(2023, 5, 1, 10, 30, 0), ds.Tables("DWIMSTO").Rows.Cast(Of DataRow).Single()("tb_dataora"))
    Assert.True(db.Menu.GetDwselsto(TestDb.Ditta, 1, strOra1, ds))
    Assert.Single(ds.Tables("DWSELSTO").Rows)
    Assert.True(db.Menu.CaricaDwfilsto(TestDb.Ditta, 1, strOra1, ds))
    ' Filter history gains an empty xx_alias column, and calculated-field history an empty
    ' xx_tipocalcolo.
    Assert.Equal("", ds.Tables("DWFILSTO").Rows.Cast(Of DataRow).Single()("xx_alias"))
    Assert.True(db.Menu.CaricaDwCamsto(TestDb.Ditta, 1, strOra1, ds))
    Assert.Equal("", ds.Tables("DWCAMSTO").Rows.Cast(Of DataRow).Single()("xx_tipocalcolo"))
    Assert.True(db.Menu.GetDwsevsto(TestDb.Ditta, 1, strOra1, ds))
    Assert.Single(ds.Tables("DWSEVSTO").Rows)
    ' A minute later than the snapshot finds nothing.
    Assert.True(db.Menu.GetDwlaysto(TestDb.Ditta, 1, "01/05/2023 10:31:00", ds))
    Assert.Empty(ds.Tables("DWLAYSTO").Rows)
  End Sub

  <Fact>
  Public Sub GetScenariEInsertTabscen()
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.GetScenari(ds))
    ' One row per distinct scenario in tabdime, held as a Long in the column scenario.
    Assert.Equal({1L}, ds.Tables("TABDIME").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("scenario"))))
    Assert.True(db.Menu.InsertTabscen("9", "Chiamate"))
    ' InsertTabscen fills tb_elabora, tb_da and tb_a with fixed values.
    Assert.Equal("9|Chiamate|S|-60|0", String.Join("|", db.Rows("SELECT tb_codscen, tb_desscen, tb_elabora, tb_da, tb_a FROM tabscen")(0).ItemArray))
  End Sub
#End Region

#Region " Parameter table, dates, scenario codes "
  <Fact>
  Public Sub TabellaParametri()
    Dim dtt As DataTable = Parametri(1)
    Assert.True(db.Menu.CreaRigadttPar(dtt, "strNuova", "x", "S"))
    ' AccodadttPar appends to the existing value, so x then y gives xy.
    Assert.True(db.Menu.AccodadttPar(dtt, "strNuova", "y"))
    Assert.Equal("xy", db.Menu.LeggidttPar(dtt, "strNuova"))
    ' On an existing name SvuotaCreaRigadttPar only empties the value and ignores z.
    Assert.True(db.Menu.SvuotaCreaRigadttPar(dtt, "strNuova", "z", "S"))
    Assert.Equal("", db.Menu.LeggidttPar(dtt, "strNuova"))
    ' On a new name SvuotaCreaRigadttPar creates the row with z.
    Assert.True(db.Menu.SvuotaCreaRigadttPar(dtt, "strAltra", "z", "S"))
    Assert.Equal("z", db.Menu.LeggidttPar(dtt, "strAltra"))
    ' Writing or appending to a missing name returns False and creates nothing; reading it gives
    ' an empty string.
    Assert.False(db.Menu.ScrividttPar(dtt, "strManca", "1"))
    Assert.False(db.Menu.AccodadttPar(dtt, "strManca", "1"))
    Assert.False(db.Menu.ControllaPresenzadttPar(dtt, "strManca"))
    Assert.Equal("", db.Menu.LeggidttPar(dtt, "strManca"))
  End Sub

  <Fact>
  Public Sub TestEsistenza_GroupByEOrderBy()
    Dim dtt As DataTable = Parametri(1)
    db.Menu.CreaRigadttPar(dtt, "strStringaGroupby", "a , b , ", "S")
    db.Menu.CreaRigadttPar(dtt, "strStringaOrderby", "a , ", "S")
    ' TestEsistenza returns the fragment only when it is absent, so callers can append the result
    ' without duplicates; GB checks strStringaGroupby, which already holds b.
    Assert.Equal("", db.Menu.TestEsistenza(dtt, "GB", "b , "))
    ' The form without a kind does not use the group-by list, so b comes back.
    Assert.Equal("b , ", db.Menu.TestEsistenza(dtt, "b , "))
    Assert.Equal("", db.Menu.TestEsistenza(dtt, "a , "))
    ' An unknown kind returns an empty string.
    Assert.Equal("", db.Menu.TestEsistenza(dtt, "XX", "c , "))
  End Sub

  <Fact>
  Public Sub ConvertiInData_ParoleItalianeEInglesi()
    Dim strErr As String = ""
    Dim dtt As DataTable = Parametri(1)
    db.Menu.CreaRigadttPar(dtt, "strErr", "", "S")
    ' Blanks and case are ignored and both Italian and English words work; relative counts move
    ' today by days, months or years.
    Assert.Equal(Today.ToShortDateString, db.Menu.ConvertiInData(dtt, " Oggi ", strErr))
    Assert.Equal(Today.ToShortDateString, db.Menu.ConvertiInData(dtt, "today", strErr))
    Assert.Equal(Today.AddDays(-3).ToShortDateString, db.Menu.ConvertiInData(dtt, "-3 giorni", strErr))
    Assert.Equal(Today.AddMonths(-2).ToShortDateString, db.Menu.ConvertiInData(dtt, "-2 months", strErr))
    Assert.Equal(Today.AddYears(-1).ToShortDateString, db.Menu.ConvertiInData(dtt, "-1 anno", strErr))
    ' A literal date passes through unchanged.
    Assert.Equal("15/03/2023", db.Menu.ConvertiInData(dtt, "15/03/2023", strErr))
    ' An unknown unit yields today's date and appends a message and a line break to strErr in the
    ' table.
    Assert.Equal(Today.ToShortDateString, db.Menu.ConvertiInData(dtt, "-3 settimane", strErr))
    Assert.Equal("Non è stato possibile tradurre la data '-3 settimane'" & vbCrLf, db.Menu.LeggidttPar(dtt, "strErr"))
    ' Without a table the message goes to the ByRef strErr, with no line break.
    db.Menu.ConvertiInData(Nothing, "2 weeks", strErr)
    Assert.Equal("Non è stato possibile tradurre la data '2 weeks'", strErr)
  End Sub

  <Fact>
  Public Sub Analisi_CodiceDelloScenario()
    ' Scenario numbers map to three-letter codes; a scenario with none, such as 6, gives an empty
    ' string.
    Assert.Equal("VEN", db.Menu.Analisi(1))
    Assert.Equal("MOF", db.Menu.Analisi(10))
    Assert.Equal("", db.Menu.Analisi(6))
  End Sub
#End Region

End Class
