''' <summary>
''' Tests the db.Menu writers and lookups for prices, discounts and commissions. Each writer is
''' called with a start date equal to, later than or earlier than the seeded period. Valore and
''' db.Rows then read back how the previous row's expiry was cut, whether an equal date updates in
''' place, and whether account 5's an_ultagg was set. Rows in regprop switch on the options that
''' skip equal values. The last two tests install ListiniPersonalizzati as db.Menu.CustomClass and
''' expect its values and received arguments to surface through db.Menu.
''' </summary>
Public Class ListiniTests
  Implements IDisposable

  Private ReadOnly db As New TestDb
  ''' <summary>
  ''' Expiry that the tests expect on every open-ended row, matching the seeded 2099-12-31.
  ''' </summary>
  Private ReadOnly dtFine As Date = #12/31/2099#

  ' One price, one discount and one commission from 01/01/2024, open-ended; account 5.
  Public Sub New()
    ' Seeded rows cover quantities from 0 to 9999999999. The tests expect the price row to receive
    ' lc_progr 1 and look it up by that value.
    db.Exec("INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_coddest, lc_codvalu, lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad, lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_netto, lc_fase) " &
            "VALUES ('PROVA', 'ART', 0, 0, 0, 0, 0, 1, '2024-01-01T00:00:00', ' ', 10, '2099-12-31T00:00:00', 0, 9999999999, 1, 'PZ', 'N', 0);" &
            "INSERT INTO sconti (codditt, so_codart, so_fase, so_clscan, so_clscar, so_conto, so_coddest, so_codtpro, so_datagg, so_daquant, so_aquant, so_datscad, so_unmis, so_scont1, so_scont2, so_scont3, so_scont4, so_scont5, so_scont6) " &
            "VALUES ('PROVA', 'ART', 0, 0, 0, 0, 0, 0, '2024-01-01T00:00:00', 0, 9999999999, '2099-12-31T00:00:00', 'PZ', 5, 0, 0, 0, 0, 0);" &
            "INSERT INTO perprov (codditt, per_codart, per_codcage, per_clpran, per_clprar, per_conto, per_coddest, per_codtpro, per_datagg, per_datscad, per_provv, per_vprovv, per_unmis) " &
            "VALUES ('PROVA', 'ART', 1, 0, 0, 0, 0, 0, '2024-01-01T00:00:00', '2099-12-31T00:00:00', 3, 0, 'PZ');" &
            "INSERT INTO anagra (codditt, an_conto) VALUES ('PROVA', 5)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>ScriviPrezzo without list expiry and destination: article ART, list 1, unit PZ.</summary>
  Private Function Prezzo(ByVal dtDatAgg As Date, ByVal dPrezzo As Decimal, Optional ByVal lConto As Integer = 0, Optional ByVal bAggiorna As Boolean = True) As Integer
    ' Returns ScriviPrezzo's result, which the tests treat as the lc_progr of the row written or
    ' kept: 1 when the seeded row is reused, 2 or more for a new one.
    Return db.Menu.ScriviPrezzo(TestDb.Ditta, "ART", 0, 0, " ", 1, lConto, 0, "PZ", 0, 0, dtDatAgg, dPrezzo, Nothing, 1, 9999999999D, "", "N", bAggiorna)
  End Function

  Private Function Valore(ByVal strSql As String) As Object
    ' Takes the first column of the first row, so it only suits queries the test expects to return
    ' at least one row.
    Return db.Rows(strSql)(0)(0)
  End Function

  Private Function ContoToccato() As Boolean
    ' The seed leaves an_ultagg unset, so a non-null value shows that a write touched account 5.
    Return Not IsDBNull(Valore("SELECT an_ultagg FROM anagra WHERE an_conto = 5"))
  End Function

  <Fact>
  Public Sub SalvaListino_StessaDataAggiornaNuovaDataChiudeIlPrecedente()
    ' The same start as the seed updates that row to 12. The later call from 01/06/2024 adds a
    ' second row at 15 and cuts the first one to expire on 31 May.
    Assert.True(db.Menu.SalvaListino(TestDb.Ditta, "ART", 0, "PZ", "", 1, 0, "01/01/2024", 0, 0, 0, 1, 12))
    Assert.True(db.Menu.SalvaListino(TestDb.Ditta, "ART", 0, "PZ", "", 1, 0, "01/06/2024", 0, 0, 0, 1, 15, 0))
    Dim r As DataRowCollection = db.Rows("SELECT lc_prezzo, lc_datscad FROM listini ORDER BY lc_datagg")
    Assert.Equal(2, r.Count)
    Assert.Equal({12D, 15D}, {CDec(r(0)("lc_prezzo")), CDec(r(1)("lc_prezzo"))})
    Assert.Equal({#5/31/2024#, dtFine}, {CDate(r(0)("lc_datscad")), CDate(r(1)("lc_datscad"))})
  End Sub

  <Fact>
  Public Sub SalvaListino_PrimaDiUnPeriodoFinisceIlGiornoPrima()
    ' A start before the seeded period gives a new row ending the day before the seed begins,
    ' while the seeded row keeps its open end.
    Assert.True(db.Menu.SalvaListino(TestDb.Ditta, "ART", 0, "PZ", "", 1, 0, "01/06/2023", 0, 0, 0, 1, 9))
    Assert.Equal(#12/31/2023#, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_datagg = '2023-06-01T00:00:00'")))
    Assert.Equal(dtFine, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 1")))
  End Sub

  <Fact>
  Public Sub ScriviPrezzo_NuovoPeriodoChiudeIlPrecedente()
    ' A later start returns progr 2, cuts row 1 to the day before, and leaves the new row
    ' open-ended.
    Assert.Equal(2, Prezzo(#6/1/2024#, 12))
    Assert.Equal(#5/31/2024#, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 1")))
    Assert.Equal(dtFine, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 2")))
    Assert.Equal(12D, CDec(Valore("SELECT lc_prezzo FROM listini WHERE lc_progr = 2")))
  End Sub

  <Fact>
  Public Sub ScriviPrezzo_StessaDataLasciaOAggiorna()
    ' On the same date, bAggiorna False keeps price 10 and True changes it to 11; both calls
    ' return progr 1 and add no row.
    Assert.Equal(1, Prezzo(#1/1/2024#, 11, bAggiorna:=False))
    Assert.Equal(10D, CDec(Valore("SELECT lc_prezzo FROM listini WHERE lc_progr = 1")))
    Assert.Equal(1, Prezzo(#1/1/2024#, 11))
    Assert.Equal(11D, CDec(Valore("SELECT lc_prezzo FROM listini WHERE lc_progr = 1")))
    Assert.Equal(1L, CLng(Valore("SELECT COUNT(*) FROM listini")))
  End Sub

  <Fact>
  Public Sub ScriviPrezzo_ContoAggiornaTimeStamp()
    Assert.False(ContoToccato())
    ' With account 5 the new row is separate from the account-0 price, so row 1 keeps its open end
    ' while anagra's timestamp is set.
    Assert.Equal(2, Prezzo(#6/1/2024#, 12, 5))
    Assert.True(ContoToccato())
    Assert.Equal(dtFine, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 1")))
  End Sub

  <Fact>
  Public Sub ScriviPrezzo_SaltaPrezzoUguale()
    ' With SaltaPrezzoUguale enabled, an equal price at a new date returns the existing progr 1
    ' without inserting, while a different price still adds row 2.
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('PROVA', 'BSMGELAR', 'OPZIONI', '.', 'SaltaPrezzoUguale', '-1')")
    Assert.Equal(1, Prezzo(#6/1/2024#, 10))
    Assert.Equal(1L, CLng(Valore("SELECT COUNT(*) FROM listini")))
    Assert.Equal(2, Prezzo(#6/1/2024#, 11))
  End Sub

  <Fact>
  Public Sub ScriviPrezzo_ScadenzaDaPrezzoSuccessivoListinoOPromozione()
    Assert.Equal(2, Prezzo(#6/1/2023#, 9))
    Assert.Equal(#12/31/2023#, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 2")))
    ' On list 2, the trailing expiry string 30/09/2024 becomes row 3's end date.
    Assert.Equal(3, db.Menu.ScriviPrezzo(TestDb.Ditta, "ART", 0, 0, " ", 2, 0, 0, "PZ", 0, 0, #6/1/2024#, 12, Nothing, 1, 9999999999D, "", "N", True, "30/09/2024"))
    Assert.Equal(#9/30/2024#, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 3")))
    ' a promotion ends on its own date; with no account the destination is 0
    Assert.Equal(4, db.Menu.ScriviPrezzo(TestDb.Ditta, "ART", 0, 0, " ", 1, 0, 0, "PZ", 1, 0, #6/1/2024#, 8, #7/31/2024#, 1, 9999999999D, "", "N", True, "", 4))
    Dim r As DataRow = db.Rows("SELECT lc_datscad, lc_coddest FROM listini WHERE lc_progr = 4")(0)
    Assert.Equal(#7/31/2024#, CDate(r("lc_datscad")))
    Assert.Equal(0, CInt(r("lc_coddest")))
  End Sub

  <Fact>
  Public Sub ScriviSconto_NuovoPeriodoChiudeIlPrecedente()
    ' A discount from 1 April cuts the seeded one to 31 March, and the new row is expected to have
    ' so_fase 0.
    Assert.True(db.Menu.ScriviSconto(TestDb.Ditta, "ART", 3, 0, 0, 0, 0, 0, 9999999999D, #4/1/2024#, Nothing, "PZ", 7, 0, 0, 0, 0, 0, True))
    Dim r As DataRowCollection = db.Rows("SELECT so_datscad, so_scont1, so_fase FROM sconti ORDER BY so_datagg")
    Assert.Equal({#3/31/2024#, dtFine}, {CDate(r(0)("so_datscad")), CDate(r(1)("so_datscad"))})
    Assert.Equal(7D, CDec(r(1)("so_scont1")))
    Assert.Equal(0, CInt(r(1)("so_fase")))
    ' Account 5 with trailing destination 2 writes a separate row for that account and destination
    ' and sets anagra's timestamp.
    Assert.True(db.Menu.ScriviSconto(TestDb.Ditta, "ART", 0, 5, 0, 0, 0, 0, 9999999999D, #4/1/2024#, Nothing, "PZ", 8, 0, 0, 0, 0, 0, True, 2))
    Assert.Equal(8D, CDec(Valore("SELECT so_scont1 FROM sconti WHERE so_conto = 5 AND so_coddest = 2")))
    Assert.True(ContoToccato())
  End Sub

  <Fact>
  Public Sub ScriviSconto_StessaDataEScontiUguali()
    ' On the same date, the False flag keeps discount 5 and the True flag overwrites it with 6.
    Assert.True(db.Menu.ScriviSconto(TestDb.Ditta, "ART", 0, 0, 0, 0, 0, 0, 9999999999D, #1/1/2024#, Nothing, "PZ", 6, 0, 0, 0, 0, 0, False))
    Assert.Equal(5D, CDec(Valore("SELECT so_scont1 FROM sconti")))
    Assert.True(db.Menu.ScriviSconto(TestDb.Ditta, "ART", 0, 0, 0, 0, 0, 0, 9999999999D, #1/1/2024#, Nothing, "PZ", 6, 0, 0, 0, 0, 0, True))
    Assert.Equal(6D, CDec(Valore("SELECT so_scont1 FROM sconti")))
    ' With SaltaScontiUguali enabled, a discount equal to the current 6 at a new date adds no row.
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('PROVA', 'BSVECOPA', 'OPZIONI', '.', 'SaltaScontiUguali', '-1')")
    Assert.True(db.Menu.ScriviSconto(TestDb.Ditta, "ART", 0, 0, 0, 0, 0, 0, 9999999999D, #4/1/2024#, Nothing, "PZ", 6, 0, 0, 0, 0, 0, True))
    Assert.Equal(1L, CLng(Valore("SELECT COUNT(*) FROM sconti")))
  End Sub

  <Fact>
  Public Sub ScriviProvvig_NuovoPeriodoChiudeIlPrecedente()
    ' A commission from 10 March cuts the seeded one to 9 March; the second call writes a row for
    ' account 5 and destination 2.
    Assert.True(db.Menu.ScriviProvvig(TestDb.Ditta, "ART", 1, 0, 0, 0, 0, #3/10/2024#, Nothing, 4, 0, "PZ", True))
    Dim r As DataRowCollection = db.Rows("SELECT per_datscad, per_provv FROM perprov ORDER BY per_datagg")
    Assert.Equal({#3/9/2024#, dtFine}, {CDate(r(0)("per_datscad")), CDate(r(1)("per_datscad"))})
    Assert.Equal(4D, CDec(r(1)("per_provv")))
    Assert.True(db.Menu.ScriviProvvig(TestDb.Ditta, "ART", 1, 5, 0, 0, 0, #3/10/2024#, Nothing, 2, 0, "PZ", True, 2))
    Assert.Equal(2D, CDec(Valore("SELECT per_provv FROM perprov WHERE per_conto = 5 AND per_coddest = 2")))
    Assert.True(ContoToccato())
  End Sub

  <Fact>
  Public Sub ScriviProvvig_StessaDataEProvvigioniUguali()
    ' Same pattern as the discounts: False keeps 3, True overwrites with 4, and SaltaProvvUguali
    ' then blocks an equal value at a new date.
    Assert.True(db.Menu.ScriviProvvig(TestDb.Ditta, "ART", 1, 0, 0, 0, 0, #1/1/2024#, Nothing, 4, 0, "PZ", False))
    Assert.Equal(3D, CDec(Valore("SELECT per_provv FROM perprov")))
    Assert.True(db.Menu.ScriviProvvig(TestDb.Ditta, "ART", 1, 0, 0, 0, 0, #1/1/2024#, Nothing, 4, 0, "PZ", True))
    Assert.Equal(4D, CDec(Valore("SELECT per_provv FROM perprov")))
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('PROVA', 'BSVECOPA', 'OPZIONI', '.', 'SaltaProvvUguali', '-1')")
    Assert.True(db.Menu.ScriviProvvig(TestDb.Ditta, "ART", 1, 0, 0, 0, 0, #3/10/2024#, Nothing, 4, 0, "PZ", True))
    Assert.Equal(1L, CLng(Valore("SELECT COUNT(*) FROM perprov")))
  End Sub

  <Fact>
  Public Sub InsertLISTINI_ListinoGiaPresente()
    ' No matching row exists until InsertLISTINI writes one. The second insert passes 10 and a
    ' trailing 3, and only a query passing both finds it.
    Assert.False(db.Menu.ListinoGiaPresente(TestDb.Ditta, "ART", 0, 5, 2, 0, 0, "01/02/2024", 0, 0))
    Assert.True(db.Menu.InsertLISTINI(TestDb.Ditta, "ART", 0, 5, 0, 0, 2, "01/02/2024", " ", 8, "31/12/2099", 0, 9999999999D, 1, "PZ", "", "N", 0))
    Assert.True(db.Menu.ListinoGiaPresente(TestDb.Ditta, "ART", 0, 5, 2, 0, 0, "01/02/2024", 0, 0))
    Assert.True(db.Menu.InsertLISTINI(TestDb.Ditta, "ART", 0, 5, 0, 0, 2, "01/02/2024", " ", 8, "31/12/2099", 10, 9999999999D, 1, "PZ", "", "N", 0, 3))
    Assert.True(db.Menu.ListinoGiaPresente(TestDb.Ditta, "ART", 0, 5, 2, 0, 0, "01/02/2024", 10, 0, 3))
    Assert.False(db.Menu.ListinoGiaPresente(TestDb.Ditta, "ART", 0, 5, 2, 0, 0, "01/02/2024", 10, 0))
  End Sub

  <Fact>
  Public Sub DataListinoPosteriore_SelectLISTINIQ2_GiornoPrimaDelSuccessivo()
    ' Adds a later price from 15 March 2025. A date before it gets the day before that start, 14
    ' March 2025, from both lookups. Its own start date gets the open end as the string
    ' 31/12/2099.
    db.Exec("INSERT INTO listini (codditt, lc_codart, lc_codlavo, lc_conto, lc_coddest, lc_codvalu, lc_codtpro, lc_listino, lc_datagg, lc_tipo, lc_prezzo, lc_datscad, lc_daquant, lc_aquant, lc_perqta, lc_unmis, lc_netto, lc_fase) " &
            "VALUES ('PROVA', 'ART', 0, 0, 0, 0, 0, 1, '2025-03-15T00:00:00', ' ', 11, '2099-12-31T00:00:00', 0, 9999999999, 1, 'PZ', 'N', 0)")
    Assert.Equal(#3/14/2025#, CDate(db.Menu.DataListinoPosteriore(TestDb.Ditta, "ART", 0, "01/06/2024", 1, 0, "PZ", 0)))
    Assert.Equal("31/12/2099", db.Menu.DataListinoPosteriore(TestDb.Ditta, "ART", 0, "15/03/2025", 1, 0, "PZ", 0))
    Assert.Equal(#3/14/2025#, CDate(db.Menu.SelectLISTINIQ2(TestDb.Ditta, "ART", 0, 0, 0, 0, 1, "01/06/2024", 0, "PZ", 0)))
    Assert.Equal("31/12/2099", db.Menu.SelectLISTINIQ2(TestDb.Ditta, "ART", 0, 0, 0, 0, 1, "15/03/2025", 0, "PZ", 0, 0))
  End Sub

  <Fact>
  Public Sub SelectLISTINIQ1_SelezionaNuovoPrezzo_UpdateLISTINIQ1()
    Dim dtt As DataTable = Nothing
    ' SelectLISTINIQ1 finds progr 1 as valid on 01/06/2024. SelezionaNuovoPrezzo finds the row for
    ' 01/01/2024 but not for 01/06/2024. After UpdateLISTINIQ1 cuts progr 1 to 31 March,
    ' 01/06/2024 finds nothing.
    Assert.True(db.Menu.SelectLISTINIQ1(TestDb.Ditta, "ART", 0, "01/06/2024", 1, 0, "PZ", 0, dtt))
    Assert.Equal(1, CInt(dtt.Rows(0)("lc_progr")))
    Assert.True(db.Menu.SelezionaNuovoPrezzo(TestDb.Ditta, "ART", 0, "01/01/2024", 1, 0, "PZ", 0, dtt))
    Assert.Equal(10D, CDec(dtt.Rows(0)("lc_prezzo")))
    Assert.False(db.Menu.SelezionaNuovoPrezzo(TestDb.Ditta, "ART", 0, "01/06/2024", 1, 0, "PZ", 0, dtt))
    Assert.True(db.Menu.UpdateLISTINIQ1(TestDb.Ditta, "01/04/2024", 1))
    Assert.Equal(#3/31/2024#, CDate(Valore("SELECT lc_datscad FROM listini WHERE lc_progr = 1")))
    Assert.False(db.Menu.SelectLISTINIQ1(TestDb.Ditta, "ART", 0, "01/06/2024", 1, 0, "PZ", 0, dtt))
  End Sub

  <Fact>
  Public Sub Personalizzazione_RestituisceIlValoreDellaClasse()
    ' Each call returns the custom method's fixed value; the shorter ScriviPrezzo call gets 42 and
    ' the one with an extra trailing 0 gets 43.
    db.Menu.CustomClass = New ListiniPersonalizzati
    Assert.Equal(42, db.Menu.ScriviPrezzo(TestDb.Ditta, "ART", 0, 0, " ", 1, 0, 0, "PZ", 0, 0, #6/1/2024#, 12, Nothing, 1, 1, "", "N", True, ""))
    Assert.Equal(43, db.Menu.ScriviPrezzo(TestDb.Ditta, "ART", 0, 0, " ", 1, 0, 0, "PZ", 0, 0, #6/1/2024#, 12, Nothing, 1, 1, "", "N", True, "", 0))
    Assert.Equal("14/03/2025", db.Menu.SelectLISTINIQ2(TestDb.Ditta, "ART", 0, 0, 0, 0, 1, "01/06/2024", 0, "PZ", 0))
  End Sub

  <Fact>
  Public Sub Personalizzazione_RiceveLaDestinazione()
    Dim oCustom As New ListiniPersonalizzati
    db.Menu.CustomClass = oCustom
    ' The last argument passed, 7 here and 3 below, is expected to reach the custom method's
    ' Coddest field.
    Assert.True(db.Menu.SalvaListino(TestDb.Ditta, "ART", 0, "PZ", "", 1, 5, "01/06/2024", 0, 0, 0, 1, 12.5D, 7))
    Assert.Equal(7, oCustom.Coddest)
    Assert.True(db.Menu.ListinoGiaPresente(TestDb.Ditta, "ART", 0, 5, 2, 0, 0, "01/02/2024", 0, 0, 3))
    Assert.Equal(3, oCustom.Coddest)
  End Sub
End Class

''' <summary>A customisation class: its same-named methods replace the standard ones.</summary>
Public Class ListiniPersonalizzati
  ''' <summary>
  ''' Holds the last argument received by SalvaListino or ListinoGiaPresente, so tests can see what
  ''' db.Menu forwarded.
  ''' </summary>
  Public Coddest As Object
  ''' <summary>
  ''' Distinct fixed returns let the tests tell which overload ran.
  ''' </summary>
  Public Function ScriviPrezzo(p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13, p14, p15, p16, p17, p18, p19, p20) As Integer
    Return 42
  End Function
  Public Function ScriviPrezzo(p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13, p14, p15, p16, p17, p18, p19, p20, p21) As Integer
    Return 43
  End Function
  Public Function SelectLISTINIQ2(p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11) As String
    Return "14/03/2025"
  End Function
  Public Function SalvaListino(p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13, p14) As Boolean
    ' p13 is the position that receives the last argument of the SalvaListino call in the test.
    Coddest = p13
    Return True
  End Function
  Public Function ListinoGiaPresente(p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10) As Boolean
    ' p10 is the position that receives the trailing 3 of the ListinoGiaPresente call in the test.
    Coddest = p10
    Return True
  End Function
End Class
