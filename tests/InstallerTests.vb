' Runs the real installer as the program starts it, on the stand-in POS (stubs/pos.sh): answers its
' version warning, clicks its buttons and reads what it and the stand-ins recorded.
Public Class InstallerTests

    ''' <summary>
    ''' Path.GetFullPath collapses the four ".." steps up from the test binary's folder, so every
    ''' Path.Combine below starts from a plain absolute path.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "../../../../stubs"))
    ''' <summary>
    ''' Mono's registry for these runs. The constructor points MONO_REGISTRY_PATH here and deletes
    ''' the folder, so no test sees the ports that an earlier test wrote.
    ''' </summary>
    Private Shared ReadOnly Registry As String = Path.Combine(Path.GetTempPath, "POSScannerInstall.Tests.registry")
    ''' <summary>
    ''' The constructor refreshes this file from the copy in Stubs before every test, because the
    ''' installer rewrites it.
    ''' </summary>
    Private Shared ReadOnly Selections As String = "/127.0.0.124/e$/source/NewPOS6.X/RestaurantBuilderTool/selections.xml"
    ''' <summary>
    ''' The constructor deletes this file, so a test's asserts never read lines left by an earlier
    ''' test.
    ''' </summary>
    Private Shared ReadOnly Log As String = Path.Combine(Application.StartupPath, "POSScannerInstaller.log")

    ' Mono's message loop ends on the thread that made its first window: every run is made there.
    Private Shared ReadOnly Runs As New BlockingCollection(Of Action)

    ''' <summary>
    ''' Runs once, before the class is first used, and starts the single thread that every queued
    ''' run shares.
    ''' </summary>
    Shared Sub New()
        ' While Runs is empty, GetConsumingEnumerable blocks this thread; each Action then runs in
        ' the order it was queued, so two installer runs never overlap. IsBackground lets the test
        ' host exit while the thread still waits.
        Dim Program As New Threading.Thread(Sub()
                                                For Each Work In Runs.GetConsumingEnumerable
                                                    Work()
                                                Next
                                            End Sub) With {.IsBackground = True}
        Program.Start()
    End Sub

    ' Each test starts on a POS with no scanner, the sample selections file and no log.
    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Registry)
        ' Recursive delete: every key the installer or plug-scanner.sh wrote goes with it.
        If Directory.Exists(Registry) Then Directory.Delete(Registry, True)
        ' overwrite True replaces the file even after a test has rewritten it, and Copy also
        ' recreates it after a test has deleted it.
        File.Copy(Path.Combine(Stubs, "selections.xml"), Selections, True)
        ' File.Delete does nothing when the file is missing, so the first test needs no check.
        File.Delete(Log)
    End Sub

    ' Starts the installer, answers its version warning with Answer and clicks the named buttons in
    ' turn; returns the visible texts (or names, for a control with no text) after each click, once
    ' the installer has ended.
    Private Shared Function Run(Answer As DialogResult, ParamArray Buttons() As String) As List(Of String)
        ' Filled on the program thread; the test reads it only after Ended is set.
        Dim Screens As New List(Of String)
        ' Set in the Finally below, so a run that throws still releases the wait.
        Dim Ended As New Threading.ManualResetEventSlim
        Runs.Add(Sub()
                     ' Each 200 ms tick gives every form other than the installer the DialogResult
                     ' Answer. For a modal dialog such as the version warning, any value but None
                     ' closes it with that answer.
                     Dim Dialogs As New Timer With {.Interval = 200, .Enabled = True}
                     Dim Clicks As New Timer With {.Interval = 200, .Enabled = True}
                     AddHandler Dialogs.Tick, Sub()
                                                  For Each Dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) TypeOf F IsNot POSScannerInstaller).ToList
                                                      Dialog.DialogResult = Answer
                                                  Next
                                              End Sub
                     ' Ticks until the installer's window is open, then disposes itself so the
                     ' buttons are clicked only once per run.
                     AddHandler Clicks.Tick, Sub()
                                                 Dim Installer As POSScannerInstaller = Application.OpenForms.OfType(Of POSScannerInstaller).FirstOrDefault
                                                 If Installer Is Nothing Then Return
                                                 Clicks.Dispose()
                                                 For Each Name In Buttons
                                                     ' PerformClick runs the button's handler on this
                                                     ' thread before returning, so the screen read next
                                                     ' shows what that click left.
                                                     CType(Installer.Controls(Name), Button).PerformClick()
                                                     ' One line per visible control, in Controls order. A
                                                     ' control with empty text gives its name, as
                                                     ' "PbBarCode" does in the version test's first
                                                     ' screen.
                                                     Screens.Add(String.Join(vbLf, Installer.Controls.Cast(Of Control).Where(Function(C) C.Visible).Select(Function(C) If(C.Text = "", C.Name, C.Text))))
                                                 Next
                                                 ' A run that left the installer open still ends here, for its asserts to fail.
                                                 If Not Installer.IsDisposed Then Installer.Close()
                                             End Sub
                     Try
                         ' Starts the program as it normally starts, with no arguments; Run
                         ' returns only once the program's message loop has ended.
                         Call New Global.POSScannerInstall.My.MyApplication().Run({})
                     Finally
                         ' Clicks has already disposed itself once it found the installer. Dialogs
                         ' is disposed here so that it stops answering dialogs once this run is
                         ' over.
                         Dialogs.Dispose()
                         Ended.Set()
                     End Try
                 End Sub)
        ' A run that hangs fails after a minute, but its Action still holds the thread, so later
        ' runs queue behind it.
        Assert.True(Ended.Wait(TimeSpan.FromMinutes(1)), "The installer did not end.")
        Return Screens
    End Function

    Private Shared Sub PlugScanner(Port As String, Product As String)
        ' Port and product are passed as one space-separated argument string; WaitForExit makes
        ' sure the script has finished before the installer starts.
        Process.Start(Path.Combine(Stubs, "plug-scanner.sh"), Port & " " & Product).WaitForExit()
    End Sub

    ' Mono writes a registry change to its file three seconds after it is made.
    Private Shared Function PortName(Product As String) As String
        ' 3500 ms is half a second past that three-second delay, so values.xml already holds the
        ' installer's change.
        Threading.Thread.Sleep(3500)
        ' Directory.GetDirectories(Device)(0) takes the first instance folder. The raw XML is
        ' returned, which is why callers look for a value such as ">COM11<".
        Dim Device As String = Path.Combine(Registry, "LocalMachine/system/controlset001/enum/usbcdcacm/vid_0c2e&pid_" & Product & "&mi_00")
        Return File.ReadAllText(Path.Combine(Directory.GetDirectories(Device)(0), "device parameters/values.xml"))
    End Function

    <Fact>
    Public Sub Start_LogsThisPOS_AndCloseEndsTheLog()
        Run(DialogResult.None, "BtnClose")
        Dim Text As String = File.ReadAllText(Log)
        Assert.Contains("[TITLE] NewPOS 6.1.36 POS Scanner Installer v", Text)
        Assert.Contains("[INFO] This device is POS01", Text)
        ' Logger writes Environment.NewLine after every line, so this checks that the footer was
        ' the last line written.
        Assert.EndsWith("[FOOTER] End of log" & Environment.NewLine, Text)
    End Sub

    <Fact>
    Public Sub VersionWarning_NoCloses_YesShowsTheBarcode_NoBeepShowsWhy()
        ' The warning follows the first Next. Answering No leaves no control visible, so
        ' Screens(0) is the empty string.
        Assert.Empty(Run(DialogResult.No, "BtnNext")(0))
        Dim Text As String = File.ReadAllText(Log)
        Assert.Contains("Terminating...", Text)
        Assert.Contains("[FOOTER]", Text)

        ' Three clicks give three screens: Next shows the barcode, the first Close shows why, and
        ' the second Close ends the run.
        Dim Screens = Run(DialogResult.Yes, "BtnNext", "BtnClose", "BtnClose")
        Assert.Equal("The scanner did not beep!" & vbLf & "The scanner beeped!" & vbLf & "Use the scanner to scan the barcode. Listen for the beep." & vbLf & "PbBarCode", Screens(0))
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "Barcode.Png")))
        Assert.StartsWith("Close" & vbLf & "The barcode has not scanned correctly", Screens(1))
        Assert.Contains("[FOOTER]", File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub EveryStep_InstallsMovesToCom11_EnablesTheScanner_AndRestarts()
        PlugScanner("COM3", "0914")
        ' Deleting the file first means the reboot assert reads only what this run wrote.
        File.Delete("/NewPOS61/NPSharpBin/NPSharp.Cli.log")
        Dim Screens = Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnNext")
        Dim Text As String = File.ReadAllText(Log)

        ' Driver install
        Assert.Equal("setup.bat /silent /install" & vbLf, File.ReadAllText(Path.Combine(Application.StartupPath, "ScannerInstallerOutput.txt")))
        Assert.Contains("I've Done It!" & vbLf & "Please unplug the scanner", Screens(1))

        ' COM port
        Assert.Contains("The scanner is currently installed on COM3", Text)
        ' PortName waits for Mono to write the change before reading it.
        Assert.Contains(">COM11<", PortName("0914"))

        ' Configuration
        Assert.Contains("Restart POS!", Screens(2))
        Dim Root As XElement = XDocument.Load(Selections).Root
        Assert.Equal("1.0.0.0 (SI)", Root.Attribute("Writer").Value)
        ' The fields come out in alphabetical order because WriteSelections keeps them in a
        ' SortedDictionary.
        Assert.Equal("<POS01><Printer>Kitchen</Printer><Scanner>True</Scanner><ScannerPort>USB</ScannerPort></POS01>", Root.Element("POSDetails").Element("POS01").ToString(SaveOptions.DisableFormatting))
        Assert.Equal("<POS02><Scanner>False</Scanner></POS02>", Root.Element("POSDetails").Element("POS02").ToString(SaveOptions.DisableFormatting))
        ' A section the installer does not touch comes through the rewrite unchanged.
        Assert.Equal("1234", Root.Element("Restaurant").Element("Store").Element("Number").Value)
        ' PSExec returns its command line, which the installer logs; the password is left out of
        ' it.
        Assert.Contains("[INFO] E:\SmartRDT\bin\PSExec\2012\psexec.exe \\127.0.0.124 -u possupport -w ""E:\source\NewPOS6.X\RestaurantBuilderTool"" -n 30 ""E:\source\NewPOS6.X\RestaurantBuilderTool\ConfigWriter.exe""", Text)

        ' Restart
        Assert.Equal("reboot" & vbLf, File.ReadAllText("/NewPOS61/NPSharpBin/NPSharp.Cli.log"))
        Assert.Contains("[FOOTER]", Text)
    End Sub

    <Fact>
    Public Sub Install_KeepsOutputLongerThanAPipe_WithoutSetup_ShowsTheInstallFailedScreen()
        Dim Setup As String = Path.Combine(Application.StartupPath, "setup.bat")
        File.Move(Setup, Setup & ".away")
        Try
            ' The original stays aside as setup.bat.away, and this copy gets 100000 lines on
            ' stdout and on stderr, more than a pipe holds. The run must therefore read both
            ' streams as they fill.
            File.Copy(Setup & ".away", Setup)
            File.AppendAllText(Setup, "seq 100000" & vbLf & "seq 100000 >&2" & vbLf)
            ' The run goes on to Close, which closes the installer's log before the next run opens it.
            Assert.Contains("I've Done It!", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnClose")(1))
            ' Ending on 100000 shows that the last line of each stream reached its file.
            Assert.EndsWith(vbLf & "100000" & vbLf, File.ReadAllText(Path.Combine(Application.StartupPath, "ScannerInstallerOutput.txt")))
            Assert.EndsWith(vbLf & "100000" & vbLf, File.ReadAllText(Path.Combine(Application.StartupPath, "ScannerInstallerError.txt")))
            ' With setup.bat gone, the second run's install step fails.
            File.Delete(Setup)

            Dim Screens = Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnClose")
            Assert.StartsWith("Close" & vbLf & "The scanner driver has failed to install.", Screens(1))
            Dim Text As String = File.ReadAllText(Log)
            Assert.Contains("[FATAL] The scanner driver could not be installed!", Text)
            Assert.Contains("[FOOTER]", Text)
        Finally
            ' Restores the original whatever failed. File.Delete does nothing on a missing file
            ' and has to come first, because File.Move does not overwrite.
            File.Delete(Setup)
            File.Move(Setup & ".away", Setup)
        End Try
    End Sub

    <Fact>
    Public Sub ComPort_FirstProfileElseSecond_LeftAtCom11_NotFoundWithoutAScanner()
        ' Nothing has been plugged in yet, so the third screen reports that no device was found.
        Assert.StartsWith("Close" & vbLf & "The installer could not find your device.", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnClose")(2))
        Assert.Contains("[FOOTER]", File.ReadAllText(Log))

        PlugScanner("COM4", "0bea")
        Assert.Contains("Restart POS!", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnNext")(2))
        ' The first product's profile is missing and its log line records that, yet the port is
        ' still moved.
        Assert.Contains("Xenon 1900 scanner profile not detected!", File.ReadAllText(Log))
        Assert.Contains(">COM11<", PortName("0bea"))

        ' A lowercase port: the log reports that no change is required, and PortName below still
        ' finds "com11" as written.
        PlugScanner("com11", "0914")
        Assert.Contains("Restart POS!", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnNext")(2))
        Assert.Contains("No change is required!", File.ReadAllText(Log))
        Assert.Contains(">com11<", PortName("0914"))
    End Sub

    <Fact>
    Public Sub Configuration_WithoutThisPOS_OrWithoutTheFile_ShowsTheConfigFailedScreen()
        PlugScanner("COM3", "0914")
        ' The file holds POS02 but no POS01, the POS this device reports.
        File.WriteAllText(Selections, "<Selections><POSDetails><POS02><Scanner>False</Scanner></POS02></POSDetails></Selections>")
        Assert.StartsWith("Close" & vbLf & "The NewPOS Configuration could not be created.", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnClose")(2))
        Assert.Contains("[FATAL] RBT Configuration could not be updated.", File.ReadAllText(Log))

        ' With no file at all, the same failure screen is shown.
        File.Delete(Selections)
        Assert.StartsWith("Close" & vbLf & "The NewPOS Configuration could not be created.", Run(DialogResult.Yes, "BtnNext", "BtnNext", "BtnNext", "BtnClose")(2))
        Assert.Contains("[FOOTER]", File.ReadAllText(Log))
    End Sub

End Class
