Imports System.Globalization
Imports System.Text.RegularExpressions

'Procedures of the entry pages (add and edit a time or expense entry)
Partial Public Module mdlGProc

    'The abbreviated name of the current culture, as the month lists of the entry pages show it
    Public Function gf_ConvertMonthNumberToName(ByVal pMonth As String) As String
        Return CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedMonthName(CInt(pMonth))
    End Function

    'Day before month where the culture writes dates that way
    Public Sub gp_SetDDmonthDDdayLocation(ByVal pMonth As UI.WebControls.DropDownList, ByVal pDay As UI.WebControls.DropDownList)
        If CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower().StartsWith("d") AndAlso pMonth.Parent IsNot Nothing Then
            pMonth.Parent.Controls.Remove(pDay)
            pMonth.Parent.Controls.AddAt(pMonth.Parent.Controls.IndexOf(pMonth), pDay)
        End If
    End Sub

    'The plain text of a memo kept as RTF (a memo that is not RTF comes back as it is)
    Public Function CRTF2Text(ByVal pRTF As String) As String
        If Not pRTF.TrimStart().StartsWith("{\rtf") Then Return pRTF
        Dim strText As String = Regex.Replace(pRTF, "\{\\\*[^{}]*\}|\{\\(fonttbl|colortbl|stylesheet)[^{}]*(\{[^{}]*\}[^{}]*)*\}", "")
        strText = Regex.Replace(strText, "\\par[d]?\b ?", vbCrLf)
        strText = Regex.Replace(strText, "\\'([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
        strText = Regex.Replace(strText, "\\([{}\\])", "$1")
        strText = Regex.Replace(strText, "\\[a-zA-Z]+-?\d* ?|[{}]", "")
        Return strText.Trim()
    End Function

    'Text without control characters (line breaks and tabs stay)
    Public Function gf_CleanString(ByVal pText As String) As String
        Return Regex.Replace(pText, "[\x00-\x08\x0B\x0C\x0E-\x1F]", "")
    End Function

    'A number typed as the mobile pages send it (US form, "1,234.5") as a Decimal
    Public Function gf_ConvertUSNumToGlobalDecimal(ByVal pNumber As String) As Decimal
        Return Decimal.Parse(pNumber, NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function
End Module
