''' <summary>
''' Tests the command-line switches and the system menu. The auto-close test runs the built program
''' as its own mono process, as closing the window ends that process; the others run Startup.Main
''' in-process through Program.Start, passing switches as arguments, and close the window in a
''' Finally. SystemMenuTests reads the form's private systemMenu field and feeds WM_SYSCOMMAND
''' messages to the form's WndProc, which passes them on to the menu after the base handling.
''' </summary>
Public Class StartupTests
  ''' <summary>
  ''' Starts the built program as the README does, with the stand-ins on LD_LIBRARY_PATH.
  ''' </summary>
  Private Shared Function Launch(ByVal arguments As String) As Diagnostics.Process
    Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QC.exe")
    ' The executable path is quoted so a folder with spaces stays one argument.
    Return Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False})
  End Function

  <Fact>
  Public Sub AutoCloseEndsTheProgramOnlyWhenEveryFileIsOk()
    ' good.sfv lists only the matching file; bad.sfv adds a file whose content differs from the
    ' listed checksum.
    Dim path As String = Folder("good.bin", "123456789", "bad.bin", "changed", "good.sfv", "good.bin CBF43926", "bad.sfv", "good.bin CBF43926" & vbCrLf & "bad.bin CBF43926")
    ' Switches match in any case, so /AutoClose and /autoclose both turn on auto-close.
    Using good As Diagnostics.Process = Launch("/AutoClose """ & IO.Path.Combine(path, "good.sfv") & """")
      Assert.True(good.WaitForExit(30000))
    End Using
    Using bad As Diagnostics.Process = Launch("/autoclose """ & IO.Path.Combine(path, "bad.sfv") & """")
      Try
        ' The bad list must still be running after 8 seconds; Finally kills it so no process is
        ' left behind.
        Assert.False(bad.WaitForExit(8000))
      Finally
        If Not bad.HasExited Then bad.Kill()
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub NoColourChangeKeepsTheHeaderColourAndAListOnTheCommandLineIsChecked()
    Dim path As String = Folder("list.sfv", "gone.bin 12345678")
    Dim thread As Threading.Thread = Program.Start("/NoColourChange", IO.Path.Combine(path, "list.sfv"))
    Try
      WaitIdle()
      ' The missing row keeps its colour, but the header stays PapayaWhip, the colour shown for no
      ' results.
      Assert.Equal({"gone.bin|MISSING|SaddleBrown|statusMissing", "header|PapayaWhip"}, OnForm(Function(f) CheckTests.Listed(f)))
    Finally
      Close(thread)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the last column's width before and after the window grows.
  ''' </summary>
  Private Shared Function LastColumnWidths(ByVal ParamArray args() As String) As Integer()
    Dim thread As Threading.Thread = Program.Start(args)
    Try
      Dim before As Integer = OnForm(Function(f) f.lvwList.Columns(1).Width)
      OnForm(Function(f)
               ' Growing the window by 100 pixels raises Resize, which refits the last column
               ' unless /noautoresize was given.
               f.Size = New Size(f.Width + 100, f.Height)
               Return True
             End Function)
      Return {before, OnForm(Function(f) f.lvwList.Columns(1).Width)}
    Finally
      Close(thread)
    End Try
  End Function

  <Fact>
  Public Sub ResizeFitsTheLastColumnUnlessNoAutoResize()
    Dim widths As Integer() = LastColumnWidths()
    ' Without the switch the last column takes all 100 extra pixels; the upper-case switch still
    ' applies.
    Assert.Equal(widths(0) + 100, widths(1))
    widths = LastColumnWidths("/NOAUTORESIZE")
    Assert.Equal(widths(0), widths(1))
  End Sub
End Class

Public Class SystemMenuTests
  ''' <summary>
  ''' Hands a WM_SYSCOMMAND for the named item of the default system menu to the form's WndProc.
  ''' </summary>
  Private Shared Function Click(ByVal f As Forms.frmMain, ByVal ParamArray path() As String) As ToolStripMenuItem
    Dim menu As Utility.Form.SystemMenu = CType(GetType(Forms.frmMain).GetField("systemMenu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), Utility.Form.SystemMenu)
    Dim item As ToolStripItem = menu.ContextMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = path(0))
    If path.Length > 1 Then item = CType(item, ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = path(1))
    ' &H112 is WM_SYSCOMMAND; wParam carries the item's hash code as the command id the menu is
    ' expected to match.
    Dim message As Message = Message.Create(f.Handle, &H112, New IntPtr(item.GetHashCode()), IntPtr.Zero)
    ' Form's WndProc is invoked by reflection, but virtual dispatch still runs frmMain's override,
    ' which hands the message to the system menu.
    GetType(Form).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {message})
    Return CType(item, ToolStripMenuItem)
  End Function

  Private Shared Function Checked(ByVal item As ToolStripMenuItem) As String()
    ' Lists the checked items among the clicked item's siblings, to show a group keeps just one
    ' checked.
    Return item.GetCurrentParent().Items.Cast(Of ToolStripMenuItem).Where(Function(i) i.Checked).Select(Function(i) i.Text).ToArray()
  End Function

  <Fact>
  Public Sub SystemCommandsReachTheMenuItems()
    Dim thread As Threading.Thread = Program.Start()
    Try
      Dim results As String = OnForm(Function(f)
                                       Dim half As ToolStripMenuItem = Click(f, "Transparency", "50%")
                                       Dim result As String = f.Opacity & "|" & String.Join(",", Checked(half))
                                       Click(f, "Always On Top")
                                       result &= "|" & f.TopMost
                                       Click(f, "Always On Top")
                                       result &= "|" & f.TopMost
                                       Return result & "|" & String.Join(",", Checked(Click(f, "Priority", "Lowest")))
                                     End Function)
      ' 50% sets Opacity to 0.5 and checks only that item; Always On Top toggles TopMost on, then
      ' off; Lowest becomes the only checked priority.
      Assert.Equal("0.5|50%|True|False|Lowest", results)
    Finally
      Close(thread)
    End Try
  End Sub
End Class
