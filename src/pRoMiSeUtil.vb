Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>
        ''' Indexed by digit value.
        ''' </summary>
        Private Shared ReadOnly Digits() As String = {"ศูนย์", "หนึ่ง", "สอง", "สาม", "สี่", "ห้า", "หก", "เจ็ด", "แปด", "เก้า"}
        ''' <summary>
        ''' Indexed by a digit's position inside a group of six, units to hundred-thousands; each
        ''' higher group is joined with ล้าน.
        ''' </summary>
        Private Shared ReadOnly Places() As String = {"", "สิบ", "ร้อย", "พัน", "หมื่น", "แสน"}

        ' The amount in Thai words, as written on invoices: baht, then satang or ถ้วน.
        Public Shared Function ConvertMoneyToAlphabet(ByVal amount As Decimal) As String
            ' Rounds half away from zero first, so 1.255 becomes 1.26 and reads as 1 baht and 26
            ' satang.
            amount = Math.Round(amount, 2, MidpointRounding.AwayFromZero)
            Dim baht As Decimal = Decimal.Truncate(amount)
            Dim satang As Decimal = (amount - baht) * 100
            ' With baht and satang both zero this is skipped, so 0 reads as ศูนย์บาทถ้วน.
            If baht = 0 AndAlso satang > 0 Then Return NumberText(satang) & "สตางค์"
            Return NumberText(baht) & "บาท" & If(satang = 0, "ถ้วน", NumberText(satang) & "สตางค์")
        End Function

        Private Shared Function NumberText(ByVal number As Decimal) As String
            Dim s As String = number.ToString("0")
            If number = 0 Then Return Digits(0)
            Dim result As String = ""
            For i As Integer = 0 To s.Length - 1
                Dim digit As Integer = AscW(s(i)) - AscW("0"c)
                ' The place restarts every six digits: in 2000000 the 2 sits at place 0 of the
                ' higher group.
                Dim place As Integer = (s.Length - 1 - i) Mod 6
                If digit = 1 AndAlso place = 1 Then
                    result &= Places(1)
                ElseIf digit = 2 AndAlso place = 1 Then
                    result &= "ยี่" & Places(1)
                ElseIf digit = 1 AndAlso place = 0 AndAlso s.Substring(Math.Max(0, i - 5), i - Math.Max(0, i - 5)).Trim("0"c) <> "" Then
                    result &= "เอ็ด"
                ElseIf digit > 0 Then
                    result &= Digits(digit) & Places(place)
                End If
                ' Ends every group but the last with ล้าน: 11000001 gives สิบเอ็ด, then ล้าน, then
                ' zeros that add nothing, then หนึ่ง.
                If place = 0 AndAlso i < s.Length - 1 Then result &= "ล้าน"
            Next
            Return result
        End Function
    End Class
End Namespace

Namespace pRoMiSeLanguage
    Public Class Language_Data
    End Class
End Namespace
