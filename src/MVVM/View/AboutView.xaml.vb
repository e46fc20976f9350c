Imports ScheduleAssistant.Core

Namespace MVVM.View
Partial Public Class AboutView

    ''' <summary>
    ''' The fields below hold the text returned for an unlicensed install and the prefixes searched
    ''' for in the decrypted lines.
    ''' </summary>
    Private EMAIL As String = "mailto:"
    Private _freeTrial As String = "Free Trial"
    Private _licenseParse As String = "License|"
    Private _activeParse As String = "Active|"

    Private mRegShellPath = "Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
    ''' <summary>
    ''' RC4 state shared by RC4Initialize and EnDeCrypt: sbox is the 256-entry permutation and Key
    ''' is the password cycled to 256 entries. Each EnDeCrypt call reinitialises both arrays.
    ''' </summary>
    Dim sbox(255), Key(255)

    Private Sub AboutView_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' The version is shown as major.minor.revision; the build component is left out.
        txtVersion.Text = String.Format("{0}.{1}.{2}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Revision)
        txtSerialNumber.Text = GetSerialNumber()
    End Sub

    Private Sub linkEmail_RequestNavigate(sender As Object, e As Windows.Navigation.RequestNavigateEventArgs)
        Try
            Me.Cursor = Windows.Input.Cursors.AppStarting
            ' The link's URI is handed to the shell. The cursor is restored in Finally whether the
            ' launch succeeds or fails.
            Process.Start(e.Uri.AbsoluteUri)
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs("Failed to launch email link. You may not have a default Mail application set on your device.", AddinModule.CurrentInstance.AddinName, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation), Nothing)
        Finally
            Me.Cursor = Windows.Input.Cursors.Arrow
        End Try
    End Sub

    'Get Serial Number
    Private Function GetSerialNumber() As String
        ' Returns the free-trial text unless the license file exists and its first line decrypts
        ' to an Active| entry with a nonzero number. In that case it returns the text after
        ' License| on the second line, or an empty string when that prefix is absent.
        Dim mySR As IO.StreamReader = Nothing

        Dim LineIn, activeLine, licenseLine, onlineCheckString As String
        Dim activeNumber As Integer = 0

        'Read in license file
        Dim fileToCheck As String = GetCommonDocuments() + "\OBTEREL Tools\ScheduleAssistant.OAK"

        'Test if file exists, if not, free trial
        If Not System.IO.File.Exists(fileToCheck) Then Return _freeTrial

        'If exists read the data in and decrypt
        mySR = New IO.StreamReader(fileToCheck)

        LineIn = mySR.ReadToEnd
        ' Lines are split on CRLF. Each line is hex text that hex2ascii turns into characters
        ' before decryption with mode 0, which returns raw characters.
        activeLine = Split(LineIn, vbCrLf)(0)
        'Decrypt
        activeLine = EnDeCrypt(hex2ascii(activeLine), "ScheduleAssistant", 0)

        If InStr(activeLine, _activeParse) <> 0 Then
            ' The field after the first '|' is used, so "Active|3" gives 3. A non-numeric or
            ' missing field leaves activeNumber at 0, which means free trial.
            onlineCheckString = Split(activeLine, "|")(1)
            If IsNumeric(onlineCheckString) Then
                activeNumber = CInt(onlineCheckString)
            End If
        End If

        If activeNumber = 0 Then
            mySR.Close()
            Return _freeTrial
        End If

        ' The second line is read only for an active license.
        licenseLine = Split(LineIn, vbCrLf)(1)
        licenseLine = EnDeCrypt(hex2ascii(licenseLine), "ScheduleAssistant", 0)

        Dim uid As String = String.Empty
        If InStr(licenseLine, _licenseParse) <> 0 Then
            uid = licenseLine.Replace(_licenseParse, "")
            ' A 9-character value containing a hyphen, such as "ABCD-1234", keeps the
            ' serial-number label; any other value relabels the field as Unique ID.
            If Not (uid.IndexOf("-") > -1 And uid.Length = 9) Then
                lblSerialNumber.Text = "Unique ID:"
            End If
        End If
        If mySR IsNot Nothing Then
            mySR.Close()
        End If

        Return uid

    End Function

    Public Function GetCommonDocuments() As String
        Dim RegKey As String
        Try
            ' Reads the all-users Common Documents folder from the Explorer Shell Folders key. Any
            ' failure, including a missing key, yields an empty string.
            RegKey = CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mRegShellPath, False).GetValue("Common Documents"))
        Catch
            RegKey = ""
        End Try
        GetCommonDocuments = RegKey
    End Function

    'Decrypt
    Public Function EnDeCrypt(plaintxt, psw, sth) As String
        Dim tmp As Object
        Dim a
        Dim i As Object = 0, j As Object = 0
        RC4Initialize(psw)
        Dim k, cipherby, cipher
        ' RC4 keystream: for each character it advances i and j, swaps the two entries, and XORs
        ' the character code with the selected byte. Because of this, the same call both encrypts
        ' and decrypts, and sth = 1 returns the result as hex.
        For a = 1 To Len(plaintxt)
            i = (i + 1) Mod 256
            j = (j + sbox(i)) Mod 256
            tmp = sbox(i)
            sbox(i) = sbox(j)
            sbox(j) = tmp
            k = sbox((sbox(i) + sbox(j)) Mod 256)
            cipherby = Asc(Mid(plaintxt, a, 1)) Xor k
            cipher = cipher & Chr(cipherby)
        Next
        If sth = 1 Then
            EnDeCrypt = StringToHex(cipher)
        Else
            EnDeCrypt = cipher
        End If
    End Function

    Private Sub RC4Initialize(strPwd)
        Dim tmp, a, b
        a = Len(strPwd)
        For b = 0 To 255
            ' The password's characters are repeated to fill 256 key entries; Len(strPwd) is used
            ' as a divisor.
            Key(b) = Asc(Mid(strPwd, ((b Mod a) + 1), 1))
            sbox(b) = b
        Next
        b = 0
        ' Key scheduling: it permutes sbox using the key bytes, with b accumulating modulo 256.
        For a = 0 To 255
            b = (b + sbox(a) + Key(a)) Mod 256
            tmp = sbox(a)
            sbox(a) = sbox(b)
            sbox(b) = tmp
        Next
    End Sub

    'Hex string
    Private Function StringToHex(ByVal str As String) As String
        Dim l, i As Long
        Dim tmp As String
        l = Len(str)
        For i = 1 To l
            tmp = Hex(Asc(Mid(str, i, 1)))
            ' Pads a single hex digit so each character becomes exactly two digits; for example,
            ' code 10 becomes "0A".
            If Len(tmp) = 1 Then tmp = "0" & tmp
            StringToHex = StringToHex & tmp
        Next
    End Function

    'Convert hex to string
    Public Function hex2ascii(ByVal hextext As String) As String
        Dim b As Integer
        Dim d$, h$
        ' Takes two hex digits at a time, and the "&h" prefix makes Val parse them as hex; for
        ' example, "41" becomes 65, which becomes "A".
        For b = 1 To Len(hextext) Step 2
            h = Mid(hextext, b, 2)
            d = d + Chr(Val("&h" & h))
        Next
        hex2ascii = d
    End Function
End Class
End Namespace
