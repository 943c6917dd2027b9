Option Compare Text

Partial Public Module CommonRes
    ''' <summary>
    ''' Writes an amount as Bulgarian words in лева and стотинки, taking the whole part in
    ''' three-digit groups from the right.
    ''' </summary>
    Function ConvertCurrencyToBulgarian(ByVal MyNumber0 As Double) As String
        Dim FullNumberString As String = ""
        Dim SubStrHundred As String = ""
        Dim MyStrStt As String = ""
        Dim PointPosition As Integer = 0
        Dim LoopPass As Integer = 0
        Dim MyNumber As String = ""

        ' Fill array of numeral (quantifiers). An alternative would be to pre-fill each element of the
        ' array (1 to 9) with a numeral, e.g. "Ten ", "Hundred ", "Thousand ", "Million ", "Billion "
        ' and then the FOR loop below simply appends an additional numeral indicator, e.g. "Ten ", etc.
        '
        Dim quantifierIndicator(9) As String
        ' Index is the group counted from the right (2 = thousands, 3 = millions); 6 to 9 hold
        ' singular forms, read as LoopPass + 4 when a group equals 1. Index 1 stays empty, so
        ' units get no word.
        quantifierIndicator(2) = " хиляди "
        quantifierIndicator(3) = " милиона "
        quantifierIndicator(4) = " милиарда "
        quantifierIndicator(5) = " трилиона "
        quantifierIndicator(6) = " хилядa "
        quantifierIndicator(7) = " милион "
        quantifierIndicator(8) = " милиард "
        quantifierIndicator(9) = " трилион "

        ' Convert any value, e.g. 13.5 to have 2 decimal figures "13.50", round 13.567 to "13.57"
        ' Convert the Number from Double to String to facilitate string manipulation, UK and US use US culture as domestic currency is the "pound sterling"
        '
        MyNumber = Math.Round(MyNumber0, 2, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-US").NumberFormat).Trim

        ' Find the position of the decimal point
        '
        PointPosition = MyNumber.IndexOf(".")
        ' Without a decimal point SubStrHundred stays empty and is later written as "нула
        ' стотинки".
        If PointPosition >= 0 Then
            ' Convert the hundredths into words
            '
            MyStrStt = MyNumber.Substring(PointPosition + 1) + "00"
            ' Pads, then keeps two digits, so "13.5" gives "500" and then "50" стотинки.
            MyStrStt = MyStrStt.Substring(0, 2)
            SubStrHundred = ConvertTens(MyStrStt, 2)

            ' Remove the decimal point and hundredths from the Number
            '
            MyNumber = MyNumber.Substring(0, PointPosition).Trim
        End If
        ' Then the whole part is converted
        ' Parse the string starting at the end
        LoopPass = 1
        Dim Numbercheck As Integer = 0
        While (Not String.IsNullOrEmpty(MyNumber))
            ' Retrieve three figures from the end of the string
            '
            MyStrStt = MyNumber.Substring(Math.Max(0, MyNumber.Length - 3))
            Numbercheck = Integer.Parse(MyStrStt)
            ' Convert Hundreds into Text
            '
            MyStrStt = ConvertHundreds(MyStrStt, LoopPass)
            ' AndAlso binds tighter than OrElse, so groups 1 to 99 and whole hundreds (100 to 900)
            ' get the "и" joiner.
            If (Numbercheck < 100) AndAlso (Numbercheck > 0) OrElse (Numbercheck > 0) AndAlso (Numbercheck.ToString.EndsWith("00")) Then
                MyStrStt = "и " & MyStrStt
            End If
            ' Append quantifier to hundred at this point
            '
            If Not String.IsNullOrEmpty(MyStrStt) Then
                ' A thousands group of exactly 1 is written as plain "хиляда", dropping the
                ' numeral and its joiner.
                If LoopPass = 2 AndAlso Numbercheck = 1 Then
                    FullNumberString = "хиляда " & FullNumberString
                ElseIf LoopPass > 2 AndAlso Numbercheck = 1 Then
                    ' A group of 1 at millions or above takes the singular word, e.g. LoopPass 3
                    ' reads index 7.
                    FullNumberString = MyStrStt & quantifierIndicator(LoopPass + 4) & FullNumberString
                Else
                    FullNumberString = MyStrStt & quantifierIndicator(LoopPass) & FullNumberString
                End If
            End If

            ' Trim the string by removing the figures processed & Increment the counter
            '
            If MyNumber.Length > 3 Then
                MyNumber = MyNumber.Substring(0, MyNumber.Length - 3)
            Else
                MyNumber = ""
            End If

            LoopPass = LoopPass + 1
        End While
        ' The leftmost group has nothing before it to join, so its leading "и" is dropped.
        If FullNumberString.StartsWith("и ") Then FullNumberString = FullNumberString.Remove(0, 2)
        If FullNumberString.EndsWith(" и ") Then FullNumberString = FullNumberString.Remove(FullNumberString.Length - 3) Else FullNumberString = FullNumberString.Trim
        Select Case FullNumberString
            Case ""
                FullNumberString = "нула лева"
            ' Option Compare Text makes this match "един" in any letter case.
            Case "Един"
                FullNumberString = "един лев"
            Case Else
                FullNumberString += " лева"
        End Select

        ' The Number has been prepared now prepare the Hundredth from the Number
        If SubStrHundred.EndsWith("един") Then SubStrHundred = SubStrHundred.Replace("един", "една")
        Select Case SubStrHundred
            Case ""
                SubStrHundred = " и нула стотинки"
            Case "една"
                SubStrHundred = " и една стотинка"
            Case Else
                SubStrHundred = " и " + SubStrHundred + " стотинки"
        End Select
        ' Put the components together and Bob's our uncle
        '
        Return FullNumberString & SubStrHundred
    End Function

    Private Function ConvertHundreds(ByVal MyNumber As String, ByVal Count As Integer) As String
        Dim FullNumberString As String = ""
        Dim MyLocalNumber As Double
        Double.TryParse(MyNumber, MyLocalNumber)
        ' A zero or unparsable group gives "", so the caller adds no quantifier for it.
        If MyLocalNumber = 0 Then Return ""
        ' Only process & Zeros
        ' Make sure is 3 characters long
        '
        MyNumber = "000" & MyNumber
        ' Left-pads to three digits, e.g. "5" becomes "005", so hundreds, tens and units sit at
        ' fixed positions.
        MyNumber = MyNumber.Substring(MyNumber.Length - 3)
        '
        ' Analyze the number according to its numeric chars

        Dim hundredsDigit As String = MyNumber.Substring(0, 1)
        If hundredsDigit <> "0" Then
            Select Case hundredsDigit
                Case "1"
                    FullNumberString = "сто "
                Case "2"
                    FullNumberString = "двеста "
                Case "3"
                    FullNumberString = "триста "
                Case "4"
                    FullNumberString = "четиристотин "
                Case "5"
                    FullNumberString = "петстотин "
                Case "6"
                    FullNumberString = "шестстотин "
                Case "7"
                    FullNumberString = "седемстотин "
                Case "8"
                    FullNumberString = "осемстотин "
                Case "9"
                    FullNumberString = "деветстотин "
            End Select
        End If
        If Not MyNumber.Substring(1, 1) = "0" Then
            ' Tens up to 20 are joined to the hundreds with "и"; above 20 none is added here.
            If Integer.Parse(MyNumber.Substring(1)) > 20 Then
                FullNumberString = FullNumberString & ConvertTens(MyNumber.Substring(1), Count)
            Else
                FullNumberString = FullNumberString.TrimEnd(" "c) & " и " & ConvertTens(MyNumber.Substring(1), Count)
            End If
        Else
            FullNumberString = FullNumberString.TrimEnd(" "c) & " и " & ConvertDigit(MyNumber.Substring(2), Count)
        End If
        ' Removes a joiner left hanging when one side is empty, e.g. 200 has no units and 005 no
        ' hundreds.
        If FullNumberString.EndsWith(" и ") Then Return FullNumberString.Remove(FullNumberString.Length - 3)
        If FullNumberString.StartsWith(" и ") Then Return FullNumberString.Remove(0, 3)
        Return FullNumberString.Trim
    End Function
End Module
