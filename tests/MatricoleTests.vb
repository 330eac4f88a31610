''' <summary>Serial-number reports: movements (RiempiTTStMatr) and balances (RiempiTTStMats).</summary>
Public Class MatricoleTests
  Implements IDisposable

  ''' <summary>
  ''' Each test gets its own TestDb, and M must come after db because field initialisers run in
  ''' declaration order and it reads db.Menu.
  ''' </summary>
  Private ReadOnly db As New TestDb
  Private ReadOnly M As CLDLBMENU = db.Menu
  ''' <summary>
  ''' This field receives the message of the last RiempiTTStMatr or RiempiTTStMats call; NoDati is
  ''' the text expected when no row qualifies.
  ''' </summary>
  Private strErr As String = ""
  Private Const NoDati As String = "Non esistono dati con queste caratteristiche."

  ''' <summary>
  ''' TV and RADIO keep serials and CAVO does not, so X1 must never reach either report; TV and CAVO
  ''' share group 1 and class A, while RADIO is in group 2 and class B.
  ''' </summary>
  Public Sub New()
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_gestmatr, ar_stasche, ar_gruppo, ar_codcla1) VALUES ('PROVA', 'TV', 'S', 'S', 1, 'A')," &
            " ('PROVA', 'RADIO', 'S', 'S', 2, 'B'), ('PROVA', 'CAVO', 'N', 'S', 1, 'A')")
    ' TV: 3 loaded at 100 in all, S1 unloaded; RADIO: R1 loaded (phase 1, warehouse 2); CAVO has no serials kept
    Mov("C", 1, "TV", 0, 1, "2024-01-10", 1, 100, 1, 3, 100, "S1", "S2", "S3")
    ' Document B 2 unloads S1 (carscar -1) on 10 February with causale 2 and account 200, at its
    ' own value of 150.
    Mov("B", 2, "TV", 0, 1, "2024-02-10", 2, 200, -1, 1, 150, "S1")
    Mov("C", 3, "RADIO", 1, 2, "2024-03-10", 1, 300, 1, 1, 40, "R1")
    ' CAVO's X1 passes every other default filter, so its absence from the results can only come
    ' from the ar_gestmatr check.
    Mov("C", 4, "CAVO", 0, 1, "2024-01-10", 1, 100, 1, 1, 5, "X1")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>
  ''' Writes one stock document: a testmag header with reference "Doc n", one movmag line (row 1)
  ''' with quantity and value, a keymag line with date, phase, warehouse, causale, account and
  ''' load/unload sign, and one movmatr row of quantity 1 per serial. strKey fills the first six key
  ''' columns of the three line tables, so they all join on company, kind, year 2024, empty series,
  ''' number and row 1.
  ''' </summary>
  Private Sub Mov(ByVal strTipork As String, ByVal lNumdoc As Integer, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByVal strData As String,
                  ByVal nCausale As Integer, ByVal lConto As Integer, ByVal nCarscar As Integer, ByVal dQuant As Integer, ByVal dValore As Integer, ByVal ParamArray matricole() As String)
    Dim strKey As String = String.Format("'PROVA', '{0}', 2024, '', {1}, 1", strTipork, lNumdoc)
    db.Exec(String.Format("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_riferim) VALUES ('PROVA', '{0}', 2024, '', {1}, 'Doc {1}');", strTipork, lNumdoc) &
            String.Format("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_valore) VALUES ({0}, '{1}', {2}, {3});", strKey, strCodart, dQuant, dValore) &
            String.Format("INSERT INTO keymag (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_codart, km_fase, km_magaz, km_aammgg, km_causale, km_conto, km_carscar) VALUES ({0}, '{1}', {2}, {3}, '{4}T00:00:00', {5}, {6}, {7});", strKey, strCodart, nFase, nMagaz, strData, nCausale, lConto, nCarscar) &
            String.Join(";", matricole.Select(Function(s) String.Format("INSERT INTO movmatr (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_matric, mma_quant) VALUES ({0}, '{1}', 1)", strKey, s))))
  End Sub

  ''' <summary>The shortest overload, with the full default ranges unless a test narrows them.</summary>
  Private Function Matr(Optional ByVal daMatr As String = "", Optional ByVal aMatr As String = "zzz", Optional ByVal datIni As String = "01/01/1900", Optional ByVal datFin As String = "31/12/2099",
                        Optional ByVal daMag As Integer = 0, Optional ByVal aMag As Integer = 9999, Optional ByVal daArt As String = Nothing, Optional ByVal aArt As String = Nothing,
                        Optional ByVal daFase As Integer = 0, Optional ByVal aFase As Integer = 9999, Optional ByVal daConto As Integer = 0, Optional ByVal aConto As Integer = 999999999,
                        Optional ByVal tipork As String = "", Optional ByVal causale As Integer = 0, Optional ByVal gruppo As Integer = 0, Optional ByVal quale As Integer = 0) As Boolean
    ' Passing Nothing for daArt or aArt selects the widest article range, from 50 spaces to 50
    ' z's; results always go to ttstmatr under instance 1.
    Return M.RiempiTTStMatr(TestDb.Ditta, "ttstmatr", 1, daMatr, aMatr, datIni, datFin, daMag, aMag, If(daArt, "".PadLeft(50)), If(aArt, "".PadLeft(50, "z"c)), daFase, aFase,
                            daConto, aConto, tipork, "", causale, gruppo, 0, 0, 999, "", quale, strErr, "")
  End Function

  Private Function Mats(Optional ByVal daConto As Integer = 0, Optional ByVal aConto As Integer = 999999999, Optional ByVal daMatr As String = "", Optional ByVal strQuery As String = "") As Boolean
    Return M.RiempiTTStMats(TestDb.Ditta, "ttstmats", 1, daMatr, "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                            daConto, aConto, "", "", 0, 0, 0, 0, 999, "", 0, strErr, strQuery)
  End Function

  Private Function Serie(ByVal strTabella As String) As String()
    ' The serials are sorted, so assertions compare contents, duplicates included, and not
    ' insertion order; rows of other instances are ignored.
    Return db.Rows("SELECT tt_matric FROM " & strTabella & " WHERE instid = 1 ORDER BY tt_matric").Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray
  End Function

  Private Function Riga(ByVal strSql As String) As DataRow
    Return db.Rows(strSql)(0)
  End Function

  ' ---- RiempiTTStMatr ----

  <Fact>
  Public Sub RiempiTTStMatr_MovimentiECarico()
    ' VECCHIA under instance 1 must be replaced by the fill, while ALTRA under instance 2 must
    ' survive it.
    db.Exec("INSERT INTO ttstmatr (codditt, instid, tt_matric) VALUES ('PROVA', 1, 'VECCHIA'), ('PROVA', 2, 'ALTRA')")
    Assert.True(Matr())
    ' S1 appears twice, once for each movement, and X1 is absent because CAVO keeps no serials.
    Assert.Equal({"R1", "S1", "S1", "S2", "S3"}, Serie("ttstmatr"))
    Dim r As DataRow = Riga("SELECT * FROM ttstmatr WHERE tt_matric = 'S1' AND tt_carscar = 1")
    Assert.Equal("Doc 1", r("tt_riferim"))
    ' A serial's unit price is the line value over its quantity: 100 / 3 = 33.3333.
    Assert.Equal(33.3333D, Math.Round(CDec(r("tt_prezzo")), 4))
    ' the load quantity and value of the serial, on its unload row too
    r = Riga("SELECT * FROM ttstmatr WHERE tt_matric = 'S1' AND tt_carscar = -1")
    Assert.Equal({1D, 33.3333D}, {CDec(r("tt_qtacar")), Math.Round(CDec(r("tt_valcar")), 4)})
    ' Only instance 1 is cleared, so instance 2 keeps its single row.
    Assert.Equal(1, db.Rows("SELECT * FROM ttstmatr WHERE instid = 2").Count)
  End Sub

  <Fact>
  Public Sub RiempiTTStMatr_SoloMatricoleInGiacenza()
    ' With quale 1 only serials still in stock are kept: S1 was loaded and then unloaded, so both
    ' its rows go, while R1, S2 and S3 remain.
    Assert.True(Matr(quale:=1))
    Assert.Equal({"R1", "S2", "S3"}, Serie("ttstmatr"))
  End Sub

  <Fact>
  Public Sub RiempiTTStMatr_ArticoliFasiEContiDelleOverloadBrevi()
    ' Each narrowed range isolates one movement: RADIO is the only article in the range, R1 the
    ' only serial in phases 1 to 5, and the S1 unload the only movement on account 200; return
    ' values are not asserted here.
    Matr(daArt:="RADIO", aArt:="RADIO")
    Assert.Equal({"R1"}, Serie("ttstmatr"))
    Matr(daFase:=1, aFase:=5)
    Assert.Equal({"R1"}, Serie("ttstmatr"))
    Matr(daConto:=200, aConto:=200)
    Assert.Equal({"S1"}, Serie("ttstmatr"))
  End Sub

  <Fact>
  Public Sub RiempiTTStMatr_Filtri()
    Matr(daMatr:="S2", aMatr:="S3")
    Assert.Equal({"S2", "S3"}, Serie("ttstmatr"))
    ' The range 1 February to 31 March keeps the S1 unload (10 Feb) and R1 (10 Mar) and drops the
    ' 10 January loads.
    Matr(datIni:="01/02/2024", datFin:="31/03/2024")
    Assert.Equal({"R1", "S1"}, Serie("ttstmatr"))
    Matr(daMag:=2, aMag:=2)
    Assert.Equal({"R1"}, Serie("ttstmatr"))
    ' Causale 2 and kind B both select the single unload document, and group 2 selects RADIO
    ' alone.
    Matr(causale:=2)
    Assert.Equal({"S1"}, Serie("ttstmatr"))
    Matr(tipork:="B")
    Assert.Equal({"S1"}, Serie("ttstmatr"))
    Matr(gruppo:=2)
    Assert.Equal({"R1"}, Serie("ttstmatr"))
  End Sub

  <Fact>
  Public Sub RiempiTTStMatr_ClassiEListe()
    ' Article list 1 names RADIO at phase 1 and TV at phase 5, though TV moved only at phase 0;
    ' account list 1 holds account 100, the account of TV's load.
    db.Exec("INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart, lsa_fase) VALUES ('PROVA', 1, 'RADIO', 1), ('PROVA', 1, 'TV', 5); INSERT INTO listsel (codditt, lse_codlsel, lse_conto) VALUES ('PROVA', 1, 100)")
    ' In this longer overload, the first extra argument B is expected to select RADIO, the only
    ' article of class B, so R1 alone is written.
    Assert.True(M.RiempiTTStMatr(TestDb.Ditta, "ttstmatr", 1, "", "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                                 0, 999999999, "", "", 0, 0, 0, 0, 999, "", 0, strErr, "", "B", "", "", "", ""))
    Assert.Equal({"R1"}, Serie("ttstmatr"))
    ' This call is expected to yield R1 alone, RADIO at phase 1 being the only article-and-phase
    ' pair of listsar list 1 that has movements.
    M.RiempiTTStMatr(TestDb.Ditta, "ttstmatr", 1, "", "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                     0, 999999999, "", "", 0, 0, 0, 0, 999, "", 0, strErr, "", "", "", "", "", "", "B", 1, "", 0)
    Assert.Equal({"R1"}, Serie("ttstmatr"))
    ' Only the load rows on account 100 remain, so S1 appears once here because its unload is on
    ' account 200.
    M.RiempiTTStMatr(TestDb.Ditta, "ttstmatr", 1, "", "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                     0, 999999999, "", "", 0, 0, 0, 0, 999, "", 0, strErr, "", "", "", "", "", "", "", 0, "B", 1)
    Assert.Equal({"S1", "S2", "S3"}, Serie("ttstmatr"))
  End Sub

  <Fact>
  Public Sub RiempiTTStMatr_NessunDato()
    ' No serial lies in Z1 to Z9, so the call returns False and sets strErr to the no-data text.
    Assert.False(Matr(daMatr:="Z1", aMatr:="Z9"))
    Assert.Equal(NoDati, strErr)
  End Sub

  ' ---- RiempiTTStMats ----

  <Fact>
  Public Sub RiempiTTStMats_SaldoPerMatricola()
    ' Balances net each serial: S1's load and unload cancel out, so only R1, S2 and S3 are
    ' written.
    Assert.True(Mats())
    Assert.Equal({"R1", "S2", "S3"}, Serie("ttstmats"))
    Dim r As DataRow = Riga("SELECT * FROM ttstmats WHERE tt_matric = 'S2'")
    ' S2 holds one piece, and both its load value and its current value are 100 / 3.
    Assert.Equal({1D, 1D, 33.3333D, 33.3333D}, {CDec(r("tt_quant")), CDec(r("tt_qtacar")), Math.Round(CDec(r("tt_valcar")), 4), Math.Round(CDec(r("tt_valore")), 4)})
    ' R1 keeps the article, phase, warehouse and value of its only movement.
    Assert.Equal({"RADIO", "1", "2", "40"}, Riga("SELECT tt_codart, tt_fase, tt_magaz, tt_valore FROM ttstmats WHERE tt_matric = 'R1'").ItemArray.Select(Function(o) CStr(o)))
  End Sub

  <Fact>
  Public Sub RiempiTTStMats_ContiDelleOverloadBrevi()
    ' an unload alone: negative balance, no load value
    Assert.True(Mats(daConto:=200, aConto:=200))
    Dim r As DataRow = Riga("SELECT * FROM ttstmats WHERE instid = 1")
    ' Limited to account 200, S1 has only its unload, giving quantity 1 × -1 = -1; with no load in
    ' range, its load quantity and value are 0.
    Assert.Equal({"S1", "-1", "0", "0"}, {r("tt_matric"), CStr(CDec(r("tt_quant"))), CStr(CDec(r("tt_qtacar"))), CStr(CDec(r("tt_valore")))})
  End Sub

  <Fact>
  Public Sub RiempiTTStMats_ClassiEListe()
    db.Exec("INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart, lsa_fase) VALUES ('PROVA', 1, 'RADIO', 1)")
    ' Class A holds TV and CAVO, but CAVO keeps no serials and TV's S1 nets to zero, which leaves
    ' S2 and S3.
    Assert.True(M.RiempiTTStMats(TestDb.Ditta, "ttstmats", 1, "", "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                                 0, 999999999, "", "", 0, 0, 0, 0, 999, "", 0, strErr, "", "A", "", "", "", ""))
    Assert.Equal({"S2", "S3"}, Serie("ttstmats"))
    ' The argument positions are the same as in the movement report, and here too only RADIO's R1
    ' remains.
    M.RiempiTTStMats(TestDb.Ditta, "ttstmats", 1, "", "zzz", "01/01/1900", "31/12/2099", 0, 9999, "".PadLeft(50), "".PadLeft(50, "z"c), 0, 9999,
                     0, 999999999, "", "", 0, 0, 0, 0, 999, "", 0, strErr, "", "", "", "", "", "", "B", 1, "", 0)
    Assert.Equal({"R1"}, Serie("ttstmats"))
  End Sub

  <Fact>
  Public Sub RiempiTTStMats_RicercaDelChiamante()
    ' the search stays within the other filters: X1 is of an article without serials kept
    Assert.True(Mats(strQuery:="artico.ar_gruppo = 2 OR movmatr.mma_matric = 'X1'"))
    ' Although the caller's text ORs in X1, X1 stays out, so the extra condition narrows the
    ' built-in filters and cannot widen them.
    Assert.Equal({"R1"}, Serie("ttstmats"))
    Mats(strQuery:="artico.ar_gruppo = 1")
    Assert.Equal({"S2", "S3"}, Serie("ttstmats"))
    ' Group 1 leaves TV's S2 and S3, since S1 nets to zero, and each is valued at 100 / 3.
    Assert.Equal(33.3333D, Math.Round(CDec(Riga("SELECT tt_valore FROM ttstmats WHERE tt_matric = 'S3'")(0)), 4))
  End Sub

  <Fact>
  Public Sub RiempiTTStMats_NessunDato()
    ' Only daMatr changes, so the range is T to zzz: R1, S1, S2 and S3 sort before T, and X1
    ' belongs to CAVO, leaving nothing.
    Assert.False(Mats(daMatr:="T"))
    Assert.Equal(NoDati, strErr)
  End Sub
End Class
