' Stand-in for the host program's helper module (Mellaria.SAF.VB6Helper.VB6Helper), written from
' its callers in src/: a new params tree, and Format with the VB6 tokens that the library passes.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        ''' <summary>
        ''' VB6 Format: date formats (d, m, y, h, n, s tokens; m after h is minutes) read a date
        ''' string as a date; "Fixed" and digit formats format a number; "." gives the decimal
        ''' separator for 0.
        ''' </summary>
        Public Function Vb6Format(Value As Object, Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            If Format = "." Then Return If(CDbl(Value) = 0, CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, CDbl(Value).ToString("."))
            If String.Equals(Format, "Fixed", StringComparison.OrdinalIgnoreCase) Then Return CDbl(Value).ToString("0.00")
            If Not Regex.IsMatch(Format, "[dmyhns]", RegexOptions.IgnoreCase) Then Return CDbl(Value).ToString(Format)
            Dim d As Date = If(TypeOf Value Is Date, CDate(Value), ParseDate(CStr(Value)))
            Dim afterHour = False
            Return Regex.Replace(Format, "yyyy|yy|mm|m|dd|d|hh|h|nn|n|ss|s", Function(t)
                Dim tok = t.Value.ToLowerInvariant()
                Select Case tok
                    Case "yyyy" : Return d.ToString("yyyy")
                    Case "yy" : Return d.ToString("yy")
                    Case "mm", "m"
                        Dim v = If(afterHour, d.Minute, d.Month)
                        Return If(tok = "mm", v.ToString("00"), v.ToString())
                    Case "dd" : Return d.Day.ToString("00")
                    Case "d" : Return d.Day.ToString()
                    Case "hh", "h"
                        afterHour = True
                        Return If(tok = "hh", d.Hour.ToString("00"), d.Hour.ToString())
                    Case "nn" : Return d.Minute.ToString("00")
                    Case "n" : Return d.Minute.ToString()
                    Case "ss" : Return d.Second.ToString("00")
                    Case Else : Return d.Second.ToString()
                End Select
            End Function, RegexOptions.IgnoreCase)
        End Function

        Private Function ParseDate(Text As String) As Date
            Dim d As Date
            If Date.TryParseExact(Text.Trim(), {"yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "dd.MM.yyyy", "d.M.yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return CDate(Text)
        End Function

    End Module

End Namespace
