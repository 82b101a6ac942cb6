''' <summary>
''' Reads the command line's switches and list path, then runs the main window.
''' </summary>
Friend Module Startup
#Region "Variables"

  Friend MainForm As Forms.frmMain

#End Region
#Region "Methods"

  ''' <summary>
  ''' Switches are matched in any letter case. The first other argument is the checksum list,
  ''' which the window checks as soon as it is shown.
  ''' </summary>
  Friend Sub Main(ByVal args() As String)
    Application.EnableVisualStyles()
    MainForm = New Forms.frmMain

    For Each arg As String In args
      Select Case arg.ToLower
        Case "/noautoresize" : Common.Gui.NoAutoResize = True
        Case "/nocolourchange" : Common.Gui.NoColourChange = True
        Case "/autoclose" : Common.Gui.AutoCloseOnSuccess = True
        Case Else : If MainForm.txtFile.Text.Length = 0 Then MainForm.txtFile.Text = arg
      End Select
    Next

    Application.Run(MainForm)
  End Sub

#End Region
End Module
