''' <summary>
''' Checks the unit-of-measure helpers of CLDLBMENU: quantity and price conversions between an
''' article's main unit, package, second unit and formula unit, plus the related lookups. The
''' constructor inserts VITE with every unit filled in, and NOFORM with zero factors and a blank
''' formula for the error paths. It also adds units for two companies and two currencies of
''' different precision. Each test reuses the dQta, bMis and strErr fields as output holders.
''' </summary>
Public Class UnitaMisuraTests
  Implements IDisposable

  Private ReadOnly db As New TestDb
  Private dQta As Decimal
  Private bMis As Boolean
  Private strErr As String = ""

  Public Sub New()
    ' VITE: main unit PZ, package CF of 12, second unit KG (2.5 KG per PZ), formula unit MQ
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4, ar_umintra2, ar_umpdapr, ar_umpdapra, ar_pesolor, ar_pesonet) " &
            "VALUES ('PROVA', 'VITE', 'PZ', 'CF', 12, 'KG', 2.5, 'a*b*n', 'MQ', 'C', 'S', 'C', 1.5, 1.2);" &
            "INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4, ar_umintra2) " &
            "VALUES ('PROVA', 'NOFORM', 'PZ', 'CF', 0, 'KG', 0, ' ', 'MQ', 'S');" &
            "INSERT INTO tabumis (codditt, tb_codumis) VALUES ('PROVA', 'PZ'); INSERT INTO tabumis (codditt, tb_codumis) VALUES ('PROVA', 'KG');" &
            "INSERT INTO tabumis (codditt, tb_codumis) VALUES ('ALTRA', 'LT');" &
            "INSERT INTO tabvalu (tb_codvalu, tb_ndecpru) VALUES (0, 2); INSERT INTO tabvalu (tb_codvalu, tb_ndecpru) VALUES (1, 4);" &
            "INSERT INTO tabmaga (codditt, tb_codmaga, tb_flclavo) VALUES ('PROVA', 1, 'N'); INSERT INTO tabmaga (codditt, tb_codmaga, tb_flclavo) VALUES ('PROVA', 2, 'X')")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  <Fact>
  Public Sub GestioneUMPrezzo_PerProgrammaETipo()
    ' orders read ar_umpdapra ("C": the package), receipts ar_umpdapr ("S": the second unit)
    Assert.True(db.Menu.GestioneUMPrezzo(True, "bsorgsor", "O", False, "VITE", "CF", TestDb.Ditta))
    ' The case of the program name does not matter. For type R the second unit KG qualifies and
    ' the package does not.
    Assert.True(db.Menu.GestioneUMPrezzo(True, "BSORGSOR", "R", False, "VITE", "KG", TestDb.Ditta))
    Assert.False(db.Menu.GestioneUMPrezzo(True, "BSORGSOR", "R", False, "VITE", "CF", TestDb.Ditta))
    ' Another program gives False, and so does False as the first argument.
    Assert.False(db.Menu.GestioneUMPrezzo(True, "BSVEFDIN", "O", False, "VITE", "CF", TestDb.Ditta))
    Assert.False(db.Menu.GestioneUMPrezzo(False, "BSORGSOR", "O", False, "VITE", "CF", TestDb.Ditta))
  End Sub

  <Fact>
  Public Sub IsTerzista_DaFlagMagazzino()
    ' Warehouse 2 has tb_flclavo X; warehouse 9 has no row.
    Assert.True(db.Menu.IsTerzista(TestDb.Ditta, 2))
    Assert.False(db.Menu.IsTerzista(TestDb.Ditta, 1))
    Assert.False(db.Menu.IsTerzista(TestDb.Ditta, 9))
  End Sub

  <Fact>
  Public Sub ConvQuantUMP_Confezione()
    ' Lowercase codes still match: 3 packs × 12 = 36 pieces.
    Assert.True(db.Menu.ConvQuantUMP(TestDb.Ditta, "vite", "cf", 3, 0, 0, 0, dQta, bMis, strErr))
    Assert.Equal(36D, dQta)
    Assert.False(bMis)
  End Sub

  <Fact>
  Public Sub ConvQuantUMP_SecondaUnitaEFormula()
    ' 10 KG / 2.5 KG per piece = 4 pieces.
    Assert.True(db.Menu.ConvQuantUMP(TestDb.Ditta, "VITE", "KG", 10, 0, 0, 0, dQta, bMis, strErr))
    Assert.Equal(4D, dQta)
    ' MQ through the formula a*b*n: 2 pieces of 0.5 x 1.5
    Assert.True(db.Menu.ConvQuantUMP(TestDb.Ditta, "VITE", "MQ", 2, 0.5D, 1.5D, 0, dQta, bMis, strErr))
    Assert.Equal(1.5D, dQta)
    Assert.True(bMis)
  End Sub

  <Fact>
  Public Sub ConvQuantUMP_Errori()
    ' LT exists only for company ALTRA.
    Assert.False(db.Menu.ConvQuantUMP(TestDb.Ditta, "VITE", "LT", 1, 0, 0, 0, dQta, bMis, strErr))
    Assert.Contains("LT", strErr)
    ' NOFORM's conversion factor is 0.
    Assert.False(db.Menu.ConvQuantUMP(TestDb.Ditta, "NOFORM", "KG", 1, 0, 0, 0, dQta, bMis, strErr))
    Assert.Contains("diversi da 0", strErr)
    Assert.False(db.Menu.ConvQuantUMP(TestDb.Ditta, "NESSUNO", "PZ", 1, 0, 0, 0, dQta, bMis, strErr))
    Assert.Contains("inesistente", strErr)
  End Sub

  <Fact>
  Public Sub ConvQuantUM_TraUnitaDellArticolo()
    ' 2 packs = 24 pieces, and 24 × 2.5 = 60 KG.
    Assert.True(db.Menu.ConvQuantUM(TestDb.Ditta, "VITE", "CF", 2, 0, 0, 0, "KG", dQta, strErr))
    Assert.Equal(60D, dQta)
    Assert.True(db.Menu.ConvQuantUM(TestDb.Ditta, "VITE", "PZ", 24, 0, 0, 0, "CF", dQta, strErr))
    Assert.Equal(2D, dQta)
    ' main unit to the formula unit: 10 / formula(n = 10)
    Assert.True(db.Menu.ConvQuantUM(TestDb.Ditta, "VITE", "PZ", 3, 0.5D, 1, 0, "MQ", dQta, strErr))
    Assert.Equal(6D, dQta)
  End Sub

  <Fact>
  Public Sub ConvQuantUM_Errori()
    Assert.False(db.Menu.ConvQuantUM(TestDb.Ditta, "VITE", "PZ", 1, 0, 0, 0, "LT", dQta, strErr))
    Assert.Contains("destinazione", strErr)
    Assert.False(db.Menu.ConvQuantUM(TestDb.Ditta, "NOFORM", "KG", 1, 0, 0, 0, "PZ", dQta, strErr))
    Assert.Contains("diversi da 0", strErr)
    ' NOFORM's formula is blank.
    Assert.False(db.Menu.ConvQuantUM(TestDb.Ditta, "NOFORM", "MQ", 1, 0, 0, 0, "PZ", dQta, strErr))
    Assert.Contains("formula obbligatoria", strErr)
    ' An empty article code throws rather than returning False.
    Assert.Throws(Of NTSException)(Function() db.Menu.ConvQuantUM(TestDb.Ditta, "", "PZ", 1, 0, 0, 0, "KG", dQta, strErr))
  End Sub

  <Fact>
  Public Sub ConvQuantUMIntra2_UnitaScelta()
    ' ar_umintra2 "C": the quantity in packages
    Assert.True(db.Menu.ConvQuantUMIntra2(TestDb.Ditta, "VITE", "PZ", 36, 0, 0, 0, dQta))
    ' 36 pieces / 12 per pack = 3.
    Assert.Equal(3D, dQta)
    ' An unknown unit throws here, where ConvQuantUMP returns False.
    Assert.Throws(Of NTSException)(Function() db.Menu.ConvQuantUMIntra2(TestDb.Ditta, "VITE", "LT", 1, 0, 0, 0, dQta))
  End Sub

  <Fact>
  Public Sub ConvertiPrezzoperUM_ArrotondaAiDecimaliValuta()
    Dim dPrezzo As Decimal = 1.2345D
    db.Menu.ConvertiPrezzoperUM(TestDb.Ditta, "VITE", "CF", dPrezzo, 0)
    ' 1.2345 × 12 = 14.814, rounded to currency 0's 2 decimals.
    Assert.Equal(14.81D, dPrezzo)
    dPrezzo = 1D
    db.Menu.ConvertiPrezzoperUM(TestDb.Ditta, "VITE", "KG", dPrezzo, 1)
    ' Per KG the price is 1 / 2.5 = 0.4, within currency 1's 4 decimals.
    Assert.Equal(0.4D, dPrezzo)
  End Sub

  <Fact>
  Public Sub FormulaVal_ValutaSuMisure()
    ' 2 × 3 + 1.5: the last argument fills k, and the fifth fills n.
    Assert.Equal(7.5D, db.Menu.FormulaVal("a*b+k", 2, 3, 0, 0, 1.5D))
    Assert.Equal(4D, db.Menu.FormulaVal("NTSIIf(n > 1, n * 2, 0)", 0, 0, 0, 2, 0))
    Assert.Throws(Of NTSException)(Function() db.Menu.FormulaValNET("a*", 1, 1, 1, 1, 1))
  End Sub

  <Fact>
  Public Sub TrovaArticoUnMis_UnitaArticoloODitta()
    ' The main, second, package and formula units, joined by §.
    Assert.Equal("PZ§KG§CF§MQ", db.Menu.TrovaArticoUnMis(TestDb.Ditta, "VITE"))
    ' Code d returns the company's tabumis units in alphabetical order, without ALTRA's LT.
    Assert.Equal("KG§PZ", db.Menu.TrovaArticoUnMis(TestDb.Ditta, "d"))
    ' An unknown article throws.
    Assert.Throws(Of NTSException)(Function() db.Menu.TrovaArticoUnMis(TestDb.Ditta, "NESSUNO"))
  End Sub

  <Fact>
  Public Sub CercaPesi_LordoENetto()
    Dim dLordo As Decimal, dNetto As Decimal
    db.Menu.CercaPesi(TestDb.Ditta, "VITE", dLordo, dNetto)
    ' The values are read from ar_pesolor and ar_pesonet.
    Assert.Equal(1.5D, dLordo)
    Assert.Equal(1.2D, dNetto)
  End Sub
End Class
