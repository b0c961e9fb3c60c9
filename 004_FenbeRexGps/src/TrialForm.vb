Option Explicit On 
Option Strict On


Imports System.IO


''' <summary>
''' Trial splash screen. Load works out the time left, and closing the form ends the program once
''' that time is used up.
''' </summary>
Friend Class TrialForm


#Region " Members "

        Dim ProgressBlink As Boolean
    Dim HoursRemaining As Integer
        Dim IsAlreadyActivated As Boolean = False

#End Region

#Region " New "

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region " Form_Load "

    Private Sub TrialForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim LicensePath As String
            Dim ComputerName As String
            Dim HKCUKey As RegistryKey, HKCRKeys(0 To 3) As RegistryKey
        Dim TrialDays As Integer
        Dim StringLength As Integer

            'set size based on screen resolution
            Dim ScreenWidth As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
            Dim ScreenHeight As Integer = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height

            ' The form never grows past 561 by 336, and shrinks to the working area on smaller
            ' screens. Resize then moves the controls to fit.
            If ScreenWidth > 561 Then
                ScreenWidth = 561
            End If
            If ScreenHeight > 336 Then
                ScreenHeight = 336
            End If

            Me.Size = New Size(ScreenWidth, ScreenHeight)

        'center form
            Me.Location = New Point(CInt(Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2 - Me.Width / 2), CInt(Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height / 2 - Me.Height / 2))

        'open all of the registry keys that control the trial
            HKCUKey = Registry.ClassesRoot.OpenSubKey("Licenses\CBFF608C-99FD-4f76-ABF4-7B62889260B6", True)
            HKCRKeys(0) = Registry.ClassesRoot.OpenSubKey("Licenses\91824CBA-4874-4843-B605-061517EDB995", True)
            HKCRKeys(1) = Registry.ClassesRoot.OpenSubKey("Licenses\EB0F6582-0B28-4e95-B22A-C7B20684E76E", True)
            HKCRKeys(2) = Registry.ClassesRoot.OpenSubKey("Licenses\F574B25A-1686-4840-9AA4-01E267D97776", True)

        'genereate full path to license file
            LicensePath = "\Windows\Isw_uninst" + ("T" + "estCFmBeginPrimaryPrivateReadonlyAndTemporaryExclude").Substring(4, 3) + "PIr8" + CStr(11) + ".tmp"
            LicensePath = LicensePath.Replace("CFmPIr", "__")
            ' Mono on Unix takes "\" as part of a file name, so the file would land in whatever the
            ' current directory is. There the same path is taken below the user's ~/.mono.
            If Path.DirectorySeparatorChar <> "\"c Then
                LicensePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", LicensePath.Replace("\"c, "/"c).TrimStart("/"c))
                Directory.CreateDirectory(Path.GetDirectoryName(LicensePath))
            End If

        'get the name of the computer
            ComputerName = System.Net.Dns.GetHostName

        'if keys don't yet exist, then initiate trial period and create keys
            If CType(HKCUKey, RegistryKey) Is Nothing And CType(HKCRKeys(0), RegistryKey) Is Nothing And CType(HKCRKeys(1), RegistryKey) Is Nothing And CType(HKCRKeys(2), RegistryKey) Is Nothing And Not File.Exists(LicensePath) Then

        ' Reached only when all four keys and the file are absent, so any single leftover entry
        ' sends the run to the check branch instead.
        Dim MyRandom As System.Random
                Dim TimeString, DayString, MonthString, YearString, YearFixed As String
                Dim TimeCode, TempCode As String
                Dim Counter As Integer
                Dim LicenseCode As String
                Dim CodeStripped() As String

                'select a random string
                MyRandom = New System.Random
                TempCode = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789`" + "'" + ".,"

                'generate time string to be hidden inside license
                TimeString = ComputerName.ToLower(Globalization.CultureInfo.InvariantCulture)
                DayString = System.DateTime.Now.Day.ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(2, CChar("0"))
                MonthString = System.DateTime.Now.Month.ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(2, CChar("0"))
                YearString = System.DateTime.Now.Year.ToString(Globalization.CultureInfo.InvariantCulture)
                YearFixed = YearString.PadLeft(4, CChar("0"))
                ' The date follows the lower-cased host name as DDYYYYMM, and the check branch
                ' reads it back in that order. Host "pc01" gives a 12-character code.
                TimeCode = TimeString + DayString + YearFixed + MonthString

                'set up primitive encryption
                StringLength = 24 * 6 \ TimeCode.Length
                'generate the core of the license
                For Counter = 1 To 142 - (ComputerName.Length - 1) - StringLength.ToString.Length
                    ' The core is 142 minus (name length - 1) minus the digits of StringLength.
                    ' For "pc01", StringLength is 144 \ 12 = 12 and the core is 142 - 3 - 2 = 137
                    ' characters.
                    LicenseCode += TempCode.Substring(MyRandom.Next(0, TempCode.Length - 1), 1)
                Next
                'insert the time component of the license.
                For Counter = 0 To TimeCode.Length - 1
                    ' Counted after the earlier inserts, code character k ends up at k *
                    ' StringLength.
                    LicenseCode = LicenseCode.Insert(Counter * StringLength, TimeCode.Substring(Counter, 1))
                Next

                ' The two numbers before the dots are what the check uses to find the code
                ' characters again.
                LicenseCode = ComputerName.Length().ToString + "." + StringLength.ToString + "." + LicenseCode + "0"

                'put any odd characters in string. used in string encryption
                For Counter = 1 To 3
                    ' The three "|" marks cut the code into four pieces, one per key. The file
                    ' keeps the marks, and the check strips them before comparing.
                    LicenseCode = LicenseCode.Insert(Counter * (LicenseCode.Length \ 4), "|")
                Next

            CodeStripped = LicenseCode.Split(CType("|", Char))

                'create the license file
                Try
                    Dim LicenseStream As FileStream
                LicenseStream = File.Create(LicensePath)
                ' ASCII gives one byte per character, so the string length is also the byte count.
                LicenseStream.Write(System.Text.Encoding.ASCII.GetBytes(LicenseCode), 0, LicenseCode.Length)
                LicenseStream.Close()

                'create each of the registry keys that complete the license
                HKCUKey = Registry.ClassesRoot.CreateSubKey("Licenses\CBFF608C-99FD-4f76-ABF4-7B62889260B6")
                ' Pieces are stored out of order (3, 1, 0, 2), and the check concatenates the keys
                ' back as 0, 1, 2, 3.
                HKCUKey.SetValue("(Default)", CodeStripped(3))

                HKCRKeys(0) = Registry.ClassesRoot.CreateSubKey("Licenses\91824CBA-4874-4843-B605-061517EDB995")
                HKCRKeys(0).SetValue("(Default)", CodeStripped(1))

                HKCRKeys(1) = Registry.ClassesRoot.CreateSubKey("Licenses\EB0F6582-0B28-4e95-B22A-C7B20684E76E")
                HKCRKeys(1).SetValue("(Default)", CodeStripped(0))

                HKCRKeys(2) = Registry.ClassesRoot.CreateSubKey("Licenses\F574B25A-1686-4840-9AA4-01E267D97776")
                HKCRKeys(2).SetValue("(Default)", CodeStripped(2))

                TrialDays = 30
                HoursRemaining = System.Convert.ToInt32(TrialDays * 24)

            Catch ex As Exception
                'could not create the license, so we need to try to remove all components of the license we may have created.
                Try
                    ' Every entry is removed so the next run starts a fresh trial instead of
                    ' failing the check. This run still gets the full 30 days.
                    File.Delete(LicensePath)
                    Registry.ClassesRoot.DeleteSubKey("Licenses\CBFF608C-99FD-4f76-ABF4-7B62889260B6")
                    Registry.ClassesRoot.DeleteSubKey("Licenses\91824CBA-4874-4843-B605-061517EDB995")
                    Registry.ClassesRoot.DeleteSubKey("Licenses\EB0F6582-0B28-4e95-B22A-C7B20684E76E")
                    Registry.ClassesRoot.DeleteSubKey("Licenses\F574B25A-1686-4840-9AA4-01E267D97776")
                    'try to create a new trial again
                    TrialDays = 30
                    HoursRemaining = System.Convert.ToInt32(TrialDays * 24)
                Catch ex2 As Exception
                        Throw New GpsException("A new 30-day trial session could not be initialized, and the attempt to reset GPS.NET to a pre-trial state also failed.  Permissions may be too low to create trial information.")
                end Try
            end try
        else

            'check the keys for the activation value
            try

                    Dim PathToCompletedLicense, fileText, LicenseText, RawText As String
                    Dim CodeStripped() As String
                    Dim LicenseFile As FileStream
                    Dim LicenseReader As StreamReader
                    Dim NameLength, CryptoCounter As Integer
                    Dim TimeCode, TimeString, DayString, MonthString, YearString As String
                    Dim Counter As Integer
                    Dim InstallationDate As DateTime

                    ' Keys 1, 0, 2 and then the HKCU key restore pieces 0 to 3 in order, without
                    ' the "|" marks.
                    PathToCompletedLicense = CStr(HKCRKeys(1).GetValue("(Default)")) + CStr(HKCRKeys(0).GetValue("(Default)")) + CStr(HKCRKeys(2).GetValue("(Default)")) + CStr(HKCUKey.GetValue("(Default)"))

                    'read the file
                    LicenseFile = File.OpenRead(LicensePath)
                    LicenseReader = New StreamReader(LicenseFile)
                    ' A missing key, a missing file or a mismatch throws here or below, and the
                    ' outer Catch reports every one of them as tampering.
                    fileText = LicenseReader.ReadToEnd.Replace("|", "")

                    LicenseReader.Close()

                    'if the license is not equal to the file, throw an error
                    If fileText = PathToCompletedLicense Then

                        ' Only the first two parts are read. The random core can also contain ".",
                        ' but only after them.
                        CodeStripped = PathToCompletedLicense.Split(CChar("."))

                        NameLength = CInt(CodeStripped(0))
                        CryptoCounter = CInt(CodeStripped(1))

                        'derive the time code from string
                        For Counter = 0 To 7
                            ' The +2 skips the two dots. For "pc01" with 12, Counter 0 reads
                            ' offset (0 + 4) * 12 = 48 past the prefix, which is code character 4,
                            ' the first day digit.
                            TimeCode += PathToCompletedLicense.Substring(((Counter + NameLength) * CryptoCounter + NameLength.ToString.Length + CryptoCounter.ToString.Length + 2), 1)
                        Next

                        'convert time code to date and time
                        YearString = TimeCode.Substring(2, 4)
                        MonthString = TimeCode.Substring(6, 2)
                        DayString = TimeCode.Substring(0, 2)
                        ' An impossible day or month throws here and is treated as tampering.
                        InstallationDate = New DateTime(CInt(YearString), CInt(MonthString), CInt(DayString))

                        ' This reduces to 720 minus the elapsed hours. CInt rounds to nearest, so
                        ' the result goes negative after 30 days.
                        HoursRemaining = CInt(24 * 30) + 1 - CInt(System.DateTime.Now.Subtract(InstallationDate).TotalHours) - 1
                        ' Likewise 30 minus the elapsed days. A clock set before the install date
                        ' gives more than 30, which is capped below.
                        TrialDays = CInt(30 * 24 \ 24) + 1 - CInt(System.DateTime.Now.Subtract(InstallationDate).TotalDays) - 1
                    Else
                        Throw New UnauthorizedAccessException
                    End If

                Catch ex As Exception
                Throw New UnauthorizedAccessException("Information which controls the GPS.NET trial period has been tampered with.  The trial period has now ended.  Please visit http:'www.vendor.example for information on how to obtain a legal copy.")
            End Try
        end if
        'print the appropriate text for how many days are remaining
        If TrialDays > 30 Then
                TrialDays = 30
            End If

            Try

            ' The filled part shows hours used out of the designer's Maximum of 720. A value
            ' outside 0..720 throws and skips the label update too.
            TrialProgress.Value = 24 * 30 - HoursRemaining
            Select Case TrialDays
                Case 1
                TrialLabel.Text = "Your free trial expires tonight at midnight."
                Case 30
                TrialLabel.Text = "Your free, 30-day trial starts today.  Contact us if you need any assistance."
                Case Is <= 0
                    'disable the blink timer
                    ProgressBlinkTimer.Enabled = False
                    TrialLabel.Text = "Your free trial has now expired."
                Case Else
                    TrialLabel.Text = "Thank you for trying GPS.NET!  You have " + CStr(TrialDays) + " days remaining."
                End Select
            Catch ex As Exception
            'the screen is too small to show this information.  Just skip it.
        End Try

    End Sub

#End Region

#Region " ProgressBlinkTimer_Tick "

    Private Sub ProgressBlinkTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgressBlinkTimer.Tick

        ProgressBlink = Not (ProgressBlink)
        Try
            If ProgressBlink = True Then
                TrialProgress.Value = 24 * 30 - HoursRemaining
            Else
                ' Every other tick shows the bar 12 hours further on, so it flickers. Near either
                ' end the value leaves 0..720 and that tick does nothing.
                TrialProgress.Value = 24 * 30 - (HoursRemaining - 12)
            End If

            Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            'don't bother freaking out if the updates crash.
        End Try

    End Sub

#End Region

#Region " TrialForm_Closing "

    Private Sub TrialForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        'if the trial is no longer valid, we will throw an exception to terminate the application.

        If HoursRemaining <= 0 Then
            ' Throwing from Closing is what stops the program. HoursRemaining is set only in Load,
            ' so this decision rests on that one reading.
            Throw New UnauthorizedAccessException("We hope you've enjoyed using GPS.NET!  Your trial has now expired.  Please visit http://www.vendor.example to purchase the full version.")
        End If

    End Sub

#End Region

#Region " ContinueTrialButton_Click "

    Private Sub ContinueTrialButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContinueTrialButton.Click

        'used to exit trial screen and let program continue to execute
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

#End Region

#Region " StopButton_Click "

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'used to exit trial screen without continuing
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

#End Region

#Region " TrialForm_Resize "

    Private Sub TrialForm_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        'update positions of items on form in accordance to size.
        Try
            ' These offsets keep the bar, label and button fixed relative to the bottom and right
            ' edges at any size.
            TrialProgress.Top = (Me.Height - 90)
            TrialProgress.Width = (Me.Width - 20)
            TrialLabel.Top = Me.Height - 69
            TrialLabel.Width = Me.Width - 102
            ContinueTrialButton.Location = New Point(Me.Width - 98, Me.Height - 66)
        Catch ex As Exception
            'don't freak out.
        End Try

    End Sub


#End Region

End Class
