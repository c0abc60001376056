Imports System.Text.RegularExpressions

Public Module CommonMod
    Public Function VerifyGSTNo(GSTIN As String) As Boolean

        ' If GSTIN is null or empty, it is invalid
        If String.IsNullOrEmpty(GSTIN) Then
            Return False
        End If

        ' Check for length
        If GSTIN.Count() <> 15 Then
            Return False
        End If

        ' GSTIN regular expression
        ' Format: 22AAAAA0000A1Z5
        Dim gstRegexs = New String(8) _
            {
                "[0-9]{2}[a-zA-Z]{5}[0-9]{4}[a-zA-Z]{1}[1-9A-Za-z]{1}[Zz1-9A-Ja-j]{1}[0-9a-zA-Z]{1}", 'Normal Tax Payer
                "[0-9]{4}[A-Z]{3}[0-9]{5}[UO]{1}[N][A-Z0-9]{1}", 'Unique Number Allotted to UN Agencies for tax refund for foreign embassy in India
                "[0-9]{4}[a-zA-Z]{3}[0-9]{5}[N][R][0-9a-zA-Z]{1}", 'Registration number of NRI
                "[9][9][0-9]{2}[a-zA-Z]{3}[0-9]{5}[O][S][0-9a-zA-Z]{1}", 'Registration number of Non-Resident Aggregator
                "[0-9]{2}[a-zA-Z]{4}[a-zA-Z0-9]{1}[0-9]{4}[a-zA-Z]{1}[1-9A-Za-z]{1}[D]{1}[0-9a-zA-Z]{1}", 'Tax Deductor
                "[0-9]{2}[a-zA-Z]{5}[0-9]{4}[a-zA-Z]{1}[1-9A-Za-z]{1}[C]{1}[0-9a-zA-Z]{1}", 'Tax Collector
                "[0-9]{12}[A][R][0-9a-zA-Z]{1}", 'Temporary Registration holders without PAN, them having ARN
                "[0-9]{12}[R][F][0-9a-zA-Z]{1}", 'TDS Registration Number
                "[0-9]{12}[E][S][0-9a-zA-Z]{1}" 'Input Service Distributor (ISD) Registration
            }

        ' Iterate through each regex expressions
        For Each gstRegex In gstRegexs
            ' Every pattern spans exactly 15 characters, and the length is already 15, so a match
            ' covers the whole input. The first matching pattern decides the result.
            If Regex.IsMatch(GSTIN, gstRegex) Then
                ' The check character is compared upper-cased, as the checksum is computed.
                Return Char.ToUpper(GSTIN.Chars(GSTIN.Length - 1)).Equals(GenerateCheckSum(GSTIN.Substring(0, GSTIN.Length - 1)))
            End If
        Next

        ' No match found. So, it is an invalid GSTIN
        Return False

    End Function
    Public Function GenerateCheckSum(GSTIN As String) As Char
        Dim factor As Integer = 2
        Dim sum As Integer = 0
        Dim checkCodePoint As Integer = 0

        If String.IsNullOrEmpty(GSTIN) Then Throw New Exception("GSTIN supplied for checkdigit calculation is null")
        Dim inputChars = GSTIN.ToUpper().ToCharArray()
        Dim mod1 = CHECKSUM_CHARS.Length()
        ' Weights run from the rightmost character as 2, 1, 2 and so on. A product of 36 or more
        ' folds into quotient plus remainder. For example, 'Z' (35) × 2 = 70 gives 1 + 34 = 35.
        For i As Integer = inputChars.Length() - 1 To 0 Step -1
            Dim codePoint As Integer = -1
            For ii As Integer = 0 To CHECKSUM_CHARS.Length() - 1
                If CHECKSUM_CHARS(ii) = inputChars(i) Then
                    codePoint = ii
                    Exit For
                End If
            Next
            Dim digit = factor * codePoint
            factor = If(factor = 2, 1, 2)
            digit = (digit \ mod1) + (digit Mod mod1)
            sum = sum + digit
        Next

        ' A sum of 70 gives 70 Mod 36 = 34, and 36 − 34 = 2, so the check is '2'. A multiple of 36
        ' gives '0'.
        checkCodePoint = (mod1 - (sum Mod mod1)) Mod mod1
        Return CHECKSUM_CHARS.Chars(checkCodePoint)

    End Function
End Module
