''' <summary>
''' Tests of the commercial-conditions search: an NTSCondCommerciali object gets its Input filled,
''' and db.Menu methods write prices, discounts and agent commissions into its output sections. The
''' constructor loads the price fixture from PrezziTests.Dati and adds agent types plus one
''' commission band row in tabscpr. Helpers build a standard line for VITE and reset the sconti,
''' perprov or regprop rows, so each test can remove rows one level at a time and watch the next
''' level win. Methods named CercaCondCommerciali_* return True when the search should go on and
''' False once a value is found.
''' </summary>
Public Class CondizioniTests
  Implements IDisposable

  Private ReadOnly db As New TestDb
  ''' <summary>
  ''' A fixed document date keeps any date-bounded fixture rows resolving the same way on every run.
  ''' </summary>
  Private ReadOnly dtOggi As Date = #6/15/2024#
  Private ReadOnly dtrArtico As DataRow

  Public Sub New()
    PrezziTests.Dati(db)
    ' The article row is read once here and passed to every price and cost search.
    dtrArtico = db.Rows("SELECT * FROM artico WHERE ar_codart = 'VITE'")(0)
    ' agents: 12 simple, 13 cascade, 14 kept in the band table, 20 searched as 12
    db.Exec("INSERT INTO tabcage (codditt, tb_codcage, tb_tiptab) VALUES ('PROVA', 12, 'S'); INSERT INTO tabcage (codditt, tb_codcage, tb_tiptab) VALUES ('PROVA', 13, 'C');" &
            "INSERT INTO tabcage (codditt, tb_codcage, tb_tiptab) VALUES ('PROVA', 14, 'T'); INSERT INTO tabcage (codditt, tb_codcage, tb_agetipodir) VALUES ('PROVA', 20, 12);" &
            "INSERT INTO tabscpr (codditt, tb_codscpr, tb_lisscpr, tb_dasco_1, tb_asco_1, tb_pprov_1, tb_pripa_1) VALUES ('PROVA', 1403, 1, 10, 20, 5, 2)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>A line of VITE for account 1001, list 1, 5 pieces, discount classes 5/4, commission classes 3/7.</summary>
  Private Function Cond(Optional ByVal lConto As Integer = 1001, Optional ByVal nListino As Integer = 1) As NTSCondCommerciali
    Dim o As New NTSCondCommerciali
    With o
      .Input.strDitta = TestDb.Ditta : .Input.strCodart = "VITE" : .Input.lConto = lConto : .Input.nListino = nListino
      .Input.dtDatdoc = dtOggi : .Input.dQuant = 5
      .Input.nClscan = 5 : .Input.nClscar = 4 : .Input.nClprar = 3 : .Input.nClpran = 7
    End With
    Return o
  End Function

  Private Sub Opzscpr(ByVal strOpzione As String)
    ' All regprop rows are deleted first, so the Opzscpr option is the only property present.
    db.Exec("DELETE FROM regprop; INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('PROVA', 'Bsveboll', 'OPZIONI', '.', 'Opzscpr', '" & strOpzione & "')")
  End Sub

#Region " Prices "
  <Fact>
  Public Sub Prezzo_ContoFatturazionePreListListino()
    ' Account 2002 bills to 1001. Before the flag is set, the account lookup still returns 2002.
    db.Exec("INSERT INTO anagra (codditt, an_conto, an_contfatt) VALUES ('PROVA', 2002, 1001)")
    Dim o As NTSCondCommerciali = Cond(2002)
    Assert.Equal(2002, db.Menu.CercaCondCommerciali_ContoFatturazione(o))
    db.App.oGvar.bRilevaScontiDaContoFatt = True
    o.Input.lConto = db.Menu.CercaCondCommerciali_ContoFatturazione(o)
    Assert.True(db.Menu.CercaCondCommerciali_PreList(o, dtrArtico, "", Nothing))
    Assert.False(db.Menu.CercaCondCommerciali_Listino(o, dtrArtico, "", Nothing))   ' found: the search stops
    Assert.Equal({10D, 8.5D}, {o.OutputPrezzo.dPrelist, o.OutputPrezzo.dPrezzo})
    Assert.Equal("S", o.OutputPrezzo.strTipoval)
  End Sub

  <Fact>
  Public Sub Prezzo_ValutaECostiConvertiti()
    Dim o As NTSCondCommerciali = Cond(2002, 2)
    o.Input.nCodvalu = 1
    Assert.True(db.Menu.CercaCondCommerciali_Listino(o, dtrArtico, "", Nothing))   ' no USD row
    db.Menu.CercaCondCommerciali_Valuta(o, dtrArtico, "", Nothing)
    Assert.Equal(22D, o.OutputPrezzo.dPrezzo)
    db.Exec("UPDATE listini SET lc_prezzo = 20.4 WHERE lc_progr = 4")
    o = Cond(2002, 2)
    o.Input.nCodvalu = 2
    db.Menu.CercaCondCommerciali_Valuta(o, dtrArtico, "", Nothing)
    Assert.Equal(3060D, o.OutputPrezzo.dPrezzo)   ' the euro price converted whole
    o = Cond(2002, -4)
    o.Input.nCodvalu = 1
    o.Input.strUnmis = "CF"
    db.Menu.CercaCondCommerciali_Costi(o, dtrArtico, "", Nothing)
    Assert.Equal(100.54D, o.OutputPrezzo.dPrezzo)   ' 9.14 a piece, 91.4 a pack, at 1.1
  End Sub

  <Fact>
  Public Sub Prezzo_TabellePrecaricateConDestinazione()
    ' The price row for destination 7 is loaded into the DataSet before both tables are emptied.
    ' The searches still return the list price 10 and the destination's 8.25, and costs 5, so they
    ' read the preloaded tables instead of the database.
    db.Exec("INSERT INTO listini (codditt, lc_progr, lc_codart, lc_conto, lc_coddest, lc_prezzo) VALUES ('PROVA', 6, 'VITE', 1001, 7, 8.25)")
    Dim o As NTSCondCommerciali = Cond(), ds As DataSet = Nothing
    o.Input.lDestdiv = 7
    Assert.True(db.Menu.CercaCondCommerciali_PreparaDatatableListini(o, ds))
    Assert.True(db.Menu.CercaCondCommerciali_PreparaDatatableArtprox(o, ds))
    db.Exec("DELETE FROM listini; DELETE FROM artprox")
    db.Menu.CercaCondCommerciali_PreList(o, dtrArtico, "", ds)
    db.Menu.CercaCondCommerciali_Listino(o, dtrArtico, "", ds)
    Assert.Equal({10D, 8.25D}, {o.OutputPrezzo.dPrelist, o.OutputPrezzo.dPrezzo})   ' the list's generic row, the destination's own price
    o = Cond(2002, 0)
    db.Menu.CercaCondCommerciali_Costi(o, dtrArtico, "", ds)
    Assert.Equal(5D, o.OutputPrezzo.dPrezzo)
  End Sub

  <Fact>
  Public Sub CostoMedioPond_TabellePrecaricate()
    db.App.oGvar.nCostoMedioPondTipoMagaz = -1
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.CercaCondCommerciali_PreparaDatatableCostoMedioPond(Cond(), ds))
    db.Exec("DELETE FROM artpro; DELETE FROM keymag")
    ' After artpro and keymag are deleted, the cost 10.8 still comes from the DataSet, both with
    ' and without the final string argument.
    Assert.Equal(10.8D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1, ds, ""))
    Assert.Equal(10.8D, db.Menu.CercaCostoMedioPond(TestDb.Ditta, "VITE", 0, -1, 1, ds))
  End Sub

  <Fact>
  Public Sub QueryPromozioni_Modi()
    Dim o As NTSCondCommerciali = Cond()
    o.Input.nCodpromo = 2
    ' By default promotion 2 is accepted together with rows that have no promotion. The "as
    ' release 10" flag limits rows to promotion 0 unless bConspromo is set. Retail lines go back
    ' to 0, but the company-wide BSREGSRE option brings back promotion 2.
    Assert.Equal(" AND (so_codtpro = 2 OR so_codtpro = 0)", db.Menu.CercaCondCommerciali_QueryPromozioni(o, "so"))
    db.App.oGvar.bPromozionicomeRel10 = True
    Assert.Equal(" AND lc_codtpro = 0", db.Menu.CercaCondCommerciali_QueryPromozioni(o, "lc"))
    o.Input.bConspromo = True
    Assert.Equal(" AND lc_codtpro = 2", db.Menu.CercaCondCommerciali_QueryPromozioni(o, "lc"))
    o.Input.bRetail = True
    Assert.Equal(" AND lc_codtpro = 0", db.Menu.CercaCondCommerciali_QueryPromozioni(o, "lc"))
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('', 'BSREGSRE', 'OPZIONI', '.', 'Applica_anche_prom_come_Rel10', '-1')")
    Assert.Equal(" AND lc_codtpro = 2", db.Menu.CercaCondCommerciali_QueryPromozioni(o, "lc"))
  End Sub
