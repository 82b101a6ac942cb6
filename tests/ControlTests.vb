''' <summary>
''' Shows a control on a form of the test's own thread, whose messages Pump hands on.
''' </summary>
Friend Module Host
  ''' <summary>
  ''' Adds the control to a 400 by 200 form and shows it, then pumps messages for 100 ms so handles
  ''' exist and layout and painting have run before the test acts.
  ''' </summary>
  Friend Function Show(ByVal control As Control) As Form
    Dim form As New Form With {.ClientSize = New Size(400, 200)}
    form.Controls.Add(control)
    form.Show()
    Pump(100)
    Return form
  End Function

  ''' <summary>
  ''' Runs the calling thread's message loop for at least the given time in 10 ms sleeps; timers and
  ''' posted messages on the test's thread fire only while this pumps.
  ''' </summary>
  Friend Sub Pump(ByVal milliseconds As Integer)
    Dim limit As Date = Date.Now.AddMilliseconds(milliseconds)
    Do
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    Loop Until Date.Now > limit
  End Sub

  ''' <summary>
  ''' Calls one of the control's protected On... methods, as its window's messages do.
  ''' </summary>
  Friend Sub Raise(ByVal control As Control, ByVal method As String, ByVal e As EventArgs)
    ' Picks the non-public instance overload whose one parameter has e's exact type, so a
    ' KeyEventArgs selects OnKeyUp(KeyEventArgs); the window message itself is skipped.
    control.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(control, {e})
  End Sub
End Module

