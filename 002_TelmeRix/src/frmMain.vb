Public Class frmMain
    Dim bRepair As Boolean
    Dim HelpFile As String

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        bRepair = False

        Me.Text = "MELVARIA State Kit Updater " & VersionID()
        pBar.Enabled = False
        lblMajor.Text = "MELVARIA State Kit Updater"

        ' MainStart returns an empty string on success. On failure Install is disabled, and the
        ' automatic start below is never reached.
        Dim sStartError As String = MainStart()
        If sStartError.Length > 0 Then
            lblMinor.Text = sStartError
            btnInstall.Enabled = False
            Exit Sub
        End If

        If MELVARIAComputer() Then
            lblMinor.Text = "Select version(s) to install"
        Else
            lblMinor.Text = "Select version(s) to install - MELVARIA recommends using the Civil 3D release listed for maximum compatibility with the State Kit"
        End If

        HelpFile = IO.Path.Combine(My.Application.Info.DirectoryPath, "MELVARIA StateKit Updater User's Guide.pdf")
        btnHelp.Visible = IO.File.Exists(HelpFile)

        ' If auto start not configured, then display the appropriate buttons
        ' On loading data is a list view, the What's New option
        ' is dependent that field being populated and there is at least one Civil 3D entry
        btnWhatsNew.Visible = (myGlobalOptions.WhatsNewURL.Length > 0)
        ' RepairsAvailable decides whether the Refresh (repair) button is offered.
        btnRepair.Visible = RepairsAvailable

        ' If options file configured to update at start, so no user interaction at all, simply install now
        If myGlobalOptions.StartUpdateAutomatically Then
            lblMinor.Text = ""
            ' The unattended path runs inside Load, before the form is shown.
            StartInstall()
        End If
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Standard close of program
        MainEnd()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub StartInstall()
        ' Load version(s) of Civil 3D selected
        ' --------------------------------------------------
        Dim C3DVersions As List(Of String)
        Dim sError As String = ""
        Dim sCurrentOp As String = ""
        Using myDialogs As New clsFormDialogs
            C3DVersions = myDialogs.ListView_GetItems(lvCivil3DVersions, True)
        End Using

        ' Fatal error
        If C3DVersions.Count = 0 Then

            ' close, if doing automatic install
            If myGlobalOptions.StartUpdateAutomatically Then
                Me.Close()
            End If

            lblMajor.Text = "No items selected"
            lblMinor.Text = "Please select a Civil 3D entry from the above list"
            Exit Sub
        End If

        ' Check status of logging - should we add detailed information
        ' ------------------------------------------------------------------
        ' the ckDetailedLogFile control is built into the form and sets VerboseLogFile
        VerboseLogFile = ckDetailedLogFile.Checked
        If myGlobalOptions.StartUpdateAutomatically Then
            ' In the unattended run the form is not yet visible. Show it so progress can be seen
            ' during the install.
            Me.Show()
        End If


        ' Start installation
        ' ---------------------------------------------------------------
        If C3DVersions.Count = 1 Then   ' If one time, change text to singluar
            lblMajor.Text = "Installing Selected State Kit"
        Else
            lblMajor.Text = "Installing Selected State Kits"
        End If

        lblMinor.Text = "Initializing"

        ' Start the installation process
        ' ------------------------------------------------------------------
        DisableForDeploy(True)

        ' Now cycle through and load any entries selected.  When done, then 
        ' perform a one time post op at the very end
        ' ---------------------------------------------------------------

        ' load up Civil 3D ideditifed to perform an upgrade and install
        Dim Civil3DVersionsToUpgrade As New List(Of Integer)
        For Each sLine As String In C3DVersions
            ' Each line is comma separated: field 0 holds the name and field 2 the enabled flag.
            ' "Civil 3D 13,x,True" yields version 13. CBool throws on text that is not a boolean.
            Dim cArr() As String = Split(sLine, ",")
            Dim EnabledEntry As Boolean = CBool(cArr(2))

            If EnabledEntry Then      ' Disabled entries not allowed for updates
                Dim sVersion As String = Replace(cArr(0), "Civil 3D ", "")

                ' only include numeric entries, skip over anythign that is not an number
                If IsNumeric(sVersion) Then
                    Civil3DVersionsToUpgrade.Add(CInt(sVersion))
                End If
            End If
        Next

        ' Each version is downloaded and installed before the next one starts. The first failure
        ' stops the loop, and versions already done stay installed.
        For Each iEntry As Integer In Civil3DVersionsToUpgrade
            ' Download if needed
            ' ------------------------------------------------------------------
            If bRepair Then
                myLog.WriteLine("")
                myLog.WriteLine("Repair only - Download skipped")
                myLog.WriteLine("")
            Else
                sCurrentOp = "Download/Unzip"
                sError = myC3DConfig.PeformDownload(iEntry)
                If sError.Length > 0 Then
                    lblMajor.Text = "State Kit download for Civil 3D is not available: " & iEntry.ToString
                    lblMinor.Text = sError
                    DisableForDeploy(False)
                    Exit Sub
                End If
            End If

            ' Any installation processing
            ' ------------------------------------------------------------------
            sCurrentOp = "Install"
            sError = myC3DConfig.PerformUpdate(iEntry, bRepair)
            If sError.Length > 0 Then
                lblMajor.Text = "Install(Update) failed for Civil 3D " & iEntry.ToString
                lblMinor.Text = sError
                DisableForDeploy(False)
                Exit Sub
            End If
        Next

        ' Failures exit early, so post processing runs once, only after every version succeeded.
        If sError.Length = 0 Then
            ' Post Process
            ' load up Civil 3D idenfied for a post processing task such as creating shortcuts
            ' -------------------------------------------------------------------------
            sCurrentOp = "Post"
            sError = myC3DConfig.UpdatePostProcess(Civil3DVersionsToUpgrade)
        End If

        ' Clear repair mode so a later Install downloads again.
        bRepair = False

        ' Done
        ' --------------------------------------------------------------------
        If sError.Length = 0 Then
            pBar.Value = pBar.Maximum
            myDialog.ProgressUpdate("Installation Completed Successfully", "Enjoy your Civil 3D experience")
            MsgBox("Installation Completed Successfully", MsgBoxStyle.Information, "MELVARIA State Kit Updater")
            Me.Close()
        Else
            lblMajor.Text = sCurrentOp & " Process Failed"
            lblMinor.Text = sError
            pBar.Value = pBar.Minimum

            DisableForDeploy(False)
        End If
    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        ' Install always downloads, even after a Refresh that stopped early.
        bRepair = False
        StartInstall()
    End Sub

    ' Autoselect entries as they are enabled/disable once
    ' -----------------------------------------------------------------
    Private Sub lvCivil3DVersions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCivil3DVersions.SelectedIndexChanged
        ' Clean up - prevent selecting disabled items
        ' ------------------------------------------------------------
        Using myDialogs As New clsFormDialogs
            ' Keeps disabled rows from staying selected, since StartInstall skips them.
            myDialogs.ListView_UnSelectDisabledLine(lvCivil3DVersions)
        End Using
    End Sub

    ''' <summary>
    ''' Locks the list, Exit and Install while deploying and enables the progress bar. Pass False to
    ''' restore.
    ''' </summary>
    Private Sub DisableForDeploy(bValue As Boolean)
        lvCivil3DVersions.Enabled = Not bValue
        btnExit.Enabled = Not bValue
        btnInstall.Enabled = Not bValue
        pBar.Enabled = bValue
    End Sub

    Private Sub btnRepair_Click(sender As Object, e As EventArgs) Handles btnRepair.Click
        ' SPECIAL cases 
        ' - No download just process the zip file as if it just came in the desired
        ' location
        ' -------------------------------------------------------------------------------
        bRepair = True
        StartInstall()
    End Sub

    Private Sub lblCivil3DVersions_Click(sender As Object, e As EventArgs) Handles lblCivil3DVersions.Click

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        If IO.File.Exists(HelpFile) Then
            Process.Start(HelpFile)
        Else
            MsgBox("Help file not found" & vbCrLf & HelpFile, MsgBoxStyle.Exclamation, "MELVARIA State Kit Updater")
        End If
    End Sub

    Private Sub btnWhatsNew_Click(sender As Object, e As EventArgs) Handles btnWhatsNew.Click
        ' Opens the configured URL with the system's default handler.
        Process.Start(myGlobalOptions.WhatsNewURL)
    End Sub

End Class
