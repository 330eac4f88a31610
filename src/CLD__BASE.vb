Option Strict Off
Option Explicit On
Imports System.Data.Common

''' <summary>
''' The base of the data classes: the database connection, recordsets, transactions, settings,
''' numerators and the code lookups they share.
''' </summary>
Public Class CLD__BASE

  Public oApp As CLE__APP
  ''' <summary>The customisation class whose same-named methods replace the standard ones.</summary>
  Public CustomClass As Object = Nothing
  ''' <summary>The simplified ("friendly") edition of the program.</summary>
  Public FRIENDLY As Boolean = False

  Private dbTrans As DbTransaction = Nothing
  Private dbTransConn As DbConnection = Nothing

  Public Overridable Sub Init(ByVal Applic As CLE__APP)
    oApp = Applic
  End Sub

#Region " Connections and commands "
  ''' <summary>A new open connection to the database of that type.</summary>
  Public Function ApriDB(Optional ByVal tipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZIENDA) As DbConnection
    Dim conn As DbConnection = oApp.Db.Factory.CreateConnection
    conn.ConnectionString = oApp.Db.ConnectionString
    conn.Open()
    Return conn
  End Function

  Public Sub ApriTrans(ByVal dbConn As DbConnection)
    dbTrans = dbConn.BeginTransaction
    dbTransConn = dbConn
  End Sub

  Public Sub ChiudiTrans()
    dbTrans.Commit()
    dbTrans = Nothing
    dbTransConn = Nothing
  End Sub

  Public Sub AnnullaTrans()
    dbTrans.Rollback()
    dbTrans = Nothing
    dbTransConn = Nothing
  End Sub

  Public ReadOnly Property IsInTrans As Boolean
    Get
      Return dbTrans IsNot Nothing
    End Get
  End Property

  ''' <summary>A command on dbConn, or on a new connection when dbConn is Nothing; a command on the
  ''' connection of the open transaction joins it.</summary>
  Private Function NewCommand(ByVal strSQL As String, ByVal tipo As CLE__APP.DBTIPO, ByVal dbConn As DbConnection, ByRef bOwnConn As Boolean) As DbCommand
    bOwnConn = dbConn Is Nothing
    If bOwnConn Then dbConn = ApriDB(tipo)
    Dim cmd As DbCommand = dbConn.CreateCommand
    cmd.CommandText = strSQL
    If dbTrans IsNot Nothing AndAlso dbConn Is dbTransConn Then cmd.Transaction = dbTrans
    Return cmd
  End Function

  Private Function Parametri(ByVal cmd As DbCommand, ByVal ParamArray values() As Object) As DbCommand
    For i As Integer = 0 To values.Length - 1
      Dim p As DbParameter = cmd.CreateParameter
      p.ParameterName = "@p" & i
      p.Value = If(values(i), DBNull.Value)
      cmd.Parameters.Add(p)
    Next
    Return cmd
  End Function

  Private Sub Fill(ByVal cmd As DbCommand, ByVal dtt As DataTable)
    Using rd As DbDataReader = cmd.ExecuteReader
      Dim rows As New List(Of Object())
      While rd.Read
        Dim arr(rd.FieldCount - 1) As Object
        rd.GetValues(arr)
        rows.Add(arr)
      End While
      For i As Integer = 0 To rd.FieldCount - 1
        Dim strName As String = rd.GetName(i)
        ' a repeated name gets a number, as a DataAdapter names it (tb_npromo, tb_npromo1)
        Dim nDup As Integer = 0
        While dtt.Columns.Contains(strName & If(nDup = 0, "", nDup.ToString)) : nDup += 1 : End While
        If nDup > 0 Then strName &= nDup
        Dim t As Type = Nothing
        Try
          If rd.GetDataTypeName(i) <> "" Then t = rd.GetFieldType(i)
        Catch
        End Try
        ' a computed column: the type of its values
        For Each arr As Object() In rows
          If t IsNot Nothing OrElse IsDBNull(arr(i)) Then Continue For
          t = arr(i).GetType
        Next
        For Each arr As Object() In rows
          If IsDBNull(arr(i)) OrElse arr(i).GetType Is t Then Continue For
          t = If(TypeOf arr(i) Is String OrElse t Is GetType(String), GetType(String), GetType(Double))
        Next
        dtt.Columns.Add(strName, If(t, GetType(String)))
      Next
      dtt.BeginLoadData()
      For Each arr As Object() In rows
        dtt.LoadDataRow(arr, True)
      Next
      dtt.EndLoadData()
    End Using
  End Sub

  Private Function LeggiTabella(ByVal cmd As DbCommand, ByVal bOwnConn As Boolean, ByVal dtt As DataTable) As DataTable
    Try
      Fill(cmd, dtt)
      Return dtt
    Finally
      If bOwnConn Then cmd.Connection.Close()
    End Try
  End Function

  ''' <summary>The rows of a query.</summary>
  Public Function OpenRecordset(ByVal strSQL As String) As DataTable
    Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, CType(Nothing, DbConnection))
  End Function

  Public Function OpenRecordset(ByVal strSQL As String, ByVal tipo As CLE__APP.DBTIPO) As DataTable
    Return OpenRecordset(strSQL, tipo, CType(Nothing, DbConnection))
  End Function

  Public Function OpenRecordset(ByVal strSQL As String, Optional ByVal tipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZIENDA, _
                                Optional ByVal dbConn As DbConnection = Nothing) As DataTable
    Dim bOwnConn As Boolean
    Return LeggiTabella(NewCommand(strSQL, tipo, dbConn, bOwnConn), bOwnConn, New DataTable)
  End Function

  ''' <summary>The rows of a query as the table "tabella" of a DataSet (of ds, when one is given).
  ''' tabella is an Object so that a literal Nothing in its place picks the DataTable form.</summary>
  Public Function OpenRecordset(ByVal strSQL As String, Optional ByVal tipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZIENDA, Optional ByVal tabella As Object = "Table", _
                                Optional ByVal ds As DataSet = Nothing, Optional ByVal dbConn As DbConnection = Nothing) As DataSet
    Dim bOwnConn As Boolean
    If ds Is Nothing Then ds = New DataSet
    If ds.Tables.Contains(tabella) Then ds.Tables.Remove(tabella)
    ds.Tables.Add(LeggiTabella(NewCommand(strSQL, tipo, dbConn, bOwnConn), bOwnConn, New DataTable(tabella)))
    Return ds
  End Function

  ''' <summary>Runs a statement; returns the rows it touched.</summary>
  Public Function Execute(ByVal strSQL As String, Optional ByVal tipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZIENDA, _
                          Optional ByVal dbConn As DbConnection = Nothing) As Integer
    Dim bOwnConn As Boolean
    Dim cmd As DbCommand = NewCommand(strSQL, tipo, dbConn, bOwnConn)
    Try
      Return cmd.ExecuteNonQuery
    Finally
      If bOwnConn Then cmd.Connection.Close()
    End Try
  End Function

  ''' <summary>The rows of a query whose values are the parameters @p0, @p1, ...</summary>
  Protected Function Leggi(ByVal dbConn As DbConnection, ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable
    Dim bOwnConn As Boolean
    Return LeggiTabella(Parametri(NewCommand(strSQL, CLE__APP.DBTIPO.DBAZIENDA, dbConn, bOwnConn), values), bOwnConn, New DataTable)
  End Function

  Private Sub Scrivi(ByVal dbConn As DbConnection, ByVal strSQL As String, ByVal ParamArray values() As Object)
    Dim bOwnConn As Boolean
    Dim cmd As DbCommand = Parametri(NewCommand(strSQL, CLE__APP.DBTIPO.DBAZIENDA, dbConn, bOwnConn), values)
    Try
      cmd.ExecuteNonQuery()
    Finally
      If bOwnConn Then cmd.Connection.Close()
    End Try
  End Sub
#End Region

#Region " Settings "
  ''' <summary>A program setting from REGPROP, or strDefault when none is stored.</summary>
  Public Function GetSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strNome As String, _
                                ByVal strDefault As String, Optional ByVal strSezioneUt As String = "", Optional ByVal strDefaultUt As String = "") As String
    Return GetSettingBusDitt("", strProg, strSezione, strSottosez, strNome, strDefault, strSezioneUt, strDefaultUt)
  End Function

  ''' <summary>A company's setting from REGPROP, else the program-wide one, else strDefault.</summary>
  Public Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strNome As String, _
                                    ByVal strDefault As String, Optional ByVal strSezioneUt As String = "", Optional ByVal strDefaultUt As String = "") As String
    Dim cmd As DbCommand = Parametri(ApriDB(CLE__APP.DBTIPO.DBREGISTRO).CreateCommand, strDitta, strProg, strSezione, strSottosez, strNome)
    cmd.CommandText = "SELECT rp_ditta, rp_valore FROM regprop WHERE rp_ditta IN (@p0, '') AND rp_liv1 = @p1 AND rp_liv2 = @p2 AND rp_liv3 = @p3 AND rp_nomprop = @p4 ORDER BY rp_ditta DESC"
    Dim dtt As DataTable = LeggiTabella(cmd, True, New DataTable)
    If dtt.Rows.Count = 0 Then Return strDefault
    Return NTSCStr(dtt.Rows(0)("rp_valore"))
  End Function
