''' <summary>
''' Validates single form fields, returning True when a string is acceptable; many of the checks let
''' an empty string pass. ValidUTR and ValidECON2 first test a fixed shape with a regular
''' expression, then recompute a weighted check character and compare it with the one in the string,
''' reporting failures through ByRef Msg. The title, name and telephone checks pair a length cap
''' with a character pattern. ValidAmtPence formats the amount first and lets the module's own IIf
''' choose how many leading digits are allowed.
''' </summary>
Module Validation

    Public Function ValidUTR(S As String, Typ As String, ByRef Msg As String) As Boolean

        Dim Tot As Integer, I As Integer
        Dim CD As Integer, R As Integer
        Dim Wts() As Integer

        ' Starting at True means an empty S passes with an empty Msg.
        ValidUTR = True
        Msg = ""

        If S <> "" Then

            ValidUTR = System.Text.RegularExpressions.Regex.IsMatch(S, "^[0-9]{10}$")
            If ValidUTR = True Then
                ' Compute Check Digit of UTR
                ReDim Wts(9)
                ' The first digit is the check digit, so it gets weight zero and the loop starts
                ' at index 1.
                Wts(0) = 0
                Wts(1) = 6
                Wts(2) = 7
                Wts(3) = 8
                Wts(4) = 9
                Wts(5) = 10
                Wts(6) = 5
                Wts(7) = 4
                Wts(8) = 3
                Wts(9) = 2

                Tot = 0
                For I = 1 To 9
                    Tot = Tot + (Val(S.Substring(I, 1)) * Wts(I))
                Next I

                ' Example: for digits 1 to 9 in positions 1 to 9, Tot is 230, R is 10 and CD is 1,
                ' so "1123456789" passes.
                R = Tot Mod 11
                CD = 11 - R
                ' A remainder of 0 gives 11, which becomes 2, and a remainder of 1 gives 10, which
                ' becomes 1, so CD stays a single digit.
                If CD > 9 Then CD = CD - 9
                If S.Substring(0, 1) <> CD Then
                    ValidUTR = False
                    Msg = "Invalid " & Typ & "."
                End If

            Else
                Msg = "Invalid " & Typ & ".  Should be in the format ""9999999999""."
            End If

        End If

    End Function

    Public Function ValidECON2(xp As String, ByRef S As String, ByRef Msg As String) As Boolean

        Dim Tot As Long, Str As String
        Dim N As Long
        Dim Wt As Long

        ' Unlike ValidUTR, an empty S returns False with no message.
        ValidECON2 = False
        Msg = ""

        If S <> "" Then

            ' The shape to match is chosen by xp through RE_ECON.
            ValidECON2 = System.Text.RegularExpressions.Regex.IsMatch(S, RE_ECON(xp))

            If ValidECON2 Then
                Tot = 0
                ' Mid is 1-based, so characters 2 to 8 are weighted 8 down to 2. Example: digits
                ' 3,0,0,0,0,0,0 give 24, plus 37 is 61, and 61 Mod 19 is 4, which selects "E" as
                ' character 9.
                Wt = 8
                For N = 2 To 8
                    Tot += (Val(Mid(S, N, 1)) * Wt)
                    Wt -= 1
                Next N
                Tot += 37
                Tot = Tot Mod 19
                Str = "ABCDEFHJKLMNPQRTWXY"
                If Mid(S, 9, 1) <> Mid(Str, Tot + 1, 1) Then
                    Msg = "Invalid ECON."
                    ValidECON2 = False
                End If
            Else
                Msg = "Invalid ECON.  This should be in the format E3999999X."
            End If

        End If

    End Function

    Public Function ValidString(ByRef S As String, ByRef Min As Integer, ByRef Max As Integer, ByRef P As String) As Boolean

        ' An empty string passes only when Min is zero or less. The Min and Max checks run before
        ' the pattern, so a too-short or over-long value fails whatever P is.
        If Min <= 0 And S = "" Then
            ValidString = True
        ElseIf Len(S) < Min Or Len(S) > Max Then
            ValidString = False
        ElseIf P <> "" Then
            If System.Text.RegularExpressions.Regex.IsMatch(S & "", P) Then
                ValidString = True
            Else
                ValidString = False
            End If
        Else
            ' With no pattern, the length bounds alone decide the result.
            ValidString = True
        End If
    End Function

    Public Function ValidTitle(ContactTtl As String) As Boolean
        If ContactTtl = "" Then
            ValidTitle = True
        ElseIf ContactTtl.Length() > 4 Then
            ValidTitle = False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(ContactTtl, "^[A-Za-z][A-Za-z'\-]*$") Then
            ValidTitle = True
        Else
            ValidTitle = False
        End If
    End Function

    Public Function ValidFore1(ContactFore1 As String) As Boolean
        If ContactFore1 = "" Then
            ValidFore1 = True
        ElseIf ContactFore1.Length() > 35 Then
            ValidFore1 = False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(ContactFore1, "^[A-Za-z][A-Za-z'\-]*$") Then
            ValidFore1 = True
        Else
            ValidFore1 = False
        End If
    End Function


    Public Function ValidFore2(ContactFore2 As String) As Boolean
        If ContactFore2 = "" Then
            ValidFore2 = True
        ElseIf ContactFore2.Length() > 35 Then
            ValidFore2 = False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(ContactFore2, "^[A-Za-z][A-Za-z'\-]*$") Then
            ValidFore2 = True
        Else
            ValidFore2 = False
        End If
    End Function

    Public Function ValidSur(ContactSur As String) As Boolean
        If ContactSur = "" Then
            ValidSur = True
        ElseIf ContactSur.Length() > 35 Then
            ValidSur = False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(ContactSur, "^[A-Za-z0-9 ,\.\(\)/&\-']+$") Then
            ValidSur = True
        Else
            ValidSur = False
        End If
    End Function

    Public Function ValidTelno(contactTelNo As String) As Boolean
        If contactTelNo = "" Then
            ValidTelno = True
        ElseIf contactTelNo.Length() > 35 Then
            ValidTelno = False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(contactTelNo, "^[0-9\(\)\-\s]{1,35}$") Then
            ValidTelno = True
        Else
            ValidTelno = False
        End If
    End Function

    Public Function validYesNo(ByRef S As String) As Boolean

        validYesNo = False

        ' The match ignores case; any unlisted value leaves the result at False.
        Select Case UCase(S)
            Case "", "TRUE", "FALSE", "YES", "NO", "T", "F", "Y", "N", "0", "1"
                Return True
        End Select

    End Function

    Public Function ValidAmtPence(ByRef S As String, ByRef NF As Integer) As Boolean

        Dim R As String
        Dim T As String
        Dim N As Integer

        ' An NF of zero or less falls back to allowing one leading digit.
        N = IIf(NF > 0, NF, 1)
        ValidAmtPence = True

        ' Only the formatted text is tested, so a value that formats to an empty string passes.
        T = VELROLIXPayrollData.GlobalProcs.FormatC2(S) & ""

        If T <> "" Then
            ' Example: NF of 3 accepts "123.45" but rejects "1234.56".
            R = "^[0-9]{1," & N & "}.[0-9]{2}$"
            ValidAmtPence = System.Text.RegularExpressions.Regex.IsMatch(T, R)
        End If

    End Function

    ''' <summary>
    ''' Both arguments are evaluated before the call, whichever one is returned.
    ''' </summary>
    Public Function IIf(B As Boolean, S1 As Integer, S2 As Integer) As Integer
        If B Then
            IIf = S1
        Else
            IIf = S2
        End If
    End Function

End Module
