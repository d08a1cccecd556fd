' Lists .cab files on the device so the user can pick some, then rewrites an installer config file
' and starts an embedded runner to install them. Main reads the device's OEM ID and the DoReset
' setting, builds the form, list and menus, and runs the form. If the first argument is -tclear,
' Main only deletes \Temp\*.cab and exits. On load the form may add a carrier list; loadlist then
' scans folders and readConfig adds entries from the config file. Install appends its lines to
' configtxt and writes the whole text back. Because state passes through module-level fields,
' readConfig must run before Install, or the file's other lines are lost.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Runtime.InteropServices


Module Module1
    ''' <summary>
    ''' Path of the config file. Form1_Load reads it from the registry, readConfig replaces it when
    ''' it is empty or the file is missing, and Install overwrites that file.
    ''' </summary>
    Public configfile As String = ""
    ''' <summary>
    ''' Main replaces this whole array with the command-line arguments, so its declared size does
    ''' not matter; it is read only when dirsSpecified is True.
    ''' </summary>
    Public dirs(10) As String
    Public dirsSpecified As Boolean = False
    ''' <summary>
    ''' Holds the config lines readConfig keeps, plus the lines Install appends; Install writes
    ''' exactly this text to configfile.
    ''' </summary>
    Public configtxt As String
    Public autorun As String
    ''' <summary>
    ''' Set True only in Form1_Load when the carrier list is shown; it switches on Install's carrier
    ''' branch.
    ''' </summary>
    Public doCarriers As Boolean = False
    ''' <summary>
    ''' Main overwrites this from the registry and resetclick toggles it; when True, Install appends
    ''' "RST: Reset".
    ''' </summary>
    Public doReset As Boolean = True
    ''' <summary>
    ''' Resource name passed to extractResource, which adds the "TAutoinstall." prefix.
    ''' </summary>
    Public autoexec As String = "AutoRun-Titan.exe"
    Public exited As Boolean
    Friend WithEvents form1 As New Form
    Friend WithEvents listview1 As New ListView
    Friend WithEvents label1 As New Label
    Friend WithEvents menu1 As New MainMenu
    Friend WithEvents OptionsMenu As New MenuItem
    Friend WithEvents CheckAll As New MenuItem
    Friend WithEvents unCheckAll As New MenuItem
    Friend WithEvents ExitMenu As New MenuItem
    Friend WithEvents InstallMenu As New MenuItem
    Friend WithEvents refreshMenu As New MenuItem
    Friend WithEvents resetMenu As New MenuItem
    Friend WithEvents carrierlist As New ComboBox
    ''' <summary>
    ''' One shared row, inserted at the top when the storage card scan fails; selecting it triggers
    ''' a rescan in listviewitemclick.
    ''' </summary>
    Friend WithEvents StorageNotFound As New ListViewItem
    ''' <summary>
    ''' The OEM string is decoded from the buffer's whole characters, so trailing NUL padding is stripped here. A
    ''' failed query yields "0", which falls to Case Else below.
    ''' </summary>
    Private devID As String = MyDevice.Device_OemInfo.Replace(vbNullChar, "").Replace(vbBack, "")
    ''' <summary>
    ''' Folder of the running executable; Config.txt, the .cpack, .cprov and .cepst files and the
    ''' EXEC line are all built from it.
    ''' </summary>
    Public appdir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    'calls the sleep function found in the coredll.dll
    Private Declare Sub sapiSleep Lib "coredll" Alias "Sleep" (ByVal dwMilliseconds As Long)

    'calls the sleep method
    Public Sub sSleep(ByVal lngMilliSec As Long)
        ' Zero or negative values skip the native call entirely.
        If lngMilliSec > 0 Then sapiSleep(lngMilliSec)
    End Sub
    ''' <summary>
    ''' Copies the embedded resource "TAutoinstall." &amp; res to outPutFile. It first reads the
    ''' whole stream into memory, then writes it out byte by byte. A missing resource makes
    ''' GetManifestResourceStream return Nothing, so fs.Length throws before any file is created.
    ''' </summary>
    Public Sub extractResource(ByVal res As String, ByVal outPutFile As String)

        Dim fs As Stream = System.Reflection. _
            Assembly.GetExecutingAssembly().GetManifestResourceStream("TAutoinstall." & res)
        ' An upper bound of Length - 1 gives an array of exactly Length bytes, filled at the
        ' stream's current position.
        Dim ar(fs.Length - 1) As Byte
        While fs.Position < fs.Length
            ar(fs.Position) = fs.ReadByte
        End While
        fs.Close()
        ' FileMode.Create overwrites any existing file; the Finally closes it even if a write
        ' fails.
        Dim fo As New FileStream(outPutFile, FileMode.Create)
        Try
            For Each b As Byte In ar
                fo.WriteByte(b)
            Next
        Finally
            fo.Close()
        End Try

    End Sub

    Sub Main(ByVal cmdArgs() As String)
        If cmdArgs.Length > 0 Then
            ' Cleanup mode, which the EXEC line written by Install runs later. Each file is set to
            ' Normal first so read-only cabs can be deleted, and a failure on one file does not
            ' stop the rest.
            If cmdArgs(0) = "-tclear" Then
                For Each i As String In IO.Directory.GetFiles("\Temp", "*.cab")
                    Dim fi As New IO.FileInfo(i)
                    Try
                        fi.Attributes = IO.FileAttributes.Normal
                        System.IO.File.Delete(i)
                    Catch
                    End Try
                Next
                Exit Sub
            End If
        End If

        Try
            If cmdArgs.Length > 0 Then
                ' Any other arguments are treated as folders to scan instead of the fixed folders;
                ' loadlist strips their quote marks.
                dirs = cmdArgs
                dirsSpecified = True
            End If
            form1.Text = "Tier Autoinstall"
            listview1.Name = "listview1"
            listview1.View = View.Details
            listview1.HeaderStyle = ColumnHeaderStyle.Clickable

            Dim col As New ColumnHeader()
            col.Text = "Cab"
            col.Width = 150

            Dim col2 As New ColumnHeader()
            col2.Text = "Folder"
            col2.Width = 300

            listview1.Top = 20
            ' The list is sized from the form's current size; 46 pixels are left for the label
            ' above it (Top 20) and the bottom edge.
            listview1.Width = form1.Width
            listview1.Height = form1.Height - 46

            listview1.CheckBoxes = True
            listview1.Columns.Add(col)
            listview1.Columns.Add(col2)

            label1.Text = " Select cabs to install:"
            label1.Width = form1.Width
            form1.Controls.Add(label1)
            form1.Controls.Add(listview1)

            ' If the value is absent, the default 1 gives True. If the COMM key itself is missing,
            ' GetValue returns Nothing, which CBool turns into False.
            doReset = CBool(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\COMM", "DoReset", 1))

            ' Runs after doReset is read, so the Soft-Reset menu check mark matches the stored
            ' setting.
            createMenu()


            ' Without the control box the form can be left only through the Exit or Install menu.
            form1.ControlBox = False

            Select Case devID
                Case "TITA100"
                    sSleep(5000)
                Case "PA10A1"
                Case "VOGU100"
                ' The case value is computed from devID. For "KAIS130" the Like test passes, so
                ' the case value is "KAIS130" and it matches. For any ID that does not match the
                ' pattern, the case value is the literal "KAIS1*0", which equals only that exact
                ' text.
                Case If(devID Like "KAIS1*0", devID, "KAIS1*0")
                    ' Any ID of the KAIS1*0 pattern gets the same policy value as an unlisted one,
                    ' without the warning; the other listed IDs leave it as is.
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Security\Policies\Policies", "0000101a", 1)
                Case Else
                    Registry.SetValue("HKEY_LOCAL_MACHINE\Security\Policies\Policies", "0000101a", 1)
                    MsgBox("You have an untested device." & vbCrLf & "(" & devID & ")")
            End Select

            ' Blocks until form1 is closed, by Install or by Exit.
            Application.Run(form1)

        Catch ex As Exception
            MsgBox("TAutoinstall couldn't initialize." & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the carrier picker only when appdir holds at least one .cpack file and
    ''' InstalledCarrier is 0; a missing value defaults to 0. Install sets InstalledCarrier to 1, so
    ''' the picker does not appear on later runs.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, _
    ByVal e As EventArgs) Handles form1.Load
        configfile = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\COMM\", "AutoRunCFG", ""))
        If System.IO.Directory.GetFiles(appdir, "*.cpack").Length > 0 Then
            If Microsoft.Win32.Registry.GetValue( _
                    "HKEY_LOCAL_MACHINE\Comm", "InstalledCarrier", 0) = 0 Then
                doCarriers = True
                carrierlist.DropDownStyle = ComboBoxStyle.DropDownList
                carrierlist.Width = 240
                Dim iFont As New Font("Tahoma", 8, FontStyle.Regular)
                carrierlist.Font = iFont
                ' Order is placeholder, then one entry per .cpack file name without its extension,
                ' then "None". The placeholder is preselected, and Install refuses to continue
                ' while it stays selected.
                carrierlist.Items.Add("Choose Your Carrier")
                For Each i As String In IO.Directory.GetFiles(appdir, "*.cpack")
                    carrierlist.Items.Add(IO.Path.GetFileNameWithoutExtension(i))
                Next
                carrierlist.Items.Add("None")
                carrierlist.SelectedItem = "Choose Your Carrier"
                ' The combo takes the top row, so the label and list move down to make room.
                carrierlist.Top = 0
                label1.Top = 21
                form1.Controls.Add(carrierlist)
                listview1.Top = 40
            End If
        End If
        loadlist()
    End Sub

    ''' <summary>
    ''' With no folders given, scans six fixed folders, each in its own Try so a missing folder does
    ''' not stop the others. Rows are added in scan order, so the same cab found in two folders
    ''' appears twice. readConfig always runs last, adding the config's CAB rows and rebuilding
    ''' configtxt.
    ''' </summary>
    Public Sub loadlist()
        If Not dirsSpecified Then
            Try
                For Each File As String In System.IO.Directory.GetFiles("\Windows\", "*.cab")
                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Windows\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)
                Next
            Catch

            End Try
            Try
                For Each File As String In System.IO.Directory.GetFiles("\Storage Card\Boot\", "*.cab")

                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Storage Card\Boot\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)

                Next
            Catch

            End Try
            Try
                For Each File As String In System.IO.Directory.GetFiles("\Storage Card\", "*.cab")

                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Storage Card\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)

                Next
            Catch
                ' Only a failure on the storage card root adds the retry row; a failure on the
                ' Boot subfolder above is silent. Index 0 puts the row first.
                StorageNotFound.Text = "SD Not Found. Click to retry."
                StorageNotFound.ForeColor = Color.Red
                listview1.Items.Insert(0, StorageNotFound)
            End Try
            Try
                For Each File As String In IO.Directory.GetFiles("\Extended_ROM\", "*.cab")

                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Extended_ROM\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)

                Next
            Catch

            End Try
            Try
                For Each File As String In IO.Directory.GetFiles("\Extended_ROM2\", "*.cab")

                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Extended_ROM2\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)

                Next
            Catch

            End Try
            Try
                For Each File As String In IO.Directory.GetFiles("\Extended ROM\", "*.cab")

                    Dim listviewitem As New ListViewItem
                    listviewitem.Text = IO.Path.GetFileName(File)
                    listviewitem.SubItems.Add("\Extended ROM\")
                    listviewitem.Tag = File
                    listview1.Items.Add(listviewitem)

                Next
            Catch

            End Try
            readConfig()
        Else
            ' Quote marks are removed so that quoted folder arguments still resolve.
            For Each direct As String In dirs
                readcabs(direct.Replace(ControlChars.Quote, ""))
            Next
            readConfig()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the first selected row is the retry row. It then clears every row and repeats
    ''' the full scan and config read.
    ''' </summary>
    Public Sub listviewitemclick(ByVal sender As Object, _
    ByVal e As EventArgs) Handles listview1.SelectedIndexChanged
        If listview1.SelectedIndices.Count > 0 Then
            If listview1.Items(listview1.SelectedIndices.Item(0)) Is StorageNotFound Then
                ' Unselected first: a failed rescan inserts the row again, and still selected it would
                ' start this handler again.
                StorageNotFound.Selected = False
                listview1.Items.Clear()
                loadlist()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one row per .cab in dir, showing dir as given in the Folder column. Any error,
    ''' including a missing folder, is ignored.
    ''' </summary>
    Public Sub readcabs(ByVal dir As String)
        Try
            For Each File As String In System.IO.Directory.GetFiles(dir, "*.cab")

                Dim listviewitem As New ListViewItem
                listviewitem.Text = IO.Path.GetFileName(File)
                listviewitem.SubItems.Add(dir)
                listviewitem.Tag = File
                listview1.Items.Add(listviewitem)

            Next
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Chooses the config file in this order: the registry path if that file exists, then
    ''' appdir\Config.txt, else a new empty \Temp\Config.txt. It then splits the file's lines: CAB
    ''' lines become rows, lines Install writes again are dropped, and all other lines are kept in
    ''' configtxt.
    ''' </summary>
    Public Sub readConfig(Optional ByVal newconfig As Boolean = False)
        ' Each read starts configtxt afresh, so a rescan does not repeat the kept lines.
        configtxt = ""
        If configfile = "" Or Not System.IO.File.Exists(configfile) Then
            If Not System.IO.File.Exists(appdir & "\Config.txt") Then
                configfile = "\Temp\Config.txt"
                ' The created file stays empty; the HIDE and LOCK defaults exist only in configtxt
                ' until Install writes it.
                Dim fstream As System.IO.FileStream = System.IO.File.Create(configfile)
                configtxt &= "HIDE: Disabled" & vbCrLf
                configtxt &= "LOCK: Enabled" & vbCrLf
                fstream.Close()
                ' Stored so later runs find this file through AutoRunCFG.
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\COMM", "AutoRunCFG", configfile)
            ElseIf System.IO.File.Exists(appdir & "\Config.txt") Then
                configfile = appdir & "\Config.txt"
            End If
        End If
        Dim sr As IO.StreamReader
        sr = New IO.StreamReader(configfile)
        Do Until sr.EndOfStream
            Dim line As String = sr.ReadLine
            If line IsNot Nothing Then
                If line.StartsWith("CAB:") Then

                    Dim listviewitem As New ListViewItem
                    ' The path starts at the first backslash, so a CAB line must contain one. For
                    ' example, "CAB: \Temp\foo.cab" gives the tag "\Temp\foo.cab" and the text
                    ' "foo.cab". The line is not kept in configtxt, so it reaches the rewritten
                    ' file only if its row is checked.
                    listviewitem.Text = IO.Path.GetFileName(line.Substring(line.IndexOf("\")).Trim)
                    listviewitem.Tag = line.Substring(line.IndexOf("\")).Trim
                    listviewitem.BackColor = Color.SkyBlue
                    listview1.Items.Add(listviewitem)

                ElseIf line.ToLower.Trim = "rst: reset" Or line.ToLower.Trim = "rst:reset" Then
                ElseIf line.StartsWith("XML:") And (line.EndsWith("cprov") Or line.ToLower.EndsWith("cleanup.prov")) Then
                ElseIf line.StartsWith("SHOW:") Then
                ElseIf line.StartsWith("LOCK:") Then
                ElseIf line.StartsWith("EXEC:") Then
                    ' EXEC lines that start this program are dropped because Install always adds
                    ' its own -tclear line; all other EXEC lines are kept.
                    If line.Substring(line.IndexOf("\")).ToLower.EndsWith("tautoinstall.exe") Or line.EndsWith("TAutoinstall.exe -tclear") Then

                    Else
                        configtxt &= line & vbCrLf
                    End If
                Else
                    configtxt &= line & vbCrLf
                End If
            End If
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Options holds Select All, Select None, Refresh, the Soft-Reset toggle and Exit; Install is a
    ''' top-level item beside it.
    ''' </summary>
    Public Sub createMenu()
        InstallMenu.Text = "Install"
        OptionsMenu.Text = "Options"
        unCheckAll.Text = "Select None"
        CheckAll.Text = "Select All"
        refreshMenu.Text = "Refresh List"
        resetMenu.Text = "Soft-Reset After?"
        resetMenu.Checked = doReset
        ExitMenu.Text = "Exit"

        OptionsMenu.MenuItems.Add(CheckAll)
        OptionsMenu.MenuItems.Add(unCheckAll)
        OptionsMenu.MenuItems.Add(refreshMenu)
        OptionsMenu.MenuItems.Add(resetMenu)
        OptionsMenu.MenuItems.Add(ExitMenu)

        menu1.MenuItems.Add(OptionsMenu)
        menu1.MenuItems.Add(InstallMenu)

        form1.Menu = menu1
    End Sub

    ''' <summary>
    ''' Builds newLines in this order: carrier lines, then three lines per checked row, then EXEC
    ''' -tclear, LOCK Disabled and an optional RST. It appends them to configtxt and overwrites
    ''' configfile. It then starts the extracted runner and closes the form, which ends
    ''' Application.Run in Main.
    ''' </summary>
    Private Sub InstallMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InstallMenu.Click
        Dim newLines As String = ""

        Dim xml1 As String = "<wap-provisioningdoc>" & vbCrLf & "<characteristic type=""FileOperation"">" & vbCrLf
        Dim xml2 As String = "</characteristic>" & vbCrLf & "</wap-provisioningdoc>" & vbCrLf
        Dim xml3 As String = "<characteristic type="""
        Dim xml4 As String = """ translation=""install"">" & vbCrLf & "<characteristic type=""Delete"">" & vbCrLf & "<parm name=""ForceDelete""/>" & vbCrLf & "</characteristic>" & vbCrLf & _
                    "</characteristic>" & vbCrLf

        If doCarriers Then
            ' A real carrier copies its .cpack over \Temp\carrier.cab and adds CAB and XML lines.
            ' It also sets the Comm AutoRun values and sets InstalledCarrier to 1.
            If carrierlist.SelectedItem <> "Choose Your Carrier" And carrierlist.SelectedItem <> "None" Then
                System.IO.File.Copy(appdir & "\" & carrierlist.SelectedItem.ToString & ".cpack", "\Temp\carrier.cab", True)
                newLines &= "CAB: \Temp\carrier.cab" & vbCrLf
                xml1 &= xml3 & "\Temp\carrier.cab" & xml4
                newLines &= "XML: " & appdir & "\" & carrierlist.SelectedItem.ToString & ".cprov" & vbCrLf
                autoexec = "AutoRun-Titan.exe"
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Comm", "AutoRunFlag", 1)
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Comm", "AutoRunType", 0)
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Comm", "AutoRun", "\Temp\AutoRun.exe")
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Comm", "InstalledCarrier", 1)
                ' The .cepst file is looked up by list index, not by name. The first carrier after
                ' the placeholder is index 1, so it uses "1.cepst".
                If IO.File.Exists(appdir & "\" & carrierlist.SelectedIndex.ToString & ".cepst") Then
                    Dim fi As New IO.FileInfo("\Windows\epst.epst")
                    Try
                        ' A failure to clear the attributes is shown, but the copy below is still
                        ' attempted.
                        fi.Attributes = IO.FileAttributes.Normal
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                    IO.File.Copy(appdir & "\" & carrierlist.SelectedIndex.ToString & ".cepst", "\Windows\epst.epst", True)
                End If

            ElseIf carrierlist.SelectedItem <> "None" Then
                MsgBox("You must choose your carrier from the list")
                Exit Sub
            End If

        End If

        ' Checked rows include any config CAB rows. For a row tagged "\Storage Card\a.cab" this
        ' writes "CPY1:\Storage Card\a.cab", "CPY2:\Temp\a.cab" and "CAB: \Temp\a.cab". DoEvents
        ' repaints the green highlight as it goes.
        For Each item As ListViewItem In listview1.Items
            If item.Checked Then
                Dim cabfile As String = item.Tag
                Dim cabname As String = IO.Path.GetFileName(cabfile)
                newLines &= "CPY1:" & cabfile & vbCrLf
                newLines &= "CPY2:" & "\Temp\" & cabname & vbCrLf
                newLines &= "CAB: \Temp\" & cabname & vbCrLf
                xml1 &= xml3 & "\Temp\" & cabname & xml4
                item.BackColor = Color.LightGreen
                Application.DoEvents()
            End If
        Next
        xml1 &= xml2
        ' Avoids a double backslash when the program runs from the root: "\" gives
        ' "\TAutoinstall.exe", and "\Apps" gives "\Apps\TAutoinstall.exe".
        If appdir = "\" Then
            newLines &= "EXEC: " & appdir & "TAutoinstall.exe -tclear" & vbCrLf
        Else
            newLines &= "EXEC: " & appdir & "\TAutoinstall.exe -tclear" & vbCrLf
        End If

        newLines &= "LOCK: Disabled" & vbCrLf
        If doReset Then
            ' No line break is added here; WriteLine supplies the final one.
            newLines &= "RST: Reset"
        End If
        configtxt &= newLines
        ' StreamWriter replaces the file's contents, so the file ends up as the kept lines
        ' followed by the new ones.
        Dim writer As New StreamWriter(configfile)
        writer.WriteLine(configtxt)
        writer.Flush()
        writer.Close()

        ' Extracts the embedded "TAutoinstall.AutoRun-Titan.exe" to the same path that the AutoRun
        ' registry value points to.
        extractResource(autoexec, "\Temp\AutoRun.exe")
        If doCarriers = True Then
            Process.Start("\Temp\AutoRun.exe", "RUN")
        Else
            Process.Start("\Temp\AutoRun.exe", "RUN")
        End If
        ' Deleting the startup shortcut stops the shell from starting this program at boot. The
        ' read-only attribute is cleared first, and failures are ignored.
        Dim shortcut As String = "\windows\startup\tautoinstall.lnk"
        If System.IO.File.Exists(shortcut) Then
            Dim fi As New IO.FileInfo(shortcut)
            Try
                fi.Attributes = IO.FileAttributes.Normal
                System.IO.File.Delete(shortcut)
            Catch
            End Try
        End If
        form1.Close()

    End Sub

    ''' <summary>
    ''' Checks every row, including rows loaded from the config file.
    ''' </summary>
    Private Sub CheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckAll.Click
        For Each item As ListViewItem In listview1.Items
            item.Checked = True
        Next
    End Sub

    Private Sub unCheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles unCheckAll.Click
        For Each item As ListViewItem In listview1.Items
            item.Checked = False
        Next
    End Sub
    Private Sub ExitMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitMenu.Click
        ' Only Yes closes the form; otherwise it stays open.
        Select Case MsgBox("It is recommended that you click 'Install' even if no cabs are selected." & vbCrLf & "Exit anyway?", MsgBoxStyle.YesNo, "Exit?")
            Case DialogResult.Yes
                form1.Close()
        End Select
    End Sub
    ''' <summary>
    ''' Rebuilds the list from scratch, so all check marks are lost.
    ''' </summary>
    Private Sub refreshClick(ByVal sender As Object, ByVal e As EventArgs) Handles refreshMenu.Click
        listview1.Items.Clear()
        loadlist()
    End Sub
    ''' <summary>
    ''' Flips doReset and the menu check mark, and stores the new value as a DWORD that Main reads
    ''' on the next run.
    ''' </summary>
    Private Sub resetclick() Handles resetMenu.Click
        If doReset Then
            resetMenu.Checked = False
            doReset = False
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\COMM", "DoReset", 0, RegistryValueKind.DWord)
        Else
            resetMenu.Checked = True
            doReset = True
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\COMM", "DoReset", 1, RegistryValueKind.DWord)
        End If
    End Sub

    ''' <summary>
    ''' Reads the device's OEM info string through SystemParametersInfo in coredll.
    ''' </summary>
    Public Class MyDevice
#Region "Device_OemInfo"
        Private Const SPI_GETOEMINFO As Integer = 258

        <DllImport("Coredll", EntryPoint:="SystemParametersInfo")> _
        Private Shared Function SystemParametersInfo(ByVal uiAction As Integer, ByVal _
            uiParam As Integer, ByVal pvParam() As Byte, ByVal fWinIni As Integer) _
           As Boolean
        End Function

        ''' <summary>
        ''' Passes a 129-byte buffer whose first four bytes hold the size 129 as a little-endian
        ''' Int32. Exceptions from the native call are rethrown as a new Exception that carries the
        ''' full original text.
        ''' </summary>
        Public Shared ReadOnly Property Device_OemInfo() As String
            Get
                Dim TempSize As Integer = 129
                Dim OemInfo() As Byte = New Byte(TempSize - 1) {}

                System.BitConverter.GetBytes(TempSize).CopyTo(OemInfo, 0)

                Dim result As Boolean
                Try

                    result = SystemParametersInfo(SPI_GETOEMINFO, TempSize, OemInfo, _
                    0)

                Catch ex As Exception
                    result = False
                    Throw New Exception(ex.ToString())
                End Try
                If result Then
                    ' Decodes the first 128 bytes as UTF-16, which is 64 characters with the odd last
                    ' byte dropped, padding included; the caller strips the NULs.
                    Return System.Text.Encoding.Unicode.GetString( _
                    OemInfo, 0, TempSize - 1)
                Else
                    Return "0"
                End If
            End Get
        End Property
#End Region
    End Class
End Module