#End Region

#Region " Lookups "
  ''' <summary>
  ''' True when the code exists in that table (strTipo "S": a text code, "N": a number); the row
  ''' goes into dttOut when one is passed. ANALOTTI takes the article as its second key.
  ''' </summary>
  Public Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipo As String, _
                              Optional ByVal strDescr As String = "", Optional ByRef dttOut As DataTable = Nothing, _
                              Optional ByVal strChiave2 As String = "", Optional ByVal strChiave3 As String = "", Optional ByVal strChiave4 As String = "") As Boolean
    Dim strKey As String
    Dim bDitta As Boolean = True
    Select Case strTabella.ToUpper
      Case "ARTICO" : strKey = "ar_codart"
      Case "ANADITAC" : strKey = "codditt"
      Case "ANALOTTI" : strKey = "alo_lotto"
      Case "TABSCEN"
        strKey = "tb_codscen"
        bDitta = False
      Case "TABCAUC"
        strKey = "tb_codcauc"
        bDitta = False
      Case Else : strKey = "tb_cod" & strTabella.Substring(3).ToLower
    End Select
    Dim oCodice As Object = If(strTipo = "S", CObj(strCodice), CObj(NTSCDec(strCodice)))
    Dim strSQL As String = "SELECT * FROM " & strTabella.ToLower & " WHERE " & strKey & " = @p0"
    If bDitta Then strSQL &= " AND codditt = @p1"
    If strTabella.ToUpper = "ANALOTTI" Then strSQL &= " AND alo_codart = @p2"
    Dim dtt As DataTable = Leggi(Nothing, strSQL, oCodice, strDitta, strChiave2)
    If dttOut IsNot Nothing Then
      dttOut.Clear()
      dttOut.Merge(dtt)
    End If
    Return dtt.Rows.Count > 0
  End Function

  ''' <summary>Every unit of measure of the company (tabumis).</summary>
  Public Sub CaricaUmMis(ByVal strDitta As String, ByRef dttOut As DataTable)
    dttOut.Clear()
    dttOut.Merge(Leggi(Nothing, "SELECT * FROM tabumis WHERE codditt = @p0 ORDER BY tb_codumis", strDitta))
  End Sub

  ''' <summary>The decimals of a unit price in a currency (tabvalu); 0 is the company's currency.</summary>
  Public Function TrovaNdecSuPrzUn(ByVal nCodvalu As Integer) As Integer
    Dim dtt As DataTable = Leggi(Nothing, "SELECT tb_ndecpru FROM tabvalu WHERE tb_codvalu = @p0", nCodvalu)
    Return NTSCInt(dtt.Rows(0)("tb_ndecpru"))
  End Function

  ''' <summary>The exchange rate of a currency valid on a date (the latest one given on or before
  ''' it, in units of the currency for one unit of the company's currency); 0 when there is none.</summary>
  Public Function CercaCambioDiOggi(ByVal nCodvalu As Integer, ByVal strData As String) As Decimal
    Dim dtt As DataTable = Leggi(Nothing, "SELECT ca_cambio FROM cambi WHERE ca_codvalu = @p0 AND ca_data <= @p1 ORDER BY ca_data DESC", _
                                 nCodvalu, NTSCDate(strData).ToString(IsoFormat, Globalization.CultureInfo.InvariantCulture))
    If dtt.Rows.Count = 0 Then Return 0
    Return NTSCDec(dtt.Rows(0)("ca_cambio"))
  End Function

  ''' <summary>An amount converted at the rate dCambio (as CercaCambioDiOggi gives it; 0: the rate of
  ''' dtData): bInValuta from the company's currency into currency nCodvalu, else back. bArrotonda
  ''' rounds it to the unit-price decimals of the currency reached.</summary>
  Public Function ConvImpEur(ByVal bInValuta As Boolean, ByVal dImporto As Decimal, ByVal nCodvalu As Integer, ByVal dtData As Date, _
                             ByVal dCambio As Decimal, ByVal bArrotonda As Boolean) As Decimal
    If dCambio = 0 Then dCambio = CercaCambioDiOggi(nCodvalu, dtData.ToShortDateString)
    If dCambio = 0 Then Return 0
    Dim dRet As Decimal = If(bInValuta, dImporto * dCambio, dImporto / dCambio)
    If bArrotonda Then dRet = ArrDbl(dRet, TrovaNdecSuPrzUn(If(bInValuta, nCodvalu, 0)))
    Return dRet
  End Function

  ''' <summary>The FROM text joining the document headers (testmag) to their lines (movmag).</summary>
  Public ReadOnly Property strJoinTestmagMovmag As String
    Get
      Return "testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt AND testmag.tm_tipork = movmag.mm_tipork" & _
             " AND testmag.tm_anno = movmag.mm_anno AND testmag.tm_serie = movmag.mm_serie AND testmag.tm_numdoc = movmag.mm_numdoc"
    End Get
  End Property
