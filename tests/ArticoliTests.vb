''' <summary>
''' xUnit tests of the article helpers on db.Menu: barcode and supplier-code lookups, stock
''' availability, creating an article from the supplier catalogue, attachments, the organisation
''' chart and job budgets. Each test gets its own TestDb through the field initialiser, and Dispose
''' releases it. The constructor seeds company PROVA with article VITE, three barcodes, two
''' warehouse stock rows, two lot rows and numerator AA at 41. Most tests call one Menu method, then
''' read tables back through Lista and compare the flattened text, so the expected strings depend on
''' the seed values traced in the comments.
''' </summary>
Public Class ArticoliTests
  Implements IDisposable

  Private ReadOnly db As New TestDb

  Public Sub New()
    ' The attachment test expects the writer "BUSINESS-MARIO", so this user name carries through
    ' to the rows SalvaAllole writes.
    db.App.User.Nome = "MARIO"
    ' The seed uses main unit PZ, second unit KG and pack CF. Barcode 8001 is a pack in phase 2,
    ' 8002 is pieces, and 8003 carries LT, which matches none of the article's units. Warehouse 1
    ' holds 10 existing, 2 reserved, 3 committed and 5 ordered; warehouse 2 holds 20, 1, 4 and 6.
    ' Lot 5 belongs to job 77 with 4 existing, and lot 6 has no job and holds 9. Numerator AA is
    ' at 41, so the next number handed out is 42.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_confez2, ar_unmis2, ar_codtagl, ar_ultfase, ar_gescomm) VALUES ('PROVA', 'VITE', 'PZ', 'CF', 'KG', 0, 2, 'S');" &
            "INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant, bc_fase) VALUES ('PROVA', '8001', 'VITE', 'CF', 6, 2);" &
            "INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant, bc_fase) VALUES ('PROVA', '8002', 'VITE', 'PZ', 4, 0);" &
            "INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant, bc_fase) VALUES ('PROVA', '8003', 'VITE', 'LT', 4, 0);" &
            "INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_fase, ap_esist, ap_prenot, ap_impeg, ap_ordin) VALUES ('PROVA', 'VITE', 1, 0, 10, 2, 3, 5);" &
            "INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_fase, ap_esist, ap_prenot, ap_impeg, ap_ordin) VALUES ('PROVA', 'VITE', 2, 0, 20, 1, 4, 6);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_magaz, lp_fase, lp_commeca, lp_lotto, lp_ubicaz, lp_esist, lp_ordin, lp_impeg, lp_prenot) VALUES ('PROVA', 'VITE', 1, 0, 77, 5, ' ', 4, 2, 1, 1);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_magaz, lp_fase, lp_commeca, lp_lotto, lp_ubicaz, lp_esist, lp_ordin, lp_impeg, lp_prenot) VALUES ('PROVA', 'VITE', 1, 0, 0, 6, ' ', 9, 0, 0, 0);" &
            "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES ('PROVA', 'AA', 'D', 0, 41)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>The rows of a query as text: values joined by " ", rows by ";".</summary>
  Private Function Lista(ByVal strSql As String) As String
    Return String.Join(";", db.Rows(strSql).Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(
      Function(o) If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd"), Convert.ToString(o, Globalization.CultureInfo.InvariantCulture))))))
  End Function

#Region " Barcodes, supplier codes, languages, locations "
  <Fact>
  Public Sub TrovaCodartDaBarcode_Confezione()
    Dim strUnmis As String = "", dQuant As Decimal, dColli As Decimal, nFase As Integer, strErr As String = "", ds As DataSet = Nothing
    ' Barcode 8001 is a pack, so the unit comes back as CF with quantity 0 and one package. The
    ' phase comes from the barcode row (2), and the out DataSet holds the single matching BARCODE
    ' row.
    Assert.Equal("VITE", db.Menu.TrovaCodartDaBarcode("BSVEBOLL", "8001", TestDb.Ditta, strUnmis, dQuant, dColli, nFase, strErr, ds))
    Assert.Equal(("CF", 0D, 1D, 2, ""), (strUnmis, dQuant, dColli, nFase, strErr))
    Assert.Equal(1, ds.Tables("BARCODE").Rows.Count)
  End Sub

  <Theory>
  <InlineData("0", "0", 1, 1)>
  <InlineData("1", "0", 4, 4)>
  <InlineData("0", "1", 4, 1)>
  Public Sub TrovaCodartDaBarcode_QuantitaDaImpostazioni(ByVal strConQta As String, ByVal strDeroga As String, ByVal nQuant As Integer, ByVal nColli As Integer)
    ' The quantity option is stored for company PROVA and the override option with an empty
    ' company, so both rows must be found. Off/off gives 1 and 1; the quantity option alone copies
    ' bc_quant 4 into both outputs; the override alone gives quantity 4 but one package.
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('PROVA', 'BSVEBOLL', 'Opzioni', '.', 'BarcodeConQta', '" & strConQta & "');" &
            "INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('', 'BSVEBOLL', 'Opzioni', '.', 'BarcodeDerogaQta', '" & strDeroga & "')")
    Dim strUnmis As String = "", dQuant As Decimal, dColli As Decimal, nFase As Integer, strErr As String = ""
    Assert.Equal("VITE", db.Menu.TrovaCodartDaBarcode("BSVEBOLL", "8002", TestDb.Ditta, strUnmis, dQuant, dColli, nFase, strErr))
    Assert.Equal(("PZ", CDec(nQuant), CDec(nColli)), (strUnmis, dQuant, dColli))
  End Sub

  <Fact>
  Public Sub TrovaCodartDaBarcode_UnitaEstraneaOBarcodeIgnoto()
    Dim strUnmis As String = "", dQuant As Decimal, dColli As Decimal, nFase As Integer, strErr As String = ""
    ' LT is neither PZ, KG nor CF, so the article is still returned but with the main unit,
    ' quantity 1 and a warning. An unknown barcode returns an empty code with an error text.
    Assert.Equal("VITE", db.Menu.TrovaCodartDaBarcode("BSVEBOLL", "8003", TestDb.Ditta, strUnmis, dQuant, dColli, nFase, strErr))
    Assert.Equal(("PZ", 1D, 1D), (strUnmis, dQuant, dColli))
    Assert.Contains("unità di misura principale", strErr)
    Assert.Equal("", db.Menu.TrovaCodartDaBarcode("BSVEBOLL", "9999", TestDb.Ditta, strUnmis, dQuant, dColli, nFase, strErr))
    Assert.Contains("non presente", strErr)
  End Sub

  <Fact>
  Public Sub TrovaBarcodeEAN14_Modello()
    Dim ds As DataSet = Nothing
    ' "800_" yields all three seeded codes 8001, 8002 and 8003, so the code is matched as a
    ' pattern rather than as a literal.
    Assert.True(db.Menu.TrovaBarcodeEAN14(TestDb.Ditta, "800_", ds))
    Assert.Equal(3, ds.Tables("BARCODE").Rows.Count)
  End Sub

  <Fact>
  Public Sub TrovaCodartDaCodarfo_CodiceDelCliente()
    db.Exec("INSERT INTO codarfo (codditt, caf_conto, caf_codart, caf_codarfo, caf_desnote) VALUES ('PROVA', 1001, 'VITE', 'V-99', '8001')")
    Dim strErr As String = ""
    ' The lowercase "v-99" still finds V-99, so the supplier code is compared without regard to
    ' case. Account 1002 has no row and yields an empty code plus an error.
    Assert.Equal("VITE", db.Menu.TrovaCodartDaCodarfo("v-99", 1001, TestDb.Ditta, strErr))
    Assert.Equal("", db.Menu.TrovaCodartDaCodarfo("V-99", 1002, TestDb.Ditta, strErr))
    Assert.Contains("non presente", strErr)
  End Sub

  <Fact>
  Public Sub TrovaCodarfoDaCodart_PerBarcode()
    db.Exec("INSERT INTO codarfo (codditt, caf_conto, caf_codart, caf_codarfo, caf_desnote) VALUES ('PROVA', 1001, 'VITE', 'V-99', '8001')")
    ' With the barcode flag on, the row is matched on the barcode stored in caf_desnote. For 8002
    ' nothing matches and the result is a single space, not an empty string.
    Assert.Equal("V-99", db.Menu.TrovaCodarfoDaCodart("VITE", 1001, TestDb.Ditta, True, "8001"))
    Assert.Equal(" ", db.Menu.TrovaCodarfoDaCodart("VITE", 1001, TestDb.Ditta, True, "8002"))
  End Sub

  <Fact>
  Public Sub TrovaCodartDescrLingua_Lingua()
    db.Exec("INSERT INTO artval (codditt, ax_codart, ax_codvalu, ax_descr, ax_desint, ax_note) VALUES ('PROVA', 'VITE', 2, 'Screw', 'Screw M4', 'Zinc')")
    Dim strDescr As String = "", strDesint As String = "", strNote As String = ""
    ' Language 0 has no artval row, so the call returns False. Language 2 fills all three texts.
    Assert.False(db.Menu.TrovaCodartDescrLingua(TestDb.Ditta, "VITE", 0, strDescr, strDesint, strNote))
    Assert.True(db.Menu.TrovaCodartDescrLingua(TestDb.Ditta, "VITE", 2, strDescr, strDesint, strNote))
    Assert.Equal(("Screw", "Screw M4", "Zinc"), (strDescr, strDesint, strNote))
  End Sub

  <Fact>
  Public Sub TrovaUbicazionePerMagazzino_UltimaFase()
    db.Exec("INSERT INTO artmaga (codditt, am_codart, am_codmaga, am_fase, am_ubicaz) VALUES ('PROVA', 'VITE', 1, 0, 'A-00');INSERT INTO artmaga (codditt, am_codart, am_codmaga, am_fase, am_ubicaz) VALUES ('PROVA', 'VITE', 1, 2, 'B-02')")
    ' There are rows for phases 0 and 2, and the article's last phase is 2, so B-02 wins.
    ' Warehouse 2 has no row at all and gives Nothing.
    Assert.Equal("B-02", db.Menu.TrovaUbicazionePerMagazzino(TestDb.Ditta, "VITE", 1))
    Assert.Null(db.Menu.TrovaUbicazionePerMagazzino(TestDb.Ditta, "VITE", 2))
  End Sub
#End Region

#Region " Availability "
  <Fact>
  Public Sub LeggiDisponibilita_UnMagazzino()
    db.Exec("INSERT INTO artprox (codditt, apx_codart, apx_ultcos) VALUES ('PROVA', 'VITE', 7.5)")
    Dim dDisp As Decimal, dNetta As Decimal, dUltCost As Decimal
    ' Warehouse 1 with ordered included: available = 10 + 5 − 3 = 12 and net = 10 − 2 = 8. The
    ' last cost 7.5 comes from artprox.
    db.Menu.LeggiDisponibilita(TestDb.Ditta, "VITE", 1, 0, 0, dDisp, dNetta, dUltCost, False, "N", "A")
    Assert.Equal((12D, 8D, 7.5D), (dDisp, dNetta, dUltCost))
  End Sub

  <Fact>
  Public Sub LeggiDisponibilita_PiuMagazziniSenzaOrdinato()
    Dim dDisp As Decimal, dNetta As Decimal, dUltCost As Decimal = 3, dOrdin As Decimal, dImpeg As Decimal, dPrenot As Decimal
    ' Warehouses 1 and 2 summed give 30 existing, 3 reserved, 7 committed and 11 ordered. With
    ' ordered left out, available = 30 − 7 = 23 and net = 30 − 3 = 27. The last cost keeps its
    ' preset 3.
    db.Menu.LeggiDisponibilita(TestDb.Ditta, "VITE", 1, 0, 0, dDisp, dNetta, dUltCost, dOrdin, dImpeg, dPrenot, False, "1;2", "")
    Assert.Equal((23D, 27D, 3D, 11D, 7D, 3D), (dDisp, dNetta, dUltCost, dOrdin, dImpeg, dPrenot))
  End Sub

  <Fact>
  Public Sub LeggiDisponibilita_PerCommessa()
    Dim dDisp As Decimal, dNetta As Decimal, dUltCost As Decimal, dOrdin As Decimal, dImpeg As Decimal, dPrenot As Decimal
    ' Job 77 reads the lot row instead of the warehouse row: available = 4 + 2 − 1 = 5 and net = 4
    ' − 1 = 3.
    db.Menu.LeggiDisponibilita(TestDb.Ditta, "VITE", 1, 0, 77, dDisp, dNetta, dUltCost, dOrdin, dImpeg, dPrenot, True, "N", "A")
    Assert.Equal((5D, 3D, 2D, 1D, 1D), (dDisp, dNetta, dOrdin, dImpeg, dPrenot))
  End Sub

  <Fact>
  Public Sub LeggiArtpro_MagazzinoEElenco()
    Dim dtt As DataTable = Nothing
    ' Warehouse 2 alone reads existing 20. Warehouse 3 has no row and returns False. The list
    ' "1,2" adds the ordered quantities 5 + 6 = 11.
    Assert.True(db.Menu.LeggiArtpro(TestDb.Ditta, "VITE", 0, 2, "N", dtt))
    Assert.Equal(20D, CDec(dtt.Rows(0)("Esistenza")))
    Assert.False(db.Menu.LeggiArtpro(TestDb.Ditta, "VITE", 0, 3, "", dtt))
    Assert.True(db.Menu.LeggiArtpro(TestDb.Ditta, "VITE", 0, 1, "1,2", dtt))
    Assert.Equal(11D, CDec(dtt.Rows(0)("Ordinato")))
  End Sub

  <Fact>
  Public Sub TrovaEsistDaXpro_MagazzinoELotto()
    Dim dOrdin As Decimal, dImpeg As Decimal, dPrenot As Decimal
    Assert.Equal(20D, db.Menu.TrovaEsistDaXpro(TestDb.Ditta, "VITE", 2, dOrdin:=dOrdin, dImpeg:=dImpeg, dPrenot:=dPrenot))
    Assert.Equal((6D, 4D, 1D), (dOrdin, dImpeg, dPrenot))
    ' The 5 in the lot position selects the lot-5 row of warehouse 1, giving 4 existing and 2
    ' ordered instead of the warehouse totals.
    Assert.Equal(4D, db.Menu.TrovaEsistDaXpro(TestDb.Ditta, "VITE", 1, 0, 5, 0, "", dOrdin, dImpeg, dPrenot))
    Assert.Equal(2D, dOrdin)
  End Sub

  <Fact>
  Public Sub TrovaEsistDaXproTC_TagliaPerMagazzinoEPerCommessa()
    ' Size table 1 maps column 02 to "M", so the size "M" reads the 02 columns of artprotc (9, 1,
    ' 2, 3). For job 77 it reads the lp_*02 columns of the lot row (4 and 1).
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_codtagl) VALUES ('PROVA', 'MAGLIA', 'NR', 1);" &
            "INSERT INTO tabtagl (codditt, tb_codtagl, tb_dest01, tb_dest02) VALUES ('PROVA', 1, 'S', 'M');" &
            "INSERT INTO artprotc (codditt, apt_codart, apt_magaz, apt_esist02, apt_ordin02, apt_impeg02, apt_prenot02) VALUES ('PROVA', 'MAGLIA', 1, 9, 1, 2, 3);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_magaz, lp_fase, lp_commeca, lp_lotto, lp_ubicaz, lp_esist02, lp_ordin02) VALUES ('PROVA', 'MAGLIA', 1, 0, 77, 0, ' ', 4, 1)")
    Dim dOrdin As Decimal, dImpeg As Decimal, dPrenot As Decimal
    Assert.Equal(9D, db.Menu.TrovaEsistDaXproTC(TestDb.Ditta, "MAGLIA", 1, "M", dOrdin:=dOrdin, dImpeg:=dImpeg, dPrenot:=dPrenot))
    Assert.Equal((1D, 2D, 3D), (dOrdin, dImpeg, dPrenot))
    Assert.Equal(4D, db.Menu.TrovaEsistDaXproTC(TestDb.Ditta, "MAGLIA", 1, "M", 77, 0, 0, "", dOrdin, dImpeg, dPrenot))
    Assert.Equal(1D, dOrdin)
  End Sub
#End Region

#Region " Article from the supplier catalogue "
  Private Sub Catalogo(ByVal strCodartf As String, Optional ByVal strCodart As String = "")
    ' The catalogue row is for supplier 1001 with prefix "ab": unit PZ, pack CF of 10, VAT 22,
    ' barcodes 8010 for the unit and 8011 for the pack, and prices 1.5 and 0.9 dated January and
    ' February.
    db.Exec("INSERT INTO artest (codditt, ae_codartf, ae_forn, ae_codmarc, ae_codart, ae_siglaforn, ae_descr, ae_desint, ae_unmis, ae_confez2, ae_qtacon2, " &
            "ae_codiva, ae_gruppo, ae_sotgru, ae_clascon, ae_minordin, ae_status, ae_ultagg, ae_rrfence, ae_descrl2, ae_codeump, ae_codeconf, " &
            "ae_prezzopu, ae_dataggpu, ae_prezzogr, ae_datagggr) VALUES ('PROVA', '" & strCodartf & "', 1001, 0, '" & strCodart & "', 'ab', 'Bullone', 'Bullone M8', 'PZ', 'CF', 10, " &
            "22, 1, 2, 0, 5, 'V', '2024-01-10T00:00:00', 0, 'Bolt', '8010', '8011', 1.5, '2024-01-01T00:00:00', 0.9, '2024-02-01T00:00:00')")
  End Sub

  Private Function Crea(ByVal strCodartf As String, ByVal nModo As Integer, ByRef strCodart As String, ByRef strErr As String, Optional ByVal nLungExt As Integer = 6) As Boolean
    ' nModo picks how the new code is built, and nLungExt is the digit width of the numbered part:
    ' 6 turns 42 into 000042.
    Return db.Menu.CreaArticoDaArtest(TestDb.Ditta, strCodartf, "1001", "0", strCodart, strErr, 10, 20, 30, 4, nLungExt, nModo, 1, 2, True, 3, 7, "Taglio")
  End Function

  <Fact>
  Public Sub CreaArticoDaArtest_SiglaENumeratore()
    Catalogo("x-1")
    Dim strCodart As String = "", strErr As String = ""
    ' Mode 3 combines the uppercased prefix with the number padded to 6 digits. The numerator
    ' moves from 41 to 42, and the catalogue row is linked to the new code, as the last assertion
    ' shows.
    Assert.True(Crea("x-1", 3, strCodart, strErr))
    Assert.Equal(("AB--000042", ""), (strCodart, strErr))
    ' This checks the copied description, the VAT 22 from the catalogue, and the 20 passed to
    ' Crea. The final value is the last phase 3, which matches the phase given for the artfasi row
    ' and the price rows.
    Assert.Equal("Bullone 22 20 S N S 3", Lista("SELECT ar_descr, ar_codiva, ar_controp, ar_blocco, ar_stalist, ar_gesfasi, ar_ultfase FROM artico WHERE ar_codart = 'AB--000042'"))
    Assert.Equal("42", Lista("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'AA'"))
    Assert.Equal("Taglio", Lista("SELECT af_descr FROM artfasi WHERE af_codart = 'AB--000042' AND af_fase = 3 AND af_codlavo = 7"))
    Assert.Equal("x-1", Lista("SELECT caf_codarfo FROM codarfo WHERE caf_codart = 'AB--000042' AND caf_conto = 1001"))
    Assert.Equal("2 Bolt", Lista("SELECT ax_codvalu, ax_descr FROM artval WHERE ax_codart = 'AB--000042'"))
    Assert.Equal("8010 PZ 1;8011 CF 10", Lista("SELECT bc_code, bc_unmis, bc_quant FROM barcode WHERE bc_codart = 'AB--000042' ORDER BY bc_code"))
    ' Both price rows get phase 3, the dates taken from the catalogue row, and an expiry of
    ' 2099-12-31.
    Assert.Equal("1 1.5 3 2024-01-01 2099-12-31;2 0.9 3 2024-02-01 2099-12-31", Lista("SELECT lc_listino, lc_prezzo, lc_fase, lc_datagg, lc_datscad FROM listini WHERE lc_codart = 'AB--000042' ORDER BY lc_listino"))
    Assert.Equal("AB--000042", Lista("SELECT ae_codart FROM artest"))
  End Sub

  <Theory>
  <InlineData(0, "ABX-1")>
  <InlineData(1, "X-1")>
  <InlineData(2, "000042")>
  Public Sub CreaArticoDaArtest_ModiDelCodice(ByVal nModo As Integer, ByVal strAtteso As String)
    ' Mode 0 joins the prefix with the uppercased supplier code, mode 1 uses the supplier code
    ' alone, and mode 2 uses only the padded number.
    Catalogo("x-1")
    Dim strCodart As String = "", strErr As String = ""
    Assert.True(Crea("x-1", nModo, strCodart, strErr))
    Assert.Equal(strAtteso, strCodart)
    Assert.Equal("1", Lista("SELECT COUNT(*) FROM artico WHERE ar_codart = '" & strAtteso & "'"))
  End Sub

  <Fact>
  Public Sub CreaArticoDaArtest_GiaImportatoOCodiceTroppoLungo()
    ' The first catalogue row is already linked to VITE, so importing it fails. The 49-character
    ' code gives 51 characters in mode 0, which exceeds the 50-character limit. Afterwards only
    ' the seeded VITE exists and no transaction is left open.
    Catalogo("x-1", "VITE")
    Catalogo(New String("z"c, 49))
    Dim strCodart As String = "", strErr As String = ""
    Assert.False(Crea("x-1", 2, strCodart, strErr))
    Assert.Contains("già importato", strErr)
    Assert.False(Crea(New String("z"c, 49), 0, strCodart, strErr))
    Assert.Contains("superiore ai 50", strErr)
    Assert.Equal("1", Lista("SELECT COUNT(*) FROM artico"))
    Assert.False(db.Menu.IsInTrans)
  End Sub

  <Fact>
  Public Sub CreaArticoDaArtest_CodiceEsistenteAnnullaIlNumeratore()
    Catalogo("x-1")
    ' The numbered code 000042 already exists. The call fails and the numerator stays at 41, so
    ' taking the number is undone along with the rest.
    db.Exec("INSERT INTO artico (codditt, ar_codart) VALUES ('PROVA', '000042')")
    Dim strCodart As String = "", strErr As String = ""
    Assert.False(Crea("x-1", 2, strCodart, strErr))
    Assert.Contains("già esistente", strErr)
    Assert.Equal("41", Lista("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'AA'"))
  End Sub

  <Fact>
  Public Sub CreaArticoDaArtest_BarcodeGiaUsatoNonLasciaNulla()
    Catalogo("x-1")
    ' Barcode 8011 already belongs to VITE. Besides the error, the article, barcode 8010 and the
    ' numerator step are all absent afterwards, so every write of the failed import is undone
    ' together.
    db.Exec("INSERT INTO barcode (codditt, bc_code, bc_codart, bc_unmis, bc_quant) VALUES ('PROVA', '8011', 'VITE', 'PZ', 1)")
    Dim strCodart As String = "", strErr As String = ""
    Assert.False(Crea("x-1", 2, strCodart, strErr))
    Assert.Contains("8011 già presente", strErr)
    Assert.Equal("0", Lista("SELECT COUNT(*) FROM artico WHERE ar_codart = '000042'"))
    Assert.Equal("0", Lista("SELECT COUNT(*) FROM barcode WHERE bc_code = '8010'"))
    Assert.Equal("41", Lista("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'AA'"))
  End Sub

  <Fact>
  Public Sub CreaArticoDaArtest_ErroreAnnullaEChiude()
    Catalogo("x-1")
    Dim strCodart As String = "", strErr As String = ""
    ' number 42 does not fit in one digit: PadLeft throws after the numerator was updated
    Assert.Throws(Of NTSException)(Function() Crea("x-1", 2, strCodart, strErr, 1))
    ' After the exception the transaction is closed and the numerator is back at 41. A retry with
    ' width 6 then gets the same number 42.
    Assert.False(db.Menu.IsInTrans)
    Assert.Equal("41", Lista("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'AA'"))
    Assert.True(Crea("x-1", 2, strCodart, strErr))
    Assert.Equal("000042", strCodart)
  End Sub
#End Region

#Region " Attachments, organisation chart, job order budget "
  Private Function Salva(ByVal strNomedoc As String) As Boolean
    ' This stores an attachment of type "A" for article VITE, described "Disegno", in folder
    ' C:\doc.
    Return db.Menu.SalvaAllole(TestDb.Ditta, "A", 0, "VITE", "", 0, "", 0, 0, 0, 0, "", "Disegno", "C:\doc", strNomedoc, "", 0, 0, 0, 0, 0)
  End Function

  <Fact>
  Public Sub SalvaAllole_Numeratore()
    ' Numerator OO at 4 gives progress 5 in both progress columns, and the numerator itself is
    ' left at 5.
    db.Exec("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES ('PROVA', 'OO', '', 0, 4)")
    Assert.True(Salva("vite.pdf"))
    Assert.Equal("5 5 VITE BUSINESS-MARIO vite.pdf", Lista("SELECT ao_progress, ao_progresl, ao_strcod, ao_redattore, ao_nomedoc FROM allole"))
    Assert.Equal("5", Lista("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'OO'"))
  End Sub

  <Fact>
  Public Sub GetAllole_SoloDelProgramma()
    Salva("vite.pdf")
    ' The seeded row with writer ALTRO shares type, article and document name with the saved one,
    ' yet only the SalvaAllole row (progress 1) comes back, so rows are also filtered by writer.
    db.Exec("INSERT INTO allole (codditt, ao_progress, ao_tipo, ao_strcod, ao_tipork, ao_nomedoc, ao_redattore) VALUES ('PROVA', 9, 'A', 'VITE', '', 'vite.pdf', 'ALTRO')")
    Dim ds As DataSet = Nothing
    Assert.True(db.Menu.GetAllole(TestDb.Ditta, "A", "", "vite.pdf", "VITE", 0, 0, 0, "", 0, "", 0, "", 0, 0, ds))
    Assert.Equal(1, ds.Tables("ALLOLE").Rows.Count)
    Assert.Equal(1, NTSCInt(ds.Tables("ALLOLE").Rows(0)("ao_progress")))
  End Sub

  <Fact>
  Public Sub SovrascriviAllole_InserisceEAggiorna()
    Assert.True(db.Menu.SovrascriviAllole(TestDb.Ditta, False, "C", 1001, "", "", 0, "", 0, 0, 0, 0, "", "Contratto", "C:\doc", "a.pdf", "", 0, 0, 0, 0, 0, 0))
    ' The first call inserts a row. The second call, with the overwrite flag and progress 1,
    ' replaces only folder and file name; the code 1001 and description "Contratto" survive
    ' because zero and empty values were passed.
    Assert.True(db.Menu.SovrascriviAllole(TestDb.Ditta, True, "C", 0, "", "", 0, "", 0, 0, 0, 0, "", "", "D:\arch", "b.pdf", "", 0, 0, 0, 0, 0, 1))
    Assert.Equal("1 1001 Contratto D:\arch b.pdf", Lista("SELECT ao_progress, ao_codice, ao_descr, ao_cartella, ao_nomedoc FROM allole"))
  End Sub

  <Fact>
  Public Sub LegOrgaDitt_ConTipoContatto()
    db.Exec("INSERT INTO tabcont (codditt, tb_codcont, tb_descont, tb_descont2) VALUES ('PROVA', 'RES', 'Responsabile', 'Manager');INSERT INTO organig (codditt, og_progr, og_codcont, og_descont, og_descont2) VALUES ('PROVA', 3, 'RES', 'Acquisti', '')")
    Dim strOut As String = "", strErr As String = "", ds As DataSet = Nothing
    ' The contact code RES is joined to tabcont, so the row carries tb_descont next to the chart's
    ' own description.
    Assert.True(db.Menu.LegOrgaDitt(TestDb.Ditta, "3", True, strOut, strErr, ds))
    Assert.Equal(1, ds.Tables("ORGANIG").Rows.Count)
    Dim r As DataRow = ds.Tables("ORGANIG").Rows(0)
    Assert.Equal(("RES", "Responsabile", "Acquisti"), (NTSCStr(r("og_codcont")), NTSCStr(r("tb_descont")), NTSCStr(r("og_descont"))))
  End Sub

  <Fact>
  Public Sub GeneraNumcommecaCreaBudget_CopiaIlModelloSaltandoLeRigheGiaPresenti()
    db.Exec("INSERT INTO probudget (codditt, pb_tipork, pb_riga, pb_subcommeca, pb_conto, pb_origine, pb_darave, pb_unmis) VALUES ('PROVA', 'C', 1, 'S1', 500, 'M', 'D', 'PZ');INSERT INTO probudget (codditt, pb_tipork, pb_riga, pb_subcommeca, pb_conto, pb_origine, pb_darave, pb_unmis) VALUES ('PROVA', 'C', 2, 'S2', 600, 'M', 'A', 'PZ');" &
            "INSERT INTO probudget (codditt, pb_tipork, pb_riga, pb_subcommeca, pb_conto, pb_origine, pb_darave, pb_unmis) VALUES ('PROVA', 'X', 3, 'S3', 700, 'M', 'D', 'PZ');INSERT INTO probudgetd (codditt, pbd_tipork, pbd_riga, pbd_rigaa, pbd_codart, pbd_desart, pbd_codlavo, pbd_deslavo, pbd_unmis) VALUES ('PROVA', 'C', 1, 1, 'VITE', 'Vite', 4, 'Taglio', 'PZ');" &
            "INSERT INTO budget (codditt, bu_tipork, bu_escomp, bu_commeca, bu_codcena, bu_codcfam, bu_riga, bu_subcommeca) VALUES ('PROVA', 'C', 0, 55, 0, ' ', 2, 'VECCHIA')")
    Assert.True(db.Menu.GeneraNumcommeca_CreaBudget(TestDb.Ditta, 55))
    Assert.Equal("1 S1 500;2 VECCHIA ", Lista("SELECT bu_riga, bu_subcommeca, bu_conto FROM budget WHERE bu_commeca = 55 ORDER BY bu_riga"))
    Assert.Equal("VITE", Lista("SELECT bud_codart FROM budgetd WHERE bud_commeca = 55 AND bud_riga = 1 AND bud_rigaa = 1"))
  End Sub
#End Region
End Class
