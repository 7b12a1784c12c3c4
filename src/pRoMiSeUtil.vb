Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ''' <summary>
        ''' Digits is indexed by digit value, with 0 giving nothing. Places is indexed by a digit's
        ''' position within six digits, from units to hundred-thousands.
        ''' </summary>
        Private Shared ReadOnly Digits() As String = {"", "หนึ่ง", "สอง", "สาม", "สี่", "ห้า", "หก", "เจ็ด", "แปด", "เก้า"}
        Private Shared ReadOnly Places() As String = {"", "สิบ", "ร้อย", "พัน", "หมื่น", "แสน"}

        ' The amount in Thai words: baht, then satang or ถ้วน.
        Public Shared Function ConvertMoneyToAlphabet(ByVal amount As Decimal) As String
            ' Rounding to two places first lets 2.999 read as 3.00, so the satang part becomes 0.
            amount = Math.Round(amount, 2, MidpointRounding.AwayFromZero)
            Dim baht As Decimal = Decimal.Truncate(amount)
            Dim satang As Integer = CInt((amount - baht) * 100)
            Dim text As String = ""
            If baht > 0 Then
                text = ReadNumber(baht) & "บาท"
            ElseIf satang = 0 Then
                text = "ศูนย์บาท"
            End If
            If satang = 0 Then Return text & "ถ้วน"
            Return text & ReadNumber(satang) & "สตางค์"
        End Function

        Private Shared Function ReadNumber(ByVal number As Decimal) As String
            Dim text As String = ""
            ' Millions are read recursively and followed by ล้าน, so 1000001 reads หนึ่งล้าน and
            ' then the remaining 1.
            If number >= 1000000 Then
                text = ReadNumber(Decimal.Truncate(number / 1000000)) & "ล้าน"
                number = number Mod 1000000
            End If
            Dim s As String = number.ToString("0")
            For i As Integer = 0 To s.Length - 1
                Dim digit As Integer = CInt(s.Substring(i, 1))
                Dim place As Integer = s.Length - 1 - i
                If digit = 0 Then Continue For
                If place = 1 AndAlso digit = 1 Then
                    text &= "สิบ"
                ElseIf place = 1 AndAlso digit = 2 Then
                    text &= "ยี่สิบ"
                ElseIf place = 0 AndAlso digit = 1 AndAlso text <> "" Then
                    text &= "เอ็ด"
                Else
                    text &= Digits(digit) & Places(place)
                End If
            Next
            Return text
        End Function
    End Class
End Namespace
