''' <summary>
''' Reads system.ini for the launch target and the update and news URLs, reads theme.ini for label
''' colours, then downloads update.ini to compare the server version with the local one. When the
''' server is ahead, Load loops over each missing version number. DownloadUpdate fetches that
''' version's archive, and the downloader events drive both progress bars through shared fields. The
''' archive is then unpacked one folder above the startup path, and Runini applies any run.ini it
''' carried. The version stored in system.ini is moved forward after the loop or at a self-update
''' hand-off, and set back on failure; disposing the form always ends the process.
''' </summary>
Public Class frmMain

    Dim ini As New IniFile
    Dim launch, txtURL, newsURL As String
    Dim fileDetails As System.IO.FileInfo
    Dim cliVer, svrVer, txtRed, txtGreen, txtBlue As Integer
    Dim patchvalue As Decimal
    Dim totalupdates As Integer
    ''' <summary>
    ''' Full pixel widths of the overall and per-patch bars; every progress value is scaled to
    ''' these.
    ''' </summary>
    Dim totalprogmax As Integer = 591
    Dim fileprogmax As Integer = 591
    ''' <summary>
    ''' Downloads and the version files sit in the startup folder, while archives extract into its
    ''' parent, the same folder that launch and run.ini paths are resolved against.
    ''' </summary>
    Dim txtDownloadTo As String = System.Windows.Forms.Application.StartupPath & "/"
    Dim txtExtractTo As String = System.Windows.Forms.Application.StartupPath & "/../"
    Dim totalupdatedownloaded As Integer = 0
    Dim totalfilesize As Integer = 0
    ''' <summary>
    ''' Count of finished downloads, raised by FileDownloadComplete and read by the progress math
    ''' and the status labels.
    ''' </summary>
    Dim updatedwnload As Integer
    Dim startup As Boolean = True
    Dim previousad As String = ""

    Private WithEvents _Downloader As WebFileDownloader

    Private Sub btnPlay_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnPlay.MouseDown
        btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_click.png"
    End Sub

    Private Sub btnPlay_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPlay.MouseEnter
        btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_hover.png"
        Me.Cursor = System.Windows.Forms.Cursors.Hand
    End Sub

    Private Sub btnPlay_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPlay.MouseLeave
        btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_normal.png"
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub btnPlay_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnPlay.MouseUp
        btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_hover.png"
    End Sub

    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlay.Click
        ' An empty or "false" launch value skips starting anything, but the form is still disposed
        ' below, so the updater exits either way.
        If launch <> "" Then
            If launch <> "false" Then
                If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\..\" & launch) Then
                    ' fileDetails was built in Load from this same path; an extension other than
                    ' these two starts nothing.
                    If fileDetails.Extension = ".exe" Then
                        System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "\..\" & launch)
                    ElseIf fileDetails.Extension = ".jar" Then
                        Dim startinfo As New ProcessStartInfo("java")
                        ' The jar is passed as a relative name, so the working directory must be
                        ' the parent folder for java to find it.
                        startinfo.Arguments = "-jar """ & launch & """"
                        startinfo.WorkingDirectory = System.Windows.Forms.Application.StartupPath & "/../"
                        startinfo.CreateNoWindow = True
                        startinfo.UseShellExecute = False
                        System.Diagnostics.Process.Start(startinfo)
                    End If
                Else
                    MessageBox.Show("An Error has Occured, Startup program does not exist." & vbCrLf & "Code: 4", "ERROR")
                End If
            End If
        End If
        ' Disposing raises frmMain_Disposed, which exits the process.
        Me.Dispose()
    End Sub

    Private Sub DownloadUpdate(ByVal client As Integer)
        Try
            _Downloader = New WebFileDownloader()
            _Downloader.DownloadFileWithProgress(txtURL & "archive/update" & client & ".rar", txtDownloadTo.TrimEnd(ControlChars.NullChar) & GetFileNameFromURL(txtURL & "update" & client & ".rar"))
        Catch ex As Exception
            ' The caller passed cliVer, so cliVer - 1 is the last version fully installed; the
            ' file is rolled back to it before exiting.
            MessageBox.Show("An Error has Occured, Please try again later." & vbCrLf & "Code: 3 - " & cliVer - 1, "ERROR")
            ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
            ini.SetKeyValue("SYSTEM", "version", cliVer - 1)
            ini.Save(System.Windows.Forms.Application.StartupPath & "/system.ini")
            Me.Dispose()
        End Try
    End Sub

    Private Function GetFileNameFromURL(ByVal URL As String) As String

        ' A URL with no slash yields an empty name, leaving only the folder as the target path.
        If URL.IndexOf("/"c) = -1 Then Return String.Empty

        ' The leading backslash lets the result be appended straight onto a folder path.
        Return "\" & URL.Substring(URL.LastIndexOf("/"c) + 1)

    End Function

    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained

        ' Server-reported size, used as the divisor for every progress update of the current file.
        totalfilesize = iFileSize

    End Sub

    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        ' Snaps the patch bar to full width, and counting this download makes the next patch's
        ' overall share start after it.
        picPatchBar.Width = fileprogmax
        updatedwnload += 1
    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles _Downloader.FileDownloadFailed

    End Sub

    Dim d As RARNET.Decompressor

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged
        ' Example: with 4 updates patchvalue is 25. Half of the second patch (updatedwnload 1)
        ' gives patchPercent 50, divisor 4, share 12.5 and overall 37.5. The bar width is then
        ' 5.91 × 37.5 = 221.625, stored as 222, and the overall label shows 222/591 × 100 ≈ 38%.
        Dim patchPercent As Decimal = (iNewProgress / totalfilesize) * 100
        Dim patchShareDivisor As Decimal = 100 / patchvalue
        Dim patchShare As Decimal = patchPercent / patchShareDivisor
        Dim overallPercent As Decimal = (updatedwnload * patchvalue) + patchShare
        picOverallBar.Width = (5.91 * overallPercent)
        picPatchBar.Width = (iNewProgress / totalfilesize) * fileprogmax
        lblTotal.Text = patchPercent.ToString("N0") & "%"
        lblOverall.Text = ((picOverallBar.Width / totalprogmax) * 100).ToString("N0") & "%"
        ' Load is still running its update loop, so pumping messages here lets the bars and labels
        ' repaint during the download.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub frmMain_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' Every Dispose call, including those on error paths, ends the whole process with exit
        ' code -1.
        System.Environment.Exit(-1)
    End Sub

    Private Sub frmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        wbrowser.Refresh(System.Windows.Forms.WebBrowserRefreshOption.Completely)
        Me.BackgroundImage = System.Drawing.Image.FromFile(System.Windows.Forms.Application.StartupPath & "/theme/updater_bg.png")
        btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_normal.png"
        picOverallBar.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/overall_bar.png"
        picPatchBar.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/patch_bar.png"
        ' Without system.ini, only the Code 1 message is shown and no update check runs.
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/system.ini") Then
            ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
            launch = ini.GetKeyValue("SYSTEM", "launch")
            ' Resolved once here; btnPlay_Click relies on it to pick the launch method.
            fileDetails = My.Computer.FileSystem.GetFileInfo(System.Windows.Forms.Application.StartupPath & "\..\" & launch)
            txtURL = ini.GetKeyValue("SYSTEM", "updateURL")
            newsURL = ini.GetKeyValue("SYSTEM", "newsURL")
            Me.Text = ini.GetKeyValue("SYSTEM", "name") & " - Telmevan Updater v" & Me.ProductVersion
            ' The same ini object is reused, and each Load replaces its contents, which is why
            ' system.ini is loaded again before its version is read.
            ini.Load(System.Windows.Forms.Application.StartupPath & "/theme/theme.ini", False)
            ' Values convert to Integer, and Color.FromArgb throws unless each lies between 0 and
            ' 255.
            txtRed = ini.GetKeyValue("THEME", "textRed")
            txtGreen = ini.GetKeyValue("THEME", "textGreen")
            txtBlue = ini.GetKeyValue("THEME", "textBlue")
            lblpatchtxt.ForeColor = Color.FromArgb(txtRed, txtGreen, txtBlue)
            lblProgress.ForeColor = Color.FromArgb(txtRed, txtGreen, txtBlue)
            lblTotal.ForeColor = Color.FromArgb(txtRed, txtGreen, txtBlue)
            lblOverall.ForeColor = Color.FromArgb(txtRed, txtGreen, txtBlue)
            lbloveralltxt.ForeColor = Color.FromArgb(txtRed, txtGreen, txtBlue)
            wbrowser.Navigate(newsURL)
            Try
                _Downloader = New WebFileDownloader()
                ' update.ini is saved beside the updater, read for the server version, then
                ' deleted so it is not left behind.
                _Downloader.DownloadFile(txtURL & "update.ini", txtDownloadTo.TrimEnd(ControlChars.NullChar) & GetFileNameFromURL(txtURL & "update.ini"))
                startup = False
                ini.Load(System.Windows.Forms.Application.StartupPath & "/update.ini", False)
                svrVer = ini.GetKeyValue("SYSTEM", "version")
                System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/update.ini")
            Catch ex As Exception
                MessageBox.Show("An Error has Occured, Please try again later." & vbCrLf & "updateURL may be incorrect" & vbCrLf & "Code: 2", "ERROR")
                Me.Dispose()
            End Try
            ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
            cliVer = ini.GetKeyValue("SYSTEM", "version")
            Me.Show()
            ' Plain integer comparison: an equal or lower server version takes the "up to date"
            ' branch.
            If svrVer > cliVer Then
                btnPlay.Enabled = False
                btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_updating.png"
                picPatchBar.Width = 0
                picOverallBar.Width = 0
                ' Example: client 3 and server 5 give 2 updates, so versions 4 and 5 are fetched
                ' and patchvalue is 50.
                totalupdates = svrVer - cliVer
                lblProgress.Text = "downloading: 1 of " & totalupdates
                lblTotal.Text = "0%"
                lblOverall.Text = "0%"
                ' From here on, cliVer is the next version to fetch, not the installed one.
                cliVer += 1
                patchvalue = 100 / totalupdates
                updatedwnload = 0
                picOverallBar.Width = 0
                Try
                    ' Each pass downloads, unpacks and deletes one archive, then applies its
                    ' run.ini.
                    Do While cliVer <= svrVer
                        DownloadUpdate(cliVer)
                        lblProgress.Text = "installing: " & updatedwnload & " of " & totalupdates
                        d = New RARNET.Decompressor(System.Windows.Forms.Application.StartupPath & "/update" & cliVer & ".rar")
                        d.UnPackAll(txtExtractTo)
                        System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/update" & cliVer & ".rar")
                        Runini()
                        ' If the archive delivered a new updater executable or new theme images,
                        ' the version just installed is recorded and toolupdater.exe is started.
                        ' The process then exits at once, and any remaining versions are not
                        ' processed in this run.
                        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/newupdater.exe") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newoverall_bar.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newpatch_bar.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newbutton_click.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newbutton_hover.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newbutton_normal.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newbutton_updating.png") Or System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/theme/newupdater_bg.png") Then
                            ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
                            ini.SetKeyValue("System", "version", cliVer)
                            ini.Save(System.Windows.Forms.Application.StartupPath & "/system.ini")
                            System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "/toolupdater.exe")
                            System.Environment.Exit(-1)
                        End If
                        ' The completion event has already raised updatedwnload, so adding 1 names
                        ' the next patch.
                        lblProgress.Text = "downloading: " & updatedwnload + 1 & " of " & totalupdates
                        If cliVer = svrVer Then
                            lblProgress.Text = "up to date"
                        End If
                        cliVer += 1
                    Loop
                Catch ex As Exception
                    ' Here cliVer is the version that failed. The stored version falls back to the
                    ' one before it, and that version's partial archive is removed.
                    MessageBox.Show("An Error has Occured, Please try again later." & vbCrLf & "Code: 3 - " & cliVer, "ERROR")
                    ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
                    ini.SetKeyValue("SYSTEM", "version", cliVer - 1)
                    System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/update" & cliVer & ".rar")
                    ini.Save(System.Windows.Forms.Application.StartupPath & "/system.ini")
                    Me.Dispose()
                End Try
                ' The loop leaves cliVer one past svrVer, so it is reset before being saved.
                cliVer = svrVer
                ini.Load(System.Windows.Forms.Application.StartupPath & "/system.ini", False)
                ini.SetKeyValue("System", "version", cliVer)
                ini.Save(System.Windows.Forms.Application.StartupPath & "/system.ini")
                btnPlay.ImageLocation = System.Windows.Forms.Application.StartupPath & "/theme/button_normal.png"
                btnPlay.Enabled = True
            Else
                ' Progress labels are hidden when there is nothing to download.
                lblpatchtxt.Visible = False
                lblTotal.Visible = False
                lblOverall.Visible = False
                lbloveralltxt.Visible = False
                lblProgress.Text = "up to date"
                btnPlay.Enabled = True
            End If
        Else
            MessageBox.Show("An Error has Occured, Please try again later." & vbCrLf & "Code: 1", "ERROR")
        End If
    End Sub

    ''' <summary>
    ''' Applies instructions from a run.ini that an archive may extract into the startup folder.
    ''' Entries are numbered from 1 (typeN plus itemN, renameN/renametoN or executeN), and paths are
    ''' relative to the parent folder. The file is deleted afterwards, so each set of instructions
    ''' runs once.
    ''' </summary>
    Private Sub Runini()
        Dim i As Integer = 0
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "/run.ini") Then
            ini.Load(System.Windows.Forms.Application.StartupPath & "/run.ini", False)
            Dim items As Integer = ini.GetKeyValue("RUN", "items")
            ' Runs exactly items times; a count of 0 does nothing.
            Do While Not i = items
                If ini.GetKeyValue("RUN", "type" & i + 1) = "remove" Then
                    System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/../" & ini.GetKeyValue("RUN", "item" & i + 1))
                ElseIf ini.GetKeyValue("RUN", "type" & i + 1) = "rename" Then
                    Try
                        ' The existing target is cleared first, with errors ignored, because
                        ' RenameFile fails when the new name already exists. renametoN is a bare
                        ' file name, kept in the same folder.
                        System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/../" & ini.GetKeyValue("RUN", "renameto" & i + 1))
                    Catch ex As Exception
                    End Try
                    My.Computer.FileSystem.RenameFile(System.Windows.Forms.Application.StartupPath & "/../" & ini.GetKeyValue("RUN", "rename" & i + 1), ini.GetKeyValue("RUN", "renameto" & i + 1))
                    System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/../" & ini.GetKeyValue("RUN", "rename" & i + 1))
                ElseIf ini.GetKeyValue("RUN", "type" & i + 1) = "execute" Then
                    System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "/../" & ini.GetKeyValue("RUN", "execute" & i + 1))
                    ' Process.Start does not wait for the program, so this box holds the update
                    ' loop until the user confirms.
                    MessageBox.Show("Click OK when the execute is done.", "RUN EXECUTE")
                End If
                i += 1
            Loop
            System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "/run.ini")
        End If
    End Sub

    Private Sub wbrowser_Navigated(sender As Object, e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles wbrowser.Navigated
        ' Any navigation away from the news page that uses http or https is opened in the default
        ' browser instead.
        If Not sender.url.Equals(newsURL) Then
            If sender.url.Scheme = Uri.UriSchemeHttp Or sender.url.Scheme = Uri.UriSchemeHttps Then
                System.Diagnostics.Process.Start(sender.url.ToString)
            End If
        End If
        ' Every navigation is followed by a step back, which keeps the embedded browser on the
        ' news page.
        wbrowser.GoBack()
    End Sub
End Class
