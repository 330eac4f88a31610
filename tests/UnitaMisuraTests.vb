Public Class UnitaMisuraTests
  Implements IDisposable

  Private ReadOnly db As New TestDb

  Public Sub New()
    db.Exec("INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4, ar_umintra2, ar_umpdapr, ar_umpdapra, ar_pesolor, ar_pesonet) " &
            "VALUES ('PROVA', 'VITE', 'PZ', 'CF', 12, 'KG', 2.5, 'a*b*n', 'MQ', 'C', 'S', 'C', 1.5, 1.2)")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  <Fact>
  Public Sub ConvQuantUMP_Confezione()
    Dim dQta As Decimal, bMis As Boolean, strErr As String = ""
    Assert.True(db.Menu.ConvQuantUMP(TestDb.Ditta, "vite", "cf", 3, 0, 0, 0, dQta, bMis, strErr))
    Assert.Equal(36D, dQta)
    Assert.False(bMis)
  End Sub
  <Fact>
  Public Sub FormulaValNET_Compila()
    Assert.Equal(7.5D, db.Menu.FormulaValNET("a*b+k", 2, 3, 0, 0, 1.5D))
  End Sub
End Class