#End Region

#Region " Discounts "
  ''' <summary>One row a level, its first discount the level's number: A 1, B 2 ... F 6.</summary>
  Private Sub RigheSconti()
    db.Exec("DELETE FROM sconti;" &
            "INSERT INTO sconti (codditt, so_codart, so_conto, so_scont1) VALUES ('PROVA', 'VITE', 1001, 1);" &
            "INSERT INTO sconti (codditt, so_codart, so_clscan, so_scont1) VALUES ('PROVA', 'VITE', 5, 2);" &
            "INSERT INTO sconti (codditt, so_conto, so_clscar, so_scont1) VALUES ('PROVA', 1001, 4, 3);" &
            "INSERT INTO sconti (codditt, so_clscan, so_clscar, so_scont1) VALUES ('PROVA', 5, 4, 4);" &
            "INSERT INTO sconti (codditt, so_codart, so_scont1) VALUES ('PROVA', 'VITE', 5);" &
            "INSERT INTO sconti (codditt, so_conto, so_scont1) VALUES ('PROVA', 1001, 6)")
  End Sub

  Private Function Sconti(ByVal o As NTSCondCommerciali, ByVal bCumulativi As Boolean) As NTSCondCommerciali.DatiOutputSconti
    ' The list of levels to try is built first, then that list is run.
    Assert.True(db.Menu.CercaCondCommerciali_CercaSconti_EseguiA(o, db.Menu.CercaCondCommerciali_RitornaListaSconti(o), bCumulativi))
    Return o.OutputSconti
  End Function

  <Fact>
  Public Sub Sconti_OrdineDeiLivelli()
    ' Each found level is deleted through its discount value (its level number), so the next level
    ' in the priority order surfaces. After all six are gone, the type is blank.
    For Each strOrdine As String In {"ABCDEF", "ACBDFE"}
      db.App.oGvar.strPriorSconti = strOrdine
      RigheSconti()
      For Each c As Char In strOrdine
        Dim oOut As NTSCondCommerciali.DatiOutputSconti = Sconti(Cond(), False)
        Assert.Equal(c.ToString, oOut.strTipoval)
        db.Exec("DELETE FROM sconti WHERE so_scont1 = " & oOut.dSconto1)
      Next
      Assert.Equal(" ", Sconti(Cond(), False).strTipoval)
    Next
  End Sub

  <Fact>
  Public Sub Sconti_LivelloRichiestoELivelloESpento()
    RigheSconti()
    db.Exec("DELETE FROM sconti WHERE so_scont1 < 5")   ' levels E and F are left
    Dim o As NTSCondCommerciali = Cond()
    ' Asking for D limits the search to D, which no longer has a row.
    o.Input.strTipoval = "D"
    Assert.Equal(" ", Sconti(o, False).strTipoval)   ' the search ends at D
    Assert.Equal("E", Sconti(Cond(), False).strTipoval)
    db.App.oGvar.strPriorSconti = "ACBDFE"
    db.App.oGvar.strTrattaSc1 = "C"
    o = Cond()
    o.Input.strTipoval = "F"
    ' In order ACBDFE, F comes before E, so both the F-limited cumulative search and the plain
    ' search give 6. The unlimited cumulative search with C adds E: 6 + 5 = 11.
    Assert.Equal({6D, 6D, 11D}, {Sconti(o, True).dSconto1, Sconti(Cond(), False).dSconto1, Sconti(Cond(), True).dSconto1})   ' F stops as D does
    db.App.oGvar.strPriorSconti = "ABCDEF"
    ' With level E switched off, the search under ABCDEF falls through to F.
    db.App.oGvar.strTrattaScE = "N"
    Assert.Equal("F", Sconti(Cond(), False).strTipoval)
  End Sub

  <Fact>
  Public Sub Sconti_SostituzioneCumuloEDescrizioni()
    ' This adds an account/article row (level A, 10) and an article row for quantities 1 to 50
    ' (level E, 5). The line's quantity 5 falls inside that band.
    db.Exec("INSERT INTO sconti (codditt, so_codart, so_conto, so_scont1) VALUES ('PROVA', 'VITE', 1001, 10);" &
            "INSERT INTO sconti (codditt, so_codart, so_daquant, so_aquant, so_scont1) VALUES ('PROVA', 'VITE', 1, 50, 5)")
    Dim o As NTSCondCommerciali = Cond()
    o.OutputSconti.dSconto1 = 3
    Assert.Equal(10D, Sconti(o, True).dSconto1)   ' "S": replaced, and level E adds nothing
    db.App.oGvar.strTrattaSc1 = "C"
    o = Cond()
    o.OutputSconti.dSconto1 = 3
    Dim oOut As NTSCondCommerciali.DatiOutputSconti = Sconti(o, True)
    Assert.Equal(18D, oOut.dSconto1)               ' 3 + 10 (A) + 5 (E)
    Assert.Equal("A", oOut.strTipoval)
    Assert.Equal("10% specifico cliente\articolo + 5% generico per l'articolo, per lo scaglione di quantità da 1 a 50", oOut.strDescrCalcoloScont1)
    Assert.Equal(10D, Sconti(Cond(), False).dSconto1)   ' not cumulative: the first level found
    db.App.oGvar.strSconSpecNoCum = "S"
    Assert.Equal(10D, Sconti(Cond(), True).dSconto1)    ' an account/article discount ends the search
  End Sub

  <Fact>
  Public Sub Sconti_CodiceDellaVariante()
    ' ar_prevar decides the discount code. "N" uses the root VITE, "1" appends the first variant
    ' letter (VITEB), and "S" keeps the variant's own code. DADO has no article row and is
    ' returned unchanged.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_gesvar, ar_prevar, ar_codroot, ar_codvar1) VALUES ('PROVA', 'VITE-R-01', 'S', 'N', 'VITE', 'R');" &
            "INSERT INTO artico (codditt, ar_codart, ar_gesvar, ar_prevar, ar_codroot, ar_codvar1) VALUES ('PROVA', 'VITE-B-01', 'S', '1', 'VITE', 'B');" &
            "INSERT INTO artico (codditt, ar_codart, ar_gesvar, ar_prevar, ar_codroot) VALUES ('PROVA', 'VITE-C-01', 'S', 'S', 'VITE')")
    Assert.Equal("VITE", db.Menu.CercaCondCommerciali_CercaSconti_PerVariante(TestDb.Ditta, "VITE-R-01"))
    Assert.Equal("VITEB", db.Menu.CercaCondCommerciali_CercaSconti_PerVariante(TestDb.Ditta, "VITE-B-01"))
    Assert.Equal("VITE-C-01", db.Menu.CercaCondCommerciali_CercaSconti_PerVariante(TestDb.Ditta, "VITE-C-01"))
    Assert.Equal("DADO", db.Menu.CercaCondCommerciali_CercaSconti_PerVariante(TestDb.Ditta, "DADO"))
  End Sub
#End Region

#Region " Commissions "
  ''' <summary>One rule a level for every agent, its commission the level's number: A 1 ... F 6;
  ''' G 7 for agents 12 and 13.</summary>
  Private Sub RigheProvv()
    db.Exec("DELETE FROM perprov;" &
            "INSERT INTO perprov (codditt, per_codart, per_conto, per_provv) VALUES ('PROVA', 'VITE', 1001, 1);" &
            "INSERT INTO perprov (codditt, per_codart, per_clpran, per_provv) VALUES ('PROVA', 'VITE', 7, 2);" &
            "INSERT INTO perprov (codditt, per_conto, per_clprar, per_provv) VALUES ('PROVA', 1001, 3, 3);" &
            "INSERT INTO perprov (codditt, per_clprar, per_clpran, per_provv) VALUES ('PROVA', 3, 7, 4);" &
            "INSERT INTO perprov (codditt, per_codart, per_provv) VALUES ('PROVA', 'VITE', 5);" &
            "INSERT INTO perprov (codditt, per_conto, per_provv) VALUES ('PROVA', 1001, 6);" &
            "INSERT INTO perprov (codditt, per_codcage, per_provv) VALUES ('PROVA', 12, 7);" &
            "INSERT INTO perprov (codditt, per_codcage, per_provv) VALUES ('PROVA', 13, 7)")
  End Sub

  Private Function CondAgenti(ByVal nCodage1 As Integer, ByVal nCodage2 As Integer) As NTSCondCommerciali
    Dim o As NTSCondCommerciali = Cond()
    o.Input.nCodage1 = nCodage1
    o.Input.nCodage2 = nCodage2
    ' Price 10 less 10% and 5% nets 8.55, the same line Provv prices.
    o.Input.dPrezzo = 10 : o.Input.dSconto1 = 10 : o.Input.dSconto2 = 5   ' net 8.55: 14.5% off list 1
    Assert.True(db.Menu.CercaCondCommerciali_CercaProvvigioni(o))
    Return o
  End Function

  ''' <summary>CercaProvv for a line of 5 VITE at 10 less 10% and 5% (14.5% off list 1), promotion 5.</summary>
  Private Function Provv(ByVal nCodage As Integer, Optional ByVal strTipoval As String = "", Optional ByRef strTipovalout As String = "",
                         Optional ByRef strError As String = "") As Decimal
    Dim dProvv, dVprovv As Decimal, nPromo As Integer
    ' The arguments pass account 1001, classes 3 and 7, agent nCodage, price 10, discounts 10 and
    ' 5, and promotion 5.
    Assert.True(db.Menu.CercaProvv(TestDb.Ditta, "VITE", 1001, 3, 7, strTipoval, False, 5, dtOggi, nCodage, 10, 5, 0, 0, 0, 0, 0, 0, 10, "", 5,
                                   dProvv, strError, nPromo, dVprovv, strTipovalout))
    Return dProvv
  End Function

  <Fact>
  Public Sub Provvigioni_DueAgentiEInputRipristinato()
    RigheProvv()
    ' Agent 13 gets its own level-A rule at 1.5. Agent 20 is looked up as 12, which has none, so
    ' it takes the generic A rule at 1. Afterwards the input still shows agent 20, promotion −1
    ' and no retail flag.
    db.Exec("INSERT INTO perprov (codditt, per_codcage, per_codart, per_conto, per_provv) VALUES ('PROVA', 13, 'VITE', 1001, 1.5)")
    Dim o As NTSCondCommerciali = Cond()
    o.Input.nCodpromo = -1
    o.Input.nCodage1 = 20
    o.Input.nCodage2 = 13
    Assert.True(db.Menu.CercaCondCommerciali_CercaProvvigioni(o))
    Assert.Equal({1D, 1.5D}, {o.OutputProvvAgente1.dProvv, o.OutputProvvAgente2.dProvv})
    Assert.Equal({"A", "A"}, {o.OutputProvvAgente1.strTipoval, o.OutputProvvAgente2.strTipoval})
    Assert.Equal({20, -1}, {o.Input.nCodage1, o.Input.nCodpromo})
    Assert.False(o.Input.bRetail)
  End Sub

  <Fact>
  Public Sub Provvigioni_OrdineDeiLivelliELivelloRichiesto()
    ' Simple agent 12 and cascade agent 13 follow different level orders. G, the agent's own rule,
    ' comes last for both.
    For Each t As Tuple(Of Integer, String) In {Tuple.Create(12, "ABCDEFG"), Tuple.Create(13, "ACBDFEG")}
      RigheProvv()
      For Each c As Char In t.Item2
        Dim oOut As NTSCondCommerciali.DatiOutputProvv = CondAgenti(0, t.Item1).OutputProvvAgente2
        Assert.Equal(c.ToString, oOut.strTipoval)
        db.Exec("DELETE FROM perprov WHERE per_provv = " & oOut.dProvv)
      Next
    Next
    RigheProvv()
    Dim o As NTSCondCommerciali = Cond()
    o.Input.nCodage1 = 12
    ' Requesting level D for agent 12 returns exactly D's rule, 4.
    o.Input.strTipoval = "D"
    db.Menu.CercaCondCommerciali_CercaProvvigioni(o)
    Assert.Equal(4D, o.OutputProvvAgente1.dProvv)
    o = Cond()
    ' With no article and no commission classes, only rules on the account alone can match.
    o.Input.strCodart = "" : o.Input.nClprar = 0 : o.Input.nClpran = 0 : o.Input.nCodage1 = 12
    db.Menu.CercaCondCommerciali_CercaProvvigioni(o)
    Assert.Equal("F", o.OutputProvvAgente1.strTipoval)   ' a line with no article skips level E
  End Sub

  <Fact>
  Public Sub Provvigioni_AgenteATabella()
    Opzscpr("AgenteClasseArticolo")   ' key: agent 14, class 03
    Assert.Equal(6.1D, CondAgenti(0, 14).OutputProvvAgente2.dProvv)   ' 5 + 2 - 4.5 x 2 / 10
    RigheProvv()
    ' With this flag, agent 14's account rule (level A, 1) beats its band table.
    db.App.oGvar.bScPrconDerogaCliArt = True
    Assert.Equal(1D, CondAgenti(14, 0).OutputProvvAgente1.dProvv)     ' a rule of the account wins
    ' An unknown key option leaves the commission at 0 with an error text instead of failing.
    Opzscpr("Altro")
    db.App.oGvar.bScPrconDerogaCliArt = False
    Dim oOut As NTSCondCommerciali.DatiOutputProvv = CondAgenti(14, 0).OutputProvvAgente1
    Assert.Equal(0D, oOut.dProvv)
    Assert.Contains("non ammesso", oOut.strError)
  End Sub

  <Fact>
  Public Sub CercaProvv_OrdineDeiLivelliELivelloRichiesto()
    Dim strTv As String = ""
    For Each t As Tuple(Of Integer, String) In {Tuple.Create(12, "ABCDEFG"), Tuple.Create(13, "ACBDFEG")}
      RigheProvv()
      For Each c As Char In t.Item2
        Dim dProvv As Decimal = Provv(t.Item1, "", strTv)
        Assert.Equal(c.ToString, strTv)
        db.Exec("DELETE FROM perprov WHERE per_provv = " & dProvv)
      Next
    Next
    RigheProvv()
    Assert.Equal(4D, Provv(12, "D", strTv))
    db.Exec("DELETE FROM perprov WHERE per_provv = 4")
    ' With the D rule deleted and D requested, no other level is tried: the result is 0 with a
    ' blank type.
    Assert.Equal(0D, Provv(12, "D", strTv))   ' only the level asked for is searched
    Assert.Equal(" ", strTv)
    Dim dProvvSenzaArticolo As Decimal
    db.Menu.CercaProvv(TestDb.Ditta, "", 1001, 0, 0, "", False, 5, dtOggi, 12, 0, 0, 0, 0, 0, 0, 0, 0, 10, "", 5, dProvvSenzaArticolo, "", 0, 0, strTv)
    Assert.Equal("F", strTv)   ' a line with no article skips level E
  End Sub

  <Theory>
  <InlineData("CodiceAgente", 14)>
  <InlineData("ClasseArticolo", 3)>
  <InlineData("AgenteClasseArticoloAAAACC", 1403)>
  <InlineData("AgenteClasseArticoloAAAC", 143)>
  <InlineData("AgenteClasseArticoloAAAACCC", 14003)>
  <InlineData("AgentePromozioneAAAAPPP", 14005)>
  <InlineData("AgenteClassePromozioneAAACCCPPP", 14003005)>
  Public Sub CercaProvv_AgenteATabellaPerChiave(ByVal strOpzione As String, ByVal nChiave As Integer)
    ' Each option builds a numeric key from padded parts, which drops the leading zeros. AAAACC
    ' gives 0014 + 03 = 1403, AAAC gives 014 + 3 = 143, and AAAACCC gives 14003. With promotion 5,
    ' AAAAPPP gives 14005 and AAACCCPPP gives 14003005.
    Opzscpr(strOpzione)
    db.Exec("UPDATE tabscpr SET tb_codscpr = " & nChiave)
    Assert.Equal(6.1D, Provv(14))
  End Sub

  <Fact>
  Public Sub CercaProvv_AgenteATabellaErrori()
    Dim strErr As String = ""
    Opzscpr("Altro")
    Assert.Equal(0D, Provv(14, strError:=strErr))
    Assert.Contains("non ammesso", strErr)
    ' With key option CodiceAgente the key is 14, but the band row still has key 1403, so the row
    ' is not found.
    Opzscpr("CodiceAgente")
    Provv(14, strError:=strErr)
    Assert.Contains("14 non trovato: codice agente", strErr)
    Opzscpr("AgenteClasseArticolo")
    ' Lowering the band's upper limit to 12 leaves 14.5% outside every band.
    db.Exec("UPDATE tabscpr SET tb_asco_1 = 12")
    Assert.Equal(0D, Provv(14, strError:=strErr))
    Assert.Contains("non rientra in una delle fasce", strErr)
    ' List 9 has no price for VITE, so the discount from list cannot be measured.
    db.Exec("UPDATE tabscpr SET tb_lisscpr = 9")
    Provv(14, strError:=strErr)
    Assert.Contains("Impossibile trovare il prezzo di listino", strErr)
  End Sub

  <Fact>
  Public Sub CercaProvv_AgenteSconosciuto()
    Dim dProvv As Decimal
    ' Agent 99 is not in tabcage, so CercaProvv returns False.
    Assert.False(db.Menu.CercaProvv(TestDb.Ditta, "VITE", 1001, 3, 7, "", False, 0, dtOggi, 99, 0, 0, 0, 0, 0, 0, 0, 0, 10, "", 5, dProvv))
  End Sub

  <Fact>
  Public Sub AgenteGestitoSCPR_SoloAgentiATabella()
    ' Only agent 14, whose table type is T, is reported as using the band table; simple agent 12
    ' and unknown agent 99 are not.
    Assert.True(db.Menu.AgenteGestitoSCPR(TestDb.Ditta, 14))
    Assert.False(db.Menu.AgenteGestitoSCPR(TestDb.Ditta, 12))
    Assert.False(db.Menu.AgenteGestitoSCPR(TestDb.Ditta, 99))
  End Sub
#End Region
End Class
