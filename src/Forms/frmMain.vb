Namespace Forms
    Friend Class frmMain
        ''' <summary>
        ''' Created once the handle exists, as it adds its items to the window's own system menu.
        ''' </summary>
        Private systemMenu As Utility.Form.SystemMenu

        Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' The status art is missing, so each key holds a blank placeholder.
            For Each key As String In New String() {"statusUnknown", "statusValid", "statusInvalid", "statusMissing"}
                Me.imlStatus.Images.Add(key, New Bitmap(16, 16))
            Next
            Me.graFooter.SetupDefaultButtons()
        End Sub

        Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
            ' Only Startup fills the field before the window is shown, with a list from the command
            ' line.
            If Me.txtFile.Text.Length > 0 Then Checksum.Check.Perform(Me.txtFile.Text)
        End Sub

        Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
            If Not Common.Gui.NoAutoResize Then Me.lvwList.AutoSizeLastColumn()
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
            MyBase.OnHandleCreated(e)
            systemMenu = New Utility.Form.SystemMenu(Me)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            MyBase.WndProc(m)
            If systemMenu IsNot Nothing Then systemMenu.WndProc(m)
        End Sub

        Private Sub cmdFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdFile.Click
            Using dialog As New OpenFileDialog With {.Filter = "Checksum lists (*.sfv;*.md5;*.lst)|*.sfv;*.md5;*.lst"}
                If dialog.ShowDialog(Me) = DialogResult.OK Then Me.txtFile.Text = dialog.FileName
            End Using
        End Sub

        Private Sub graFooter_Button1Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles graFooter.Button1Clicked
            Me.Close()
        End Sub

        ''' <summary>
        ''' While a check runs the button reads Stop. It stays disabled until the worker clears the
        ''' busy state.
        ''' </summary>
        Private Sub graFooter_Button2Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles graFooter.Button2Clicked
            If Checksum.Check.ChecksumThread IsNot Nothing AndAlso Checksum.Check.ChecksumThread.IsAlive Then
                Me.graFooter.Button2.Enabled = False
                Checksum.Check.Stop()
            Else
                Checksum.Check.Perform(Me.txtFile.Text)
            End If
        End Sub

        Private Sub tmrClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrClose.Tick
            Me.tmrClose.Enabled = False
            Me.Close()
        End Sub
    End Class
End Namespace
