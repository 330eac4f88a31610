''' <summary>
''' Checks how CLDLBMENU finds customer contracts, card types and promotions valid on Wednesday, 10
''' January 2024. The constructor inserts card types, contracts through Contratto and promotions
''' through Promo. Each promotion targets a different selector (article, article list, group,
''' subgroup, family), so the overlap checks have known intersections. PromoTessera and PromoCliente
''' add the link rows a test needs and run the search. Codici joins one result column into a string,
''' so a single assert compares both content and order.
''' </summary>
Public Class PromozioniTests
  Implements IDisposable

  Private ReadOnly db As New TestDb
  Private ReadOnly dtOggi As Date = #1/10/2024#   ' a Wednesday

  Public Sub New()
    ' card types: 1 normal, 2 only for the shops, 3 expired
    db.Exec("INSERT INTO tabrett (codditt, tb_codrett, tb_tipo, tb_sologpv, tb_dtscad) VALUES ('PROVA', 1, 'N', 'N', '2099-12-31T00:00:00');" &
            "INSERT INTO tabrett (codditt, tb_codrett, tb_tipo, tb_sologpv, tb_dtscad) VALUES ('PROVA', 2, 'S', 'S', '2099-12-31T00:00:00');" &
            "INSERT INTO tabrett (codditt, tb_codrett, tb_tipo, tb_sologpv, tb_dtscad) VALUES ('PROVA', 3, 'S', 'N', '2023-12-31T00:00:00');" &
            "INSERT INTO anagra (codditt, an_conto, an_contfatt) VALUES ('PROVA', 100, 200)")
    Contratto(10, 1, 100, 0, 7, "2024")
    Contratto(11, 1, 100, 3, 0, "2024")
    Contratto(12, 2, 100, 0, 0, "2024")
    Contratto(13, 3, 100, 0, 0, "2024")
    Contratto(14, 1, 100, 0, 0, "2023")
    Contratto(20, 1, 200, 0, 0, "2024")
    ' articles: A1 group 1/1 family F1, A2 group 1/2 F2, A3 group 2/1 F1; list 5 holds A1 and A2
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_gruppo, ar_sotgru, ar_famprod) VALUES ('PROVA', 'A1', 1, 1, 'F1');" &
            "INSERT INTO artico (codditt, ar_codart, ar_gruppo, ar_sotgru, ar_famprod) VALUES ('PROVA', 'A2', 1, 2, 'F2');" &
            "INSERT INTO artico (codditt, ar_codart, ar_gruppo, ar_sotgru, ar_famprod) VALUES ('PROVA', 'A3', 2, 1, 'F1');" &
            "INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart) VALUES ('PROVA', 5, 'A1');" &
            "INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart) VALUES ('PROVA', 5, 'A2');" &
            "INSERT INTO listsar (codditt, lsa_codlsar, lsa_codart) VALUES ('PROVA', 6, 'A3')")
    ' promotions: 1 on A1, 2 on list 5, 3 on group 2, 4 on group 1/2 (not on Wednesdays), 5 on family F1 (ended)
    Promo(1, "'A1', 0, 0, 0, ''", 0, "2024-12-31", "S")
    Promo(2, "'', 5, 0, 0, ''", 8, "2024-12-31", "S")
    Promo(3, "'', 0, 2, 0, ''", 0, "2024-12-31", "S")
    Promo(4, "'', 0, 1, 2, ''", 8, "2024-12-31", "N")
    Promo(5, "'', 0, 0, 0, 'F1'", 9, "2024-01-05", "S")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>
  ''' Each contract runs through the whole year strAnno, from 1 January to 31 December.
  ''' </summary>
  Private Sub Contratto(ByVal lTes As Integer, ByVal lTipo As Integer, ByVal lConto As Integer, ByVal lDest As Integer, ByVal lAgente As Integer, ByVal strAnno As String)
    db.Exec(String.Format("INSERT INTO refites (codditt, ret_codtes, ret_codrett, ret_conto, ret_coddest, ret_codcage, ret_dtiniz, ret_dtscad) " &
                          "VALUES ('PROVA', {0}, {1}, {2}, {3}, {4}, '{5}-01-01T00:00:00', '{5}-12-31T00:00:00')", lTes, lTipo, lConto, lDest, lAgente, strAnno))
  End Sub

  ''' <summary>
  ''' strArticoli is pasted as five SQL values in this order: tb_codart, tb_codlsar, tb_gruppo,
  ''' tb_sotgru, tb_codcfam. Every promotion gets tb_npromo 2, start 2024-01-01, tb_orini 8 and
  ''' tb_orfin 18, and S for every weekday except Wednesday, which takes strMercoledi.
  ''' </summary>
  Private Sub Promo(ByVal lPromo As Integer, ByVal strArticoli As String, ByVal lReparto As Integer, ByVal strFine As String, ByVal strMercoledi As String)
    db.Exec(String.Format("INSERT INTO tabrepr (codditt, tb_codrepr, tb_codart, tb_codlsar, tb_gruppo, tb_sotgru, tb_codcfam, tb_codrere, tb_npromo, tb_datini, tb_datfin, " &
                          "tb_orini, tb_orfin, tb_fllun, tb_flmar, tb_flmer, tb_flgio, tb_flven, tb_flsab, tb_fldom) " &
                          "VALUES ('PROVA', {0}, {1}, {2}, 2, '2024-01-01T00:00:00', '{3}T00:00:00', 8, 18, 'S', 'S', '{4}', 'S', 'S', 'S', 'S')", lPromo, strArticoli, lReparto, strFine, strMercoledi))
  End Sub

  ''' <summary>
  ''' Joins the column's values with commas in row order, so an assert checks both which rows came
  ''' back and their order.
  ''' </summary>
  Private Function Codici(ByVal dtt As DataTable, ByVal strCol As String) As String
    Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(strCol))))
  End Function

  ''' <summary>
  ''' Reads back a promotion's whole tabrepr row, because the overlap checks take DataRows.
  ''' </summary>
  Private Function PromoRow(ByVal lPromo As Integer) As DataRow
    Return db.Rows("SELECT * FROM tabrepr WHERE tb_codrepr = " & lPromo)(0)
  End Function

  <Fact>
  Public Sub CaricaContrattiCliente_ValidiAllaData()
    ' 12 is a shop-only type, 13 an expired type, 14 out of its dates, 11 for destination 3
    Assert.Equal("10", Codici(db.Menu.CaricaContrattiCliente(TestDb.Ditta, 100, 0, dtOggi, 10), "ret_codtes"))
  End Sub

  <Fact>
  Public Sub CaricaContrattiCliente_Destinazione()
    ' Destination 3 adds contract 11, listed ahead of the generic 10.
    Assert.Equal("11,10", Codici(db.Menu.CaricaContrattiCliente(TestDb.Ditta, 100, 3, dtOggi, 10), "ret_codtes"))
    ' With this option row, which has an empty rp_ditta, the generic contract 10 drops out.
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('', 'BSREPROM', 'OPZIONI', '.', 'SoloPromozioniDestinazione', '-1')")
    Assert.Equal("11", Codici(db.Menu.CaricaContrattiCliente(TestDb.Ditta, 100, 3, dtOggi, 10), "ret_codtes"))
  End Sub

  <Fact>
  Public Sub CaricaContrattiCliente_DaContoFatturazione()
    ' The flag makes the search read the contracts of an_contfatt 200 instead of customer 100's.
    db.App.oGvar.bRilevaContrattiDaContoFatt = True
    Assert.Equal("20", Codici(db.Menu.CaricaContrattiCliente(TestDb.Ditta, 100, 0, dtOggi, 10), "ret_codtes"))
  End Sub

  <Fact>
  Public Sub CaricaContrattiCliente_AlPiuSei()
    For lTes As Integer = 31 To 37
      Contratto(lTes, 1, 300, 0, 0, "2024")
    Next
    ' Seven contracts are valid, but only the first six come back, in code order.
    Assert.Equal("31,32,33,34,35,36", Codici(db.Menu.CaricaContrattiCliente(TestDb.Ditta, 300, 0, dtOggi, 10), "ret_codtes"))
  End Sub

  <Fact>
  Public Sub CaricaContrattiAgente()
    ' Only contract 10 has agent 7.
    Assert.Equal("10", Codici(db.Menu.CaricaContrattiAgente(TestDb.Ditta, 7, dtOggi, 10), "ret_codtes"))
  End Sub

  <Fact>
  Public Sub CaricaTipoTesseraDaTessera()
    Dim dtt As DataTable = Nothing
    ' Code 13 gives type 3, the type of contract 13, even though type 3 is past its tb_dtscad.
    Assert.True(db.Menu.CaricaTipoTesseraDaTessera(TestDb.Ditta, 13, dtt))
    Assert.Equal("3", Codici(dtt, "tb_codrett"))
    ' no card: the normal types
    Assert.True(db.Menu.CaricaTipoTesseraDaTessera(TestDb.Ditta, 0, dtt))
    ' Type 1 is the only one with tb_tipo N.
    Assert.Equal("1", Codici(dtt, "tb_codrett"))
  End Sub

  <Fact>
  Public Sub ArticoliInListaSelezionata()
    Dim dtt As DataTable = Nothing
    Assert.True(db.Menu.ArticoliInListaSelezionata(TestDb.Ditta, 5, dtt))
    Assert.Equal("A1,A2", Codici(dtt, "lsa_codart"))
  End Sub

  <Fact>
  Public Sub ControllaPromoArticoli()
    Assert.False(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(1), PromoRow(2)))   ' A1 by article and list
    ' A1 and A3 share nothing: they are in different groups, and A3 is not in list 5.
    Assert.True(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(1), PromoRow(3)))
    Assert.False(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(2), PromoRow(4)))   ' A2 by list and group/subgroup
    ' Group 2 holds only A3, and group 1/2 holds only A2.
    Assert.True(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(3), PromoRow(4)))
    Assert.False(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(3), PromoRow(5)))   ' A3 by group and family
    ' Family F1 means A1 and A3, while group 1/2 means A2, so the two do not overlap.
    Assert.True(db.Menu.ControllaPromoArticoli(TestDb.Ditta, PromoRow(4), PromoRow(5)))
  End Sub

  <Fact>
  Public Sub ControllaPromoSingoloArticolo()
    ' A1 is both in list 5 and in family F1, so both promotions cover it. A2 is in family F2,
    ' outside promotion 5.
    Assert.False(db.Menu.ControllaPromoSingoloArticolo(TestDb.Ditta, PromoRow(2), PromoRow(5), "A1"))
    Assert.True(db.Menu.ControllaPromoSingoloArticolo(TestDb.Ditta, PromoRow(2), PromoRow(5), "A2"))
  End Sub

  Private Function PromoTessera(ByVal lReparto As Integer, ByVal lStab As Integer, ByVal bAdesso As Boolean) As String
    ' card type 1: promotion 3 is disabled; 2 comes first
    db.Exec("INSERT INTO relinkpt (codditt, rel_codrett, rel_codrepr, rel_prior, rel_abilitato) VALUES ('PROVA', 1, 1, 2, 'S');" &
            "INSERT INTO relinkpt (codditt, rel_codrett, rel_codrepr, rel_prior, rel_abilitato) VALUES ('PROVA', 1, 2, 1, 'S');" &
            "INSERT INTO relinkpt (codditt, rel_codrett, rel_codrepr, rel_prior, rel_abilitato) VALUES ('PROVA', 1, 3, 3, 'N');" &
            "INSERT INTO relinkpt (codditt, rel_codrett, rel_codrepr, rel_prior, rel_abilitato) VALUES ('PROVA', 1, 4, 4, 'S');" &
            "INSERT INTO relinkpt (codditt, rel_codrett, rel_codrepr, rel_prior, rel_abilitato) VALUES ('PROVA', 1, 5, 5, 'S');" &
            "INSERT INTO rereprom (codditt, rp_codrepr, rp_codrere, rp_codstab) VALUES ('PROVA', 4, 0, 1)")
    Dim dtt As DataTable = Nothing
    ' bAdesso filters by date and weekday. lReparto and lStab filter by department and plant, with
    ' 0 for both meaning no filter.
    Assert.True(db.Menu.CaricaPromoDaTipoTessera(TestDb.Ditta, 1, lReparto, lStab, bAdesso, dtOggi, 10.5D, dtt))
    Return Codici(dtt, "tb_codrepr")
  End Function

  ''' <summary>
  ''' The order follows rel_prior: promotion 2 has priority 1, then promotion 1 with priority 2.
  ''' Promotion 3 has rel_abilitato N.
  ''' </summary>
  <Fact>
  Public Sub CaricaPromoDaTipoTessera_ValideAdesso()
    ' 4 is not on Wednesdays, 5 has ended
    Assert.Equal("2,1", PromoTessera(0, 0, True))
  End Sub

  <Fact>
  Public Sub CaricaPromoDaTipoTessera_TutteLeAbilitate()
    ' Without bAdesso only rel_abilitato counts. Promotions 4 and 5 come back, still in priority
    ' order, and 3 stays out.
    Assert.Equal("2,1,4,5", PromoTessera(0, 0, False))
  End Sub

  <Fact>
  Public Sub CaricaPromoDaTipoTessera_RepartoEStabilimento()
    ' 1 has no department, 4 is enabled for plant 1, 5 is of department 9; 2 is of department 8
    Assert.Equal("1,4,5", PromoTessera(9, 1, False))
  End Sub

  Private Function PromoCliente(ByVal lReparto As Integer) As DataTable
    ' customer 100: promotion 1 linked twice, 2 linked for February only, 4 not on Wednesdays
    db.Exec("INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 1, 1, 100, '2024-01-09T00:00:00', '2024-01-31T00:00:00');" &
            "INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 1, 2, 100, '2024-03-01T00:00:00', '2024-03-31T00:00:00');" &
            "INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 2, 3, 100, '2024-02-01T00:00:00', '2024-02-28T00:00:00');" &
            "INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 4, 4, 100, '2024-01-01T00:00:00', '2024-01-31T00:00:00');" &
            "INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 5, 5, 100, '2024-01-01T00:00:00', '2024-01-31T00:00:00');" &
            "INSERT INTO relinkpc (codditt, rel_codrepr, rel_progr, rel_conto, rel_datini, rel_datfin) VALUES ('PROVA', 3, 6, 200, '2024-01-01T00:00:00', '2024-01-31T00:00:00')")
    Dim dtt As DataTable = Nothing
    ' The search is for customer 100 only, so promotion 3, linked to 200, never appears.
    Assert.True(db.Menu.CaricaPromoSpecificheCliente(TestDb.Ditta, 100, lReparto, dtOggi, 10.5D, dtt))
    Return dtt
  End Function

  <Fact>
  Public Sub CaricaPromoSpecificheCliente()
    ' 5 counts by the customer's dates, not its own
    Dim dtt As DataTable = PromoCliente(0)
    ' Promotion 1 matches through its January link alone, since its March link is out of date.
    ' Promotion 2's link is for February, and 4 is off on Wednesdays.
    Assert.Equal("1,5", Codici(dtt, "tb_codrepr"))
    ' tb_npromo reads 4 here, although every tabrepr row was inserted with 2.
    Assert.Equal(4, NTSCInt(dtt.Rows(0)("tb_npromo")))
    ' The start date comes from the link's rel_datini, not from the promotion's own 1 January.
    Assert.Equal(#1/9/2024#, CDate(dtt.Rows(0)("tb_datini")))
  End Sub

  <Fact>
  Public Sub CaricaPromoSpecificheCliente_Reparto()
    ' Department 8 keeps promotion 1, which has no department, and drops 5, which belongs to
    ' department 9.
    Assert.Equal("1", Codici(PromoCliente(8), "tb_codrepr"))
  End Sub
End Class
