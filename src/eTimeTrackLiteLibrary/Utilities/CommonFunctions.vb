Imports System.Net
Imports System.Text.RegularExpressions

Namespace Global.eTimeTrackLiteLibrary.Utilities
    ''' <summary>
    ''' Checks and conversions that the Management classes share.
    ''' </summary>
    Public Module CommonFunctions
        ''' <summary>True when the text is a number (sign and decimal point allowed).</summary>
        Public Function ValidateNumeric(ByVal Value As String) As Boolean
            Return Regex.IsMatch(Trim(Value & ""), "^[-+]?(\d+\.?\d*|\.\d+)$")
        End Function

        ''' <summary>True when the text is a whole number.</summary>
        Public Function ValidateInteger(ByVal Value As String) As Boolean
            Return Regex.IsMatch(Trim(Value & ""), "^[-+]?\d+$")
        End Function

        ''' <summary>True when the text holds a character that is not allowed: [ ] ' ! @ % #</summary>
        Public Function CheckSpecialCharacters(ByVal Value As String) As Boolean
            Return (Value & "").IndexOfAny("[]'!@%#".ToCharArray()) >= 0
        End Function

        ''' <summary>True for a dotted IPv4 address of four numbers from 0 to 255.</summary>
        Public Function IsValidIPAddress(ByVal Value As String) As Boolean
            Return Regex.IsMatch(Value & "", "^((25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)\.){3}(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)$")
        End Function

        Public Function IsValidEMailAddress(ByVal Value As String) As Boolean
            Return Regex.IsMatch(Value & "", "^[\w.+-]+@[\w-]+(\.[\w-]+)+$")
        End Function

        ''' <summary>The week of the month that the date falls in, as digits "1" to "5".</summary>
        Public Function CalculateWeekNumberForAtt(ByVal Value As Date) As String
            Return CStr((Value.Day - 1) \ 7 + 1)
        End Function

        ''' <summary>The week of the month that the date falls in: "1st", "2nd", "3rd", "4th" or "5th".</summary>
        Public Function CalculateWeekNumber(ByVal Value As Date) As String
            Return New String() {"1st", "2nd", "3rd", "4th", "5th"}((Value.Day - 1) \ 7)
        End Function

        ''' <summary>Splits a code such as "EMP012" into its text part "EMP" and its number 12.</summary>
        Public Sub BreakStringIntoStringandNumber(ByVal Code As String, ByRef StringPart As String, ByRef NumericPart As Integer)
            Dim objMatch As Match = Regex.Match(Trim(Code & ""), "^(.*?)(\d*)$")
            StringPart = objMatch.Groups(1).Value
            NumericPart = If(objMatch.Groups(2).Value = "", 0, CInt(objMatch.Groups(2).Value))
        End Sub
    End Module
End Namespace
