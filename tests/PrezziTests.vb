''' <summary>
''' Checks the price, cost, discount and document lookups of CLDLBMENU against a small catalogue
''' that Dati writes before each test. The catalogue holds article VITE with a pack and a second
''' unit, price lists with quantity bands, three currencies, two warehouses and three stock loads.
''' Each test starts from the same fresh database and may add or delete rows of its own. Prezzo
''' wraps the long CercaPrezzo call and leaves its secondary outputs in the fields, which the test
''' asserts right after the call. The TabellePrecaricate tests fill a DataSet first and then empty
''' the tables, so the later search can only read the DataSet.
''' </summary>
Public Class PrezziTests
  Implements IDisposable

  ''' <summary>
  ''' Each instance gets a new TestDb, and xUnit builds one instance per test, so rows added or
  ''' deleted by one test never reach another.
  ''' </summary>
  Private ReadOnly db As New TestDb
  ''' <summary>
  ''' Every search uses this date. It falls after the 2024-01-01 exchange rates and after all three
  ''' loads, so both rates and the full stock apply.
  ''' </summary>
  Private ReadOnly dtOggi As Date = #6/15/2024#
  ' the outputs of the last price search
  Private dPrelist As Decimal, strTipovalout As String, nPerqta As Integer, dDaQuant As Decimal, strErr As String

  Public Sub New()
    ' Loads the shared rows before any test method runs; Dispose later deletes the database file.
    Dati(db)
  End Sub

  ' The rows the price and conditions tests share.
  Friend Shared Sub Dati(ByVal db As TestDb)
    ' VITE: packs of 10 (CF), 4 per kg (KG); two warehouses: 1 own goods, 2 others' goods
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver) VALUES ('PROVA', 'VITE', 'PZ', 'CF', 10, 'KG', 4);" &
            "INSERT INTO artico (codditt, ar_codart) VALUES ('PROVA', 'DADO');" &
            "INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndecpru) VALUES (0, 'EUR', 2); INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndecpru) VALUES (1, 'USD', 3);" &
            "INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndecpru) VALUES (2, 'JPY', 0); INSERT INTO cambi (ca_codvalu, ca_data, ca_cambio) VALUES (2, '2024-01-01T00:00:00', 150);" &
            "INSERT INTO cambi (ca_codvalu, ca_data, ca_cambio) VALUES (1, '2024-01-01T00:00:00', 1.1);" &
            "INSERT INTO listini (codditt, lc_progr, lc_codart, lc_listino, lc_aquant, lc_prezzo) VALUES ('PROVA', 1, 'VITE', 1, 99.999, 10);" &
            "INSERT INTO listini (codditt, lc_progr, lc_codart, lc_listino, lc_daquant, lc_prezzo) VALUES ('PROVA', 2, 'VITE', 1, 100, 9);" &
            "INSERT INTO listini (codditt, lc_progr, lc_codart, lc_conto, lc_prezzo) VALUES ('PROVA', 3, 'VITE', 1001, 8.5);" &
            "INSERT INTO listini (codditt, lc_progr, lc_codart, lc_listino, lc_prezzo) VALUES ('PROVA', 4, 'VITE', 2, 20);" &
            "INSERT INTO artprox (codditt, apx_codart, apx_ultcos, apx_peucos, apx_qtalif, apx_vqtalif) VALUES ('PROVA', 'VITE', 5, 6, 100, 700);" &
            "INSERT INTO tabmaga (codditt, tb_codmaga, tb_flclavo) VALUES ('PROVA', 1, ' '); INSERT INTO tabmaga (codditt, tb_codmaga, tb_flclavo) VALUES ('PROVA', 2, 'C');" &
            "INSERT INTO tabcaum (tb_codcaum, tb_valoriz, tb_vvaloriz) VALUES (1, 1, 1);" &
            "INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_esist) VALUES ('PROVA', 'VITE', 1, 10); INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_esist) VALUES ('PROVA', 'VITE', 2, 4)")
    ' loads: 8 at 12 (March, warehouse 1), 4 at 5 (April, warehouse 2), 6 at 10 (May, warehouse 1)
    Carico(db, 1, "2024-03-01", 1, 8, 96)
    Carico(db, 2, "2024-04-01", 2, 4, 20)
    Carico(db, 3, "2024-05-01", 1, 6, 60)
  End Sub

  ''' <summary>
  ''' Writes one load as a keymag header with causal 1 and km_carscar 1, plus the movmag row with
  ''' the same document key holding quantity and total value. The unit cost is therefore dValore /
  ''' dQuant, for example 96 / 8 = 12 for the March load.
  ''' </summary>
  Private Shared Sub Carico(ByVal db As TestDb, ByVal nDoc As Integer, ByVal strData As String, ByVal nMagaz As Integer, ByVal dQuant As Decimal, ByVal dValore As Decimal)
    ' InvariantCulture keeps a decimal point in the SQL text. TestDb sets the thread culture to
    ' it-IT, where 1.5 would print as 1,5 and split the VALUES list.
    db.Exec(String.Format(Globalization.CultureInfo.InvariantCulture,
            "INSERT INTO keymag (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_codart, km_fase, km_magaz, km_aammgg, km_causale, km_carscar) VALUES ('PROVA', 'A', 2024, ' ', {0}, 1, 'VITE', 0, {2}, '{1}T00:00:00', 1, 1);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_valore) VALUES ('PROVA', 'A', 2024, ' ', {0}, 1, 'VITE', {3}, {4})",
            nDoc, strData, nMagaz, dQuant, dValore))
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>CercaPrezzo as the program calls it, or on preloaded tables when ds is given.</summary>
  Private Function Prezzo(ByVal strCodart As String, ByVal lConto As Integer, ByVal nListino As Integer, ByVal dQuant As Decimal,
                          Optional ByVal nCodvalu As Integer = 0, Optional ByVal strUnmis As String = "", Optional ByVal ds As DataSet = Nothing) As Decimal
    ' Outputs that no test checks stay local. dPrelist, nPerqta, dDaQuant, strTipovalout and
    ' strErr go to the fields, so the calling test can read them after Prezzo returns.
    Dim dPrezzo As Decimal, nCodpromo As Integer, strPrzNet As String = "", strTipoOut As String = ""
    Dim dAquant, dPerqta As Decimal, strUnmisout As String = "", dtDa, dtA As Date, lProgr As Integer
    ' Cleared first, so a message left by an earlier search is never read as this one's.
    strErr = ""
    If ds Is Nothing Then
      ' The named arguments skip the optional outputs between dDaQuant and strTipovalout, which
      ' keep their defaults. The Assert fails the test if the search reports failure.
      Assert.True(db.Menu.CercaPrezzo(TestDb.Ditta, strCodart, 0, lConto, nListino, strUnmis, 0, "", False, 0, 0, dtOggi, nCodvalu, dQuant,
                                      dPrezzo, dPrelist, nCodpromo, strPrzNet, strTipoOut, nPerqta, dDaQuant, strTipovalout:=strTipovalout, strErr:=strErr))
    Else
      ' The full positional form is needed to reach ds, the last argument.
      Assert.True(db.Menu.CercaPrezzo(TestDb.Ditta, strCodart, 0, lConto, nListino, strUnmis, 0, "", False, 0, 0, dtOggi, nCodvalu, dQuant,
                                      dPrezzo, dPrelist, nCodpromo, strPrzNet, strTipoOut, nPerqta, dDaQuant, dAquant, dPerqta, strUnmisout,
                                      strTipovalout, " ", strErr, dtDa, dtA, lProgr, False, 0, "", ds))
    End If
    Return dPrezzo
  End Function

  <Fact>
  Public Sub CercaPrezzo_PrezzoDelConto()
    ' Account 1001 has its own row at 8.5, reported as type S. dPrelist still carries the list 1
    ' price of 10 for quantity 5.
    Assert.Equal(8.5D, Prezzo("VITE", 1001, 1, 5))
    Assert.Equal("S", strTipovalout)
    Assert.Equal(10D, dPrelist)
  End Sub

  <Fact>
  Public Sub CercaPrezzo_ListinoEScaglione()
    ' Account 2002 has no row of its own, so list 1's band up to 99.999 applies: price 10, type G.
    Assert.Equal(10D, Prezzo("VITE", 2002, 1, 5))
    Assert.Equal("G", strTipovalout)
    ' A lowercase code still matches. The size of -150 reaches the band starting at 100, priced 9,
    ' and that lower bound comes back in dDaQuant.
    Assert.Equal(9D, Prezzo("vite", 2002, 1, -150))
    Assert.Equal(100D, dDaQuant)
    Assert.Equal(2, nPerqta)
  End Sub

  <Fact>
  Public Sub CercaPrezzo_ListinoInValuta()
    ' list 2 has no USD row: its price in the company's currency at 1.1
    Assert.Equal(22D, Prezzo("VITE", 2002, 2, 1, 1))
    ' a USD row of the list is taken as it is, at the 3 decimals of USD
    db.Exec("INSERT INTO listini (codditt, lc_progr, lc_codart, lc_listino, lc_codvalu, lc_prezzo) VALUES ('PROVA', 5, 'VITE', 2, 1, 12.3456)")
    Assert.Equal(12.346D, Prezzo("VITE", 2002, 2, 1, 1))
    ' a currency with fewer decimals (JPY) converts the list's euro price whole
    db.Exec("UPDATE listini SET lc_prezzo = 20.4 WHERE lc_progr = 4")
    ' 20.4 × 150 = 3060, and JPY has 0 decimals in tabvalu.
    Assert.Equal(3060D, Prezzo("VITE", 2002, 2, 1, 2))
  End Sub

  <Fact>
  Public Sub CercaPrezzo_Costi()
    Assert.Equal(5D, Prezzo("VITE", 2002, 0, 1))      ' last cost
    Assert.Equal(6D, Prezzo("VITE", 2002, -1, 1))     ' average cost
    Assert.Equal(70D, Prezzo("VITE", 2002, -2, 1, 0, "CF"))  ' average purchase cost 7, a pack of 10
    ' Stock is 10 + 4 = 14 of the 18 loaded, so the first 4 March units are gone. Ten units then
    ' take the remaining 4 March at 12, 4 April at 5 and 2 May at 10: 88 / 10 = 8.8.
    Assert.Equal(8.8D, Prezzo("VITE", 2002, -3, 10))  ' FIFO: 2 at 10, 4 at 5, 4 at 12
    ' 128 is the value of that remaining stock, 48 + 20 + 60, over 14 units, rounded to 9.14.
    Assert.Equal(9.14D, Prezzo("VITE", 2002, -4, 1))  ' weighted average: 128 / 14
  End Sub

  <Fact>
  Public Sub CercaPrezzo_SenzaListinoNeCosti()
    ' DADO has neither a price row nor an artprox row. The search still succeeds, but it returns 0
    ' and no type.
    Assert.Equal(0D, Prezzo("DADO", 1001, 1, 1))
    Assert.Equal(0D, dPrelist)
    Assert.Equal("", strTipovalout)
  End Sub

  <Fact>
  Public Sub CercaPrezzo_SenzaListinoBase()
    Dim dPrezzo, dPrelist As Decimal, nCodpromo, nPerqta, lProgr As Integer, strPrzNet As String = "", strTipoOut As String = "", strErr As String = ""
    Dim dDa, dA, dPerqta As Decimal, strUm As String = "", strTv As String = "", dtDa, dtA As Date
    ' The trailing True leaves dPrelist at 0 while the account price of 8.5 is still found. The
    ' call is written out here because Prezzo never passes that argument.
    Assert.True(db.Menu.CercaPrezzo(TestDb.Ditta, "VITE", 0, 1001, 1, "", 0, "", False, 0, 0, dtOggi, 0, 1, dPrezzo, dPrelist, nCodpromo, strPrzNet,
                                    strTipoOut, nPerqta, dDa, dA, dPerqta, strUm, strTv, " ", strErr, dtDa, dtA, lProgr, True))
    Assert.Equal(8.5D, dPrezzo)
    Assert.Equal(0D, dPrelist)
  End Sub

  <Fact>
  Public Sub CercaPrezzo_TabellePrecaricate()
    Dim ds As DataSet = Nothing
    ' The two Prepara calls fill ds with the list and artprox rows. The DELETE below then shows
    ' that both searches read ds alone.
    db.Menu.PreparaDatatableListini(TestDb.Ditta, 1, 1001, 0, dtOggi, 5, " ", 0, 0, "", ds)
    db.Menu.PreparaDatatableArtprox(TestDb.Ditta, 0, "", ds)
    db.Exec("DELETE FROM listini; DELETE FROM artprox")
    Assert.Equal(8.5D, Prezzo("VITE", 1001, 1, 5, ds:=ds))
    Assert.Equal(10D, dPrelist)
    Assert.Equal(5D, Prezzo("VITE", 2002, 0, 5, ds:=ds))   ' list 0: the last cost
  End Sub

  <Fact>
  Public Sub CercaPrezzo_ArtProx_UnitaEValuta()
    Dim dPrezzo As Decimal
    ' With type M the price is apx_vqtalif / apx_qtalif.
    Assert.True(db.Menu.CercaPrezzo_ArtProx(TestDb.Ditta, "VITE", 0, "CF", "CF", "KG", 10, 4, 1, 1, dtOggi, "M", dPrezzo))
    Assert.Equal(77D, dPrezzo)   ' 700 / 100 = 7 a piece, 70 a pack, at 1.1
    dPrezzo = 0
    ' Unit KG with type U and currency 0 gives the last cost 5 divided by ar_conver 4 = 1.25, with
    ' no exchange.
    db.Menu.CercaPrezzo_ArtProx(TestDb.Ditta, "VITE", 0, "KG", "CF", "KG", 10, 4, 1, 0, dtOggi, "U", dPrezzo)
    Assert.Equal(1.25D, dPrezzo)
  End Sub

  <Fact>
  Public Sub CercaPrezzo_ArtProx_GiacenzaInizialeESenzaCambio()
    db.Exec("UPDATE artprox SET apx_qtalif = 0, apx_giaini = 50, apx_vgiaini = 300")
    Dim dPrezzo As Decimal
    ' With apx_qtalif at 0 the average falls back to the opening stock: 300 / 50 = 6.
    db.Menu.CercaPrezzo_ArtProx(TestDb.Ditta, "VITE", 0, "", "CF", "KG", 10, 4, 1, 0, dtOggi, "M", dPrezzo)
    Assert.Equal(6D, dPrezzo)
    ' USD's only rate starts on 2024-01-01, so on 31/12/2023 no rate exists. dPrezzo, still 6 from
    ' the call above, is set to 0.
    db.Menu.CercaPrezzo_ArtProx(TestDb.Ditta, "VITE", 0, "", "CF", "KG", 10, 4, 1, 1, #12/31/2023#, "U", dPrezzo)
    Assert.Equal(0D, dPrezzo)
  End Sub

  <Fact>
  Public Sub CercaPrezzoVCL_ContoAltrimentiGenerale()
    ' This row carries both account 1001 and list 1 at 7.75, and the VCL search takes it, with
    ' type S, over the general list price.
    db.Exec("INSERT INTO listini (codditt, lc_progr, lc_codart, lc_conto, lc_listino, lc_prezzo) VALUES ('PROVA', 5, 'VITE', 1001, 1, 7.75)")
    Dim dPrezzo, dDa, dA As Decimal, strTv As String = ""
    Assert.True(db.Menu.CercaPrezzoVCL(TestDb.Ditta, "VITE", 1001, 1, "", dtOggi, 0, 0, dPrezzo, strTv, dDa, dA))
    Assert.Equal(7.75D, dPrezzo)
    Assert.Equal("S", strTv)
    ' Account 2002 has no such row, so the general list 1 price of 10 comes back with type G.
    db.Menu.CercaPrezzoVCL(TestDb.Ditta, "VITE", 2002, 1, "", dtOggi, 0, 0, dPrezzo, strTv, dDa, dA)
    Assert.Equal(10D, dPrezzo)
    Assert.Equal("G", strTv)
  End Sub

  <Fact>
  Public Sub CercaCostoMedioPond_PerTipoMagazzino()
    ' Type 0 counts both warehouses: 128 / 14 = 9.14.
    Assert.Equal(9.14D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, 0, 1))
    ' Type -1 keeps only warehouse 1, whose tb_flclavo is blank. It holds 10 of the 14 loaded
    ' there, with the first 4 of March's 8 gone, so 4 × 12 + 6 × 10 = 108, and 108 / 10 = 10.8.
    Assert.Equal(10.8D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1, Nothing))
    ' Type -2 keeps warehouse 2 (flag C): its 4 units at 5.
    Assert.Equal(5D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -2, 1))
    ' A positive value names warehouse 1 itself and gives the same 10.8 as -1.
    Assert.Equal(10.8D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, 1, 1))
  End Sub

  <Fact>
  Public Sub CercaCostoMedioPond_TabellePrecaricate()
    ' Set before PreparaDatatableCostoMedioPond; the prepared data then yields the same 10.8 as
    ' type -1 above.
    db.App.oGvar.nCostoMedioPondTipoMagaz = -1
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.PreparaDatatableCostoMedioPond(TestDb.Ditta, 0, "", ds))
    db.Exec("DELETE FROM artpro; DELETE FROM keymag")
    Assert.Equal(10.8D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1, ds, ""))
  End Sub

  <Fact>
  Public Sub CercaCostoMedioPond_CarichiMancantiEGiacenzaNulla()
    ' A stock of 100 in warehouse 1 is more than the 14 ever loaded there, so the loads cannot
    ' account for it.
    db.Exec("UPDATE artpro SET ap_esist = 100 WHERE ap_magaz = 1")
    Dim strMsg As String = ""
    Assert.Equal(0D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1, Nothing, strMsg))
    Assert.Contains("impossibile rilevare i carichi valorizzanti", strMsg)
    ' The same case without the message argument throws NTSException instead of returning 0.
    Assert.Throws(Of NTSException)(Function() db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1))
    db.Exec("UPDATE artpro SET ap_esist = 0")
    Assert.Equal(5D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, 0, 1))   ' no stock: the last cost
  End Sub

  <Fact>
  Public Sub CercaPrezzoFifo_AllaData()
    ' at mid April: May's load is rolled back; 8 issued are April's 4 at 5 and 4 of March's at 12
    Dim dValore As Decimal, strMsg As String = ""
    Assert.Equal(8.5D, db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "15/04/2024", 8, 0, dValore, strMsg))
    ' dValore holds the total: 4 × 5 + 4 × 12 = 68, and 68 / 8 = 8.5.
    Assert.Equal(68D, dValore)
  End Sub

  <Fact>
  Public Sub CercaPrezzoFifo_TabellePrecaricate()
    Dim ds As DataSet = Nothing, dValore As Decimal
    ' The DataSet is built for the same date as the search, and after the DELETE it is the only
    ' source left.
    Assert.True(db.Menu.PreparaDatatablePrezzoFifo(TestDb.Ditta, 0, "", "15/04/2024", ds))
    db.Exec("DELETE FROM artpro; DELETE FROM keymag")
    Assert.Equal(8.5D, db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "15/04/2024", 8, 0, dValore, "", ds))
  End Sub

  <Fact>
  Public Sub CercaPrezzoFifo_CondCommerciali_TabellePrecaricate()
    Dim oCond As New NTSCondCommerciali, ds As DataSet = Nothing, dValore As Decimal
    oCond.Input.strDitta = TestDb.Ditta
    oCond.Input.dtDatdoc = #4/15/2024#
    ' This variant takes the company and date from oCond.Input and must give the same 8.5 as the
    ' plain preparation.
    Assert.True(db.Menu.CercaCondCommerciali_PreparaDatatablePrezzoFifo(oCond, ds))
    db.Exec("DELETE FROM artpro; DELETE FROM keymag")
    Assert.Equal(8.5D, db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "15/04/2024", 8, 0, dValore, "", ds))
  End Sub

  <Fact>
  Public Sub CercaPrezzoFifo_QuantitaOltreGiacenzaONulla()
    Dim dValore As Decimal, strMsg As String = ""
    ' 20 is more than the 14 in stock. With strMsg given, the method returns 0 and writes the
    ' message there.
    Assert.Equal(0D, db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "", 20, 0, dValore, strMsg))
    Assert.Contains("superiore alla giacenza", strMsg)
    db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "", 0, 0, dValore, strMsg)
    Assert.Contains("uguale a zero o negativa", strMsg)
    ' with no holder for the message, both are thrown
    Assert.Throws(Of NTSException)(Function() db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "", 20, 0, dValore, Nothing))
    Assert.Throws(Of NTSException)(Function() db.Menu.CercaPrezzoFifo(TestDb.Ditta, "VITE", 0, 0, "", 0, 0, dValore, Nothing))
  End Sub

  <Fact>
  Public Sub CercaSconti_ContoEArticolo()
    db.Exec("INSERT INTO sconti (codditt, so_codart, so_conto, so_scont1) VALUES ('PROVA', 'VITE', 1001, 10);" &
            "INSERT INTO sconti (codditt, so_codart, so_scont1, so_scont2) VALUES ('PROVA', 'VITE', 5, 3)")
    Dim d1, d2, d3, d4, d5, d6 As Decimal, nPromo As Integer, strTv As String = ""
    ' The row for both account and article gives 10 and ends the search, so the article-only
    ' second discount of 3 is not taken. The level reported is A.
    Assert.True(db.Menu.CercaSconti(TestDb.Ditta, "VITE", 1001, 0, 0, "", False, 0, dtOggi, 1, d1, d2, d3, d4, d5, d6, nPromo, "N", strTipovalout:=strTv))
    Assert.Equal({10D, 0D}, {d1, d2})
    Assert.Equal("A", strTv)
    db.App.oGvar.strTrattaSc2 = "C"    ' the second discount adds up: the search goes on to level E
    db.Menu.CercaSconti(TestDb.Ditta, "VITE", 1001, 0, 0, "", False, 0, dtOggi, 1, d1, d2, d3, d4, d5, d6, nPromo, "N", strTipovalout:=strTv)
    Assert.Equal({10D, 3D}, {d1, d2})
    db.Menu.CercaSconti(TestDb.Ditta, "VITE", 1001, 0, 0, "", False, 0, dtOggi, 1, d1, d2, d3, d4, d5, d6, nPromo, "S")
    Assert.Equal(0D, d1)   ' a net price takes no discount
  End Sub

  <Fact>
  Public Sub LeggiSpeTrasp_DelVettore()
    db.Exec("INSERT INTO spetrasp (codditt, st_codvett, st_codport, st_riga, st_importo) VALUES ('PROVA', 5, 'F', 1, 10); INSERT INTO spetrasp (codditt, st_codvett, st_codport, st_riga, st_importo) VALUES ('PROVA', 5, 'F', 2, 20);" &
            "INSERT INTO spetrasp (codditt, st_codvett, st_codport, st_riga, st_importo) VALUES ('PROVA', 5, 'A', 1, 30); INSERT INTO spetrasp (codditt, st_codvett, st_codport, st_riga, st_importo) VALUES ('PROVA', 6, 'F', 1, 40)")
    ' Only carrier 5's rows with port F come back, 10 and 20. The port A row and carrier 6 are
    ' left out.
    Dim dtt As DataTable = db.Menu.LeggiSpeTrasp(TestDb.Ditta, 5, "F")
    Assert.Equal({10D, 20D}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("st_importo"))).ToArray)
  End Sub

  <Fact>
  Public Sub GetDDTPerCalcoladoc_RigheERaggruppate()
    db.Exec("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_totomag) VALUES ('PROVA', 'B', 2024, ' ', 1, 50);" &
            "INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_totomag) VALUES ('PROVA', 'B', 2024, ' ', 2, 30);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_prezzo, mm_valore) VALUES ('PROVA', 'B', 2024, ' ', 1, 1, 'VITE', 5, 10, 50);" &
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_prezzo, mm_valore) VALUES ('PROVA', 'B', 2024, ' ', 2, 1, 'VITE', 3, 10, 30)")
    Dim dtt As DataTable = Nothing
    ' A single document gives one row per movement, with the header's tm_totomag joined in.
    Assert.True(db.Menu.GetDDTPerCalcoladoc(TestDb.Ditta, "B", 2024, " ", 1, dtt))
    Assert.Equal(1, dtt.Rows.Count)
    Assert.Equal({5D, 50D}, {NTSCDec(dtt.Rows(0)("mm_quant")), NTSCDec(dtt.Rows(0)("tm_totomag"))})
    Dim dttDDT As New DataTable
    dttDDT.Columns.Add("tm_tipork") : dttDDT.Columns.Add("tm_anno") : dttDDT.Columns.Add("tm_serie") : dttDDT.Columns.Add("tm_numdoc")
    dttDDT.Rows.Add("B", 2024, " ", 1) : dttDDT.Rows.Add("B", 2024, " ", 2)
    ' The grouped form takes a table of document keys and sums the article's rows across both
    ' documents: 5 + 3 = 8 pieces and 50 + 30 = 80. It overwrites dtt.
    Assert.True(db.Menu.GetDDTPerCalcoladocRagg(TestDb.Ditta, dttDDT, dtt))
    Assert.Equal(1, dtt.Rows.Count)
    Assert.Equal({8D, 80D}, {NTSCDec(dtt.Rows(0)("mm_quant")), NTSCDec(dtt.Rows(0)("mm_valore"))})
  End Sub
End Class
