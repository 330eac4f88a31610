' Reads article weights and bank data from the company database (DBAZIENDA) with SQL text built by
' concatenation, and sends a posting deletion through a custom-override hook. Each method turns
' any exception into an NTSException built by GestError, which is given the failing SQL text where
' there is one. Weight and bank results come back through ByRef parameters, while the Boolean
' return is True on success.
Imports System.Reflection

Partial Public Class CLDLBMENU
    Inherits CLD__BASE

    ''' <summary>
    ''' The weights come from the first matching artico row; when no row matches, dPLordo and
    ''' dPNetto keep whatever values the caller passed in.
    ''' </summary>
    Public Overridable Sub CercaPesi(ByVal strDitta As String, ByVal strCodart As String, ByRef dPLordo As Decimal, ByRef dPNetto As Decimal)
        Dim ds As DataSet
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT ar_pesolor, ar_pesonet FROM artico WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_codart = " & CLN__STD.CStrSQL(strCodart)
            ds = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, "ARTICO", Nothing, Nothing)
            If ds.Tables("ARTICO").Rows.Count > 0 Then
                dPLordo = CLN__STD.NTSCDec(ds.Tables("ARTICO").Rows(0).Item("ar_pesolor"))
                dPNetto = CLN__STD.NTSCDec(ds.Tables("ARTICO").Rows(0).Item("ar_pesonet"))
            End If
            ds.Tables.Clear()
            ds.Dispose()
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Sub

    Public Overridable Function GetBancaFromConto(ByVal strDitta As String, ByVal lContobanca As Integer, ByRef nCodBanca As Integer) As Boolean
        Dim dt As DataTable
        Dim strSQL As String = ""

        dt = New DataTable()
        Try
            ' The value is reset before querying, so 0 means no bank is tied to account
            ' lContobanca; the first match wins if several rows exist.
            nCodBanca = 0
            strSQL = "select tb_codbanc from tabbanc where tb_conbanc = " & lContobanca & " and codditt = " & CLN__STD.CStrSQL(strDitta)
            dt = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
            If dt.Rows.Count > 0 Then
                nCodBanca = CLN__STD.NTSCInt(dt.Rows(0).Item("tb_codbanc"))
            End If
            dt.Clear()
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function GetCondban(ByVal strDitta As String, ByVal nCodbanc As Integer, ByVal nCodcauc As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' dttOut must already be a table here, because Clear is called on it; the reference is
            ' then replaced by the table OpenRecordset returns.
            dttOut.Clear()
            strSQL = "select cb_avaind, cb_ggvalu, cb_valfiss from condban" _
                    & " where cb_codbanc = " & nCodbanc.ToString _
                    & " and cb_causale = " & nCodcauc.ToString _
                    & " and codditt = " & CLN__STD.CStrSQL(strDitta)
            dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZIENDA, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function CancellaRegistrazione(strDitta As String, strDatreg As String, lNumreg As Integer, strPnInt As String) As Boolean

        Dim Params As System.Collections.ArrayList
        Dim objRet As Object = Nothing
        Dim args() As Object

        Try

            ' The values are listed in the method's own parameter order, the order handed to the
            ' custom hook.
            args = {strDitta, strDatreg, lNumreg, strPnInt}
            Params = New System.Collections.ArrayList(args)

            ' When a custom class handles this method, its result is converted with CBool and
            ' returned. Otherwise the five-argument overload runs with False as the extra
            ' argument.
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, MethodBase.GetCurrentMethod(), Params, objRet) Then
                Return CBool(objRet)
            End If

            Return CancellaRegistrazione(strDitta, strDatreg, lNumreg, strPnInt, False)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function


End Class