#End Region

#Region " Numerators "
  ''' <summary>The next number of a numerator (company, type, series, year): the last one used plus one.</summary>
  Public Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                          ByVal bAggiorna As Boolean, Optional ByVal dbConn As DbConnection = Nothing) As Integer
    Dim dtt As DataTable = Leggi(dbConn, "SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numanno = @p3", _
                                 strDitta, strTipo, strSerie, nAnno)
    If dtt.Rows.Count = 0 Then Return 1
    Return NTSCInt(dtt.Rows(0)("tb_numprog")) + 1
  End Function

  ''' <summary>Stores lNumero as the last number used by a numerator and returns it.</summary>
  Public Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNumero As Integer, _
                          ByVal bInTrans As Boolean, ByVal bControlla As Boolean, ByVal strNote As String, ByVal dbConn As DbConnection) As Integer
    Dim dtt As DataTable = Leggi(dbConn, "SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numanno = @p3", _
                                 strDitta, strTipo, strSerie, nAnno)
    If dtt.Rows.Count = 0 Then
      Scrivi(dbConn, "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4)", strDitta, strTipo, strSerie, nAnno, lNumero)
    Else
      Scrivi(dbConn, "UPDATE tabnuma SET tb_numprog = @p4 WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numanno = @p3", strDitta, strTipo, strSerie, nAnno, lNumero)
    End If
    Return lNumero
  End Function
