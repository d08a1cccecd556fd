Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit
Imports TAutoinstall

' Drives Module1 as its window does. The tests share the device folders and the registry, so they
' stay in this one class and run one after another.
Public Class Module1Tests
    ''' <summary>
    ''' The full key name starts with the hive because Registry.GetValue and SetValue take it that
    ''' way. The constructor deletes the same key through Registry.LocalMachine by its subkey name
    ''' alone.
    ''' </summary>
    Private Const Comm As String = "HKEY_LOCAL_MACHINE\COMM"
    ''' <summary>
    ''' This key lies under Security, so deleting Security in the constructor also clears the policy
    ''' value that DeviceCheck reads.
    ''' </summary>
    Private Const Policies As String = "HKEY_LOCAL_MACHINE\Security\Policies\Policies"
    ''' <summary>
    ''' Holds the text of each message box the timer answers, in the order the boxes appeared,
    ''' across every Start call of one test. xUnit builds a new instance for each test, so each test
    ''' begins with an empty list.
    ''' </summary>
    Private ReadOnly boxes As New List(Of String)
    ''' <summary>
    ''' Every box gets this answer. Because it starts at No, a question such as Exit's is refused
    ''' unless a test sets Yes first.
    ''' </summary>
    Private answer As MsgBoxResult = MsgBoxResult.No

    Public Sub New()
        ' A device as it comes: \Windows and \Temp with nothing of this program's, no card, no ROM
        ' folders, no registry values and nothing beside the exe.
        For Each folder In {"\Storage Card", "\Extended_ROM", "\Extended_ROM2", "\Extended ROM", "\Cabs1", "\Cabs2", "\Temp"}
            ' The recursive delete takes away any cabs an earlier test left, so a card or ROM
            ' folder exists only where a test creates one.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        ' The Install test writes a shortcut into StartUp, so the folder has to exist.
        ' CreateDirectory does nothing when the folder is already there.
        Directory.CreateDirectory("\Windows\StartUp")
        Directory.CreateDirectory("\Temp")
        ' The *.cp* pattern catches the .cpack and .cprov files beside the exe. Config.txt and
        ' epst.epst are listed even when absent, because File.Delete does not throw for a missing
        ' file.
        For Each found In Directory.GetFiles("\Windows", "*.cab").Concat(Directory.GetFiles(appdir, "*.cp*")).
                Concat(Directory.GetFiles(appdir, "*.cepst")).Concat({Path.Combine(appdir, "Config.txt"), "\Windows\epst.epst"})
            File.Delete(found)
        Next
        ' Passing False lets the delete pass quietly when the key was never made.
        Registry.LocalMachine.DeleteSubKeyTree("COMM", False)
        Registry.LocalMachine.DeleteSubKeyTree("Security", False)
    End Sub

    ' Starts the program on fresh window parts, as a first start would; check runs once the window
    ' shows, then the window is closed. A timer answers each message box and notes its text.
    Private Sub Start(check As Action, ParamArray args() As String)
        ' A closed main window is disposed with its controls, so every shared field of Module1
        ' gets a fresh object. Otherwise rows and handlers from an earlier start would carry into
        ' this one.
        form1 = New Form : listview1 = New ListView : label1 = New Label : menu1 = New MainMenu
        OptionsMenu = New MenuItem : CheckAll = New MenuItem : unCheckAll = New MenuItem : ExitMenu = New MenuItem
        InstallMenu = New MenuItem : refreshMenu = New MenuItem : resetMenu = New MenuItem
        carrierlist = New ComboBox : StorageNotFound = New ListViewItem
        ' The config state is cleared so that ReadConfig chooses and reads the file anew; several
        ' tests start the program more than once.
        configfile = "" : configtxt = Nothing : dirsSpecified = False : doCarriers = False
        ' An assertion that fails inside the Shown handler is kept here and rethrown after Main
        ' returns, so it fails the test once the window has closed.
        Dim failure As Exception = Nothing
        AddHandler form1.Shown, Sub()
                                    Try
                                        check()
                                    Catch ex As Exception
                                        failure = ex
                                    End Try
                                    ' The check may already have closed the window, as in the Exit
                                    ' and Install tests. Closing ends Main's message loop, which
                                    ' lets Start return.
                                    If form1.Visible Then form1.Close()
                                End Sub
        ' Message boxes are modal and run their own loop, so the ticks keep arriving while the
        ' program waits on a box.
        Dim answerer As New Timer With {.Interval = 50}
        AddHandler answerer.Tick, Sub()
                                      ' Only modal forms still without a result are taken, so a
                                      ' box that was answered but has not yet closed is not noted
                                      ' twice. ToArray copies the list, because answering closes
                                      ' the box and changes OpenForms.
                                      For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.DialogResult = DialogResult.None).ToArray()
                                          boxes.Add(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                          ' Setting DialogResult closes the box and becomes
                                          ' MsgBox's return value, so answer decides which branch
                                          ' the program takes.
                                          box.DialogResult = answer
                                      Next
                                  End Sub
        answerer.Start()
        ' Main blocks until the window closes, so by the time it returns the check and every box
        ' are done.
        Main(args)
        ' Disposing stops the ticks before the next Start makes its own timer.
        answerer.Dispose()
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>
    ''' Joins each row's cells with "|". For example, a cab in \Windows gives "w.cab|\Windows\",
    ''' while a one-cell row such as the card notice or a config cab gives only its text.
    ''' </summary>
    Private Function Rows() As String()
        Return listview1.Items.Cast(Of ListViewItem).Select(Function(row) String.Join("|", row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(cell) cell.Text))).ToArray()
    End Function

    <Fact>
    Public Sub Start_ListsTheDeviceFoldersThenTheConfigCabsAndRescansForTheCard()
        For Each cab In {"\Windows\w.cab", "\Extended_ROM\e1.cab", "\Extended_ROM2\e2.cab", "\Extended ROM\e3.cab"}
            Directory.CreateDirectory(Path.GetDirectoryName(cab))
            File.WriteAllText(cab, "")
        Next
        ' The registry points ReadConfig at this file, so its CAB line shows as the last row even
        ' though the card is absent.
        File.WriteAllText("\Temp\mine.txt", "CAB: \Storage Card\old.cab")
        Registry.SetValue(Comm, "AutoRunCFG", "\Temp\mine.txt")
        Start(Sub()
                  Assert.Equal("Tier Autoinstall", form1.Text)
                  Assert.Equal({"SD Not Found. Click to retry.", "w.cab|\Windows\", "e1.cab|\Extended_ROM\", "e2.cab|\Extended_ROM2\", "e3.cab|\Extended ROM\", "old.cab"}, Rows())
                  Assert.Equal(Color.Red, listview1.Items(0).ForeColor)
                  Assert.Equal(Color.SkyBlue, listview1.Items(5).BackColor)
                  ' Selecting the notice while the card is still missing leaves the list
                  ' unchanged.
                  listview1.Items(0).Selected = True
                  Assert.Equal("SD Not Found. Click to retry.", listview1.Items(0).Text)
                  Directory.CreateDirectory("\Storage Card\Boot")
                  File.WriteAllText("\Storage Card\Boot\b.cab", "")
                  File.WriteAllText("\Storage Card\s.cab", "")
                  ' Once the card has cabs, the notice is gone and the card's rows, Boot subfolder
                  ' first, sit between \Windows and the ROM folders.
                  listview1.Items(0).Selected = True
                  Assert.Equal({"w.cab|\Windows\", "b.cab|\Storage Card\Boot\", "s.cab|\Storage Card\", "e1.cab|\Extended_ROM\", "e2.cab|\Extended_ROM2\", "e3.cab|\Extended ROM\", "old.cab"}, Rows())
              End Sub)
        ' The default id starts without any box.
        Assert.Empty(boxes)
    End Sub

    <Fact>
    Public Sub StartWithFolders_ListsTheCabsOfEveryFolderGiven()
        File.WriteAllText("\Windows\w.cab", "")
        For Each folder In {"\Cabs1", "\Cabs2"}
            Directory.CreateDirectory(folder)
            File.WriteAllText(folder & "\" & folder.Substring(1) & ".cab", "")
        Next
        ' The quotes around the first folder are stripped. With folders given, the \Windows cab
        ' and the card notice are left out, and the folder cell has no trailing backslash.
        Start(Sub() Assert.Equal({"Cabs1.cab|\Cabs1", "Cabs2.cab|\Cabs2"}, Rows()), """\Cabs1""", "\Cabs2")
    End Sub

    <Fact>
    Public Sub TClear_DeletesTheTempCabsWithNoWindow()
        File.WriteAllText("\Temp\a.cab", "")
        File.WriteAllText("\Temp\b.cab", "")
        File.WriteAllText("\Temp\keep.txt", "")
        ' A read-only cab is expected to go as well.
        File.SetAttributes("\Temp\b.cab", FileAttributes.ReadOnly)
        Main({"-tclear"})
        ' Only cabs are deleted, and Main returns without showing a window.
        Assert.Equal({"keep.txt"}, Directory.GetFiles("\Temp").Select(Function(f) Path.GetFileName(f)))
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Public Sub ReadConfig_ChoosesTheFileAndDropsTheLinesInstallWrites()
        ' With no registry value and no Config.txt beside the exe, \Temp\Config.txt is made empty
        ' and stored in AutoRunCFG, and configtxt gets the default HIDE and LOCK lines.
        Start(Sub() Assert.Equal("\Temp\Config.txt", configfile))
        Assert.Equal("HIDE: Disabled" & vbCrLf & "LOCK: Enabled" & vbCrLf, configtxt)
        Assert.Equal("", File.ReadAllText("\Temp\Config.txt"))
        Assert.Equal("\Temp\Config.txt", Registry.GetValue(Comm, "AutoRunCFG", Nothing))

        Dim lines = String.Join(vbCrLf, "HIDE: Enabled", "RST: Reset", " rst:reset", "XML: \Storage Card\a.cprov",
            "XML: \Windows\Cleanup.prov", "XML: \Windows\other.xml", "SHOW: x", "LOCK: Enabled",
            "EXEC: \Storage Card\TAutoinstall.exe -tclear", "EXEC: \Windows\tool.exe", "CAB: \Storage Card\c.cab")
        ' Kept are HIDE, any XML except .cprov and Cleanup.prov, and any EXEC except this
        ' program's -tclear. RST in any case or spacing, SHOW, LOCK and CAB are dropped, and each
        ' kept line ends with CRLF.
        Dim kept = String.Join(vbCrLf, "HIDE: Enabled", "XML: \Windows\other.xml", "EXEC: \Windows\tool.exe", "")
        File.Delete("\Temp\Config.txt")
        ' The registry still names \Temp\Config.txt, which was just deleted, so the file beside
        ' the exe is chosen instead.
        File.WriteAllText(Path.Combine(appdir, "Config.txt"), lines)
        Start(Sub() Assert.Equal({"SD Not Found. Click to retry.", "c.cab"}, Rows()))
        Assert.Equal(appdir & "\Config.txt", configfile)
        Assert.Equal(kept, configtxt)

        File.WriteAllText("\Temp\mine.txt", lines)
        Registry.SetValue(Comm, "AutoRunCFG", "\Temp\mine.txt")
        ' Now the registry file exists and wins over the one beside the exe. A config cab's Tag
        ' holds its full path while its text is only the name.
        Start(Sub() Assert.Equal("\Storage Card\c.cab", listview1.Items(1).Tag))
        Assert.Equal("\Temp\mine.txt", configfile)
        Assert.Equal(kept, configtxt)
    End Sub

    <Fact>
    Public Sub DeviceCheck_ListedIdsStartQuietlyAndUnlistedOnesSetThePolicyAndWarn()
        ' devID is a private shared field, so it is read and set through reflection.
        Dim devID = GetType(Module1).GetField("devID", BindingFlags.NonPublic Or BindingFlags.Static)
        ' The run's DEVICE_OEMINFO, read through coredll as the program starts.
        Assert.Equal("PA10A1", devID.GetValue(Nothing))
        Start(Sub() Assert.True(form1.Visible))
        Assert.Empty(boxes)
        Assert.Null(Registry.GetValue(Policies, "0000101a", Nothing))

        ' Recomputing devID from the changed variable, with the NUL padding removed, makes the
        ' program see ZZ9.
        Environment.SetEnvironmentVariable("DEVICE_OEMINFO", "ZZ9")
        devID.SetValue(Nothing, MyDevice.Device_OemInfo.Replace(vbNullChar, ""))
        Start(Sub() Assert.Equal({"You have an untested device." & vbCrLf & "(ZZ9)"}, boxes))
        ' The unlisted id sets this policy to 1 and warns with the id in brackets.
        Assert.Equal(1, Registry.GetValue(Policies, "0000101a", Nothing))

        Registry.LocalMachine.DeleteSubKeyTree("Security")
        ' This id adds no box and no policy value, and the window shows only after five seconds or
        ' more.
        devID.SetValue(Nothing, "TITA100")
        Dim clock = Stopwatch.StartNew()
        Start(Sub() Assert.InRange(clock.ElapsedMilliseconds, 5000, 60000))
        Assert.Equal({"You have an untested device." & vbCrLf & "(ZZ9)"}, boxes)
        Assert.Null(Registry.GetValue(Policies, "0000101a", Nothing))
        ' The field is shared across test instances, so the default id is restored.
        devID.SetValue(Nothing, "PA10A1")
    End Sub

    <Fact>
    Public Sub Options_SelectAllNoneRefreshAndSoftReset()
        File.WriteAllText("\Windows\one.cab", "")
        Start(Sub()
                  CheckAll.PerformClick()
                  Assert.All(listview1.Items.Cast(Of ListViewItem), Sub(row) Assert.True(row.Checked))
                  unCheckAll.PerformClick()
                  Assert.All(listview1.Items.Cast(Of ListViewItem), Sub(row) Assert.False(row.Checked))
                  File.WriteAllText("\Windows\two.cab", "")
                  refreshMenu.PerformClick()
                  ' The rows are sorted because the order within the refreshed list is not
                  ' checked.
                  Assert.Equal({"SD Not Found. Click to retry.", "one.cab|\Windows\", "two.cab|\Windows\"}, Rows().OrderBy(Function(row) row, StringComparer.Ordinal))
                  ' With no DoReset value the item starts checked, and each click flips it and
                  ' writes DoReset as 1 or 0.
                  Assert.True(resetMenu.Checked)
                  resetMenu.PerformClick()
                  Assert.False(resetMenu.Checked)
                  Assert.Equal(0, Registry.GetValue(Comm, "DoReset", Nothing))
                  resetMenu.PerformClick()
                  Assert.True(resetMenu.Checked)
                  Assert.Equal(1, Registry.GetValue(Comm, "DoReset", Nothing))
                  ' The third click leaves DoReset at 0, so the next start shows the item
                  ' unchecked.
                  resetMenu.PerformClick()
              End Sub)
        Start(Sub() Assert.False(resetMenu.Checked))
    End Sub

    <Fact>
    Public Sub Exit_AsksAndClosesOnlyOnYes()
        Start(Sub()
                  ' The answer is still No, so the window stays.
                  ExitMenu.PerformClick()
                  Assert.True(form1.Visible)
                  answer = MsgBoxResult.Yes
                  ExitMenu.PerformClick()
                  Assert.False(form1.Visible)
              End Sub)
        Assert.Equal(2, boxes.Count)
        Assert.EndsWith("Exit anyway?", boxes(1))
    End Sub
    <Fact>
    Public Sub Install_WritesTheConfigStartsAutoRunAndCloses()
        File.WriteAllText("\Windows\a.cab", "")
        File.WriteAllText("\Windows\StartUp\tautoinstall.lnk", "")
        File.WriteAllText(Path.Combine(appdir, "Config.txt"), "HIDE: Enabled" & vbCrLf & "RST: Reset")
        Dim source As String = Nothing
        Start(Sub()
                  refreshMenu.PerformClick()
                  ' Row 0 is the card notice, so row 1 is a.cab.
                  listview1.Items(1).Checked = True
                  source = listview1.Items(1).Tag
                  InstallMenu.PerformClick()
                  Assert.False(form1.Visible)
                  ' Only the installed row turns LightGreen.
                  Assert.Equal(Color.LightGreen, listview1.Items(1).BackColor)
                  Assert.NotEqual(Color.LightGreen, listview1.Items(0).BackColor)
              End Sub)
        ' HIDE is kept from the file. Each checked cab gets CPY1 with its Tag, then CPY2 and CAB
        ' for its copy in \Temp. The -tclear run deletes those copies, and because the reset item
        ' is checked, the RST line dropped on reading is written last.
        Assert.Equal(String.Join(vbCrLf, "HIDE: Enabled", "CPY1:" & source, "CPY2:\Temp\a.cab", "CAB: \Temp\a.cab",
            "EXEC: " & appdir & "\TAutoinstall.exe -tclear", "LOCK: Disabled", "RST: Reset") & Environment.NewLine,
            File.ReadAllText(Path.Combine(appdir, "Config.txt")))
        ' Install removes the StartUp shortcut.
        Assert.False(File.Exists("\Windows\StartUp\tautoinstall.lnk"))
        Assert.Equal({"RUN"}, AutoRunLog(1))
    End Sub

    ' The AutoRun stand-in that Install extracts and starts notes its arguments in this log, a line
    ' each start; this waits for count lines.
    Private Function AutoRunLog(count As Integer) As String()
        ' Polls every 100 ms for up to 20 s. On timeout it returns the lines it has, so the
        ' assertion shows what was logged.
        Dim lines As String() = {}
        Dim clock = Stopwatch.StartNew()
        While lines.Length < count AndAlso clock.ElapsedMilliseconds < 20000
            Threading.Thread.Sleep(100)
            If File.Exists("\Temp\AutoRun.log") Then lines = File.ReadAllLines("\Temp\AutoRun.log")
        End While
        Return lines
    End Function

    <Fact>
    Public Sub CarrierPicker_RefusesThePlaceholderAndInstallsTheChosenCarrierOnce()
        For Each carrier In {"Alpha", "Beta"}
            ' The .cpack files beside the exe bring the carrier picker onto the window.
            File.WriteAllText(Path.Combine(appdir, carrier & ".cpack"), carrier)
        Next
        File.WriteAllText("\Windows\epst.epst", "old")
        Start(Sub()
                  Dim items = carrierlist.Items.Cast(Of String)
                  Assert.Equal({"Choose Your Carrier", "None"}, {items.First(), items.Last()})
                  Assert.Equal({"Alpha", "Beta"}, items.Skip(1).Take(2).OrderBy(Function(item) item))
                  Assert.True(form1.Controls.Contains(carrierlist))
                  ' Installing with the placeholder selected is refused, and the config ReadConfig
                  ' made stays empty.
                  InstallMenu.PerformClick()
                  Assert.Equal({"You must choose your carrier from the list"}, boxes)
                  Assert.Equal("", File.ReadAllText(configfile))
                  carrierlist.SelectedItem = "Beta"
                  ' The .cepst named by the chosen index is copied over \Windows\epst.epst. It is
                  ' written after the selection because the carriers' order in the list is not
                  ' fixed.
                  File.WriteAllText(Path.Combine(appdir, carrierlist.SelectedIndex & ".cepst"), "Beta's")
                  InstallMenu.PerformClick()
              End Sub)
        ' The chosen .cpack becomes \Temp\carrier.cab and is the first CAB line, followed by that
        ' carrier's .cprov XML line.
        Assert.Equal("Beta", File.ReadAllText("\Temp\carrier.cab"))
        Assert.Equal("Beta's", File.ReadAllText("\Windows\epst.epst"))
        Assert.StartsWith(String.Join(vbCrLf, "HIDE: Disabled", "LOCK: Enabled", "CAB: \Temp\carrier.cab",
            "XML: " & appdir & "\Beta.cprov", "EXEC: "), File.ReadAllText("\Temp\Config.txt"))
        Assert.Equal({1, 0, "\Temp\AutoRun.exe", 1}, {"AutoRunFlag", "AutoRunType", "AutoRun", "InstalledCarrier"}.Select(Function(name) Registry.GetValue(Comm, name, Nothing)))
        Assert.Equal({"RUN"}, AutoRunLog(1))

        ' InstalledCarrier set to 1 keeps the picker off on later starts.
        Start(Sub() Assert.False(form1.Controls.Contains(carrierlist)))

        ' With "None" and soft-reset off, no carrier lines and no RST line are written.
        Registry.SetValue(Comm, "InstalledCarrier", 0)
        ' With InstalledCarrier back at 0 the picker returns, and deleting the config makes
        ' ReadConfig start again from its defaults.
        File.Delete("\Temp\Config.txt")
        Start(Sub()
                  carrierlist.SelectedItem = "None"
                  resetMenu.PerformClick()
                  InstallMenu.PerformClick()
              End Sub)
        Assert.Equal(String.Join(vbCrLf, "HIDE: Disabled", "LOCK: Enabled", "EXEC: " & appdir & "\TAutoinstall.exe -tclear",
            "LOCK: Disabled", "") & Environment.NewLine, File.ReadAllText("\Temp\Config.txt"))
        Assert.Equal({"RUN", "RUN"}, AutoRunLog(2))
    End Sub
End Class
