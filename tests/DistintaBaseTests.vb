''' <summary>
''' Tests the bill-of-materials lookups on db.Menu: child rows, work cycles, phase rows, colour
''' variants and size variants. xUnit builds a new instance for each test, so each test gets a fresh
''' TestDb seeded by the constructor. The seed holds articles, the bills PADRE, RUOTA and KIT with
''' their rows, key values, work centres and cycles. Tests then add or update rows and call the
''' Figli and Lav helpers, which wrap TrattaDb_TrovaFigli and TrattaDb_TrovaLav with fixed arguments
''' and the reference date dtOggi. M and C build SQL value tuples that Movdis and Cicli join into
''' one INSERT each. Col flattens a column into one comma-joined string, so each assertion checks
''' both the values and their row order.
''' </summary>
Public Class DistintaBaseTests
  Implements IDisposable

  ''' <summary>
  ''' Owned by this instance and released in Dispose; every helper and test reaches the database
  ''' through it.
  ''' </summary>
  Private ReadOnly db As New TestDb
  ''' <summary>
  ''' Reference date passed to every lookup, so validity windows are judged against a fixed day
  ''' rather than the clock.
  ''' </summary>
  Private ReadOnly dtOggi As New Date(2024, 6, 1)

  Public Sub New()
    ' PADRE and RUOTA point to bills of the same name, VITE, BULLONE and TELAIO have no bill, and
    ' KIT0ABCDEFG has ar_gesvar K and ar_gesfasi S and points to bill KIT.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_coddb, ar_unmis, ar_gesvar, ar_tipoopz, ar_tipo, ar_makebuy, ar_gesfasi) VALUES " &
            "('PROVA', 'PADRE', 'PADRE', 'PZ', 'N', ' ', ' ', 'M', 'N'), ('PROVA', 'RUOTA', 'RUOTA', 'PZ', 'N', ' ', ' ', 'M', 'N'), " &
            "('PROVA', 'VITE', NULL, 'PZ', 'N', ' ', ' ', 'B', 'N'), ('PROVA', 'BULLONE', NULL, 'PZ', 'N', ' ', ' ', 'B', 'N'), " &
            "('PROVA', 'KIT0ABCDEFG', 'KIT', 'PZ', 'K', ' ', ' ', 'M', 'S'), ('PROVA', 'TELAIO', NULL, 'PZ', 'N', 'C', 'T', 'B', 'N')")
    ' Only RUOTA's bill has db_fantasma S, which is why TrovaFigli_DistintaSemplice expects
    ' FiglioFantasma S on the RUOTA row alone.
    db.Exec("INSERT INTO distbas (codditt, db_coddb, db_fascialiv, db_fantasma) VALUES ('PROVA', 'PADRE', 1, 'N'), ('PROVA', 'RUOTA', 2, 'S'), ('PROVA', 'KIT', 1, 'N')")
    ' PADRE's rows use phase 10 except VITE at phase 20, and both KIT rows sit at phase 20; the
    ' phase tests rely on this split.
    Movdis(M("PADRE", 1, "RUOTA", "'B'"), M("PADRE", 2, "VITE", "'A'", nFase:=20), M("PADRE", 3, "BULLONE", "NULL"),
           M("KIT", 1, "VITE", "NULL", nFase:=20), M("KIT", 2, "TELAIO", "NULL", nFase:=20))
    ' Key values for the KIT rows and cycle rows, one key value for the configured code
    ' KIT1ABCDEFG, and centre 1 linked through tb_ccodcontr 5 to tabcove 5. That link is where the
    ' 77 in TrovaLav_Semplice comes from. The last insert is a phase-20 artfasi row for VITE.
    db.Exec("INSERT INTO movdichi (codditt, mdc_coddb, mdc_riga, mdc_codchia, mdc_valchia) VALUES ('PROVA', 'KIT', 1, 'COL', 'ROSSO'), ('PROVA', 'KIT', 2, 'COL', 'BLU');" &
            "INSERT INTO compchi (codditt, cch_codart, cch_codchia, cch_valchia) VALUES ('PROVA', 'KIT1ABCDEFG', 'COL', 'BLU');" &
            "INSERT INTO ciclichi (codditt, ddc_coddb, ddc_riga, ddc_codchia, ddc_valchia) VALUES ('PROVA', 'KIT', 1, 'COL', 'BLU'), ('PROVA', 'KIT', 2, 'COL', 'ROSSO');" &
            "INSERT INTO tabcent (codditt, tb_codcent, tb_ccodcontr) VALUES ('PROVA', 1, 5); INSERT INTO tabcove (codditt, tb_codcove, tb_concova) VALUES ('PROVA', 5, 77);" &
            "INSERT INTO artfasi (codditt, af_codart, af_fase, af_makebuy) VALUES ('PROVA', 'VITE', 20, 'M')")
    ' Two generic cycle rows per bill, phases 10 and 20, all on centre 1 with no customer and no
    ' order.
    Cicli(C("PADRE", 1, 10), C("PADRE", 2, 20), C("KIT", 1, 10), C("KIT", 2, 20))
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Releases this instance's TestDb once the test has run.
    db.Dispose()
  End Sub

  ''' <summary>
  ''' Builds one movdis tuple in the column order Movdis lists. strTipo is spliced unquoted, so
  ''' callers pass either a quoted literal or NULL. nFase fills both md_faseiniz and md_fasefigli.
  ''' </summary>
  Private Function M(ByVal strDb As String, ByVal nRiga As Integer, ByVal strFiglio As String, ByVal strTipo As String, Optional ByVal lClie As Integer = 0,
                     Optional ByVal lComm As Integer = 0, Optional ByVal nFase As Integer = 10, Optional ByVal strFiltro As String = "%") As String
    ' For example, M("PADRE", 2, "VITE", "'A'", nFase:=20) yields ('PROVA', 'PADRE', 2, 'VITE',
    ' 'A', ..., 'P', 0, 0, 1, 10, 20, 20, 0, '%', '%').
    Return $"('PROVA', '{strDb}', {nRiga}, '{strFiglio}', {strTipo}, '2000-01-01T00:00:00', '2099-12-31T00:00:00', 'P', {lClie}, {lComm}, 1, 10, {nFase}, {nFase}, 0, '{strFiltro}', '%')"
  End Function

  Private Sub Movdis(ByVal ParamArray righe() As String)
    ' All tuples go into a single statement, so a column added here must also be added at the same
    ' position in M.
    db.Exec("INSERT INTO movdis (codditt, md_coddb, md_riga, md_codfigli, md_tipofigl, md_dtinval, md_dtfival, md_proven, md_coclie, md_commeca, " &
            "md_lottoin, md_lottofi, md_faseiniz, md_fasefigli, md_tcindtagl, md_filtart, md_filtart2) VALUES " & String.Join(", ", righe))
  End Sub

  Private Function C(ByVal strDb As String, ByVal nRiga As Integer, ByVal nFase As Integer, Optional ByVal lClie As Integer = 0, Optional ByVal lComm As Integer = 0) As String
    ' Every cycle row gets centre 1, wildcard filters and the 2000–2099 window; C("PADRE", 3, 15,
    ' lClie:=7) gives a phase-15 row for customer 7 only.
    Return $"('PROVA', '{strDb}', {nRiga}, {nFase}, 1, '2000-01-01T00:00:00', '2099-12-31T00:00:00', '%', '%', {lClie}, {lComm})"
  End Function

  Private Sub Cicli(ByVal ParamArray righe() As String)
    db.Exec("INSERT INTO cicli (codditt, dd_coddb, dd_riga, dd_fase, dd_codcent, dd_dtinval, dd_dtfival, dd_filtart, dd_filtart2, dd_coclie, dd_commeca) VALUES " & String.Join(", ", righe))
  End Sub

  Private Function Figli(ByVal strCodart As String, Optional ByVal strGesvar As String = "N", Optional ByVal nSort As Integer = 0, Optional ByVal lClie As Integer = 0,
                         Optional ByVal bComm As Boolean = False, Optional ByVal lComm As Integer = 0, Optional ByVal lLotto As Integer = 0,
                         Optional ByVal bFase As Boolean = False, Optional ByVal nFase As Integer = 0, Optional ByVal bDbDoc As Boolean = False,
                         Optional ByVal strRoot As String = "KIT1ABCDEFG", Optional ByVal bFiltroPadre As Boolean = False,
                         Optional ByVal strTaglia As String = "", Optional ByVal nTaglia As Integer = 0, Optional ByVal bEscludiTerz As Boolean = False) As DataTable
    Dim dtt As DataTable = Nothing
    ' The optional parameters are reordered here to fit the positional signature of
    ' TrattaDb_TrovaFigli. The table comes back through dtt, and the call must report True or the
    ' test fails before any column is read.
    Assert.True(db.Menu.TrattaDb_TrovaFigli(TestDb.Ditta, dtt, "1", strCodart, strRoot, strGesvar, False, bFiltroPadre, " ", dtOggi, nSort, bEscludiTerz,
                                            lClie, lLotto, bComm, lComm, strTaglia, nTaglia, bFase, nFase, bDbDoc))
    Return dtt
  End Function

  Private Function Lav(ByVal strCodart As String, Optional ByVal nTipoOp As Integer = 0, Optional ByVal strGesvar As String = "N", Optional ByVal lClie As Integer = 0,
                       Optional ByVal bComm As Boolean = False, Optional ByVal lComm As Integer = 0, Optional ByVal bFase As Boolean = False,
                       Optional ByVal nFase As Integer = 0) As DataTable
    Dim dtt As DataTable = Nothing
    ' Same pattern as Figli, with the root fixed at KIT1ABCDEFG; nTipoOp is the only switch tests
    ' use for cycle ordering.
    Assert.True(db.Menu.TrattaDb_TrovaLav(TestDb.Ditta, dtt, nTipoOp, "1", strCodart, "KIT1ABCDEFG", strGesvar, False, False, " ", dtOggi, lClie, bComm, lComm, bFase, nFase))
    Return dtt
  End Function

  Private Shared Function Col(ByVal dtt As DataTable, ByVal strCol As String) As String
    ' Joins one column's cells in row order, so an empty value shows as an empty slot, as in
    ' "S,,".
    Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(strCol))))
  End Function

  <Fact>
  Public Sub TrovaFigli_DistintaSemplice()
    Dim dtt As DataTable = Figli("PADRE")
    Assert.Equal("RUOTA,VITE,BULLONE", Col(dtt, "md_codfigli"))
    Assert.Equal("S,,", Col(dtt, "FiglioFantasma"))
    Assert.Equal("M,M,B", Col(dtt, "MakeBuyFiglio"))
    ' The expected TipRiga is M on all three rows; TrovaFigli_FasePrecedente shows C on an added
    ' phase row.
    Assert.Equal("M,M,M", Col(dtt, "TipRiga"))
    Assert.Equal("N", dtt.Rows(0)("GesvarPadre"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_Ordinamenti()
    ' Sort 1 gives rows 3, 2, 1 and sort 2 gives the child codes in alphabetical order.
    Assert.Equal("BULLONE,VITE,RUOTA", Col(Figli("PADRE", nSort:=1), "md_codfigli"))
    Assert.Equal("BULLONE,RUOTA,VITE", Col(Figli("PADRE", nSort:=2), "md_codfigli"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_Cliente()
    ' With customer 7 only rows 3 and 4 are expected, while the call without a customer still
    ' leaves the new row 4 out.
    Movdis(M("PADRE", 4, "VITE", "'A'", lClie:=7))
    Assert.Equal("3,4", Col(Figli("PADRE", lClie:=7), "md_riga"))
    Assert.Equal("1,2,3", Col(Figli("PADRE"), "md_riga"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_CommessaELotto()
    ' With bComm, order 5 and lot 3 the expected rows are 2, 3 and 5; with bComm alone and order
    ' 0, the generic rows 1, 2 and 3 come back.
    Movdis(M("PADRE", 5, "VITE", "'B'", lComm:=5))
    Assert.Equal("2,3,5", Col(Figli("PADRE", bComm:=True, lComm:=5, lLotto:=3), "md_riga"))
    Assert.Equal("1,2,3", Col(Figli("PADRE", bComm:=True), "md_riga"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_Validita()
    ' Row 2 expires on dtOggi and row 3 starts the day after; row 2 is kept and row 3 is dropped,
    ' so an expiry equal to the reference date still counts as valid.
    db.Exec("UPDATE movdis SET md_dtfival = '2024-06-01T00:00:00' WHERE md_riga = 2; UPDATE movdis SET md_dtinval = '2024-06-02T00:00:00' WHERE md_riga = 3")
    Assert.Equal("1,2", Col(Figli("PADRE"), "md_riga"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_VarianteTagliaEFornitoDaTerzi()
    ' Row 2 gets size index 3 and row 1 md_proven U. Size index 2 keeps rows 1 and 3; size index 3
    ' with bEscludiTerz brings row 2 back and drops row 1.
    db.Exec("UPDATE movdis SET md_tcindtagl = 3 WHERE md_riga = 2; UPDATE movdis SET md_proven = 'U' WHERE md_riga = 1")
    Assert.Equal("1,3", Col(Figli("PADRE", "S", strTaglia:="M", nTaglia:=2), "md_riga"))
    Assert.Equal("2,3", Col(Figli("PADRE", "S", strTaglia:="L", nTaglia:=3, bEscludiTerz:=True), "md_riga"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_Configurato()
    ' Both passes expect the same child code; GesvarFiglio is only checked on the pass without
    ' bDbDoc.
    For Each bDbDoc As Boolean In {False, True}
      Dim dtt As DataTable = Figli("KIT0ABCDEFG", "K", bDbDoc:=bDbDoc)
      Assert.Equal("KITTABCDEFG", Col(dtt, "md_codfigli"))
      If Not bDbDoc Then Assert.Equal("K", dtt.Rows(0)("GesvarFiglio"))
    Next
  End Sub

  <Fact>
  Public Sub TrovaFigli_ConfiguratoRadiceCorta()
    ' A root shorter than the configured code is expected to raise NTSException rather than return
    ' False.
    Assert.Throws(Of NTSException)(Function() Figli("KIT0ABCDEFG", "K", strRoot:="KIT"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_FasePrecedente()
    ' With PADRE given a phase-10 artfasi row, asking for phase 20 expects a leading PADRE row at
    ' phase 10, with TipRiga C and make-buy B, ahead of VITE.
    db.Exec("INSERT INTO artfasi (codditt, af_codart, af_fase, af_makebuy) VALUES ('PROVA', 'PADRE', 10, 'B')")
    Dim dtt As DataTable = Figli("PADRE", bFase:=True, nFase:=20)
    Assert.Equal("PADRE,VITE", Col(dtt, "md_codfigli"))
    Assert.Equal("B,M", Col(dtt, "MakeBuyFiglio"))
    Assert.Equal("10,20", Col(dtt, "md_fasefigli"))
    Assert.Equal("C,M", Col(dtt, "TipRiga"))
    ' PADRE2 uses bill PADRE but has its own phase-10 artfasi row with M, against PADRE's B.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_coddb, ar_unmis, ar_gesvar, ar_tipoopz, ar_tipo, ar_makebuy, ar_gesfasi) VALUES ('PROVA', 'PADRE2', 'PADRE', 'PZ', 'N', ' ', ' ', 'M', 'N');" &
            "INSERT INTO artfasi (codditt, af_codart, af_fase, af_makebuy) VALUES ('PROVA', 'PADRE2', 10, 'M')")
    Assert.Equal("M,M", Col(Figli("PADRE2", bFase:=True, nFase:=20), "MakeBuyFiglio"))   ' the phase of the article, not of its bill
    ' With phase 10, rows 1 and 3 are expected and the phase-20 VITE row 2 is left out.
    Assert.Equal("1,3", Col(Figli("PADRE", bFase:=True, nFase:=10), "md_riga"))
    ' a customer's phase takes the place of the generic one
    Cicli(C("PADRE", 3, 15, lClie:=7))
    ' A single row is expected, at phase 15.
    Assert.Equal("15", Col(Figli("PADRE", lClie:=7, bFase:=True, nFase:=20), "md_fasefigli"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_ConfiguratoFasePrecedente()
    ' the phase row follows the main select column for column, with and without bDbDoc
    For Each bDbDoc As Boolean In {False, True}
      ' The configured article's phase row at 10 is expected ahead of its child at 20, and it is
      ' not marked as phantom.
      Dim dtt As DataTable = Figli("KIT0ABCDEFG", "K", bFase:=True, nFase:=20, bDbDoc:=bDbDoc)
      Assert.Equal("KIT0ABCDEFG,KITTABCDEFG", Col(dtt, "md_codfigli"))
      Assert.Equal("10,20", Col(dtt, "md_fasefigli"))
      Assert.Equal("N", dtt.Rows(0)("FiglioFantasma"))
    Next
    ' With bDbDoc the phase row also carries ar_gesfasi S from the KIT0ABCDEFG article.
    Assert.Equal("S", Figli("KIT0ABCDEFG", "K", bFase:=True, nFase:=20, bDbDoc:=True).Rows(0)("ar_gesfasi"))
  End Sub

  <Fact>
  Public Sub TrovaFigli_FiltroPadreSulCodiceRiempito()
    ' Row 2 filters on exactly the parent code, and row 3 on a pattern that PADRE does not match.
    db.Exec("UPDATE movdis SET md_filtart = 'PADRE' WHERE md_riga = 2; UPDATE movdis SET md_filtart = 'ALTRO%' WHERE md_riga = 3")
    ' varchar: the blanks that pad the code need no match; nvarchar: they do
    Assert.Equal("1,2", Col(Figli("PADRE", bFiltroPadre:=True), "md_riga"))
    ' Set between the two calls, so the same seeded rows are queried in both modes.
    db.App.Db.SQLUnicode = True
    Assert.Equal("1", Col(Figli("PADRE", bFiltroPadre:=True), "md_riga"))
  End Sub

  <Fact>
  Public Sub TrovaLav_Semplice()
    Dim dtt As DataTable = Lav("PADRE")
    ' The default type lists PADRE's phases descending; type 3 lists them ascending; bFase with 20
    ' keeps only that phase.
    Assert.Equal("20,10", Col(dtt, "dd_fase"))
    Assert.Equal("77,77", Col(dtt, "tb_concova"))
    Assert.Equal("10,20", Col(Lav("PADRE", nTipoOp:=3), "dd_fase"))
    Assert.Equal("20", Col(Lav("PADRE", bFase:=True, nFase:=20), "dd_fase"))
  End Sub

  <Fact>
  Public Sub TrovaLav_ClienteECommessa()
    ' Adds a customer-7 row at phase 20 and an order-5 row at phase 10. Asking for both gives rows
    ' 3 and 4, still in descending phase order. Without them the generic rows come back as 2, 1.
    Cicli(C("PADRE", 3, 20, lClie:=7), C("PADRE", 4, 10, lComm:=5))
    Assert.Equal("3,4", Col(Lav("PADRE", lClie:=7, bComm:=True, lComm:=5), "dd_riga"))
    Assert.Equal("2,1", Col(Lav("PADRE", bComm:=True), "dd_riga"))
  End Sub

  <Fact>
  Public Sub TrovaLavEx_Configurato()
    ' For the configured article only phase 10 of the KIT cycle is expected.
    Assert.Equal("10", Col(Lav("KIT0ABCDEFG", strGesvar:="K"), "dd_fase"))
    Dim dtt As DataTable = Nothing
    ' Unlike the Lav helper's call, this one passes an empty root, True in the first boolean
    ' position and an extra trailing True, and expects the same single phase.
    Assert.True(db.Menu.TrattaDb_TrovaLavEx(TestDb.Ditta, dtt, 3, "1", "KIT0ABCDEFG", "", "K", True, False, " ", dtOggi, 0, False, 0, False, 0, True))
    Assert.Equal("10", Col(dtt, "dd_fase"))
  End Sub

  <Fact>
  Public Sub TrattaDbDoc_TrovaFiglieLav()
    Dim dttMovdis As DataTable = Nothing, dttCicli As DataTable = Nothing
    ' Both tables come back ByRef from one call, and they are expected to match what
    ' Figli("PADRE") and Lav("PADRE") return.
    Assert.True(db.Menu.TrattaDbDoc_TrovaFiglieLav(TestDb.Ditta, "PADRE", "N", dtOggi, "", " ", False, False, 0, 0, "", 0, dttMovdis, dttCicli))
    Assert.Equal("RUOTA,VITE,BULLONE", Col(dttMovdis, "md_codfigli"))
    Assert.Equal("20,10", Col(dttCicli, "dd_fase"))
  End Sub

  <Fact>
  Public Sub TrattaDbDocFasi_TrovaFiglieLav()
    Dim dttMovdis As DataTable = Nothing, dttCicli As DataTable = Nothing
    ' Phase-20 variant: a blank make-buy is expected on the leading PADRE row and B on VITE, with
    ' only the phase-20 cycle row.
    Assert.True(db.Menu.TrattaDbDocFasi_TrovaFiglieLav(TestDb.Ditta, "PADRE", 20, "N", dtOggi, "", " ", False, False, 0, 0, "", 0, dttMovdis, dttCicli))
    Assert.Equal("PADRE,VITE", Col(dttMovdis, "md_codfigli"))
    Assert.Equal(" ,B", Col(dttMovdis, "MakeBuyFiglio"))
    Assert.Equal("20", Col(dttCicli, "dd_fase"))
  End Sub

  <Fact>
  Public Sub GetVarianteColorefiglio()
    db.Exec("INSERT INTO movdistc (codditt, mdc_coddb, mdc_riga, mdc_tccodvarp, mdc_tccodvarf) VALUES ('PROVA', 'PADRE', 2, 'ROSSO', 'NERO')")
    ' The DbDoc variant is given lower-case rosso and still finds NERO; the TrattaDb variant takes
    ' the row as a string.
    Assert.Equal("NERO", db.Menu.TrattaDbDoc_GetVarianteColorefiglio(TestDb.Ditta, "PADRE", 2, "rosso"))
    Assert.Equal("NERO", db.Menu.TrattaDb_GetVarianteColorefiglio(TestDb.Ditta, "PADRE", "2", "ROSSO"))
    ' An unmatched parent colour gives an empty string rather than Nothing.
    Assert.Equal("", db.Menu.TrattaDb_GetVarianteColorefiglio(TestDb.Ditta, "PADRE", "2", "BLU"))
  End Sub

  <Fact>
  Public Sub GetTagliafiglio()
    ' One size mapping for PADRE row 2, from parent index 3 to variant V1, size XL and index 4.
    db.Exec("INSERT INTO movdistt (codditt, mdt_coddb, mdt_riga, mdt_tcindtaglp, mdt_tccodvarf, mdt_tctagliaf, mdt_tcindtaglf) VALUES ('PROVA', 'PADRE', 2, 3, 'V1', 'XL', 4)")
    Assert.Equal("V1", db.Menu.TrattaDb_GetVarianteTagliafiglio(TestDb.Ditta, "PADRE", "2", 3))
    ' The outputs start at ? and -1 so the asserts prove that both are written.
    Dim strTaglia As String = "?", nInd As Integer = -1
    db.Menu.TrattaDb_GetTagliafiglio(TestDb.Ditta, "PADRE", "2", 3, strTaglia, nInd)
    Assert.Equal("XL", strTaglia)
    Assert.Equal(4, nInd)
    ' With an index that has no mapping, both outputs are reset to an empty string and 0.
    db.Menu.TrattaDb_GetTagliafiglio(TestDb.Ditta, "PADRE", "2", 1, strTaglia, nInd)
    Assert.Equal("", strTaglia)
    Assert.Equal(0, nInd)
  End Sub
End Class
