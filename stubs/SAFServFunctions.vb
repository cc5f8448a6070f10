' Stand-in for the host program's service module (Mellaria.SAF.ServFunctions.SAFServFunctions),
' written from its callers in src/: params paths, SQL literals for the stand-in SQLite database,
' rounding, base currency, employee of the user, IBAN and BIC checks, UTF-8 text.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The value at the path Keys under Params; setting it makes the missing entries.</summary>
        Public Property ParamsValue(Params As ISAFParams, ParamArray Keys() As String) As Object
            Get
                Dim p = DirectCast(Params, SAFParams)
                For Each k In Keys
                    p = p.Child(k, False)
                    If p Is Nothing Then Return Nothing
                Next
                Return p.Value
            End Get
            Set(value As Object)
                Dim p = DirectCast(Params, SAFParams)
                For Each k In Keys
                    p = p.Child(k, True)
                Next
                p.Value = value
            End Set
        End Property

        ''' <summary>Parameter Index of a stored procedure call: SPParams/Index/DataType, Direction, Value, Size.</summary>
        Public Sub AddSPParams(Params As ISAFParams, Index As Integer, DataType As Integer, Direction As Integer, Optional Value As Object = Nothing, Optional Size As Integer = 0)
            Dim i = CStr(Index)
            ParamsValue(Params, "SPParams", i, "DataType") = DataType
            ParamsValue(Params, "SPParams", i, "Direction") = Direction
            ParamsValue(Params, "SPParams", i, "Value") = Value
            ParamsValue(Params, "SPParams", i, "Size") = Size
        End Sub

        ''' <summary>A date literal: 'yyyy-MM-dd', with the time when WithTime; NULL for an empty value when NullIfEmpty.</summary>
        Public Function SQLDate(Value As Object, Optional WithTime As Boolean = False, Optional NullIfEmpty As Boolean = False) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Trim(CStr(Value)) = "" Then
                Return If(NullIfEmpty, "NULL", "''")
            End If
            Return "'" & ToSQLDateText(CDate(Value), WithTime) & "'"
        End Function

        ''' <summary>The text a date is stored as in the stand-in database.</summary>
        Public Function ToSQLDateText(Value As Date, WithTime As Boolean) As String
            Return Value.ToString(If(WithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        End Function

        Public Function SQLDouble(Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Trim(CStr(Value)) = "" Then Return "0"
            Return CDbl(Value).ToString("R", CultureInfo.InvariantCulture)
        End Function

        Public Function Round(Value As Object, Digits As Integer) As Object
            Return Math.Round(CDec(If(IsDBNull(Value) OrElse Value Is Nothing, 0, Value)), Digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>The code of the base currency, the currency whose ID is option GRCurrency/BaseCurrency.</summary>
        Public Function BaseCurrencyCode(SAFConnect As ISAFConnect, Optional AtDate As Date = Nothing) As String
            Dim c = SAFConnect.Parent.InitObject("GRCurrency", "", "ID=" & CLng(Val(CStr(SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)))))
            If c Is Nothing OrElse c.EOF Then Return ""
            Return CStr(c.Field("Code"))
        End Function

        ''' <summary>The employee of the current user (SAFUser.IDEREmployee), or 0.</summary>
        Public Function GetEmployeeID(SAFConnect As ISAFConnect) As Object
            Dim u = SAFConnect.Parent.InitObject("SAFUser", "", "ID=" & SAFConnect.UserID)
            If u Is Nothing OrElse u.EOF OrElse u.Field("IDEREmployee") Is Nothing Then Return 0
            Return CInt(u.Field("IDEREmployee"))
        End Function

        ''' <summary>ISO 13616 check: the IBAN without spaces, upper case, when valid; else a message.</summary>
        Public Function CheckIBAN(Account As String) As String
            Dim iban = UCase(Replace(Convert.ToString(Account), " ", ""))
            Dim ok = iban.Length >= 15 AndAlso iban.Length <= 34 AndAlso iban Like "[A-Z][A-Z]##*" AndAlso iban.All(Function(c) Char.IsLetterOrDigit(c) AndAlso c < ChrW(128))
            If ok Then
                Dim r = 0
                For Each c In iban.Substring(4) & iban.Substring(0, 4)
                    Dim d = If(Char.IsDigit(c), CStr(AscW(c) - 48), CStr(AscW(c) - 55))
                    For Each dc In d
                        r = (r * 10 + (AscW(dc) - 48)) Mod 97
                    Next
                Next
                ok = (r = 1)
            End If
            Return If(ok, iban, "Not a valid IBAN: " & Account)
        End Function

        ''' <summary>8 or 11 characters: bank (4 letters), country (2 letters), location (2), branch (3, optional).</summary>
        Public Function CheckBIC(BIC As String) As Boolean
            Dim b = Convert.ToString(BIC)
            If b.Length <> 8 AndAlso b.Length <> 11 Then Return False
            Return b.ToUpperInvariant() = b AndAlso b Like "[A-Z][A-Z][A-Z][A-Z][A-Z][A-Z]" & New String("?"c, b.Length - 6) AndAlso b.Substring(6).All(Function(c) Char.IsLetterOrDigit(c) AndAlso c < ChrW(128))
        End Function

        ''' <summary>The text's UTF-8 bytes, one character a byte.</summary>
        Public Function UTF8_Encode(Text As String) As String
            Return String.Concat(System.Text.Encoding.UTF8.GetBytes(Convert.ToString(Text)).Select(Function(b) ChrW(b)))
        End Function

    End Module

End Namespace
