' Runs a step-by-step wizard on a user control. Next and Back move the shared counter groupStage
' by one and call ShowGroup, which hides the stage panels, applies skip rules and shows the one
' panel for the resulting stage, placed by SizeGroup. The sWchbtnPressed flag is set before each
' move and tells ShowGroup which way to skip. The other handlers toggle dependent options and pick
' folders and certificate files. At the last stage ShowGroup starts BackgroundWorker1, which the
' Cancel button can pause through pauseCreating and then stop or resume.
Imports System.ComponentModel
Imports System.IO


Partial Public Class Dallalin_Form16
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Both radio handlers read only rbUseSystemCert, so a change to either gives the same state:
    ''' the certificate grid when the system store is chosen, and the PFX file group otherwise.
    ''' </summary>
    Private Sub rbUseSystemCert_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUseSystemCert.CheckedChanged
        DGCertList.Visible = rbUseSystemCert.Checked
        GroupBoxPFX.Visible = Not rbUseSystemCert.Checked
    End Sub

    Private Sub rbUseCertFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUseCertFile.CheckedChanged
        DGCertList.Visible = rbUseSystemCert.Checked
        GroupBoxPFX.Visible = Not rbUseSystemCert.Checked
    End Sub

    ''' <summary>
    ''' Each toggle resets the password choice to the first entry, so cmbPwd must hold at least one
    ''' item. The choice can be changed only while the box is checked.
    ''' </summary>
    Private Sub CheckBoxAddPassword_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxAddPassword.CheckedChanged
        cmbPwd.SelectedIndex = 0
        cmbPwd.Enabled = (CheckBoxAddPassword.Checked)
    End Sub

    ''' <summary>
    ''' The direction flag must be set before ShowGroup runs, because ShowGroup's skips over stages
    ''' 2 to 4 and stage 9 depend on it.
    ''' </summary>
    Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNext.Click
        sWchbtnPressed = "Next"

        groupStage = groupStage + 1
        ShowGroup()
    End Sub

    Private Sub ButtonBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBack.Click
        sWchbtnPressed = "Back"

        groupStage = groupStage - 1

        ShowGroup()
    End Sub

    Private Sub CheckS10_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckS10.CheckedChanged
        ' The four dependent options can be used only while CheckS10 is checked.
        check17_2.Enabled = CheckS10.Checked
        check17_1.Enabled = CheckS10.Checked
        rbAnAnnexure.Enabled = CheckS10.Checked
        rbAnnxAsTable.Enabled = CheckS10.Checked
    End Sub

    Private Sub btnSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSource.Click

        ' The clash check runs only while CheckDSC is checked. Equal source and destination paths
        ' disable both navigation buttons until a later folder choice makes them differ. A
        ' cancelled dialog leaves the buttons as they were.
        FolderBrowserDialog.SelectedPath = tbSourceFolder.Text
        If (FolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            tbSourceFolder.Text = FolderBrowserDialog.SelectedPath
            If tbSourceFolder.Text = tbDestFolder.Text And CheckDSC.Checked = True Then
                MsgBox("Source and destination cant be same.", MsgBoxStyle.Critical)
                ButtonNext.Enabled = False
                ButtonBack.Enabled = False
            Else
                ButtonNext.Enabled = True
                ButtonBack.Enabled = True
            End If
        End If

        Application.DoEvents()
    End Sub

    Private Sub btnDestination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDestination.Click
        ' Same rule as the source picker, checked from the other side, so whichever folder is
        ' chosen last triggers the check.
        FolderBrowserDialog.SelectedPath = tbDestFolder.Text
        If FolderBrowserDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            tbDestFolder.Text = FolderBrowserDialog.SelectedPath
            If tbSourceFolder.Text = tbDestFolder.Text And CheckDSC.Checked = True Then
                MsgBox("Source and destination cant be same.", MsgBoxStyle.Critical)
                ButtonNext.Enabled = False
                ButtonBack.Enabled = False
            Else
                ButtonNext.Enabled = True
                ButtonBack.Enabled = True
            End If
        End If
        Application.DoEvents()
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' While the worker runs, this pauses it, asks, and then either cancels or resumes it. When
        ' the worker is idle, the button closes the hosting form.
        If BackgroundWorker1.IsBusy Then
            lblStatus.Text = "Canceling creating Form16 ..."
            Application.DoEvents()
            ' The worker pauses before its next record or batch while the confirmation box is open,
            ' and goes on after both answers.
            pauseCreating.Reset()
            If MsgBox("Are you sure you want to abort creating Form16?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The cancel flag is set before the gate opens, so the waiting worker stops at
                ' its check of the flag.
                BackgroundWorker1.CancelAsync()
                Application.DoEvents()
                pauseCreating.Set()
            Else
                ' On No the gate reopens and the status returns to the working text, and the run
                ' goes on unchanged.
                lblStatus.Text = "Resume creating Form16 ..."
                Application.DoEvents()
                pauseCreating.Set()
                lblStatus.Text = "creating Form16 ..."
                Application.DoEvents()
                Exit Sub
            End If
        Else
            Me.ParentForm.Close()
        End If
    End Sub

    Private Sub chkForm12BANote_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkForm12BANote.CheckedChanged
        txtForm12BANote.Visible = chkForm12BANote.Checked
    End Sub

    Private Sub chkForm16Note_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkForm16Note.CheckedChanged
        txtForm16Note.Visible = chkForm16Note.Checked
    End Sub

    Private Sub cmbPdfName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPdfName.SelectedIndexChanged
        ' Only the fourth naming choice, index 3, shows lblPdfName.
        If cmbPdfName.SelectedIndex = 3 Then : lblPdfName.Visible = True
        Else : lblPdfName.Visible = False
        End If
    End Sub

    Private Sub btnBrowseCert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCert.Click
        openDialogCert.Filter = "Personal Information Exchange (*.pfx) |*.pfx"
        openDialogCert.Title = "Select The Pfx File To Sign Form16"
        If (openDialogCert.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            tbCert.Text = openDialogCert.FileName
        End If
    End Sub

    Private Sub btnRemoveImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub chk80G_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk80G.CheckedChanged
        ' Checking chk80G also ticks chk80Cert by default. Unchecking chk80G both disables and
        ' clears chk80Cert, so no stale choice remains.
        If chk80G.Checked = True Then
            chk80Cert.Enabled = True
            chk80Cert.Checked = True
        Else
            chk80Cert.Enabled = False
            chk80Cert.Checked = False
        End If
    End Sub

    Private Sub CheckDSC_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckDSC.CheckedChanged
        ' Both branches reset the footer text to the same fixed value, so toggling CheckDSC
        ' discards any edit. The field can be edited only when CheckDSC is checked.
        If CheckDSC.Checked = False Then
            txtFooterName.Text = "drariZa.com"
            txtFooterName.Enabled = False
        Else
            txtFooterName.Text = "drariZa.com"
            txtFooterName.Enabled = True
        End If
    End Sub

    Sub ShowGroup()
        SonSigner = RadioButtonS.Checked
        ' SignerSonDaughter is set only when RadioButtonD is checked and is not cleared here
        ' otherwise.
        If RadioButtonD.Checked = True Then SignerSonDaughter = "daughter "
        Dim i As Integer = 10
        ButtonNext.Enabled = True : ButtonBack.Enabled = True
        ' Back is enabled from the counter as it stands before the skips below, and is disabled at
        ' stage 1 or lower.
        If groupStage > 1 Then : ButtonBack.Enabled = True
        Else : ButtonBack.Enabled = False
        End If

        GroupBox1.Visible = False
        GroupBox2.Visible = False
        GroupBox3.Visible = False
        GroupBox4.Visible = False
        GroupBox10.Visible = False

        GroupBox5.Visible = False
        GroupBox6.Visible = False
        GroupBox7.Visible = False
        GroupBox8.Visible = False
        GroupBox10.Visible = False

        GroupBox11.Visible = False
        gbSigned.Visible = False
        gbUnsigned.Visible = False

        ' Stage 9 has no panel, so Next from 8 lands on 10 and Back from 10 lands on 8.
        If sWchbtnPressed = "Next" And groupStage = 9 Then groupStage = groupStage + 1
        If sWchbtnPressed = "Back" And groupStage = 9 Then groupStage = groupStage - 1

        Select Case groupStage
            Case Is = 1
                GroupBox1.Visible = True : SizeGroup(GroupBox1)
            Case Is = 2
                If CheckDSC.Checked Then
                    GroupBox2.Visible = True : SizeGroup(GroupBox2)
                    ' Without a row in DGCertList the wizard cannot go past the signing stage.
                    If DGCertList.Rows.Count = 0 Then : ButtonNext.Enabled = False
                    Else : ButtonNext.Enabled = True
                    End If
                    Application.DoEvents()
                Else
                    ' Unsigned runs skip stages 2 and 3 and show the stage 4 panel here. On Next
                    ' the counter jumps to 4, so 1→2 shows GroupBox4 and the next click goes to 5.
                    GroupBox4.Visible = True : SizeGroup(GroupBox4)
                    If CheckDSC.Checked = False Then : gbSigned.Visible = False : gbUnsigned.Visible = True
                    Else
                        gbSigned.Visible = True
                    End If
                    If sWchbtnPressed = "Next" Then
                        groupStage = groupStage + 2
                    End If
                End If
            Case Is = 3
                GroupBox3.Visible = True : SizeGroup(GroupBox3)
            Case Is = 4
                GroupBox4.Visible = True : SizeGroup(GroupBox4)
                If CheckDSC.Checked = False Then
                    gbSigned.Visible = False : gbUnsigned.Visible = True
                Else : gbSigned.Visible = True : gbUnsigned.Visible = True
                End If
                ' Going back from 5 without signing drops the counter to 3. The next Back then
                ' lands on stage 2, which in this mode shows GroupBox4 again before stage 1.
                If sWchbtnPressed = "Back" And CheckDSC.Checked = False Then
                    groupStage = groupStage - 1
                End If
            Case Is = 5
                GroupBox5.Visible = True : SizeGroup(GroupBox5)
            Case Is = 6
                GroupBox6.Visible = True : SizeGroup(GroupBox6)
            Case Is = 7
                GroupBox7.Visible = True : SizeGroup(GroupBox7)
            Case Is = 8
                GroupBox8.Visible = True : SizeGroup(GroupBox8)
            Case Is = 10
                GroupBox10.Visible = True

                ' SaveOptions runs before ShowSummary, and Next becomes Finish, so the following
                ' click moves to stage 11 and starts the run.
                SaveOptions()

                ShowSummary()
                SizeGroup(GroupBox10)
                ButtonNext.Text = "Finish"
            Case Is = 11
                ' PDFAttach becomes a file-name pattern only when chkFile1 is checked and the
                ' folder exists; otherwise it is empty. With folder C:\att, prefix F16_ and suffix
                ' .pdf it reads C:\att\F16_<EmpNo>.pdf, with the <EmpNo> token left literal.
                If chkFile1.Checked Then
                    If My.Computer.FileSystem.DirectoryExists(txtDynaFilePath.Text) Then

                        PDFAttach = txtDynaFilePath.Text & "\" & txtAFileF1.Text & "<EmpNo>" & txtAFileS1.Text
                    Else : PDFAttach = ""
                    End If
                Else : PDFAttach = ""
                End If
                ProcessGrid()
                GroupBox11.Visible = True

                SizeGroup(GroupBox11)
                ' Both navigation buttons are disabled for the run, and the progress bar is shown.
                ButtonNext.Enabled = False : ButtonBack.Enabled = False
                ProgressBar1.Visible = True

                ' This property is shared, so switching it off affects cross-thread checks for
                ' every control in the application, not just this one.
                Control.CheckForIllegalCrossThreadCalls = False
                ' IsBusy guards against a second RunWorkerAsync, which would throw while a run is
                ' still active.
                If Not BackgroundWorker1.IsBusy Then
                    BackgroundWorker1.RunWorkerAsync()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Every stage panel gets the same fixed size and position, so whichever one is visible fills
    ''' the same area of the control.
    ''' </summary>
    Sub SizeGroup(ByVal GroupName As GroupBox)
        GroupName.Height = 343
        GroupName.Width = 416
        GroupName.Left = 148
        GroupName.Top = 12
    End Sub

End Class
