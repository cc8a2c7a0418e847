' Dialog for entering and checking a registration code. Input has dashes and spaces removed. It
' must then be 20 characters, read as four five-character groups. Each character becomes a number,
' and fixed arithmetic relations between positions in each group are checked. A valid code is
' stored under HKEY_CURRENT_USER and the parent feature is enabled. The shared isIWipeRegistered
' runs the same check on the stored value at any later time. Closing calls back into parentDLG, so
' that field must be set before the dialog is shown.
Imports Microsoft.Win32

Namespace iExplorer
Public Class iWipeRegisterDLG

    Public parentDLG As iWipe
    Dim cancel_flag As Boolean = False


    ''' <summary>
    ''' Validation runs first so the parent's status refresh sees any newly stored key. The dialog
    ''' still reports OK when the code was rejected.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        validateUserEnteredRegCode()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Call parentDLG.updateIWipeStatus()
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Call parentDLG.updateIWipeStatus()
        Me.Close()
    End Sub

    Private secondsElapsed As Integer

    '**************************************************************
    'Checks to see if iWipe is registered.
    'Returns True if a valid reg key is stored, False otherwise.
    '**************************************************************
    Public Shared Function isIWipeRegistered()
        Dim regKey = ""

        'Get the reg key, which is stored in the registry.
        Try
            ' Registry.GetValue returns the supplied default when the value is absent, and a
            ' failed read keeps the initial value; either way the check below rejects it.
            regKey = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Selmelin\iWipe\", "regCode", "")
        Catch ex As Exception

        End Try

        'Check to see if it's a valid reg key.
        Return checkRegKey(regKey)
    End Function

    '**************************************************************
    'Checks if the reg key is valid, and if it is, saves it.
    '**************************************************************
    Private Function validateUserEnteredRegCode()
        ' Separators are stripped so a code typed in dashed groups is checked on its 20 payload
        ' characters alone.
        Dim regKey = TextBox1.Text.Replace("-", "").Replace(" ", "")

        ' A failure to save only shows a message; the feature is still enabled for this session.
        If checkRegKey(regKey) Then
            Try
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Selmelin\iWipe\", "regCode", regKey)
            Catch ex As Exception
                MsgBox("Registration was successful, but iExplorer was unable to save this setting.  " & ex.ToString)
            End Try

            lbl_regKeyError.Visible = True
            iWipe.enableIWipe(True)
            Return True
        Else
            iWipe.enableIWipe(False)
            lbl_regKeyError.Visible = True
            lbl_regKeyError.ForeColor = Color.Red
            lbl_regKeyError.Text = "Code not recognized."
            Return False
        End If
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' validateUserEnteredRegCode has already shown the label, so this only replaces its text
        ' and colour on success.
        If validateUserEnteredRegCode() Then
            lbl_regKeyError.Text = "Thank you for registering iWipe!"
            lbl_regKeyError.ForeColor = Color.Green
            lbl_regKeyError.Visible = True
        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Utils.launchWebsite("http://www.selmelin.com/store2.php" & Utils.utmString())
    End Sub


    Public Shared Function checkRegKey(ByVal regKey As String) As Boolean
        ' The key is cleaned again here because isIWipeRegistered passes the raw stored value.
        If regKey Is Nothing Then Return False

        regKey = regKey.Replace("-", "").Replace(" ", "")
        If regKey.Length <> 20 Then Return False

        Dim parsedSegment() As Integer

        For i As Integer = 0 To 3
            ReDim parsedSegment(0 To 4)
            For i2 As Integer = 0 To 4
                ' Segment i covers characters i*5 to i*5+4; for example, i = 2 reads positions 10
                ' to 14.
                parsedSegment(i2) = regLettersToNums(regKey(i2 + i * 5))
            Next

            If Not checkRegSegment(parsedSegment) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when segment(charB) equals segment(charA) + diff, or that value shifted by f. The shift
    ''' wraps results past the 0 to 34 letter range. For diff = -10 and segment(charA) = 5, the
    ''' first sum is -5, and the shifted one is -5 + 34 = 29.
    ''' </summary>
    Private Shared Function validateSubSegment(ByVal segment() As Integer, _
                                               ByVal charA As Integer, ByVal charB As Integer, _
                                               ByVal diff As Integer)
        Dim f As Integer = 34
        Dim s As Integer = 35
        If diff > 0 Then
            f = -34
            s = -35
        End If

        Return (segment(charA) + diff = segment(charB) Or _
               segment(charA) + diff + f = segment(charB) Or _
               segment(charA) + diff + f = segment(charB))
    End Function

    Private Shared Function checkRegSegment(ByVal segment() As Integer) As Boolean
        ' The relations are: position 1 against 0 with diff -10, position 3 against 2 with -4, and
        ' position 4 against 2 with +15. And, not AndAlso, evaluates all three.
        Return validateSubSegment(segment, 0, 1, 8 - 18) And _
               validateSubSegment(segment, 2, 3, 30 - 34) And _
                validateSubSegment(segment, 2, 4, 49 - 34)
    End Function

    ''' <summary>
    ''' Letters map to 10 to 34 with no entry for "o", and digits map to 0 to 9. Any other character
    ''' reaches Integer.Parse, which throws FormatException, and nothing in checkRegKey catches it.
    ''' </summary>
    Private Shared Function regLettersToNums(ByVal c As Char) As Integer
        ' Lower-casing lets upper-case codes match the lower-case cases below.
        c = c.ToString.ToLower
        Select Case c
            Case "a"
                Return 10
            Case "b"
                Return 11
            Case "c"
                Return 12
            Case "d"
                Return 13
            Case "e"
                Return 14
            Case "f"
                Return 15
            Case "g"
                Return 16
            Case "h"
                Return 17
            Case "i"
                Return 18
            Case "j"
                Return 19
            Case "k"
                Return 20
            Case "l"
                Return 21
            Case "m"
                Return 22
            Case "n"
                Return 23
            Case "p"
                Return 24
            Case "q"
                Return 25
            Case "r"
                Return 26
            Case "s"
                Return 27
            Case "t"
                Return 28
            Case "u"
                Return 29
            Case "v"
                Return 30
            Case "w"
                Return 31
            Case "x"
                Return 32
            Case "y"
                Return 33
            Case "z"
                Return 34
        End Select
        Return Integer.Parse(CStr(c))
    End Function
End Class
End Namespace