#End Region

#Region " INSERT lists "
  Private Function ColonneInsert(ByVal dtt As DataTable, ByVal strPrefisso As String) As List(Of DataColumn)
    Dim l As New List(Of DataColumn)
    For Each dc As DataColumn In dtt.Columns
      If dc.ColumnName.ToLower = "codditt" OrElse dc.ColumnName.ToLower.StartsWith(strPrefisso.ToLower) Then l.Add(dc)
    Next
    Return l
  End Function

  ''' <summary>"(codditt, col, ...)": the table's columns with that prefix, and its company.</summary>
  Public Function GetQueryInsertField(ByVal dtt As DataTable, ByVal strPrefisso As String, Optional ByVal strAlias As String = "") As String
    Return "(" & String.Join(", ", ColonneInsert(dtt, strPrefisso).Select(Function(dc) dc.ColumnName)) & ")"
  End Function

  ''' <summary>"(value, ...)": the row's values of GetQueryInsertField's columns, as SQL literals.</summary>
  Public Function GetQueryInsertValue(ByVal dtt As DataTable, ByVal dtr As DataRow, ByVal strPrefisso As String, Optional ByVal strAlias As String = "") As String
    Dim l As New List(Of String)
    For Each dc As DataColumn In ColonneInsert(dtt, strPrefisso)
      Dim o As Object = dtr(dc)
      If IsDBNull(o) Then
        l.Add("NULL")
      ElseIf TypeOf o Is Date Then
        l.Add(CDataOraSQL(o))
      ElseIf TypeOf o Is String Then
        l.Add(CStrSQL(o))
      ElseIf TypeOf o Is Boolean Then
        l.Add(If(CBool(o), "1", "0"))
      Else
        l.Add(CDblSQL(o))
      End If
    Next
    Return "(" & String.Join(", ", l) & ")"
  End Function
