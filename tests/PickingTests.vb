''' <summary>Picking lists from delivery notes, field lists, work calendars and start-up configuration.</summary>
Public Class PickingTests
  Implements IDisposable

  ''' <summary>
  ''' A new TestDb is built for each test and disposed after it; M reads db.Menu, so it must stay
  ''' declared after db.
  ''' </summary>
  Private ReadOnly db As New TestDb
  Private ReadOnly M As CLDLBMENU = db.Menu

  Public Sub New()
    ' Delivery note B/2024/A/10 with carrier 5: line 1 a serial-numbered screw, line 2 a nut.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_gestmatr, ar_ultfase) VALUES ('PROVA', 'VITE', 'PZ', 'S', 0), ('PROVA', 'DADO', 'PZ', 'N', 2);" &
            "INSERT INTO tabvett (codditt, tb_codvett, tb_desvett) VALUES ('PROVA', 5, 'Corriere Rossi');" &
            "INSERT INTO testprb (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_vettor) VALUES ('PROVA', 'B', 2024, 'A', 10, 5), ('PROVA', 'B', 2024, 'A', 11, 9);" &
            "INSERT INTO movprb (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart) VALUES ('PROVA', 'B', 2024, 'A', 10, 2, 'DADO'), ('PROVA', 'B', 2024, 'A', 10, 1, 'VITE');" &
            "INSERT INTO barcode (codditt, bc_code, bc_codart, bc_fase, bc_unmis, bc_quant, bc_datins) VALUES ('PROVA', '800111', 'VITE', 0, 'PZ', 1, '2024-01-01T00:00:00'), ('PROVA', '800222', 'VITE', 0, 'CF', 12, '2024-02-01T00:00:00');" &
            "INSERT INTO movmatr (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_matric, mma_quant) VALUES ('PROVA', 'B', 2024, 'A', 10, 1, 'M001', 1), ('PROVA', 'B', 2024, 'A', 10, 1, 'M002', 1), ('PROVA', 'B', 2024, 'A', 10, 2, 'M003', 1)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ' ---- picking from a delivery note ----

  <Fact>
  Public Sub LeggiNota_ConVettore()
    Dim dtt As DataTable = Nothing
    ' The note header comes back joined to its carrier's description.
    Assert.True(M.CreaPickingLeggiNota(TestDb.Ditta, "B", 2024, "A", 10, dtt))
    Assert.Equal("Corriere Rossi", dtt.Rows(0)("tb_desvett"))
    ' a carrier missing from tabvett keeps the note
    M.CreaPickingLeggiNota(TestDb.Ditta, "B", 2024, "A", 11, dtt)
    ' Note 11's carrier 9 has no tabvett row, yet the note is still returned, with a null
    ' description.
    Assert.True(IsDBNull(dtt.Rows(0)("tb_desvett")))
  End Sub

  <Fact>
  Public Sub LeggiRigheNota_FlagArticolo()
    Dim dtt As DataTable = Nothing
    Assert.True(M.CreaPickingLeggiRigheNota(TestDb.Ditta, "B", 2024, "A", 10, dtt))
    Assert.Equal({"VITE", "DADO"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("mm_codart"))))
    Assert.Equal("S", dtt.Rows(0)("ar_gestmatr"))
    Assert.Equal(1L, dtt.Rows(0)("mm_riga"))
  End Sub

  <Fact>
  Public Sub GetFirstBarcode_UltimoInserito()
    Dim dtt As DataTable = Nothing
    ' With no unit given, the most recently inserted barcode wins (800222, 1 February); with PZ
    ' only 800111 qualifies.
    Assert.True(M.CreaPickingGetFirstBarcode(TestDb.Ditta, "VITE", "", dtt))
    Assert.Equal("800222", dtt.Rows(0)("bc_code"))
    M.CreaPickingGetFirstBarcode(TestDb.Ditta, "VITE", "PZ", dtt)
    Assert.Equal("800111", dtt.Rows(0)("bc_code"))
  End Sub

  <Fact>
  Public Sub GetAllBarcode_BarcodeECodiciArticolo()
    Dim dtt As DataTable = Nothing
    db.Exec("UPDATE testprb SET tm_idpick = 7 WHERE tm_numdoc = 10")
    ' Pick 7 now covers note 10, whose articles are VITE and DADO.
    Assert.True(M.CreaPickingGetAllBarcode(TestDb.Ditta, 7, dtt))
    Dim codes = dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("bc_code"))).OrderBy(Function(s) s).ToArray
    ' Besides the real barcodes, the result has one entry per article whose code is the article
    ' code; sorting first makes the check independent of row order.
    Assert.Equal({"800111", "800222", "DADO", "VITE"}, codes)
    ' DADO's entry reports phase 2, matching its ar_ultfase.
    Assert.Equal(2L, dtt.Select("bc_code = 'DADO'")(0)("bc_fase"))
  End Sub

  <Fact>
  Public Sub GetMatricole_SoloDellaRiga()
    Dim dtt As DataTable = Nothing
    Assert.True(M.CreaPickingGetMatricole(TestDb.Ditta, "B", 2024, "A", 10, 1, dtt))
    Assert.Equal(2, dtt.Rows.Count)
  End Sub

  <Fact>
  Public Sub AggIdpickNota_SegnaLaNota()
    ' Only note 10 is marked, getting pick 7 and vistato T, while note 11's tm_idpick stays null.
    Assert.True(M.CreaPickingAggIdpickNota(TestDb.Ditta, "B", 2024, "A", 10, 7))
    Dim r As DataRow = db.Rows("SELECT tm_idpick, tm_vistato FROM testprb WHERE tm_numdoc = 10")(0)
    Assert.Equal(7L, r("tm_idpick"))
    Assert.Equal("T", r("tm_vistato"))
    Assert.True(IsDBNull(db.Rows("SELECT tm_idpick FROM testprb WHERE tm_numdoc = 11")(0)(0)))
  End Sub

  <Fact>
  Public Sub ControllaEsiste_TestataPresenteOAssente()
    Dim dtt As DataTable = Nothing
    db.Exec("INSERT INTO testpic (codditt, tp_idpick, tp_rigapick) VALUES ('PROVA', 7, 1)")
    ' An unknown pick gives an empty table rather than Nothing, since Rows.Count is read on it
    ' afterwards.
    Assert.True(M.CreaPickingControllaEsiste(TestDb.Ditta, 7, dtt))
    Assert.Equal(1, dtt.Rows.Count)
    M.CreaPickingControllaEsiste(TestDb.Ditta, 8, dtt)
    Assert.Equal(0, dtt.Rows.Count)
  End Sub

  <Fact>
  Public Sub CancellaVecchio_TestataERighe()
    db.Exec("INSERT INTO tabpick (codditt, tb_codpick) VALUES ('PROVA', 7);" &
            "INSERT INTO testpic (codditt, tp_idpick, tp_rigapick) VALUES ('PROVA', 7, 1), ('PROVA', 8, 1);" &
            "INSERT INTO movpic (codditt, mp_idpick, mp_rigapick, mp_riga) VALUES ('PROVA', 7, 1, 1), ('PROVA', 8, 1, 1)")
    ' The headers and lines of pick 7 are deleted and those of pick 8 stay, while the tabpick row
    ' of pick 7 is kept.
    Assert.True(M.CreaPickingCancellaVecchio(TestDb.Ditta, 7))
    Assert.Equal(8L, db.Rows("SELECT tp_idpick FROM testpic")(0)(0))
    Assert.Equal(8L, db.Rows("SELECT mp_idpick FROM movpic")(0)(0))
    Assert.Equal(1, db.Rows("SELECT * FROM tabpick").Count)
  End Sub

  ''' <summary>
  ''' Builds input for CreaPickingSalvaDati. Asking for pick 0, which has no header, yields an empty
  ''' table with testpic's columns, and WHERE 1 = 0 does the same for movpic. Rows.Add fills columns
  ''' by position, so the values follow each table's column order; tp_rigapick and mp_rigapick are 0
  ''' here and are expected to be set by the save.
  ''' </summary>
  Private Function NuovoPicking(ByRef dttMov As DataTable) As DataTable
    Dim dttTest As DataTable = Nothing
    M.CreaPickingControllaEsiste(TestDb.Ditta, 0, dttTest)
    ' The note contains an apostrophe, which the save is expected to store unchanged.
    dttTest.Rows.Add("PROVA", 7, 0, "N", New Date(2024, 3, 1, 10, 30, 0), "l'ok")
    dttMov = M.OpenRecordset("SELECT * FROM movpic WHERE 1 = 0")
    dttMov.Rows.Add("PROVA", 7, 0, 1, "VITE", 2.5D)
    dttMov.Rows.Add("PROVA", 7, 0, 2, "DADO", 1D)
    Return dttTest
  End Function

  <Fact>
  Public Sub SalvaDati_TabpickTestataERighe()
    Dim dttMov As DataTable = Nothing
    ' For a new pick, the save creates tabpick 7 with a single-space description, chiuso G and the
    ' given operator, numbers the header 1 and gives both lines that header number.
    Assert.True(M.CreaPickingSalvaDati(TestDb.Ditta, 7, "MARIO", NuovoPicking(dttMov), dttMov))
    Dim t As DataRow = db.Rows("SELECT * FROM tabpick")(0)
    Assert.Equal({"7", " ", "G", "MARIO"}, {CStr(t("tb_codpick")), t("tb_despick"), t("tb_chiuso"), t("tb_opnomest")})
    Dim r As DataRow = db.Rows("SELECT * FROM testpic")(0)
    Assert.Equal(1L, r("tp_rigapick"))
    Assert.Equal(New Date(2024, 3, 1, 10, 30, 0), r("tp_datpick"))
    Assert.Equal("l'ok", r("tp_note"))
    Dim l As DataRowCollection = db.Rows("SELECT * FROM movpic ORDER BY mp_riga")
    Assert.Equal(2, l.Count)
    Assert.Equal(2.5D, l(0)("mp_quant"))
    Assert.Equal(1L, l(1)("mp_rigapick"))
  End Sub

  <Fact>
  Public Sub SalvaDati_RigaSuccessivaSenzaNuovoTabpick()
    Dim dttMov As DataTable = Nothing
    ' Pick 7 already has a tabpick row by LUIGI and a header numbered 1.
    db.Exec("INSERT INTO tabpick (codditt, tb_codpick, tb_opnomest) VALUES ('PROVA', 7, 'LUIGI');" &
            "INSERT INTO testpic (codditt, tp_idpick, tp_rigapick) VALUES ('PROVA', 7, 1)")
    Assert.True(M.CreaPickingSalvaDati(TestDb.Ditta, 7, "MARIO", NuovoPicking(dttMov), dttMov))
    ' The new header takes MAX + 1 = 2 and both lines follow it, while the existing tabpick row,
    ' operator included, is left as it was.
    Assert.Equal(2L, db.Rows("SELECT MAX(tp_rigapick) FROM testpic")(0)(0))
    Assert.Equal(2, db.Rows("SELECT * FROM movpic WHERE mp_rigapick = 2").Count)
    Assert.Equal("LUIGI", db.Rows("SELECT tb_opnomest FROM tabpick")(0)(0))
  End Sub

  <Fact>
  Public Sub SalvaDati_SenzaTestataAnnullaTutto()
    Dim dttMov As DataTable = Nothing
    Dim dttTest As DataTable = NuovoPicking(dttMov)
    ' Clearing the header table leaves lines with no header to save.
    dttTest.Clear()
    ' The save throws NTSException, and the next assertion checks that tabpick stays empty.
    Assert.Throws(Of NTSException)(Function() M.CreaPickingSalvaDati(TestDb.Ditta, 7, "MARIO", dttTest, dttMov))
    Assert.Equal(0, db.Rows("SELECT * FROM tabpick").Count)
  End Sub

  <Fact>
  Public Sub Groupage_SegnaIlPicking()
    db.Exec("INSERT INTO testpic (codditt, tp_idpick, tp_rigapick, tp_tiporkp) VALUES ('PROVA', 7, 1, 'N'), ('PROVA', 7, 2, 'N'), ('PROVA', 8, 1, 'N')")
    ' Every header of pick 7 turns to G, while pick 8 keeps N.
    Assert.True(M.CraePickingGroupage(TestDb.Ditta, 7))
    Assert.Equal(2, db.Rows("SELECT * FROM testpic WHERE tp_tiporkp = 'G'").Count)
    Assert.Equal("N", db.Rows("SELECT tp_tiporkp FROM testpic WHERE tp_idpick = 8")(0)(0))
  End Sub

  ' ---- field lists ----

  <Fact>
  Public Sub LeggiCampiPerHlvl_EtichetteETraduzioni()
    Dim dtt As DataTable = Nothing
    ' Four field rows are seeded: two artico text fields, an artico field of type 11 and a tabvett
    ' field; camplin gives language 1 a translation for ar_descr and an empty one for ar_codart.
    db.Exec("INSERT INTO campi (cb_nomtab, cb_nomcampo, cb_descampo, cb_tipocampo, cb_size) VALUES ('artico', 'ar_descr', 'artico - Descrizione', 1, 40), ('artico', 'ar_codart', 'artico - Codice articolo', 1, 50)," &
            " ('artico', 'ar_foto', 'artico - Foto', 11, 0), ('tabvett', 'tb_desvett', 'tabvett - Vettore', 1, 30);" &
            "INSERT INTO camplin (cb_codling, cb_nomcampo, cb_descampo) VALUES (1, 'ar_descr', 'Description'), (1, 'ar_codart', '')")
    Assert.True(M.LeggiCampiPerHlvl("artico", dtt))
    ' Only artico's type-1 fields are listed, each label loses its "artico - " prefix, and the
    ' labels come back in this order.
    Assert.Equal({"Codice articolo", "Descrizione"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("xx_nome"))))
    ' With the user's language switched to 1, camplin's text is used where it is not empty, and
    ' ar_codart's empty translation falls back to the Italian label.
    db.App.User.Lingua = 1
    Assert.True(M.LeggiCampiPerHlvl("artico", dtt))
    Assert.Equal({"Codice articolo", "Description"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("xx_nome"))))
  End Sub

  ' ---- work calendars ----

  Private Sub Calendari()
    ' centre 1 on base calendar 2 (Saturday and Sunday off, 5 March 2024 a holiday); centre 2 on
    ' calendar 3, tied to calendar 2, with 4 March 2024 a holiday of its own
    db.Exec("INSERT INTO tabcent (codditt, tb_codcent, tb_codcale) VALUES ('PROVA', 1, 2), ('PROVA', 2, 3);" &
            "INSERT INTO calop (codditt, tb_codcal, tb_anno, tb_calbase, tb_calstdcoll, tb_giorno1, tb_giorno2, tb_giorno3, tb_giorno4, tb_giorno5, tb_giorno6, tb_giorno7) VALUES ('PROVA', 2, 2024, 'S', 0, 'L', 'L', 'L', 'L', 'L', 'F', 'F'), ('PROVA', 3, 2023, 'N', 2, 'L', 'L', 'L', 'L', 'L', 'F', 'F');" &
            "INSERT INTO calend (codditt, ca_codcal, ca_anno, ca_mese, ca_giorno, ca_tipogio) VALUES ('PROVA', 2, 2024, 3, 5, 'F'), ('PROVA', 3, 2023, 3, 4, 'F'), ('PROVA', 2, 2024, 3, 7, 'L')")
  End Sub

  <Fact>
  Public Sub CaricaCalCentro_GiorniLavorativi()
    Dim dt As Date
    Calendari()
    ' From Friday 1 March 2024, two working days on calendar 2: Monday 4 counts, Tuesday 5 is a
    ' holiday, and Wednesday 6 is the second.
    Assert.True(M.CaricaCalCentro(TestDb.Ditta, 1, 2, New Date(2024, 3, 1), dt))
    Assert.Equal(New Date(2024, 3, 6), dt)
  End Sub

  <Fact>
  Public Sub CaricaCalCentro_AllIndietro()
    Dim dt As Date
    Calendari()
    ' Going back three days from Friday 8 March gives Thursday 7 (marked working), Wednesday 6,
    ' then Monday 4, with Tuesday 5 skipped as a holiday.
    M.CaricaCalCentro(TestDb.Ditta, 1, -3, New Date(2024, 3, 8), dt)
    Assert.Equal(New Date(2024, 3, 4), dt)
  End Sub

  <Fact>
  Public Sub CaricaCalCentro_CalendarioCollegato()
    Dim dt As Date
    Calendari()
    ' Centre 2 skips Monday 4 as its own holiday and Tuesday 5 from the linked calendar, so its
    ' two days are Wednesday 6 and Thursday 7.
    Assert.True(M.CaricaCalCentro(TestDb.Ditta, 2, 2, New Date(2024, 3, 1), dt))
    Assert.Equal(New Date(2024, 3, 7), dt)
  End Sub

  <Fact>
  Public Sub CaricaCalCentro_SenzaCalendario()
    Dim dt As Date = New Date(2000, 1, 1)
    ' Centre 9 does not exist, so the call returns False and leaves the ByRef date untouched.
    Assert.False(M.CaricaCalCentro(TestDb.Ditta, 9, 2, New Date(2024, 3, 1), dt))
    Assert.Equal(New Date(2000, 1, 1), dt)
    ' a centre's missing calendar falls back to calendar 1
    db.Exec("INSERT INTO tabcent (codditt, tb_codcent, tb_codcale) VALUES ('PROVA', 4, 4);" &
            "INSERT INTO calop (codditt, tb_codcal, tb_anno, tb_calbase, tb_calstdcoll, tb_giorno1, tb_giorno2, tb_giorno3, tb_giorno4, tb_giorno5, tb_giorno6, tb_giorno7) VALUES ('PROVA', 1, 2024, 'S', 0, 'L', 'L', 'L', 'L', 'L', 'L', 'F')")
    ' Calendar 4 has no calop row, so calendar 1 is used instead; it works on Saturdays, so one
    ' day after Friday 1 March is Saturday 2.
    Assert.True(M.CaricaCalCentro(TestDb.Ditta, 4, 1, New Date(2024, 3, 1), dt))
    Assert.Equal(New Date(2024, 3, 2), dt)
  End Sub

  ' ---- start-up configuration ----

  <Fact>
  Public Sub AccconfGetBlocchi_UtenteOGruppo()
    Dim dtt As DataTable = Nothing
    ' Rows are matched either on the user's name or on the role given by the user's group.
    db.App.User.Nome = "MARIO"
    db.App.User.Gruppo = "VENDITE"
    db.Exec("INSERT INTO accconf (codditt, ac_tipork, ac_opnome, ac_ruolo) VALUES ('PROVA', 'B', 'MARIO', ''), ('*', '0', '', 'VENDITE'), ('PROVA', 'B', 'LUIGI', ''), ('ALTRA', 'B', 'MARIO', ''), ('PROVA', '1', 'MARIO', '')")
    ' Two rows are kept, in this order: PROVA/B/MARIO and the generic row (any company, kind 0,
    ' role VENDITE); LUIGI's row and company ALTRA's row are left out.
    Assert.True(M.AccconfGetBlocchi(TestDb.Ditta, "B", dtt))
    Assert.Equal({"PROVA", "*"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("codditt"))))
    ' kind "1" leaves out the generic rows
    M.AccconfGetBlocchi(TestDb.Ditta, "1", dtt)
    ' For kind 1 only PROVA/1/MARIO is returned, and the generic kind 0 row is not added.
    Assert.Equal("1", dtt.Rows.Cast(Of DataRow).Single()("ac_tipork"))
  End Sub

  <Fact>
  Public Sub GetProcedPreload_DaPrecaricare()
    Dim dtt As DataTable = Nothing
    db.Exec("INSERT INTO proced (pr_testo, pr_preload, pr_scriptnet) VALUES ('uno', 'S', 'N'), ('due', 'S', 'S'), ('tre', 'N', 'N')")
    ' Only rows with pr_preload S and pr_scriptnet N qualify, which leaves uno.
    Assert.True(M.GetProcedPreload(dtt))
    Assert.Equal("uno", dtt.Rows.Cast(Of DataRow).Single()("pr_testo"))
  End Sub

  <Fact>
  Public Sub GetConfPrcPreload_DellaDitta()
    Dim dtt As DataTable = Nothing
    db.Exec("INSERT INTO confproc (codditt, pr_context, pr_testo, pr_scriptnet) VALUES ('PROVA', 'F', 'uno', 'N'), ('PROVA', 'G', 'due', 'N'), ('ALTRA', 'F', 'tre', 'N'), ('PROVA', 'F', 'quattro', 'S')")
    ' Rows must belong to company PROVA, have context F and have pr_scriptnet N: due has context
    ' G, tre belongs to another company, and quattro has pr_scriptnet S.
    Assert.True(M.GetConfPrcPreload(TestDb.Ditta, dtt))
    Assert.Equal("uno", dtt.Rows.Cast(Of DataRow).Single()("pr_testo"))
  End Sub
End Class
