Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Directory6.UI
    ''' <summary>The directory's dialogs: logging in (with a one-time PIN where set up), the user's account, the PIN, the settings and the event history.</summary>
    Public NotInheritable Class DirectoryUIMethods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The RFC 4648 Base32 alphabet: a character's index is its 5-bit value, used both to
        ''' decode PIN keys and to spell new ones.
        ''' </summary>
        Private Const BASE32 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

        ''' <summary>
        ''' Logs a contact in: the Windows user's own contact when asked and there is one, else (not in
        ''' silent mode) the name and password the user enters, and the one-time PIN where multi-factor
        ''' login is on. False when nobody logged in.
        ''' </summary>
        Public Shared Async Function LoginAsync(database As DirectoryDatabase, owner As FrameworkElement, useCurrentWindowsUserName As Boolean, userName As String, silentMode As Boolean) As Task(Of Boolean)
            If useCurrentWindowsUserName Then
                Dim windowsContact = If(Await database.ReadContactAsync($"{Environment.UserDomainName}\{Environment.UserName}", True), Await database.ReadContactAsync(Environment.UserName, True))
                ' A contact that is found but not marked for Windows login falls through to the
                ' prompt, or to False in silent mode.
                If windowsContact IsNot Nothing AndAlso windowsContact.IsWindowsLogin Then Return database.LoginContact(windowsContact, silentMode)
            End If
            If silentMode Then Return False
            Dim message = ""
            Do
                ' The first field has no initial text, so it shows only as a message line and gets
                ' no box; the answers are therefore the login name at index 0 and the password at
                ' index 1.
                Dim answers = New InputWindow(owner, "Login", {Tuple.Create(message, CStr(Nothing), False), Tuple.Create("Login name", If(userName, ""), False), Tuple.Create("Password", "", True)}).Ask()
                If answers Is Nothing Then Return False
                userName = answers(0)
                Dim contact = Await database.ReadContactAsync(userName, True)
                ' AndAlso short-circuits: the password is checked only for a found contact, and
                ' the PIN is asked for only after the password passes. A failed PIN gives the same
                ' retry message as a wrong password.
                If contact IsNot Nothing AndAlso Await database.CheckPasswordAsync(contact.Reference, answers(1)) AndAlso Await CheckOneTimePinAsync(database, owner, contact) Then
                    Return database.LoginContact(contact, silentMode)
                End If
                message = "The login name or password is not correct."
            Loop
        End Function

        Private Shared Async Function CheckOneTimePinAsync(database As DirectoryDatabase, owner As FrameworkElement, contact As Contact) As Task(Of Boolean)
            ' No PIN is needed (True) when there are no settings, when multi-factor login is off,
            ' or when this contact is exempt.
            If database.DirectorySettings Is Nothing OrElse Not database.DirectorySettings.IsMFAEnabled OrElse contact.LoginDisableMFA Then Return True
            Dim key = Await database.ReadUserOTPKeyAsync(contact.Reference)
            ' A contact with no stored key is let through without a PIN prompt.
            If String.IsNullOrWhiteSpace(key) Then Return True
            Dim answers = New InputWindow(owner, "Login", {Tuple.Create("One-time PIN", "", False)}).Ask()
            ' Cancelling the PIN prompt fails the login; the entered PIN is trimmed and checked
            ' against the current UTC time.
            Return answers IsNot Nothing AndAlso IsOneTimePinValid(key, answers(0).Trim, Date.UtcNow)
        End Function

        ''' <summary>Whether the PIN is the key's time-based one-time PIN (6 digits, 30 second steps) now or one step either side.</summary>
        Friend Shared Function IsOneTimePinValid(key As String, pin As String, utcNow As Date) As Boolean
            ' Decodes the Base32 key into bytes, skipping any character outside the alphabet (such
            ' as spaces or padding) after upper-casing. Example "MY": M=12 gives buffer 12 and
            ' bits 5; Y=24 gives buffer 408 and bits 10, so bits drops to 2 and the byte 408>>2 =
            ' 102 is emitted.
            Dim bytes As New List(Of Byte)
            Dim buffer = 0, bits = 0
            For Each c In key.ToUpperInvariant.Where(Function(ch) BASE32.IndexOf(ch) >= 0)
                buffer = (buffer << 5) Or BASE32.IndexOf(c)
                bits += 5
                If bits >= 8 Then
                    bits -= 8
                    bytes.Add(CByte((buffer >> bits) And &HFF))
                End If
            Next
            ' The time step counts whole 30-second periods since the Unix epoch. For example, 95
            ' seconds after it gives floor(3.17) = 3, and steps 2, 3 and 4 are then accepted
            ' below, which allows for clock drift.
            Dim counter = CLng(Math.Floor((utcNow - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds / 30))
            Using hmac As New HMACSHA1(bytes.ToArray)
                For stepOffset = -1 To 1
                    Dim message = BitConverter.GetBytes(counter + stepOffset)
                    ' The counter has to be hashed as 8 big-endian bytes, so little-endian
                    ' machines reverse BitConverter's output.
                    If BitConverter.IsLittleEndian Then Array.Reverse(message)
                    Dim hash = hmac.ComputeHash(message)
                    ' Dynamic truncation: the hash's last nibble (0 to 15) picks four bytes. The
                    ' top bit is masked so the 31-bit value is positive, and mod 1,000,000 keeps
                    ' six digits.
                    Dim offset = hash(hash.Length - 1) And &HF
                    Dim code = ((CInt(hash(offset)) And &H7F) << 24 Or CInt(hash(offset + 1)) << 16 Or CInt(hash(offset + 2)) << 8 Or hash(offset + 3)) Mod 1000000
                    ' Zero-padding makes a code of 42 compare as "000042", so the PIN has to be
                    ' entered with its leading zeros.
                    If code.ToString("000000") = pin Then Return True
                Next
            End Using
            Return False
        End Function

        ''' <summary>Sets up a new one-time PIN key for the contact, shown for the user's authenticator app.</summary>
        Public Shared Async Function ShowManageContactOTPAsync(database As DirectoryDatabase, owner As FrameworkElement, reference As Integer) As Task(Of Boolean)
            Dim random(19) As Byte
            Using generator = RandomNumberGenerator.Create()
                generator.GetBytes(random)
            End Using
            ' Each byte's low 5 bits index the alphabet, giving a 20-character key (100 bits).
            ' Because 256 is a multiple of 32, every character is equally likely.
            Dim key = String.Concat(random.Select(Function(b) BASE32(b And 31)))
            ' The dialog has only a message, so OK returns an empty list and Cancel returns
            ' Nothing; the key is stored only on OK.
            If New InputWindow(owner, "One-time PIN", {Tuple.Create($"Add this key to your authenticator app:{Environment.NewLine}{key}", CStr(Nothing), False)}).Ask() Is Nothing Then Return False
            Return Await database.WriteUserOTPKeyAsync(reference, key)
        End Function

        ''' <summary>Lets the user change the password of the contact.</summary>
        Public Shared Async Function ManageMyAccountAsync(database As DirectoryDatabase, owner As FrameworkElement, reference As Integer) As Task(Of Boolean)
            Dim message = ""
            Do
                ' The message field gets no box, so the answers are the current, new and confirmed
                ' passwords at indexes 0, 1 and 2.
                Dim answers = New InputWindow(owner, "My account", {Tuple.Create(message, CStr(Nothing), False), Tuple.Create("Current password", "", True), Tuple.Create("New password", "", True), Tuple.Create("Confirm new password", "", True)}).Ask()
                If answers Is Nothing Then Return False
                ' The loop repeats with an explanatory message until the password is written or
                ' the dialog is cancelled.
                If Not Await database.CheckPasswordAsync(reference, answers(0)) Then
                    message = "The current password is not correct."
                ElseIf answers(1) <> answers(2) Then
                    message = "The new passwords are not the same."
                Else
                    Return Await database.WritePasswordAsync(reference, answers(1))
                End If
            Loop
        End Function

        ''' <summary>Shows the directory's settings to change, and its security groups with their permissions (edited by the caller's editPermissions).</summary>
        Public Shared Async Function ShowSettingsAsync(database As DirectoryDatabase, owner As FrameworkElement, editPermissions As Func(Of FrameworkElement, SecurityGroup, Task(Of Boolean))) As Task(Of Boolean)
            ' With no stored settings, a new settings object is edited, and it is written only if
            ' OK is pressed.
            Dim settings = If(database.DirectorySettings, New DirectorySettingsClass)
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            Dim company As New TextBox With {.Text = settings.CompanyName}
            panel.Children.Add(New TextBlock With {.Text = NameOf(settings.CompanyName)})
            panel.Children.Add(company)
            ' Every public Boolean property of the settings class becomes a check box; the box's
            ' Tag keeps its PropertyInfo so the value can be written back after the dialog.
            Dim boxes = GetType(DirectorySettingsClass).GetProperties().Where(Function(p) p.PropertyType Is GetType(Boolean)).
                Select(Function(p) New CheckBox With {.Content = p.Name, .Tag = p, .IsChecked = CBool(p.GetValue(settings)), .Margin = New Thickness(0, 4, 0, 0)}).ToList
            boxes.ForEach(Sub(b) panel.Children.Add(b))
            Dim window As New Window With {.Title = "Directory settings", .SizeToContent = SizeToContent.WidthAndHeight, .Content = panel, .Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
            For Each group In If(Await database.ReadSecurityGroupsByNameAsync(Nothing, True), New List(Of SecurityGroup))
                Dim button As New Button With {.Content = $"{group.Name} permissions...", .Margin = New Thickness(0, 4, 0, 0)}
                ' Each button passes the settings window as owner; editPermissions runs at click
                ' time, before and apart from the OK or cancel of this dialog.
                AddHandler button.Click, Async Sub() Await editPermissions(window, group)
                panel.Children.Add(button)
            Next
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 12, 0, 0)}
            AddHandler ok.Click, Sub() window.DialogResult = True
            panel.Children.Add(ok)
            ' ShowDialog gives a nullable Boolean; closing the window counts as cancel, and
            ' nothing is saved.
            If window.ShowDialog() <> True Then Return False
            settings.CompanyName = company.Text
            ' Only a checked box sets its property to True; every other box sets False.
            boxes.ForEach(Sub(b) DirectCast(b.Tag, Reflection.PropertyInfo).SetValue(settings, b.IsChecked = True))
            Return database.WriteSettings(settings)
        End Function

        ''' <summary>Shows the latest activity events of the directory.</summary>
        Public Shared Async Function ShowHistoryWindowAsync(database As DirectoryDatabase, owner As FrameworkElement) As Task
            Dim grid As New DataGrid With {.IsReadOnly = True, .ItemsSource = Await database.ReadEventsAsync(1000, False)}
            Dim window As New Window With {.Title = "History", .Width = 800, .Height = 500, .Content = grid, .Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
            ' Show is not modal, so the method completes as soon as the window opens.
            window.Show()
        End Function
    End Class
End Namespace