#End Region

#Region " Postings, reports and lots "
  ''' <summary>An account of the kind stored in scaden.sc_conto from a pair (contropartita, account):
  ''' the account of contropartita nControp (tabcove) when one is given, else nConto.</summary>
  Public Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal nControp As Integer, ByVal nConto As Integer) As Integer
    If nControp <> 0 Then
      Dim dtt As DataTable = Leggi(Nothing, "SELECT tb_concova FROM tabcove WHERE codditt = @p0 AND tb_codcove = @p1", strDitta, nControp)
      If dtt.Rows.Count > 0 Then Return NTSCInt(dtt.Rows(0)("tb_concova"))
    End If
    Return nConto
  End Function

  ''' <summary>The VAT settlement (liqiva) of the period holding the posting date is no longer valid.</summary>
  Public Sub InvalidaLiqIVA(ByVal strDitta As String, ByVal strDatreg As String, ByVal dbConn As DbConnection)
    Scrivi(dbConn, "UPDATE liqiva SET li_flvalida = 'N' WHERE codditt = @p0 AND li_datini <= @p1 AND li_datfin >= @p1", strDitta, NTSCDate(strDatreg))
  End Sub

  ''' <summary>"C", a posting deleted: the declaration of intent nAnno/nNumero of the customer (strTipo "C")
  ''' or supplier ("F") that it referred to is no longer closed.</summary>
  Public Sub GestisciFlagChiusura(ByVal strOperazione As String, ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal nNumero As Integer, ByVal dbConn As DbConnection)
    If strOperazione = "C" Then
      Scrivi(dbConn, "UPDATE dicint SET di_flchiusa = 'N' WHERE codditt = @p0 AND di_tipo = @p1 AND di_anno = @p2 AND di_numero = @p3", strDitta, strTipo, nAnno, nNumero)
    End If
  End Sub

  ''' <summary>Adds the caller's extra search (a condition over the query's tables) to the WHERE
  ''' clause strWhere with AND, so that further AND terms can follow; an empty search adds nothing.</summary>
  Public Sub TraduciWhere(ByVal strQuery As String, ByRef strWhere As String)
    If NTSCStr(strQuery).Trim = "" Then Return
    strWhere &= " AND (" & strQuery & ")"
  End Sub

  ''' <summary>A new lot number for a company that numbers its lots itself: the highest one in
  ''' analotti plus one (1 for the first lot).</summary>
  Public Function LottoxCreaID(ByVal strDitta As String, ByRef lId As Integer) As Boolean
    Dim dtt As DataTable = Leggi(Nothing, "SELECT MAX(alo_lotto) AS lotto FROM analotti WHERE codditt = @p0", strDitta)
    lId = NTSCInt(dtt.Rows(0)("lotto")) + 1
    Return True
  End Function
#End Region

End Class
