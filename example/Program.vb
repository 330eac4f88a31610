Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports SqlServerStandIn
Imports SytaVan

''' <summary>
''' Makes a fresh stand-in database from Schema.sql with a few rows, creates the application
''' object and CLDLBMENU as the program does, and prints what some jobs return.
''' </summary>
Module Program
  Sub Main()
    Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
    Dim strFile As String = Path.Combine(Path.GetTempPath, "example.db")
    SqlServerStandInFactory.CreateDatabase(strFile, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))

    Dim oApp As New CLE__APP
    oApp.Ditta = "ESEMPIO"
    oApp.Db.Factory = SqlServerStandInFactory.Instance
    oApp.Db.ConnectionString = "Data Source=" & strFile
    Dim oMenu As New CLDLBMENU
    oMenu.Init(oApp)

    ' The company code 'ESEMPIO' matches oApp.Ditta and the first argument of every later call, so
    ' those lookups address this row.
    oMenu.Execute("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_confez2, ar_qtacon2, ar_unmis2, ar_conver, ar_formula, ar_um4, ar_pesolor, ar_pesonet) " &
                  "VALUES ('ESEMPIO', 'TUBO', 'Tubo in rame', 'PZ', 'CF', 12, 'KG', 2.5, 'a*b*n', 'M2', 1.8, 1.5)")

    ' dQta, bMisure and strErr are shared by both conversion calls, so each print shows the most
    ' recent call's result.
    Dim dQta As Decimal, bMisure As Boolean, strErr As String = ""
    Console.WriteLine("Unità dell'articolo TUBO: " & oMenu.TrovaArticoUnMis("ESEMPIO", "TUBO"))
    oMenu.ConvQuantUMP("ESEMPIO", "TUBO", "CF", 3, 0, 0, 0, dQta, bMisure, strErr)
    Console.WriteLine("3 CF = " & dQta & " PZ")
    oMenu.ConvQuantUMP("ESEMPIO", "TUBO", "M2", 2, 0.5D, 1.5D, 0, dQta, bMisure, strErr)
    Console.WriteLine("2 pezzi da 0,5 x 1,5 m (formula a*b*n) = " & dQta & " PZ")
    Dim dLordo As Decimal, dNetto As Decimal
    oMenu.CercaPesi("ESEMPIO", "TUBO", dLordo, dNetto)
    Console.WriteLine("Peso lordo " & dLordo & ", netto " & dNetto)
  End Sub
End Module
