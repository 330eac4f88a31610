Option Strict Off
Option Explicit On
Imports System.Collections
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The helpers every data class uses: SQL literals, null-safe conversions, rounding, errors and
''' the customisation hook.
''' </summary>
Public Module CLN__STD

  ''' <summary>Longest article code (artico.ar_codart).</summary>
  Public Const CodartMaxLen As Integer = 50

  Friend ReadOnly IsoFormat As String = "yyyy-MM-dd\THH:mm:ss"

#Region " SQL literals "
  ''' <summary>A quoted text literal; it also serves inside DataTable.Select.</summary>
  Public Function CStrSQL(ByVal oValue As Object) As String
    Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
  End Function

  ''' <summary>A number literal with the decimal point, from a number or a current-culture string.</summary>
  Public Function CDblSQL(ByVal oValue As Object) As String
    Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
  End Function

  ''' <summary>A date literal (time 00:00:00) from a Date or a current-culture string.</summary>
  Public Function CDataSQL(ByVal oValue As Object) As String
    If IsDataVuota(oValue) Then Return "NULL"
    Return "'" & NTSCDate(oValue).Date.ToString(IsoFormat, CultureInfo.InvariantCulture) & "'"
  End Function

  ''' <summary>A date and time literal from a Date or a current-culture string.</summary>
  Public Function CDataOraSQL(ByVal oValue As Object) As String
    If IsDataVuota(oValue) Then Return "NULL"
    Return "'" & NTSCDate(oValue).ToString(IsoFormat, CultureInfo.InvariantCulture) & "'"
  End Function

  Private Function IsDataVuota(ByVal oValue As Object) As Boolean
    Return oValue Is Nothing OrElse IsDBNull(oValue) OrElse (TypeOf oValue Is String AndAlso CStr(oValue).Trim = "") OrElse
           (TypeOf oValue Is Date AndAlso CDate(oValue) = Date.MinValue)
  End Function
#End Region

#Region " Null-safe conversions "
  Public Function NTSCStr(ByVal oValue As Object) As String
    If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
    Return CStr(oValue)
  End Function

  Public Function NTSCInt(ByVal oValue As Object) As Integer
    If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
    If TypeOf oValue Is String AndAlso Not IsNumeric(oValue) Then Return 0
    Return CInt(oValue)
  End Function

  Public Function NTSCDec(ByVal oValue As Object) As Decimal
    If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
    If TypeOf oValue Is String AndAlso Not IsNumeric(oValue) Then Return 0
    Return CDec(oValue)
  End Function

  Public Function NTSCDate(ByVal oValue As Object) As Date
    If IsDataVuota(oValue) Then Return Nothing
    If TypeOf oValue Is Date Then Return CDate(oValue)
    Dim dtRet As Date
    If Date.TryParseExact(CStr(oValue).Trim, IsoFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtRet) Then Return dtRet
    Return CDate(oValue)
  End Function
#End Region

  ''' <summary>Rounds half away from zero to nDec decimals.</summary>
  Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
    Return Math.Round(dValue, nDec, MidpointRounding.AwayFromZero)
  End Function

  ''' <summary>An Italian dd/MM/yyyy date as the current culture's short date string.</summary>
  Public Function IntSetDate(ByVal strData As String) As String
    Return Date.ParseExact(strData, "dd/MM/yyyy", CultureInfo.InvariantCulture).ToShortDateString
  End Function

  Public Function IsWin64Bit() As Boolean
    Return Environment.Is64BitProcess
  End Function

  ''' <summary>
  ''' The message of an error (an Exception or VB's Err) with the context the caller adds, written
  ''' to strLogFile when one is given.
  ''' </summary>
  Public Function GestError(ByVal oErr As Object, ByVal oObj As Object, Optional ByVal strInfo As String = "", _
                            Optional ByVal strInfoError As String = "", Optional ByVal strLogFile As String = "", _
                            Optional ByVal bShow As Boolean = True) As String
    Dim strMsg As String = If(TypeOf oErr Is Exception, DirectCast(oErr, Exception).Message, NTSCStr(oErr.Description))
    If Not TypeOf oErr Is NTSException Then
      If oObj IsNot Nothing Then strMsg = oObj.GetType.Name & ": " & strMsg
      If strInfo <> "" Then strMsg &= vbCrLf & strInfo
      If strInfoError <> "" Then strMsg &= vbCrLf & strInfoError
    End If
    If strLogFile <> "" Then IO.File.AppendAllText(strLogFile, Now.ToString("s") & " " & strMsg & vbCrLf)
    Return strMsg
  End Function

  ''' <summary>
  ''' Calls the method of oCustomClass that has the same name and number of parameters as
  ''' oMethod, with the values of args, copies its ByRef values back into args and its result into
  ''' oRet. Returns False, and the standard code runs, when no custom class handles it.
  ''' </summary>
  Public Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oCaller As Object, ByVal oMethod As MethodBase, _
                                            ByVal args As IList, ByRef oRet As Object) As Boolean
    If oCustomClass Is Nothing Then Return False
    Dim arr(args.Count - 1) As Object
    args.CopyTo(arr, 0)
    For Each mi As MethodInfo In oCustomClass.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
      If mi.Name = oMethod.Name AndAlso mi.GetParameters.Length = arr.Length Then
        oRet = mi.Invoke(oCustomClass, arr)
        For i As Integer = 0 To arr.Length - 1
          args(i) = arr(i)
        Next
        Return True
      End If
    Next
    Return False
  End Function

End Module
