' Keeps the main form in step with a checksum run that may be working on a background thread. Each
' Gui method checks InvokeRequired, and when called off the UI thread it queues itself again with
' BeginInvoke, so the worker never waits and the queued calls reach the form in order. UpdateItem
' redraws one row, and SetState switches the form between busy and idle. SetResultsState colours
' the header from the Check counters, and AutoClose starts the form's close timer. Locations holds
' the startup folder and file paths built from it.
Namespace Common
  Friend Class Gui
#Region "Variables"

    ''' <summary>
    ''' Ignore tells UpdateItem to leave the row's icon as it is; the other names form image keys
    ''' such as "statusValid".
    ''' </summary>
    Friend Enum Statuses
      Ignore
      Unknown
      Valid
      Invalid
      Missing
    End Enum

    ''' <summary>
    ''' NoColourChange makes SetResultsState do nothing, and DoChecksum reads AutoCloseOnSuccess
    ''' after a run ends.
    ''' </summary>
    Friend Shared NoAutoResize As Boolean
    Friend Shared NoColourChange As Boolean
    Friend Shared AutoCloseOnSuccess As Boolean

#End Region
#Region "Delegates"

    Private Delegate Sub UpdateItemCallback(ByVal entry As Checksum.Check.FileEntry, ByVal status As String, ByVal statusIcon As Statuses, ByVal foreColor As Drawing.Color)
    Private Delegate Sub SetStateCallback(ByVal isBusy As Boolean)
    Private Delegate Sub SetResultsStateCallback()
    Private Delegate Sub AutoCloseDelegate()

#End Region
#Region "Methods"

    Friend Shared Sub UpdateItem(ByVal entry As Checksum.Check.FileEntry, ByVal status As String, ByVal statusIcon As Statuses, ByVal foreColor As Drawing.Color)
      If Startup.MainForm.InvokeRequired Then
        Dim d As New UpdateItemCallback(AddressOf UpdateItem)
        ' BeginInvoke queues the call and returns at once, and the same overload then runs on the
        ' UI thread.
        Startup.MainForm.BeginInvoke(d, New Object() {entry, status, statusIcon, foreColor})
        Exit Sub
      End If

      entry.Status = status
      entry.ListViewItem.SubItems(1).Text = entry.Status
      ' While ActualChecksum is empty, the tooltip shows "-" for it.
      entry.ListViewItem.ToolTipText = "Checksum: " & vbTab & vbTab & entry.Checksum & vbCrLf & "Actual Checksum: " & vbTab & If(entry.ActualChecksum IsNot Nothing AndAlso entry.ActualChecksum.Length > 0, entry.ActualChecksum, "-")
      If statusIcon <> Statuses.Ignore Then
        Dim buffer As String = "status" & statusIcon.ToString
        If entry.ListViewItem.ImageKey <> buffer Then entry.ListViewItem.ImageKey = buffer
      End If

      ' The colour is written only when it differs from the list's own colour. So when the list
      ' uses WindowText, the shorter overloads leave an earlier colour in place.
      If Not (foreColor.Equals(Startup.MainForm.lvwList.ForeColor)) Then entry.ListViewItem.ForeColor = foreColor
      entry.ListViewItem.EnsureVisible()
    End Sub

    Friend Shared Sub UpdateItem(ByVal entry As Checksum.Check.FileEntry, ByVal status As String)
      UpdateItem(entry, status, Statuses.Ignore, System.Drawing.SystemColors.WindowText)
    End Sub

    Friend Shared Sub UpdateItem(ByVal entry As Checksum.Check.FileEntry)
      UpdateItem(entry, entry.Status, Statuses.Ignore, System.Drawing.SystemColors.WindowText)
    End Sub

    Friend Shared Sub SetState(ByVal isBusy As Boolean)
      If Startup.MainForm.InvokeRequired Then
        Dim d As New SetStateCallback(AddressOf SetState)
        Startup.MainForm.BeginInvoke(d, New Object() {isBusy})
        Exit Sub
      End If

      With Startup.MainForm
        .cmdFile.Enabled = Not (isBusy)
        .txtFile.Enabled = Not (isBusy)
        .Cursor = If(isBusy, Cursors.AppStarting, Cursors.Default)

        ' The same button starts and stops a run, and it is re-enabled only when the form goes
        ' idle.
        .graFooter.Button2.Text = If(isBusy, "Stop", "Check")
        If Not isBusy Then .graFooter.Button2.Enabled = True
        .graFooter.Button2.Refresh()
      End With
    End Sub

    Friend Shared Sub SetResultsState()
      If NoColourChange Then Exit Sub

      If Startup.MainForm.InvokeRequired Then
        Dim d As New SetResultsStateCallback(AddressOf SetResultsState)
        Startup.MainForm.BeginInvoke(d)
        Exit Sub
      End If

      ' Missing outranks invalid, which outranks valid: one missing file and five valid ones give
      ' SandyBrown, and no results at all give PapayaWhip.
      If Checksum.Check.ResultMissing > 0 Then
        Startup.MainForm.graHeader.StartColor = System.Drawing.Color.SandyBrown
      ElseIf Checksum.Check.ResultInvalids > 0 Then
        Startup.MainForm.graHeader.StartColor = System.Drawing.Color.Salmon
      ElseIf Checksum.Check.ResultValids > 0 Then
        Startup.MainForm.graHeader.StartColor = System.Drawing.Color.PaleGreen
      Else
        Startup.MainForm.graHeader.StartColor = System.Drawing.Color.PapayaWhip
      End If
    End Sub

    Friend Shared Sub AutoClose()
      If Startup.MainForm.InvokeRequired Then
        Dim d As New AutoCloseDelegate(AddressOf AutoClose)
        Startup.MainForm.BeginInvoke(d)
        Exit Sub
      End If

      ' Enables the form's tmrClose timer instead of closing the form directly.
      Startup.MainForm.tmrClose.Enabled = True
    End Sub

#End Region
  End Class

  Friend Class Locations
#Region "Methods"

    Friend Class Path
      ''' <summary>
      ''' Read once when the class is set up, and Documentation is built from it.
      ''' </summary>
      Friend Shared Property Application As String = System.Windows.Forms.Application.StartupPath
    End Class

    Friend Class File
      Friend Shared Property Application As String
      Friend Shared Property Documentation As String = IO.Path.Combine(Path.Application, "QuickiChecksum.txt")
    End Class

    Friend Class Web
      Friend Const Software As String = "http://software.example/?id=quickichecksum"
      Friend Const Author As String = "http://author.example/"
    End Class

#End Region
  End Class
End Namespace
