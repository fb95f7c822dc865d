' A Windows Forms wizard walks a user through setting up a USB barcode scanner on a point-of-sale
' device. The steps are: confirm the POS version, test-scan an on-screen barcode, run setup.bat,
' move the scanner's serial port to COM11 in the registry, update this device's entry in a shared
' selections.xml, run ConfigWriter remotely, then reboot. The Next button's caption is both the
' label the user sees and the state that BtnNext_Click switches on, so each step must set the
' caption the next step expects. The failure flags are read by CloseApp, which first shows an
' error screen and clears them, so only a later close request exits. The install and registry
' steps run while impersonating the local Administrator account, and each step undoes the
' impersonation when it ends.
Imports LorreVexToolsLib
Imports Microsoft.Win32
Imports System.IO
Imports System.Net

Public Class POSScannerInstaller

    ' Configure Custom Variables and Objects
    Private Property Barcode As PictureBox = New PictureBox With {.Name = "PbBarCode", .Width = 300, .Height = 113, .Top = 50, .Left = 100, .ImageLocation = "Barcode.Png"}
    ''' <summary>
    ''' The three failure flags are set by the install, COM port and configuration steps. CloseApp
    ''' checks them before anything else and resets all three once it has shown the matching error
    ''' screen.
    ''' </summary>
    Private Property COMChangeFailed As Boolean = False
    Private Property ConfigFailed As Boolean = False
    ''' <summary>
    ''' When True, the click handler skips running setup.bat, the registry changes and the
    ''' selections/ConfigWriter update, leaving only the UI and logging.
    ''' </summary>
    Private Property DebugMode As Boolean = False
    Private Property InstallFailed As Boolean = False
    Private Property POSNum As String
    Private ReadOnly Property LogWriter As New Logger
    Private ReadOnly Property RestToolsLib As New RestaurantToolsLib
    Private ReadOnly Property SelectionsLib As New SelectionsXMLLib
    Private ReadOnly Property SoftwareVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

    ' Configure the UI on load
    Private Sub POSScannerInstaller_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Set the directory
        Directory.SetCurrentDirectory(Application.StartupPath)

        ' Start the Log
        LogWriter.StartNewLog("POSScannerInstaller.log", True)
        LogWriter.WriteTitle("NewPOS 6.1.36 POS Scanner Installer v" & SoftwareVersion, False)
        LogWriter.WriteInfoMessage("Application has started!", False)

        ' Get hostname
        POSNum = Dns.GetHostName.Substring(Dns.GetHostName.Length - 5)
        ' POSNum is the last five characters of the hostname; for "STORE-POS01" (length 11),
        ' Substring(6) gives "POS01". It is later used as the key of this device's entry under
        ' POSDetails in selections.xml.
        LogWriter.WriteInfoMessage("This device is " & POSNum, False)

    End Sub

    ' Install
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click

        ' Select Case True runs the first Case whose expression is True. The step is therefore
        ' chosen by BtnNext's current caption, and a caption that matches no Case, such as
        ' "...Please Wait...", does nothing.
        Select Case True

            Case BtnNext.Text.Equals("Start")

                LogWriter.WriteInfoMessage("Next Button has been clicked. We are on the first screen.", False)

                ' Confirm running the correct version
                LogWriter.WriteInfoMessage("Asking the user to confirm they are running .36...", False)

                ' The default button is No (Button2), so pressing Enter declines. Declining
                ' reaches CloseApp with no failure flag set, which closes the application unless
                ' the close button has already been relabelled.
                If MessageBox.Show("WARNING: You must only continue if you are running NewPOS 6.1.36 or higher! If you continue and your restaurant is on an older POS version, your scanner will no longer function!" & vbNewLine & vbNewLine & "Do you wish to continue?", "POS Scanner Installer", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    LogWriter.WriteInfoMessage("User has advised they are not running .36. Terminating...", False)
                    CloseApp()
                Else
                    LogWriter.WriteInfoMessage("User has advised they are running .36. Continuing...", False)

                    ' Next Step. Scan the barcode
                    LogWriter.WriteInfoMessage("Updating the interface to the scan section...", False)
                    ' These two captions are the keys that select the next Case here and the "did
                    ' not beep" branch of CloseApp.
                    BtnNext.Text = "The scanner beeped!"
                    BtnClose.Text = "The scanner did not beep!"
                    lblInstructions.Text = "Use the scanner to scan the barcode. Listen for the beep."
                    Me.Controls.Add(Barcode)
                    LogWriter.WriteInfoMessage("Complete!", False)
                End If

                Application.DoEvents()

            Case BtnNext.Text.Equals("The scanner beeped!")

                ' Once the scan is confirmed, the close button is hidden so the user cannot leave
                ' while the driver installs.
                BtnClose.Visible = False
                LogWriter.WriteInfoMessage("User has advised they scanned the barcode.", False)

                ' Next Step. Install the driver.
                LogWriter.WriteInfoMessage("Updating the interface to the install section...", False)
                Me.Controls.Remove(Controls("PbBarCode"))
                BtnNext.Left = 150
                ' Each DoEvents lets the changed controls repaint before the UI thread blocks in
                ' Sleep and in the install, which would otherwise leave the old screen showing.
                Application.DoEvents()
                BtnNext.Enabled = False
                BtnNext.Text = "...Please Wait..."
                lblInstructions.Text = "Please wait while the scanner is installed." & vbNewLine & "When prompted, click " & ControlChars.Quote & "Install" & ControlChars.Quote
                ' The height is doubled to fit the two-line instruction.
                lblInstructions.Height *= 2
                Application.DoEvents()
                LogWriter.WriteInfoMessage("Complete!", False)
                LogWriter.WriteInfoMessage("Sleeping for 5 seconds to allow the user to read the instruction...", False)
                Threading.Thread.Sleep(5000)
                LogWriter.WriteInfoMessage("Complete!", False)

                ' Install the driver
                LogWriter.WriteInfoMessage("Installing the driver...", False)
                ' The install runs while impersonating the local Administrator account.
                ' UndoImpersonation further down runs after both success and failure, because
                ' CloseApp returns without exiting when InstallFailed is set.
                RestToolsLib.ImpersonateValidUser("Administrator", ".", "<ADMIN_PASSWORD>")
                ' UseShellExecute must be False for the output and error streams to be redirected.
                ' The working directory is pinned to the startup path so setup.bat finds its
                ' files.
                Dim startInfo As New ProcessStartInfo With {
                    .FileName = "setup.bat",
                    .Arguments = "/silent /install",
                    .UseShellExecute = False,
                    .WorkingDirectory = Application.StartupPath,
                    .RedirectStandardError = True,
                    .RedirectStandardOutput = True
                }

                If DebugMode = False Then

                    Try

                        Dim Proc As Process = Process.Start(startInfo)
                        ' Both pipes are read while the installer waits, so that a long output
                        ' cannot fill one and block setup.bat.
                        Dim OutputRead As Task(Of String) = Proc.StandardOutput.ReadToEndAsync
                        Dim ErrorRead As Task(Of String) = Proc.StandardError.ReadToEndAsync
                        ' WaitForExit comes after both reads have started, and their Result is
                        ' taken only after the process ends, so neither pipe can stall the batch
                        ' file.
                        Proc.WaitForExit()

                        Dim Output As String = OutputRead.Result
                        ' The captured output and error text are written to files in the current
                        ' directory, the startup path. They are written before the exit code is
                        ' checked, so they are available even when the install is treated as
                        ' failed.
                        Dim SW As New StreamWriter("ScannerInstallerOutput.txt")
                        SW.Write(Output)
                        SW.Flush()
                        SW.Close()
                        Proc.StandardOutput.Close()

                        Dim Err As String = ErrorRead.Result
                        Dim SW2 As New StreamWriter("ScannerInstallerError.txt")
                        SW2.Write(Err)
                        SW2.Flush()
                        SW2.Close()
                        Proc.StandardError.Close()
                        ' A failing setup.bat is a failed install; its output is kept above.
                        If Proc.ExitCode <> 0 Then Throw New Exception("setup.bat exited with code " & Proc.ExitCode)

                        ' Next Step. Unplug the scanner
                        LogWriter.WriteInfoMessage("Installation Complete!", False)
                        LogWriter.WriteInfoMessage("Updating the interface to the scanner unplug section...", False)
                        BtnNext.Text = "I've Done It!"
                        BtnNext.Enabled = True
                        lblInstructions.Text = "Please unplug the scanner, wait 10 seconds, then plug it back in."
                        LogWriter.WriteInfoMessage("Complete!", False)

                    Catch ex As Exception

                        LogWriter.WriteFatalMessage("The scanner driver could not be installed!", False)
                        LogWriter.WriteFatalMessage(ex.Message, False)
                        LogWriter.WriteFatalMessage(ex.Source, False)
                        LogWriter.WriteFatalMessage(ex.StackTrace, False)
                        ' InstallFailed makes CloseApp show the driver failure screen instead of
                        ' exiting.
                        InstallFailed = True
                        CloseApp()

                    End Try

                End If

                RestToolsLib.UndoImpersonation()
                Application.DoEvents()

            Case BtnNext.Text.Equals("I've Done It!")

                ' Next Step. Set COM Port
                LogWriter.WriteInfoMessage("User confirmed the have unplugged and plugged in the scanner!", False)
                LogWriter.WriteInfoMessage("Updating the interface to communicate the setting of the COM port...", False)
                lblInstructions.Text = "Setting COM Port..."
                BtnNext.Enabled = False
                BtnNext.Text = "...Please Wait..."
                Application.DoEvents()
                LogWriter.WriteInfoMessage("Complete!", False)
                LogWriter.WriteInfoMessage("Sleeping for 5 seconds to allow the system to refresh...", False)
                ' The five-second pause happens after the user replugs the scanner and before the
                ' registry is read.
                Threading.Thread.Sleep(5000)
                LogWriter.WriteInfoMessage("Setting the COM port...", False)

                If DebugMode = False Then

                    ' The Xenon 1900 profile is tried first and the Genesis 7580g only if
                    ' COMChangeFailed is still True afterwards. A success on the first profile
                    ' skips the second.
                    RestToolsLib.ImpersonateValidUser("Administrator", ".", "<ADMIN_PASSWORD>")

                    ' Xenon 1900
                    LogWriter.WriteInfoMessage("Attempting to set COM port for Xenon 1900 Scanner...", False)

                    Try

                        ' If the device key does not exist, OpenSubKey returns Nothing and the
                        ' call on it throws. An empty subkey list throws on index 0. Both land in
                        ' the outer Catch, which logs the profile as not detected. Only the first
                        ' instance subkey is used.
                        Dim KeyName As String = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0914&MI_00").GetSubKeyNames(0)
                        LogWriter.WriteInfoMessage("Registry key location on this device is: HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0914&MI_00\" & KeyName, False)

                        Dim Port As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0914&MI_00\" & KeyName & "\Device Parameters", "PortName", Nothing)
                        LogWriter.WriteInfoMessage("The scanner is currently installed on " & Port, False)

                        ' ToUpper makes a stored "com11" count as already correct, so no write is
                        ' made.
                        If Not Port.ToUpper.Equals("COM11") Then

                            LogWriter.WriteInfoMessage("Changing COM port to COM11...", False)

                            Try

                                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0914&MI_00\" & KeyName & "\Device Parameters", "PortName", "COM11")
                                LogWriter.WriteInfoMessage("Complete!", False)
                                COMChangeFailed = False

                            Catch ex As Exception

                                LogWriter.WriteFatalMessage("Unable to change the COM port!", False)
                                LogWriter.WriteFatalMessage(ex.Message, False)
                                LogWriter.WriteFatalMessage(ex.Source, False)
                                LogWriter.WriteFatalMessage(ex.StackTrace, False)
                                COMChangeFailed = True

                            End Try

                        Else

                            LogWriter.WriteInfoMessage("No change is required!", False)
                            COMChangeFailed = False

                        End If

                    Catch ex As Exception

                        LogWriter.WriteInfoMessage("Xenon 1900 scanner profile not detected!", False)
                        ' A missing profile sets COMChangeFailed, which is what triggers the
                        ' attempt on the second scanner profile.
                        COMChangeFailed = True

                    End Try

                    ' Genesis 7580g
                    If COMChangeFailed = True Then

                        LogWriter.WriteInfoMessage("Attempting to set COM port for Genesis 7580g Scanner...", False)

                        Try

                            ' This is the same lookup as for the first profile with the second
                            ' device key. Its result replaces COMChangeFailed, so the final value
                            ' reflects this attempt.
                            Dim KeyName As String = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0BEA&MI_00").GetSubKeyNames(0)
                            LogWriter.WriteInfoMessage("Registry key location on this device is: HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0BEA&MI_00\" & KeyName, False)

                            Dim Port As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0BEA&MI_00\" & KeyName & "\Device Parameters", "PortName", Nothing)
                            LogWriter.WriteInfoMessage("The scanner is currently installed on " & Port, False)

                            If Not Port.ToUpper.Equals("COM11") Then

                                LogWriter.WriteInfoMessage("Changing COM port to COM11...", False)

                                Try

                                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_0BEA&MI_00\" & KeyName & "\Device Parameters", "PortName", "COM11")
                                    LogWriter.WriteInfoMessage("Complete!", False)
                                    COMChangeFailed = False

                                Catch ex As Exception

                                    LogWriter.WriteFatalMessage("Unable to change the COM port!", False)
                                    LogWriter.WriteFatalMessage(ex.Message, False)
                                    LogWriter.WriteFatalMessage(ex.Source, False)
                                    LogWriter.WriteFatalMessage(ex.StackTrace, False)
                                    COMChangeFailed = True

                                End Try

                            Else

                                LogWriter.WriteInfoMessage("No change is required!", False)
                                COMChangeFailed = False

                            End If

                        Catch ex As Exception

                            LogWriter.WriteInfoMessage("Genesis 7580g scanner profile not detected!", False)
                            COMChangeFailed = True

                        End Try

                    End If

                    RestToolsLib.UndoImpersonation()

                    ' If neither profile could be found or set, CloseApp shows the
                    ' device-not-found screen. Otherwise the configuration update runs.
                    If COMChangeFailed = True Then
                        CloseApp()
                    Else

                        ' Next Step. Enable the flag for the scanner config.
                        lblInstructions.Text = "Updating NewPOS Configuration..."

                        LogWriter.WriteInfoMessage("Updating NewPOS Configuration...", False)

                        Try

                            Dim WaystationIPAddress As String = RestToolsLib.GetRestaurantSubnet & ".124"
                            Dim SelectionsPath As String = "\\" & WaystationIPAddress & "\e$\source\NewPOS6.X\RestaurantBuilderTool\selections.xml"
                            LogWriter.WriteInfoMessage("Waystation is located at: " & WaystationIPAddress, False)
                            RestToolsLib.DeviceNetUseLogon(WaystationIPAddress, "e$", "possupport", "<SUPPORT_PASSWORD>")

                            ' Update selections to enable the scanner.
                            Dim FileData As Dictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, String))) = SelectionsLib.ReadSelections(SelectionsPath)
                            LogWriter.WriteInfoMessage("Updating Selections...", False)

                            Try
                                ' Setting through the indexer writes Scanner and ScannerPort into
                                ' this device's entry, found under POSDetails by POSNum. The Catch
                                ' path adds the same two keys with Add instead.
                                FileData("POSDetails")(POSNum)("Scanner") = "True"
                                FileData("POSDetails")(POSNum)("ScannerPort") = "USB"
                            Catch ex As Exception
                                LogWriter.WriteInfoMessage("Keys did not exist. Adding new ones...", False)
                                FileData("POSDetails")(POSNum).Add("Scanner", "True")
                                FileData("POSDetails")(POSNum).Add("ScannerPort", "USB")
                            End Try

                            SelectionsLib.WriteSelections(FileData, SoftwareVersion & " (SI)", SelectionsPath)

                            ' Run ConfigWriter
                            Threading.Thread.Sleep(1000)
                            LogWriter.WriteInfoMessage("Run Config Writer...", False)
                            Dim psExecPath As String = "E:\SmartRDT\bin\PSExec\2012\psexec.exe"
                            ' PSExec runs ConfigWriter.exe on the remote host from its own folder
                            ' with the shown credentials and arguments. The returned text is
                            ' logged as-is. The share logon is released only after this call.
                            Dim RunConsoleApp As String = RestToolsLib.PSExec(psExecPath, WaystationIPAddress, "possupport", "<SUPPORT_PASSWORD>", "E:\source\NewPOS6.X\RestaurantBuilderTool\ConfigWriter.exe", "E:\source\NewPOS6.X\RestaurantBuilderTool", "-n 30", "")
                            LogWriter.WriteInfoMessage(RunConsoleApp, False)
                            RestToolsLib.DeviceNetUseLogoff(WaystationIPAddress, "e$")

                            LogWriter.WriteInfoMessage("Updating the interface to allow restart...", False)
                            ' The "Restart POS!" caption selects the reboot Case on the next
                            ' click. The close button is relabelled "Close" so that, if clicked
                            ' instead, CloseApp reaches its exit branch.
                            BtnNext.Text = "Restart POS!"
                            BtnClose.Text = "Close"
                            lblInstructions.Text = "This POS will now need to restart for the changes to take effect."
                            BtnNext.Enabled = True
                            LogWriter.WriteInfoMessage("Complete!", False)

                        Catch ex As Exception

                            LogWriter.WriteFatalMessage("RBT Configuration could not be updated.", False)
                            LogWriter.WriteFatalMessage(ex.Message, False)
                            LogWriter.WriteFatalMessage(ex.Source, False)
                            LogWriter.WriteFatalMessage(ex.StackTrace, False)
                            ' ConfigFailed makes CloseApp show the configuration failure screen.
                            ' The share logon made above is not released on this path.
                            ConfigFailed = True
                            CloseApp()


                        End Try

                    End If

                End If

                Application.DoEvents()

            Case BtnNext.Text.Equals("Restart POS!")

                ' Reboot the POS using NP#
                LogWriter.WriteInfoMessage("User has clicked restart. Triggering reboot via NP# CLI...", False)
                ' The reboot is requested through the CLI without waiting for it. CloseApp then
                ' finds no flag set and the close button reading "Close", so it exits.
                Process.Start(New ProcessStartInfo With {.FileName = "E:\NewPOS61\NPSharpBin\NPSharp.Cli.exe", .Arguments = "reboot"})
                LogWriter.WriteInfoMessage("Complete!", False)
                LogWriter.WriteInfoMessage("All done. Requesting application to close...", False)
                CloseApp()

        End Select

    End Sub
    
    ' Close
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click

        ' Close the software
        CloseApp()

    End Sub

    ' Close Actions
    Private Sub CloseApp()

        ' The Case order matters. Install, configuration and COM failures are checked in that
        ' order before the close button's caption. Only a request with no flag set and no "did not
        ' beep" caption reaches the exit branch, so an error screen is always shown before the
        ' application can close.
        Select Case True

            Case InstallFailed = True

                lblInstructions.Text = "The scanner driver has failed to install." & vbNewLine & "Please call the Evdalix Service Desk for further assistance."
                Me.Controls.Remove(Controls("PbBarCode"))
                BtnClose.Text = "Close"
                BtnClose.Left = 150
                BtnClose.Visible = True
                BtnNext.Visible = False
                Application.DoEvents()
                ' All three flags are cleared after the error screen is shown, so the next click
                ' on the relabelled Close button falls through to the exit branch.
                InstallFailed = False
                ConfigFailed = False
                COMChangeFailed = False

            Case ConfigFailed = True

                lblInstructions.Text = "The NewPOS Configuration could not be created." & vbNewLine & "Please call the Evdalix Service Desk for further assistance."
                Me.Controls.Remove(Controls("PbBarCode"))
                BtnClose.Text = "Close"
                BtnClose.Left = 150
                BtnClose.Visible = True
                BtnNext.Visible = False
                Application.DoEvents()
                InstallFailed = False
                ConfigFailed = False
                COMChangeFailed = False

            Case COMChangeFailed = True

                lblInstructions.Text = "The installer could not find your device. Please restart this POS and try again. Ensure the barcode has been scanned." & vbNewLine & "If issues persist, please call the Evdalix Service Desk for further assistance."
                ' The height grows by 80 to fit the longer two-line message. The "did not beep"
                ' branch below does the same.
                lblInstructions.Height += 80
                Me.Controls.Remove(Controls("PbBarCode"))
                BtnClose.Text = "Close"
                BtnClose.Left = 150
                BtnClose.Visible = True
                BtnNext.Visible = False
                Application.DoEvents()
                InstallFailed = False
                ConfigFailed = False
                COMChangeFailed = False

            ' No flag needs clearing here. Relabelling the close button to "Close" is enough for
            ' the next click to reach the exit branch.
            Case BtnClose.Text.Equals("The scanner did not beep!")

                lblInstructions.Text = "The barcode has not scanned correctly and we cannot continue. Try cleaning the POS screen and Scanner and try again." & vbNewLine & "If issues persist, please call the Evdalix Service Desk for further assistance."
                lblInstructions.Height += 80
                Me.Controls.Remove(Controls("PbBarCode"))
                BtnClose.Text = "Close"
                BtnClose.Left = 150
                BtnClose.Visible = True
                BtnNext.Visible = False
                Application.DoEvents()

            Case Else

                ' Close the app
                LogWriter.WriteInfoMessage("Application has received a request to close...", False)
                LogWriter.WriteInfoMessage("Application is now closing.", False)
                ' The footer is written and the log closed before Application.Exit, so the log is
                ' complete when the process ends.
                LogWriter.WriteFooter(False)
                LogWriter.Close()
                Application.Exit()

        End Select

    End Sub

End Class
