''' <summary>
''' Exercises lot creation, lot numbering, stock-based lot choice and shop-series checks of db.Menu
''' against data seeded in the constructor. Every test starts from two articles. LATTE keeps lots
''' under lot type 1, which gives 30 days to expiry, and has subgroup 4 as its quality code. VITE
''' keeps no lots. Lots 41 to 44 also exist. Results are read back through Lotto, which fetches an
''' analotti row by lot number, and some tests first add rows through Lotti or Negozi. Dates passed
''' to the menu are day/month/year strings, while date literals in assertions are month/day.
''' </summary>
Public Class LottiTests
  Implements IDisposable

  Private ReadOnly db As New TestDb

  Public Sub New()
    ' This seed is shared by every test: tabpqua makes subgroup 4 a quality code, and lots 41 to
    ' 43 of LATTE carry the codes AB00041, AB00042 and AB123, each with its own expiry and load
    ' date, which the numbering and search tests below rely on.
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_codtlox, ar_sotgru, ar_geslotti) VALUES ('PROVA', 'LATTE', 1, 4, 'S');" &
            "INSERT INTO artico (codditt, ar_codart, ar_codtlox, ar_sotgru, ar_geslotti) VALUES ('PROVA', 'VITE', 0, 9, 'N');" &
            "INSERT INTO tablotx (codditt, tb_codlotx, tb_ggscad, tb_tipocod1, tb_tipocod2) VALUES ('PROVA', 1, 30, 'A', 'P');" &
            "INSERT INTO tabpqua (codditt, tb_codpqua) VALUES ('PROVA', 4);" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'LATTE', 41, 'AB00041', '2024-03-01T00:00:00', '2024-01-02T00:00:00');" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'LATTE', 42, 'AB00042', '2024-02-01T00:00:00', '2024-01-05T00:00:00');" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'LATTE', 43, 'AB123', '2024-04-01T00:00:00', '2024-01-03T00:00:00');" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'VITE', 44, 'AB00099', '2024-04-01T00:00:00', '2024-01-03T00:00:00')")
  End Sub

  ''' <summary>
  ''' xUnit calls this after each test because the class implements IDisposable, so each test's
  ''' TestDb is released before the next one starts.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>
  ''' The (0) index throws when no such lot was written, so a missing row fails the test instead of
  ''' yielding Nothing.
  ''' </summary>
  Private Function Lotto(ByVal lId As Integer) As DataRow
    Return db.Rows("SELECT * FROM analotti WHERE alo_lotto = " & lId)(0)
  End Function

  <Fact>
  Public Sub CreaAnalottiDaLottox_NumeratoDallaDitta()
    ' With ac_lotti2 set, the test expects the lot number to follow the highest seeded one, 44 + 1
    ' = 45, and the typed text L-NUOVO to be stored only in alo_lottox.
    db.Exec("INSERT INTO anaditac (codditt, ac_lotti2) VALUES ('PROVA', 'S')")
    Dim lId As Integer, strErr As String = ""
    Assert.True(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "LATTE", "10/01/2024", "L-NUOVO", "IT", lId, strErr))
    Assert.Equal(45, lId)
    Dim r As DataRow = Lotto(45)
    Assert.Equal("L-NUOVO", r("alo_lottox"))
    ' Expiry is the document date plus the 30 days of lot type 1, so 10 January + 30 = 9 February
    ' 2024; preparation defaults to the document date and the quality code comes from subgroup 4.
    Assert.Equal(#2/9/2024#, CDate(r("alo_dtscad")))
    Assert.Equal(#1/10/2024#, CDate(r("alo_dtprep")))
    Assert.Equal(4, CInt(r("alo_codpqua")))
  End Sub

  <Fact>
  Public Sub CreaAnalottiDaLottox_CodiceDigitato()
    Dim lId As Integer, strErr As String = ""
    ' Without ac_lotti2 the numeric code becomes the lot number itself, so "77" is lot 77, and the
    ' two trailing day/month/year dates replace the preparation and expiry dates.
    Assert.True(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "VITE", "10/01/2024", "77", "IT", lId, strErr, "05/01/2024", "31/12/2024"))
    Dim r As DataRow = Lotto(77)
    Assert.Equal(#1/5/2024#, CDate(r("alo_dtprep")))
    Assert.Equal(#12/31/2024#, CDate(r("alo_dtscad")))
    ' an existing lot is not created again
    Assert.True(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "VITE", "10/01/2024", "44", "IT", lId, strErr))
    ' lId is set to the existing lot and the row count stays 1, so calling again with the same
    ' code adds no second row.
    Assert.Equal(44, lId)
    Assert.Equal(1, db.Rows("SELECT * FROM analotti WHERE alo_lotto = 44").Count)
  End Sub

  <Fact>
  Public Sub CreaAnalottiDaLottox_SenzaTipoLotto_ScadeAllaData()
    Dim lId As Integer, strErr As String = ""
    ' VITE has lot type 0, so no days are added and the expiry equals the document date of 10
    ' January 2024.
    Assert.True(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "VITE", "10/01/2024", "78", "IT", lId, strErr))
    Assert.Equal(#1/10/2024#, CDate(Lotto(78)("alo_dtscad")))
    ' subgroup 9 is no quality code
    Assert.Equal(0, CInt(Lotto(78)("alo_codpqua")))
  End Sub

  <Fact>
  Public Sub CreaAnalottiDaLottox_IdNonValido()
    Dim lId As Integer, strErr As String = ""
    ' A code that is not a whole number cannot be used as a lot number: the call returns False,
    ' fills strErr and writes no row.
    Assert.False(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "VITE", "10/01/2024", "ABC", "IT", lId, strErr))
    Assert.Contains("999999999", strErr)
    Assert.Equal(0, db.Rows("SELECT * FROM analotti WHERE alo_lottox = 'ABC'").Count)
  End Sub

  ''' <summary>
  ''' This class is handed to db.Menu.CustomClass. Its method mirrors the full nine-argument
  ''' signature, records the production date it receives and answers lot 9 without touching the
  ''' database, which shows whether a call was routed here.
  ''' </summary>
  Public Class CustomLotti
    Public DatProd As String
    Public Function CreaAnalottiDaLottox(ByVal strDitta As String, ByVal strCodart As String, ByVal strDatdoc As String, ByVal strLottox As String, ByVal strStatoProv As String,
                                         ByRef lId As Integer, ByRef strErr As String, ByVal strDatProd As String, ByVal strDatScad As String) As Boolean
      DatProd = strDatProd
      lId = 9
      Return True
    End Function
  End Class

  <Fact>
  Public Sub CreaAnalottiDaLottox_ClassePersonalizzataRiceveDataProduzione()
    Dim oCustom As New CustomLotti
    db.Menu.CustomClass = oCustom
    Dim lId As Integer, strErr As String = ""
    ' Once CustomClass is set, the call is expected to reach CustomLotti: lId 9 can only come from
    ' there, and DatProd shows strDatProd is passed through unchanged even with an empty expiry
    ' date.
    Assert.True(db.Menu.CreaAnalottiDaLottox(TestDb.Ditta, "VITE", "10/01/2024", "79", "IT", lId, strErr, "05/01/2024", ""))
    Assert.Equal("05/01/2024", oCustom.DatProd)
    Assert.Equal(9, lId)
  End Sub

  <Fact>
  Public Sub CreaAnalottiDaLottoxDoc_ScriveIlLotto()
    ' The Doc variant receives the expiry 28/02/2024, lot type 1 and lot number 50 as arguments;
    ' the test expects them stored as given, the document date as load date and the quality code
    ' from subgroup 4.
    Assert.True(db.Menu.CreaAnalottiDaLottoxDoc(TestDb.Ditta, "LATTE", "10/01/2024", "AB00043", "28/02/2024", 1, 50, "IT"))
    Dim r As DataRow = Lotto(50)
    Assert.Equal(1, CInt(r("alo_codlotx")))
    Assert.Equal(#2/28/2024#, CDate(r("alo_dtscad")))
    Assert.Equal(#1/10/2024#, CDate(r("alo_dtcarbus")))
    Assert.Equal(4, CInt(r("alo_codpqua")))
  End Sub

  <Fact>
  Public Sub CreaAnalottiDaLottoxDoc_GetProgr()
    ' AB123 has the wrong length, AB00099 is on an article without lots
    Assert.Equal(43, db.Menu.CreaAnalottiDaLottoxDoc_GetProgr(TestDb.Ditta, "AB"))
    Assert.Equal(1, db.Menu.CreaAnalottiDaLottoxDoc_GetProgr(TestDb.Ditta, "ZZ"))
  End Sub

  ''' <summary>
  ''' This helper adds stock for LATTE lots, asks for phase 0 lots in warehouse 1 for a 10 January
  ''' document, and returns their numbers comma-joined in result order. In warehouse 1, lot 41 holds
  ''' 5, lot 42 holds 3 and lot 43 holds 2; lot 43's 8 in warehouse 2 do not count, lot 45 was
  ''' loaded on 20 January, and lot 46 has zero stock.
  ''' </summary>
  Private Function Lotti(ByVal strTipo As String) As String
    db.Exec("INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 1, 41, 5);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 1, 42, 3);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 1, 43, 2);" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 2, 43, 8);" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'LATTE', 45, '2024-01-20T00:00:00', '2024-01-20T00:00:00');" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 1, 45, 1);" &
            "INSERT INTO analotti (codditt, alo_codart, alo_lotto, alo_dtscad, alo_dtcarbus) VALUES ('PROVA', 'LATTE', 46, '2024-01-20T00:00:00', '2024-01-01T00:00:00');" &
            "INSERT INTO lotcpro (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto, lp_esist) VALUES ('PROVA', 'LATTE', 0, 1, 46, 0)")
    Dim dtt As DataTable = Nothing
    Assert.True(db.Menu.ScaricaLottox_CercaLotti(TestDb.Ditta, "LATTE", 0, strTipo, "10/01/2024", 1, dtt))
    Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r("alo_lotto"))))
  End Function

  ''' <summary>
  ''' Order D sorts by expiry ascending: 42 (1 Feb), 41 (1 Mar), 43 (1 Apr).
  ''' </summary>
  <Fact>
  Public Sub ScaricaLottox_CercaLotti_PerScadenza()
    ' lot 45 is loaded after the document, lot 46 has no stock, warehouse 2 is another one
    Assert.Equal("42,41,43", Lotti("D"))
  End Sub

  <Fact>
  Public Sub ScaricaLottox_CercaLotti_UltimoCaricato()
    ' Order L puts the latest load date first: 42 (5 Jan), 43 (3 Jan), 41 (2 Jan).
    Assert.Equal("42,43,41", Lotti("L"))
  End Sub

  <Fact>
  Public Sub ScaricaLottox_CercaLotti_PrimoCaricato()
    ' Order F is the reverse, with the earliest load first: 41 (2 Jan), 43 (3 Jan), 42 (5 Jan).
    Assert.Equal("41,43,42", Lotti("F"))
  End Sub

  <Fact>
  Public Sub ScaricaLottox_CercaLotti_Manuale_Nessuno()
    ' Manual choice M still returns True but with an empty table, which String.Join turns into an
    ' empty string.
    Assert.Equal("", Lotti("M"))
  End Sub

  ''' <summary>
  ''' Tests call this before asking which series the head office or a single shop may use.
  ''' </summary>
  Private Sub Negozi()
    ' shop 1 is connected to the head office, shop 2 is not; series B is on a register of shop 1, C of shop 2
    db.Exec("INSERT INTO tabstab (codditt, tb_codstab, tb_seriedef) VALUES ('PROVA', 1, 'A');" &
            "INSERT INTO tabstab (codditt, tb_codstab, tb_seriedef) VALUES ('PROVA', 2, 'D');" &
            "INSERT INTO reoffconf (codditt, rc_codstab) VALUES ('PROVA', 1);" &
            "INSERT INTO tabrere (codditt, tb_codrere, tb_codstab) VALUES ('PROVA', 10, 1);" &
            "INSERT INTO tabrere (codditt, tb_codrere, tb_codstab) VALUES ('PROVA', 20, 2);" &
            "INSERT INTO tabrepc (codditt, tb_codrepc, tb_codrere) VALUES ('PROVA', 100, 10);" &
            "INSERT INTO tabrepc (codditt, tb_codrepc, tb_codrere) VALUES ('PROVA', 200, 20);" &
            "INSERT INTO repcrkconf (codditt, rc_codrepc, rc_serie) VALUES ('PROVA', 100, 'B');" &
            "INSERT INTO repcrkconf (codditt, rc_codrepc, rc_serie) VALUES ('PROVA', 200, 'C')")
  End Sub

  <Fact>
  Public Sub GPVSerieAmmessaServer_SerieDeiNegoziCollegati()
    Negozi()
    ' The head office is expected to refuse every series of connected shop 1 (its default A and
    ' its register series B) and to admit C and D, which belong to unconnected shop 2.
    Assert.False(db.Menu.GPVSerieAmmessaServer(TestDb.Ditta, "A"))
    Assert.False(db.Menu.GPVSerieAmmessaServer(TestDb.Ditta, "B"))
    Assert.True(db.Menu.GPVSerieAmmessaServer(TestDb.Ditta, "C"))
    Assert.True(db.Menu.GPVSerieAmmessaServer(TestDb.Ditta, "D"))
  End Sub

  <Fact>
  Public Sub GPVSerieAmmessaNegozio_SerieDelNegozio()
    Negozi()
    ' A shop admits its own default series A and the series B of its register, but not C, which
    ' belongs to another shop.
    Assert.True(db.Menu.GPVSerieAmmessaNegozio(TestDb.Ditta, "A", 1))
    Assert.True(db.Menu.GPVSerieAmmessaNegozio(TestDb.Ditta, "B", 1))
    Assert.False(db.Menu.GPVSerieAmmessaNegozio(TestDb.Ditta, "C", 1))
  End Sub

  <Fact>
  Public Sub GPVCheckNegozioDisconnesso()
    Negozi()
    Dim strTipo As String = ""
    ' Both shops give True, and strTipo is passed ByRef and reused between the calls: it becomes C
    ' for shop 1, which has a reoffconf row, and S for shop 2, which has none.
    Assert.True(db.Menu.GPVCheckNegozioDisconnesso(TestDb.Ditta, 1, strTipo))
    Assert.Equal("C", strTipo)
    Assert.True(db.Menu.GPVCheckNegozioDisconnesso(TestDb.Ditta, 2, strTipo))
    Assert.Equal("S", strTipo)
  End Sub
End Class
