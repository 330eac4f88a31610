''' <summary>
''' xUnit tests for db.Menu's deletion of an accounting posting (CancellaRegistrazione), its
''' pre-deletion checks (the TestPreCancellaReg family) and several lookups used for bank transfers
''' and payment batches. xUnit builds a new instance for each test, so the constructor seeds the
''' shared configuration rows into a fresh TestDb, and Dispose releases that database afterwards.
''' Riga and Rata insert posting lines (prinot) and instalments (scaden) for company 'PROVA', with
''' integr 'N' and the fixed date. Each test seeds its rows, makes a single call, then reads the
''' table state back through Valore and Conta.
''' </summary>
Public Class ContabilitaTests
  Implements IDisposable

  ''' <summary>
  ''' Each test gets its own TestDb, so rows inserted by one test never reach another.
  ''' </summary>
  Private ReadOnly db As New TestDb
  ' Posting 5 of 15/03/2024 (pn_integr "N") is the one deleted; customer 11000001, unpaid-bills
  ' account 14050001 (through contropartita 10), bills-batch account 14050002.
  Private Const DATA As String = "15/03/2024"
  ''' <summary>
  ''' Holds the same day as DATA, written as a quoted SQL literal so it can be pasted into INSERT
  ''' statements. DATA is the form passed to the methods under test, and the two must be changed
  ''' together.
  ''' </summary>
  Private Const D As String = "'2024-03-15T00:00:00'"

  Public Sub New()
    db.Exec("INSERT INTO tabpecg (codditt, tb_codpecg, tb_contreff, tb_coneff, tb_conclabpd, tb_conclrb, tb_caupref) VALUES ('PROVA', 1, 10, 0, 0, 14050002, 40);" &
            "INSERT INTO tabcove (codditt, tb_codcove, tb_concova) VALUES ('PROVA', 10, 14050001);" &
            "INSERT INTO tabcauc (tb_codcauc, tb_tipmov) VALUES (1, 'F'); INSERT INTO tabcauc (tb_codcauc, tb_tipmov) VALUES (2, 'I'); INSERT INTO tabcauc (tb_codcauc, tb_tipmov) VALUES (40, 'R')")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>An instalment of partita 2024/A/lNumpar (integr "N") with the given columns.</summary>
  Private Sub Rata(ByVal lConto As Integer, ByVal lNumpar As Integer, ByVal nRata As Integer, ByVal strCols As String, ByVal strVals As String)
    ' The key is fixed to year 2024 and letter 'A'. strCols and strVals must list the same columns
    ' in the same order, and the values are raw SQL, so strings need quotes and dates need D.
    db.Exec("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata, " & strCols & ") " &
            "VALUES ('PROVA', " & lConto & ", 2024, 'A', " & lNumpar & ", 'N', " & nRata & ", " & strVals & ")")
  End Sub

  ''' <summary>A line of posting lNumreg of 15/03/2024 (integr "N").</summary>
  Private Sub Riga(ByVal lNumreg As Integer, ByVal strCols As String, ByVal strVals As String)
    ' Riga inserts no line-number column, so two calls with the same lNumreg add two lines to one
    ' posting, which later tests rely on.
    db.Exec("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_integr, " & strCols & ") VALUES ('PROVA', " & D & ", " & lNumreg & ", 'N', " & strVals & ")")
  End Sub

  Private Function Valore(ByVal strSql As String) As Object
    ' Returns the first column of the first row, so the query must yield at least one row.
    Return db.Rows(strSql)(0)(0)
  End Function

  Private Function Conta(ByVal strTabella As String, ByVal strWhere As String) As Integer
    ' Pass "1 = 1" to count a whole table. CInt evens out the integer type that COUNT returns.
    Return CInt(Valore("SELECT COUNT(*) FROM " & strTabella & " WHERE " & strWhere))
  End Function

  <Fact>
  Public Sub CancellaRegistrazione_TogliePartiteIvaNoteELegamiDocumento()
    ' This line of posting 5 has scadenz 'S', partita 2024/A/100 and causale 1, and it links
    ' document A 2024/A/7 with tipreg 'F'.
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale, pn_tmtipork, pn_tmanno, pn_tmserie, pn_tmnumdoc, pn_tmtipreg",
         "11000001, 'S', 2024, 'A', 100, 1, 'A', 2024, 'A', 7, 'F'")
    ' Posting 6 is the control: its line, moviva row and date are the same as posting 5's, so it
    ' shows that deletion matches on the number.
    Riga(6, "pn_conto", "11000001")
    ' The instalment was registered by posting 5, so it is expected to disappear entirely.
    Rata(11000001, 100, 1, "sc_causale, sc_flsaldato, sc_datreg, sc_numreg, sc_darave", "1, 'N', " & D & ", 5, 'D'")
    ' The document rows point back to posting 5 through tm_datregef and tm_numregef. There are two
    ' IVA liquidation periods, February and March, and only March contains 15/03.
    db.Exec("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_integr, mi_prodef) VALUES ('PROVA', " & D & ", 5, 'N', 'P'); INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_integr, mi_prodef) VALUES ('PROVA', " & D & ", 6, 'N', 'P');" &
            "INSERT INTO princomp (codditt, pnc_datreg, pnc_numreg) VALUES ('PROVA', " & D & ", 5); INSERT INTO pnnote (codditt, py_datreg, py_numreg) VALUES ('PROVA', " & D & ", 5);" &
            "INSERT INTO priana (codditt, pa_datreg, pa_numreg, pa_integr, pa_pmtaskid) VALUES ('PROVA', " & D & ", 5, 'N', 0);" &
            "INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_flcont, tm_datregef, tm_numregef, tm_datregin, tm_numrgin, tm_datregom, tm_numregom) VALUES ('PROVA', 'A', 2024, 'A', 7, 'S', " & D & ", 5, NULL, 0, NULL, 0);" &
            "INSERT INTO testpar (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_flcont, tm_datregef, tm_numregef, tm_datregin, tm_numrgin) VALUES ('PROVA', 'A', 2024, 'A', 7, 'S', " & D & ", 5, NULL, 0);" &
            "INSERT INTO liqiva (codditt, li_datini, li_datfin, li_flvalida) VALUES ('PROVA', '2024-02-01T00:00:00', '2024-02-29T00:00:00', 'S');" &
            "INSERT INTO liqiva (codditt, li_datini, li_datfin, li_flvalida) VALUES ('PROVA', '2024-03-01T00:00:00', '2024-03-31T00:00:00', 'S')")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N"))

    Assert.Equal(0, Conta("prinot", "pn_numreg = 5"))
    Assert.Equal(1, Conta("prinot", "pn_numreg = 6"))
    Assert.Equal(0, Conta("scaden", "1 = 1"))
    ' Only the moviva row of posting 6 may remain, so the single value read must be 6.
    Assert.Equal(6, CInt(Valore("SELECT mi_numreg FROM moviva")))
    Assert.Equal(0, Conta("princomp", "1 = 1") + Conta("pnnote", "1 = 1") + Conta("priana", "1 = 1"))
    For Each strTab As String In {"testmag", "testpar"}
      ' Unlinking a document means it is left uncontabilized, with a null registration date and a
      ' registration number of 0.
      Assert.Equal(1, Conta(strTab, "tm_flcont = 'N' AND tm_datregef IS NULL AND tm_numregef = 0"))
    Next
    ' The March liquidation contains the posting date and loses its validity. The February
    ' liquidation, which ends before that date, stays 'S'.
    Assert.Equal("N", Valore("SELECT li_flvalida FROM liqiva WHERE li_datini = '2024-03-01T00:00:00'"))
    Assert.Equal("S", Valore("SELECT li_flvalida FROM liqiva WHERE li_datini = '2024-02-01T00:00:00'"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_PrimoGiornoDelPeriodo_InvalidaLaSuaLiquidazioneIva()
    ' The posting falls on the first day of the March period, which checks that the start of the
    ' period counts as inside it.
    db.Exec("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_integr) VALUES ('PROVA', '2024-03-01T00:00:00', 1, 'N');" &
            "INSERT INTO liqiva (codditt, li_datini, li_datfin, li_flvalida) VALUES ('PROVA', '2024-03-01T00:00:00', '2024-03-31T00:00:00', 'S')")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, "01/03/2024", 1, "N"))

    Assert.Equal("N", Valore("SELECT li_flvalida FROM liqiva"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_RiapreLaRataSaldataERestituisceQuellaSaldataAltrove()
    ' causale 40 is the RESPINTE one: the instalments touched also leave their batch
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale", "11000001, 'S', 2024, 'A', 100, 40")
    ' Instalment 1 belongs to posting 2 but was settled by posting 5, and it sits in batch 2024/3.
    ' The assertions expect it reopened: flsaldato 'N', sc_dtsaldato null, and sc_rgsaldato,
    ' sc_fldis and sc_numdist reset.
    Rata(11000001, 100, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_rgsaldato, sc_fldis, sc_anndist, sc_numdist",
         "1, '2024-01-10T00:00:00', 2, 'S', " & D & ", 5, 'S', 2024, 3")
    ' Instalment 2 was registered by posting 5 but settled by posting 9 on 10/04. Instead of being
    ' deleted, it is expected to pass to posting 9 with that date and a negated amount, so 150
    ' becomes -150, and to be left unsettled.
    Rata(11000001, 100, 2, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_rgsaldato, sc_importo, sc_importoda, sc_impval, sc_impvalda",
         "1, " & D & ", 5, 'S', '2024-04-10T00:00:00', 9, 150, 150, 0, 0")

    ' The call passes the optional fifth argument as False.
    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N", False))

    Dim r1 As DataRow = db.Rows("SELECT * FROM scaden WHERE sc_numrata = 1")(0)
    Assert.Equal("N", r1("sc_flsaldato"))
    Assert.True(IsDBNull(r1("sc_dtsaldato")))
    ' The expectations are compared as Object arrays, so the numeric columns go through CInt to
    ' match boxed Integers.
    Assert.Equal({"N", 0, 0}, {r1("sc_fldis"), CInt(r1("sc_rgsaldato")), CInt(r1("sc_numdist"))})
    Dim r2 As DataRow = db.Rows("SELECT * FROM scaden WHERE sc_numrata = 2")(0)
    Assert.Equal(New Date(2024, 4, 10), r2("sc_datreg"))
    Assert.Equal({9, -150}, {CInt(r2("sc_numreg")), CInt(r2("sc_importo"))})
    Assert.Equal("N", r2("sc_flsaldato"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_TogliInsolutoEDistintaDaiContiDiTABPECG()
    ' an unpaid-bill reversal (causale 2, tipmov I) and a batch line on the bills-batch account
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale", "11000001, 'S', 2024, 'A', 100, 2")
    ' This second line of posting 5 is on 14050002, the tb_conclrb account, and carries partita
    ' 101.
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale", "14050002, 'S', 2024, 'A', 101, 1")
    ' This is the reversal instalment, causale 2 with movement type I. It refers to effect 2024/8,
    ' and through sc_numratarif 2 to instalment 2 of the same partita, which is marked unpaid.
    Rata(11000001, 100, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_anneff, sc_numeff, sc_numratarif", "2, " & D & ", 5, 'N', 2024, 8, 2")
    Rata(11000001, 100, 2, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_insolu", "1, '2024-01-10T00:00:00', 2, 'N', 'S'")
    ' This row sits on 14050001, reached through tb_contreff 10 and tabcove. It is linked to the
    ' same effect 2024/8 and contra account 11000001, and it is marked unpaid.
    Rata(14050001, 100, 1, "sc_causale, sc_controp, sc_anneff, sc_numeff, sc_insolu", "2, 11000001, 2024, 8, 'S'")
    Rata(14050002, 101, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_darave, sc_controp", "1, " & D & ", 5, 'N', 'A', 11000001")
    ' This customer instalment of partita 101 was put in a batch (sc_fldis 'S') and is expected to
    ' leave it once the batch line on 14050002 goes.
    Rata(11000001, 101, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_fldis", "1, '2024-01-10T00:00:00', 2, 'N', 'S'")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N"))

    Assert.Equal("N", Valore("SELECT sc_insolu FROM scaden WHERE sc_conto = 14050001"))
    Assert.Equal("N", Valore("SELECT sc_insolu FROM scaden WHERE sc_conto = 11000001 AND sc_numpar = 100 AND sc_numrata = 2"))
    Assert.Equal("N", Valore("SELECT sc_fldis FROM scaden WHERE sc_conto = 11000001 AND sc_numpar = 101"))
    ' Besides resetting the flags, every instalment registered by posting 5 must be gone.
    Assert.Equal(0, Conta("scaden", "sc_numreg = 5"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_CA2_TogliAncheLeRigheDelDocumentoT()
    Riga(5, "pn_conto", "11000001")
    ' Row 1 belongs to posting 5 and document T 2024/A/7. Row 2 belongs to another posting but has
    ' the same T document. Row 3 has the same numbers under type A. Only row 3 is expected to
    ' survive, and the pria2comp rows follow their pa2_progr.
    db.Exec("INSERT INTO priana2 (codditt, pa2_progr, pa2_datreg, pa2_numreg, pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_idwbs) VALUES ('PROVA', 1, " & D & ", 5, 'T', 2024, 'A', 7, 0);" &
            "INSERT INTO priana2 (codditt, pa2_progr, pa2_datreg, pa2_numreg, pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_idwbs) VALUES ('PROVA', 2, '2024-03-20T00:00:00', 6, 'T', 2024, 'A', 7, 0);" &
            "INSERT INTO priana2 (codditt, pa2_progr, pa2_datreg, pa2_numreg, pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_idwbs) VALUES ('PROVA', 3, '2024-03-20T00:00:00', 6, 'A', 2024, 'A', 7, 0);" &
            "INSERT INTO pria2comp (codditt, pac_progr) VALUES ('PROVA', 1); INSERT INTO pria2comp (codditt, pac_progr) VALUES ('PROVA', 2); INSERT INTO pria2comp (codditt, pac_progr) VALUES ('PROVA', 3)")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N"))

    Assert.Equal(3, CInt(Valore("SELECT pa2_progr FROM priana2")))
    Assert.Equal(3, CInt(Valore("SELECT pac_progr FROM pria2comp")))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_RiapreLaDichiarazioneDIntentoDelCliente()
    ' The posting line carries intent declaration 2024/3 for the customer.
    Riga(5, "pn_conto, pn_dianno, pn_dinumero", "11000001, 2024, 3")
    ' anagra marks the account as type 'C'. Two declarations share year and number and differ only
    ' in di_tipo, and only the 'C' one is expected to reopen.
    db.Exec("INSERT INTO anagra (codditt, an_conto, an_tipo) VALUES ('PROVA', 11000001, 'C');" &
            "INSERT INTO dicint (codditt, di_tipo, di_anno, di_numero, di_flchiusa) VALUES ('PROVA', 'C', 2024, 3, 'S'); INSERT INTO dicint (codditt, di_tipo, di_anno, di_numero, di_flchiusa) VALUES ('PROVA', 'F', 2024, 3, 'S')")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N", True))

    Assert.Equal("N", Valore("SELECT di_flchiusa FROM dicint WHERE di_tipo = 'C'"))
    Assert.Equal("S", Valore("SELECT di_flchiusa FROM dicint WHERE di_tipo = 'F'"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_ChiusuraSenzaDocumento_TrovaIlDocumentoDallaRegistrazione()
    ' The line names no real document (type 'C', year 0, blank series, number 0). The document
    ' must instead be found through testmag's link to posting 5: document 9 is unlinked, while
    ' document 10, linked to posting 4 on the same day, stays contabilized.
    Riga(5, "pn_conto, pn_tmtipork, pn_tmanno, pn_tmserie, pn_tmnumdoc, pn_tmtipreg", "11000001, 'C', 0, ' ', 0, 'F'")
    db.Exec("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_flcont, tm_datregef, tm_numregef, tm_datregin, tm_numrgin, tm_datregom, tm_numregom) VALUES ('PROVA', 'A', 2024, 'A', 9, 'S', " & D & ", 5, NULL, 0, NULL, 0);" &
            "INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_flcont, tm_datregef, tm_numregef, tm_datregin, tm_numrgin, tm_datregom, tm_numregom) VALUES ('PROVA', 'A', 2024, 'A', 10, 'S', " & D & ", 4, NULL, 0, NULL, 0)")

    Assert.True(db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N"))

    Assert.Equal(9, CInt(Valore("SELECT tm_numdoc FROM testmag WHERE tm_flcont = 'N' AND tm_numregef = 0")))
    Assert.Equal(1, Conta("testmag", "tm_flcont = 'S'"))
  End Sub

  <Fact>
  Public Sub CancellaRegistrazione_UnErroreAnnullaTutto()
    ' the second line's instalment has a causale missing from TABCAUC
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale", "11000001, 'S', 2024, 'A', 100, 1")
    ' Two lines of posting 5 on partite 100 and 101 are processed in turn, and the second one
    ' fails.
    Riga(5, "pn_conto, pn_scadenz, pn_annpar, pn_alfpar, pn_numpar, pn_causale", "11000001, 'S', 2024, 'A', 101, 1")
    ' Once posting 5 is deleted, this instalment, settled by it, would be reopened. The test
    ' checks that this change is rolled back.
    Rata(11000001, 100, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_rgsaldato", "1, '2024-01-10T00:00:00', 2, 'S', " & D & ", 5")
    ' Causale 99 has no tabcauc row, and this makes the deletion throw.
    Rata(11000001, 101, 1, "sc_causale, sc_datreg, sc_numreg, sc_flsaldato", "99, " & D & ", 5, 'N'")
    db.Exec("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_integr, mi_prodef) VALUES ('PROVA', " & D & ", 5, 'N', 'P')")

    Assert.Throws(Of NTSException)(Sub() db.Menu.CancellaRegistrazione(TestDb.Ditta, DATA, 5, "N"))

    ' After the exception, every change is expected to be rolled back: the instalment stays
    ' settled, and both lines and the moviva row remain.
    Assert.Equal("S", Valore("SELECT sc_flsaldato FROM scaden WHERE sc_numpar = 100"))
    Assert.Equal(2, Conta("prinot", "pn_numreg = 5"))
    Assert.Equal(1, Conta("moviva", "mi_numreg = 5"))
  End Sub

  <Fact>
  Public Sub TestPreCancellaReg_VeroConLeRigheCheBloccano()
    ' pn_fllg 'S' is meant to trip TestPreCancellaRegInLG. Each of the following inserts targets
    ' one of the other checks.
    Riga(5, "pn_fllg", "'S'")
    ' mi_prodef is 'D' here, unlike the 'P' used in the deletion tests. pa_pmtaskid is non-zero,
    ' and tb_dtulaca (31/03) falls after the posting date.
    db.Exec("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_integr, mi_prodef) VALUES ('PROVA', " & D & ", 5, 'N', 'D');" &
            "INSERT INTO ritenut (codditt, rt_datreg, rt_numreg) VALUES ('PROVA', " & D & ", 5); INSERT INTO pagcomp (codditt, rtp_datreg, rtp_numreg) VALUES ('PROVA', " & D & ", 5);" &
            "INSERT INTO movcesp (codditt, me_datregpn, me_numregpn) VALUES ('PROVA', " & D & ", 5); INSERT INTO prfatt (codditt, rx_datreg, rx_numreg) VALUES ('PROVA', " & D & ", 5);" &
            "INSERT INTO princpag (codditt, rxp_datreg, rxp_numreg) VALUES ('PROVA', " & D & ", 5); INSERT INTO movusat (codditt, mu_datregr, mu_numregr) VALUES ('PROVA', " & D & ", 5);" &
            "INSERT INTO priana (codditt, pa_datreg, pa_numreg, pa_integr, pa_pmtaskid) VALUES ('PROVA', " & D & ", 5, 'N', 12);" &
            "INSERT INTO priana2 (codditt, pa2_progr, pa2_datreg, pa2_numreg) VALUES ('PROVA', 1, " & D & ", 5);" &
            "INSERT INTO tabanaz (codditt, tb_dtulaca) VALUES ('PROVA', '2024-03-31T00:00:00')")
    ' sc_codincdiff 1 on an unsettled instalment is what the scaden checks are expected to catch.
    Rata(11000001, 100, 1, "sc_datreg, sc_numreg, sc_flsaldato, sc_codincdiff", D & ", 5, 'N', 1")
    Dim m As CLDLBMENU = db.Menu, p As String = TestDb.Ditta

    ' posting 5 is blocked by every check, posting 6 (no rows) by none
    For Each n As Integer In {5, 6}
      Dim dtt As New DataTable
      ' The list holds thirteen results: twelve checks, with TestPreCancellaRegInScaden called
      ' twice, once without and once with a table to fill.
      Dim bRes() As Boolean = {m.TestPreCancellaRegInLG(p, DATA, n, "N"), m.TestPreCancellaRegInRI(p, DATA, n, "N"),
        m.TestPreCancellaRegInRitenut(p, DATA, n), m.TestPreCancellaRegInPagcomp(p, DATA, n), m.TestPreCancellaRegInMovcesp(p, DATA, n),
        m.TestPreCancellaRegInPrfatt(p, DATA, n), m.TestPreCancellaRegInPrincpag(p, DATA, n), m.TestPreCancellaRegInMovusat(p, DATA, n),
        m.TestPreCancellaRegInTasks(p, DATA, n), m.TestPreCancellaRegInPriana2(p, DATA, n), m.TestPreCancellaRegInAbpd(p, DATA, n),
        m.TestPreCancellaRegInScaden(p, DATA, n), m.TestPreCancellaRegInScaden(p, DATA, n, dtt)}
      ' For posting 5 every check must return True, and for posting 6 every check must return
      ' False.
      Assert.Equal(Enumerable.Repeat(n = 5, bRes.Length), bRes)
      ' The table overload lists the blocking instalments: the single one of posting 5, and none
      ' for posting 6. dtt is created new on each pass.
      Assert.Equal(If(n = 5, 1, 0), dtt.Rows.Count)
    Next
  End Sub

  <Fact>
  Public Sub TestPreCancellaReg_TaskWbsChiusuraAnaliticaERateBloccanti()
    ' This priana2 row has a non-zero pa2_idwbs. It is expected to block through the Tasks check
    ' and not through the Priana2 check. tb_dtulaca 14/03 falls before the posting date, so unlike
    ' the previous test the Abpd check must return False.
    db.Exec("INSERT INTO priana2 (codditt, pa2_progr, pa2_datreg, pa2_numreg, pa2_idwbs) VALUES ('PROVA', 1, " & D & ", 5, 4);" &
            "INSERT INTO tabanaz (codditt, tb_dtulaca) VALUES ('PROVA', '2024-03-14T00:00:00')")
    ' settled on/after its date; still to be put in a batch; settled and with a deferred collection
    Rata(11000001, 100, 1, "sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_codincdiff", D & ", 5, 'S', '2024-04-01T00:00:00', 0")
    Rata(11000001, 100, 2, "sc_datreg, sc_numreg, sc_flsaldato, sc_fldis, sc_numdist, sc_darave, sc_tippaga, sc_codincdiff", D & ", 5, 'N', 'S', 0, 'D', 2, 0")
    ' This instalment differs from instalment 3's predecessor, instalment 2, only in sc_tippaga 3,
    ' and it is expected not to block.
    Rata(11000001, 100, 3, "sc_datreg, sc_numreg, sc_flsaldato, sc_fldis, sc_numdist, sc_darave, sc_tippaga, sc_codincdiff", D & ", 5, 'N', 'S', 0, 'D', 3, 0")
    ' Settled on 01/03, before the posting date, it still blocks because sc_codincdiff is 1.
    Rata(11000001, 100, 4, "sc_datreg, sc_numreg, sc_flsaldato, sc_dtsaldato, sc_codincdiff", D & ", 5, 'S', '2024-03-01T00:00:00', 1")
    Dim dtt As New DataTable

    Assert.True(db.Menu.TestPreCancellaRegInTasks(TestDb.Ditta, DATA, 5))
    Assert.False(db.Menu.TestPreCancellaRegInPriana2(TestDb.Ditta, DATA, 5))
    Assert.False(db.Menu.TestPreCancellaRegInAbpd(TestDb.Ditta, DATA, 5))
    Assert.True(db.Menu.TestPreCancellaRegInScaden(TestDb.Ditta, DATA, 5, dtt))
    ' Sorting by sc_numrata makes the comparison independent of the order in which the method
    ' returns rows.
    Assert.Equal({1, 2, 4}, dtt.Select("", "sc_numrata").Select(Function(r) CInt(r("sc_numrata"))).ToArray)
  End Sub

  <Fact>
  Public Sub GetBancaFromConto_GetCondban_DellaDitta()
    ' Account 18000001 belongs to bank 1 for 'ALTRA' and to bank 2 for 'PROVA'. The 'ALTRA'
    ' condban row with the same bank and causale must also be ignored, as must causale 6.
    db.Exec("INSERT INTO tabbanc (codditt, tb_codbanc, tb_conbanc) VALUES ('ALTRA', 1, 18000001); INSERT INTO tabbanc (codditt, tb_codbanc, tb_conbanc) VALUES ('PROVA', 2, 18000001);" &
            "INSERT INTO condban (codditt, cb_codbanc, cb_causale, cb_avaind, cb_ggvalu, cb_valfiss) VALUES ('ALTRA', 2, 5, 'I', 9, 'N'); INSERT INTO condban (codditt, cb_codbanc, cb_causale, cb_avaind, cb_ggvalu, cb_valfiss) VALUES ('PROVA', 2, 5, 'A', 3, 'S');" &
            "INSERT INTO condban (codditt, cb_codbanc, cb_causale, cb_avaind, cb_ggvalu, cb_valfiss) VALUES ('PROVA', 2, 6, 'A', 1, 'N')")
    ' nBanca starts at 77, so the second call shows that the out value is overwritten with 0 for
    ' an account with no bank, even though the call still returns True.
    Dim nBanca As Integer = 77, dtt As New DataTable

    Assert.True(db.Menu.GetBancaFromConto(TestDb.Ditta, 18000001, nBanca))
    Assert.Equal(2, nBanca)
    Assert.True(db.Menu.GetBancaFromConto(TestDb.Ditta, 18000009, nBanca))
    Assert.Equal(0, nBanca)
    Assert.True(db.Menu.GetCondban(TestDb.Ditta, 2, 5, dtt))
    Assert.Equal(1, dtt.Rows.Count)
    ' cb_ggvalu goes through ToString so the check does not depend on the column's numeric type.
    Assert.Equal({"A", "3", "S"}, {dtt.Rows(0)("cb_avaind"), dtt.Rows(0)("cb_ggvalu").ToString, dtt.Rows(0)("cb_valfiss")})
  End Sub

  <Fact>
  Public Sub GenMavGetMovmag_RigheDelDocumentoDellaDitta()
    db.Exec("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_descr, mm_ump, mm_quant, mm_valore) VALUES ('ALTRA', 'A', 2024, 'A', 7, 1, 'ALTRUI', 'PZ', 1, 10);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_descr, mm_ump, mm_quant, mm_valore) VALUES ('PROVA', 'A', 2024, 'A', 7, 2, 'SECONDA', 'PZ', 2, 20);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_descr, mm_ump, mm_quant, mm_valore) VALUES ('PROVA', 'A', 2024, 'A', 7, 1, 'PRIMA', 'KG', 1.5, 15);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_descr, mm_ump, mm_quant, mm_valore) VALUES ('PROVA', 'B', 2024, 'A', 7, 1, 'BOLLA', 'PZ', 1, 10)")
    Dim dtt As DataTable = Nothing

    ' No document type is passed, yet the 'B' row is expected to be left out together with the
    ' 'ALTRA' row.
    Assert.True(db.Menu.GenMavGetMovmag(TestDb.Ditta, 2024, "A", 7, dtt))

    ' The rows come back in mm_riga order, not in insertion order.
    Assert.Equal({"PRIMA", "SECONDA"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("mm_descr"))).ToArray)
    ' A fractional quantity must survive as 1.5.
    Assert.Equal(1.5D, CDec(dtt.Rows(0)("mm_quant")))
  End Sub

  <Fact>
  Public Sub GenAbiBIC_DaAbicabAltrimentiDaAbi()
    db.Exec("INSERT INTO abicab (abcabi, abccab, AbcSwift) VALUES (3069, 1600, 'BCITITMMXXX'); INSERT INTO abi (AbiAbi, AbiCodalf) VALUES (3069, 'BCITITMM');" &
            "INSERT INTO abi (AbiAbi, AbiCodalf) VALUES (5034, 'BAPPIT22')")

    ' The code comes from abicab when an ABI and CAB row exists, from abi's AbiCodalf when only
    ' the ABI matches, and is an empty string when neither matches.
    Assert.Equal("BCITITMMXXX", db.Menu.GenAbiBIC(3069, 1600))
    Assert.Equal("BAPPIT22", db.Menu.GenAbiBIC(5034, 1600))
    Assert.Equal("", db.Menu.GenAbiBIC(1234, 1))
  End Sub

  <Fact>
  Public Sub GenAnagraCod770BonifEst_CodiceDelloStatoDelConto()
    db.Exec("INSERT INTO tabstat (tb_codstat, tb_cod770) VALUES ('D', 94); INSERT INTO tabstat (tb_codstat, tb_cod770) VALUES ('I', 0);" &
            "INSERT INTO anagra (codditt, an_conto, an_stato) VALUES ('PROVA', 20000001, 'D');" &
            "INSERT INTO anagra (codditt, an_conto, an_stato) VALUES ('ALTRA', 20000002, 'D');" &
            "INSERT INTO anagra (codditt, an_conto, an_stato) VALUES ('PROVA', 20000003, 'I')")

    ' 20000002 belongs to 'ALTRA' and yields 0. 20000003 has a state whose tb_cod770 is 0, so that
    ' case gives the same result.
    Assert.Equal(94, db.Menu.GenAnagraCod770BonifEst(TestDb.Ditta, 20000001))
    Assert.Equal(0, db.Menu.GenAnagraCod770BonifEst(TestDb.Ditta, 20000002))
    Assert.Equal(0, db.Menu.GenAnagraCod770BonifEst(TestDb.Ditta, 20000003))
  End Sub

  ''' <summary>Batch 2024/4 of transfers (tippaga 1): two instalments of one account on one due date
  ''' and bank, one on a later date, and one of another batch.</summary>
  Private Sub Distinta()
    ' strBanca begins and ends with ", " so it can splice the nine bank values between sc_datsca
    ' and the two amounts. This keeps the sixteen values aligned with strCols.
    Dim strCols As String = "sc_fldis, sc_tippaga, sc_anndist, sc_numdist, sc_datsca, sc_abi, sc_cab, sc_banc1, sc_banc2, sc_numcc, sc_cin, sc_prefiban, sc_swift, sc_coddest, sc_importoda, sc_impvalda"
    Dim strBanca As String = ", 3069, 1600, 'BANCA', 'FILIALE', '0001', 'X', 'IT60', 'BCITITMM', 0, "
    ' Instalments 1 and 2 (100 + 50) share the due date 31/05. Instalment 3 (30) falls on 30/06,
    ' and instalment 4 belongs to batch 2024/5.
    Rata(20000001, 100, 1, strCols, "'S', 1, 2024, 4, '2024-05-31T00:00:00'" & strBanca & "100, 0")
    Rata(20000001, 100, 2, strCols, "'S', 1, 2024, 4, '2024-05-31T00:00:00'" & strBanca & "50, 0")
    Rata(20000001, 100, 3, strCols, "'S', 1, 2024, 4, '2024-06-30T00:00:00'" & strBanca & "30, 0")
    Rata(20000001, 100, 4, strCols, "'S', 1, 2024, 5, '2024-05-31T00:00:00'" & strBanca & "70, 0")
  End Sub

  <Fact>
  Public Sub GetDataScadenDistinta_RaggruppateONo()
    Distinta()
    Dim dtt As DataTable = Nothing

    ' With grouping, the instalments sharing date and bank collapse: nrec 2 with 100 + 50 = 150,
    ' then 30 alone. Instalment 4 is excluded because its batch differs.
    Assert.True(db.Menu.GetDataScadenDistinta(TestDb.Ditta, "1", 2024, 4, "N", True, dtt))
    Assert.Equal({"2:150", "1:30"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("nrec")) & ":" & CInt(r("sc_importoda"))).ToArray)
    ' The same dtt is passed again and receives the ungrouped result, one row per instalment of
    ' batch 2024/4, each with nrec 1.
    Assert.True(db.Menu.GetDataScadenDistinta(TestDb.Ditta, "1", 2024, 4, "N", False, dtt))
    Assert.Equal(3, dtt.Rows.Count)
    Assert.Equal(1, CInt(dtt.Rows(2)("nrec")))
  End Sub

  <Fact>
  Public Sub GetAbiBonifSepaRiferim_RateConGliStessiDatiBancari()
    Distinta()
    Dim dttDist As DataTable = Nothing, dtt As DataTable = Nothing
    db.Menu.GetDataScadenDistinta(TestDb.Ditta, "1", 2024, 4, "N", False, dttDist)
    Dim dtr As DataRow = dttDist.Rows(0)

    ' Of batch 2024/4, the instalments due 31/05 count 2 and all of them count 3, which matches
    ' the two results. Instalment 4, of batch 2024/5, is in neither count.
    Assert.True(db.Menu.GetAbiBonifSepaRiferim(TestDb.Ditta, True, 2024, 4, "N", dtr, dtt))
    Assert.Equal(2, dtt.Rows.Count)
    Assert.True(db.Menu.GetAbiBonifSepaRiferim(TestDb.Ditta, False, 2024, 4, "N", dtr, dtt))
    Assert.Equal(3, dtt.Rows.Count)
  End Sub

  <Fact>
  Public Sub LeggiCodpagaCltipb_CodicePagamentoDelContoPerTipoDocumento()
    db.Exec("INSERT INTO clitipb (codditt, ctp_conto, ctp_codtpbf, ctp_codpaga) VALUES ('PROVA', 11000001, 2, 31); INSERT INTO clitipb (codditt, ctp_conto, ctp_codtpbf, ctp_codpaga) VALUES ('PROVA', 11000001, 3, 32)")

    ' The code depends on both the account and ctp_codtpbf. A document type with no clitipb row
    ' gives 0.
    Assert.Equal(31, db.Menu.LeggiCodpagaCltipb(TestDb.Ditta, 11000001, 2))
    Assert.Equal(0, db.Menu.LeggiCodpagaCltipb(TestDb.Ditta, 11000001, 4))
  End Sub
End Class