Public Class GradientPanelTests
  <Fact>
  Public Sub ButtonsLineUpRightToLeftAndFollowResizes()
    Dim panel As New Forms.Controls.GradientPanel With {.Width = 400, .Button1Text = "Close", .Button2Text = "Check", .Button3Text = "Help"}
    ' Button1 sits rightmost and each next button 89 pixels further left: 310, 221 and 132 at
    ' width 400, each moving 100 when the width grows by 100.
    Assert.Equal({310, 221, 132}, {panel.Button1.Left, panel.Button2.Left, panel.Button3.Left})
    panel.Width = 500
    Assert.Equal({410, 321, 232}, {panel.Button1.Left, panel.Button2.Left, panel.Button3.Left})
    ' Empty text hides a button.
    panel.Button3Text = ""
    Assert.False(panel.Button3.Visible)
  End Sub

  <Fact>
  Public Sub ButtonClicksRaiseTheirEventsWithTheButtonAsSender()
    Dim panel As New Forms.Controls.GradientPanel With {.Dock = DockStyle.Fill, .Button1Text = "1", .Button2Text = "2", .Button3Text = "3"}
    Dim senders As New List(Of Object)
    AddHandler panel.Button1Clicked, Sub(sender, e) senders.Add(sender)
    AddHandler panel.Button2Clicked, Sub(sender, e) senders.Add(sender)
    AddHandler panel.Button3Clicked, Sub(sender, e) senders.Add(sender)
    ' The clicks run while the form is shown; End Using disposes the form before the senders are
    ' checked.
    Using form As Form = Host.Show(panel)
      panel.Button1.PerformClick()
      panel.Button2.PerformClick()
      panel.Button3.PerformClick()
    End Using
    ' Each event's sender is the button itself, not the panel.
    Assert.Equal(New Object() {panel.Button1, panel.Button2, panel.Button3}, senders.ToArray())
  End Sub

  <Fact>
  Public Sub SetupDefaultButtonsMakesButton2AcceptAndButton1Cancel()
    Dim panel As New Forms.Controls.GradientPanel With {.Button1Text = "Close", .Button2Text = "Check"}
    Using form As New Form
      form.Controls.Add(panel)
      ' The panel is already on the form, which is where AcceptButton and CancelButton are read;
      ' Button2 also turns bold.
      panel.SetupDefaultButtons()
      Assert.Same(panel.Button2, form.AcceptButton)
      Assert.Same(panel.Button1, form.CancelButton)
      Assert.True(panel.Button2.Font.Bold)
    End Using
  End Sub

  ''' <summary>
  ''' Normal and Vista run left to right, MSE top to bottom, each from StartColor to EndColor.
  ''' </summary>
  <Theory>
  <InlineData(Forms.Controls.GradientPanel.GradientStyle.Normal, 2, 20, 197, 20)>
  <InlineData(Forms.Controls.GradientPanel.GradientStyle.Vista, 2, 20, 197, 20)>
  <InlineData(Forms.Controls.GradientPanel.GradientStyle.MSE, 100, 1, 100, 38)>
  Public Sub EachStylePaintsFromStartToEndColour(ByVal style As Forms.Controls.GradientPanel.GradientStyle, ByVal startX As Integer, ByVal startY As Integer, ByVal endX As Integer, ByVal endY As Integer)
    ' With HighlightAlpha at 0 the samples are expected to show only the gradient's colours; the
    ' start point must be mostly red and the end point mostly blue.
    Dim panel As New Forms.Controls.GradientPanel With {.Size = New Size(200, 40), .PanelStyle = style, .StartColor = Color.Red, .MiddleColor = Color.Green, .EndColor = Color.Blue, .HighlightAlpha = 0}
    Using bitmap As New Bitmap(200, 40)
      panel.DrawToBitmap(bitmap, New Rectangle(0, 0, 200, 40))
      Dim first As Color = bitmap.GetPixel(startX, startY)
      Dim last As Color = bitmap.GetPixel(endX, endY)
      Assert.True(first.R > 200 AndAlso first.B < 60, first.ToString())
      Assert.True(last.B > 200 AndAlso last.R < 60, last.ToString())
    End Using
  End Sub

  <Fact>
  Public Sub TitleAndBodySetToNothingAreClearedAndStillPaint()
    ' Nothing for Title and Body must paint without error, and Body then reads back as an empty
    ' string.
    Dim panel As New Forms.Controls.GradientPanel With {.Title = Nothing, .Body = Nothing}
    Using bitmap As New Bitmap(238, 38)
      panel.DrawToBitmap(bitmap, New Rectangle(0, 0, 238, 38))
    End Using
    Assert.Equal("", panel.Body)
  End Sub

  <Fact>
  Public Sub DisposingThePanelReleasesItsTitleFont()
    Dim panel As New Forms.Controls.GradientPanel
    ' The font is kept before Dispose; GetHeight on a disposed Font throws ArgumentException,
    ' showing the panel released it.
    Dim font As Font = panel.TitleFont
    panel.Dispose()
    Assert.Throws(Of ArgumentException)(Function() font.GetHeight())
  End Sub
End Class

Public Class ListViewTests
  ''' <summary>
  ''' Builds an unshown details-view list with Name and Status columns, 100 and 50 wide, and one
  ''' item per name.
  ''' </summary>
  Private Shared Function Filled(ByVal ParamArray names() As String) As Forms.Controls.ListView
    Dim list As New Forms.Controls.ListView With {.Dock = DockStyle.Fill, .View = View.Details}
    list.Columns.Add("Name", 100)
    list.Columns.Add("Status", 50)
    For Each name As String In names
      list.Items.Add(name)
    Next
    Return list
  End Function

  <Fact>
  Public Sub GetOrCreateGroupFindsByNameInAnyCaseElseCreates()
    Dim list As Forms.Controls.ListView = Filled()
    Dim files As ListViewGroup = list.GetOrCreateGroup("Files")
    ' Lookup ignores case and returns the existing group unchanged, so the second call's Right
    ' alignment is not applied.
    Assert.Same(files, list.GetOrCreateGroup("FILES", HorizontalAlignment.Right))
    Assert.Equal(HorizontalAlignment.Left, files.HeaderAlignment)
    ' With a key given, the key becomes the group's name and lookup goes by key, not by label.
    Dim keyed As ListViewGroup = list.GetOrCreateGroup("Other files", "other", HorizontalAlignment.Center)
    Assert.Same(keyed, list.GetOrCreateGroup("Another label", "Other"))
    Assert.Equal({"Files", "other"}, list.Groups.Cast(Of ListViewGroup).Select(Function(g) g.Name).ToArray())
    Assert.Throws(Of ArgumentNullException)(Function() list.GetOrCreateGroup("", ""))
    ' A group with no name placed first must be passed over, so lookup still finds Files.
    list.Groups.Insert(0, New ListViewGroup("Header only"))
    Assert.Same(files, list.GetOrCreateGroup("files"))
  End Sub

  <Fact>
  Public Sub GroupAndSpacingMessagesRunThroughTheStandIn()
    Dim list As Forms.Controls.ListView = Filled("a")
    Using form As Form = Host.Show(list)
      Dim group As ListViewGroup = list.GetOrCreateGroup("Files")
      list.Items(0).Group = group
      list.SetGroupState(group, Forms.Controls.ListView.ListViewGroupState.Collapsible)
      list.SetGroupState(Forms.Controls.ListView.ListViewGroupState.Normal)
      list.SetGroupFooter(group, "footer", Forms.Controls.ListView.HeaderFooterAlign.Center)
      list.SetGroupTask(group, "task")
      list.SetGroupSubtitle(group, "subtitle")
      list.SetGroupTitleImage(group, 1)
      list.SetGroupExtendedImage(group, 2)
      list.SetIconSpacing(80, 60)
    End Using
  End Sub

  <Fact>
  Public Sub AutoSizeLastColumnFillsTheWidthLessThePadding()
    Dim list As Forms.Controls.ListView = Filled("a")
    Using form As Form = Host.Show(list)
      ' The last column should take the client width the other columns leave, less a padding of 5
      ' by default or the amount passed.
      Dim fill As Integer = list.ClientSize.Width - list.Columns(0).Width
      list.AutoSizeLastColumn()
      Assert.Equal(fill - 5, list.Columns(1).Width)
      list.AutoSizeLastColumn(0)
      Assert.Equal(fill, list.Columns(1).Width)
    End Using
  End Sub

  <Fact>
  Public Sub AlternateLineColorColoursEverySecondRow()
    Dim list As Forms.Controls.ListView = Filled("a", "b", "c", "d")
    list.AlternateLineColor = Color.Beige
    ' Rows at odd indexes, the second and fourth, take the alternate colour.
    Assert.Equal({False, True, False, True}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.BackColor = Color.Beige).ToArray())
  End Sub

  <Fact>
  Public Sub F2EditsTheFirstSelectedLabelAndF5Refreshes()
    Dim list As Forms.Controls.ListView = Filled("a", "b")
    list.LabelEdit = True
    Dim edited As New List(Of Integer)
    Dim refreshed As Boolean
    AddHandler list.BeforeLabelEdit, Sub(sender, e) edited.Add(e.Item)
    AddHandler list.Invalidated, Sub(sender, e) refreshed = True
    Using form As Form = Host.Show(list)
      list.Items(1).Selected = True
      ' F2 starts editing the first selected item, index 1, so BeforeLabelEdit reports 1.
      Host.Raise(list, "OnKeyUp", New KeyEventArgs(Keys.F2))
      Host.Pump(50)
      ' Reset after pumping so only an invalidation caused by F5 counts.
      refreshed = False
      Host.Raise(list, "OnKeyUp", New KeyEventArgs(Keys.F5))
    End Using
    Assert.Equal({1}, edited.ToArray())
    Assert.True(refreshed)
  End Sub

  <Fact>
  Public Sub AnEmptySelectionIsRaisedOnceByTheTimer()
    Dim list As Forms.Controls.ListView = Filled("a", "b")
    Dim raised As Integer
    AddHandler list.SelectedIndexChanged, Sub(sender, e) raised += 1
    Using form As Form = Host.Show(list)
      list.Items(0).Selected = True
      ' Selecting raises SelectedIndexChanged at once, but clearing the selection is held back
      ' until a timer fires within 400 ms of pumping, and is raised only once.
      Assert.Equal(1, raised)
      list.Items(0).Selected = False
      Assert.Equal(1, raised)
      Host.Pump(400)
      Assert.Equal(2, raised)
    End Using
  End Sub

  <Fact>
  Public Sub ItemHoverIsRaisedAfterTheInterval()
    Dim list As Forms.Controls.ListView = Filled("a", "b")
    list.ItemHoverInterval = 1000
    Dim hovered As New List(Of ListViewItem)
    AddHandler list.ItemHover, Sub(sender, e) hovered.Add(e.Item)
    Using form As Form = Host.Show(list)
      Dim point As Point = list.Items(1).Bounds.Location + New Size(5, 5)
      ' Moves the real pointer too, so it and the event's point agree on item b.
      Cursor.Position = list.PointToScreen(point)
      Host.Pump(50)
      Host.Raise(list, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, point.X, point.Y, 0))
      Host.Pump(600)
      ' After 650 ms of the 1000 ms interval nothing has fired; after 1350 ms in all, ItemHover
      ' has fired once, for b.
      Assert.Empty(hovered)
      Host.Pump(700)
    End Using
    Assert.Equal({"b"}, hovered.Select(Function(i) i.Text).ToArray())
  End Sub

  <Fact>
  Public Sub DroppingAnItemOnAnotherMovesItThere()
    Dim list As Forms.Controls.ListView = Filled("a", "b", "c", "d")
    list.DragDropItemReordering = True
    Using form As Form = Host.Show(list)
      Dim target As Point = list.PointToScreen(list.Items(2).Bounds.Location + New Size(5, 5))
      ' OnDragDrop takes screen coordinates, so the target is converted with PointToScreen; the
      ' DataObject carries item a.
      Host.Raise(list, "OnDragDrop", New DragEventArgs(New DataObject(list.Items(0)), 0, target.X, target.Y, DragDropEffects.Move, DragDropEffects.Move))
    End Using
    ' Dropping a on c's row removes a and inserts it at c's index 2.
    Assert.Equal({"b", "c", "a", "d"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
  End Sub
End Class
