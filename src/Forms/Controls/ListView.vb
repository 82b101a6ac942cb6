Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Forms.Controls
''' <summary>
''' A familar ListView that sports a number of enhancements
''' </summary>
Partial Public Class ListView
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' Approximately how long after the mouse stops moving should the ItemHover event be fired
    ''' </summary>
    ''' <remarks>Allows you to do tool-tip like things, like zooming out/in on an image or showing more information eg.</remarks>
    <Description(""), Category("Behavior"), Browsable(True), DefaultValue(0)>
    Public Property ItemHoverInterval() As Integer
        Get
            Return _itemHoverInterval
        End Get
        Set(value As Integer)
            _itemHoverInterval = value
        End Set
    End Property
    ''' <summary>
    ''' Item can be Nothing when the mouse rests where there is no item.
    ''' </summary>
    Public Class ItemHoverEventArgs
        Inherits EventArgs

        Private _item As ListViewItem
        Public ReadOnly Property Item() As ListViewItem
            Get
                Return Me._item
            End Get
        End Property

        Public Sub New(listItem As ListViewItem)
            _item = listItem
        End Sub
    End Class
    Public Delegate Sub ItemHoverEventHandler(sender As Object, e As ItemHoverEventArgs)
    Public Event ItemHover As ItemHoverEventHandler

    ''' <summary>
    ''' Sets the values that the DefaultValue attributes name.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        tmrSelectedIndexChanged = New Timer(Me.components)
        _autoEnhance = True
        DoubleBuffered = True
        _processKeyPresses = True
        _selectedIndexFix = True
    End Sub

    ''' <summary>
    ''' Do not use - this is used to override the selectedIndex behavior.
    ''' </summary>
    Private WithEvents tmrSelectedIndexChanged As Timer
    ''' <summary>
    ''' Ensures that we don't add too many events to the event queue
    ''' </summary>
    Private HasSelectedIndexChanged As Boolean

    Private isMouseEntered As Boolean
    Private Const WM_LBUTTONUP As Integer = &H202
    ''' <summary>
    ''' Every message, WM_LBUTTONUP included, still reaches MyBase.WndProc after this check.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)


        ' ignore mouseup (Changes the lv to default selection mode)    

        If (m.Msg = WM_LBUTTONUP) Then
            DefWndProc(m)
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Enhances the appearance of the ListView. On Windows Vista and 7, the ListView will pickup the newer explorer style, though continuing to respect the selected theme in Windows XP.
    ''' </summary>
    ''' <remarks>This function is effectively the same as calling SetWindowTheme(Me.Handle, "explorer", 0): followed by SendMessage(Me.Handle, LVM_SETEXTENDEDLISTVIEWSTYLE, (IntPtr)LVS_EX_DOUBLEBUFFER, (IntPtr)LVS_EX_DOUBLEBUFFER)</remarks>
    <Description(""), Category("Behavior"), Browsable(True), DefaultValue(True)>
    Public Property AutoEnhance() As Boolean
        Get
            Return _autoEnhance
        End Get
        Set(value As Boolean)
            _autoEnhance = value
            ' Recreating the handle reruns ListView_HandleCreated so the new setting takes effect.
            If Not Me.DesignMode Then
                Me.RecreateHandle()
            End If
        End Set
    End Property
    Private _autoEnhance As Boolean
    Private Sub ListView_HandleCreated(sender As Object, e As EventArgs) Handles MyBase.HandleCreated
        Const LVM_SETEXTENDEDLISTVIEWSTYLE As Integer = &H1036
        Const LVS_EX_DOUBLEBUFFER As Integer = &H10000
        ' This runs on every handle creation, so the theme and double-buffer style are reapplied
        ' each time a setter calls RecreateHandle.
        If _autoEnhance AndAlso IsWindowsVistaOrAbove() Then
            ' A zero for the subclass id list is passed as a null pointer.
            SetWindowTheme(Me.Handle, "explorer", 0)
            ' For this message wParam is the mask of styles to change and lParam their new values.
            ' Passing the same bit in both turns on double buffering and leaves every other
            ' extended style as it was.
            SendMessage(Me.Handle, CUInt(LVM_SETEXTENDEDLISTVIEWSTYLE), CType(LVS_EX_DOUBLEBUFFER, IntPtr), CType(LVS_EX_DOUBLEBUFFER, IntPtr))
        End If
    End Sub

    ''' <summary>
    ''' Determines if the ListView should use double buffering to prevent flicker. eg. a call to Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, value_of_this_property)
    ''' </summary>
    <Description(""), Category("Behavior"), Browsable(True), DefaultValue(True)>
    Public Property DoubleBuffered() As Boolean
        Get
            Return _doubleBuffered
        End Get
        Set(value As Boolean)
            _doubleBuffered = value
            If Not Me.DesignMode Then
                ' Like AutoEnhance, the handle is recreated so the new paint styles apply.
                Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, _doubleBuffered)
                Me.RecreateHandle()
            End If
        End Set
    End Property
    Private _doubleBuffered As Boolean

    ''' <summary>
    ''' Determines if the ListView should auto-respond to key-presses (eg. F2 will label-edit the active item if LabelEdit is True, F5 refreshes the control, etc).
    ''' </summary>
    <Description("Determines if the ListView should auto-respond to key-presses (eg. F2 will label-edit the active item if LabelEdit is True, F5 refreshes the control, etc)."), Category("Behavior"), Browsable(True), DefaultValue(True)>
    Public Property ProcessKeyPresses() As Boolean
        Get
            Return _processKeyPresses
        End Get
        Set(value As Boolean)
            _processKeyPresses = value
        End Set
    End Property
    Private _processKeyPresses As Boolean
    ''' <summary>
    ''' Sets the selected index without firing the SelectedIndexChanged event -- as designed, there is a known bug in the WinForms.ListView where this event is not fired at startup, but deselecting an item in a multiSelect ListView will fire the non-standard behavior.
    ''' </summary>
    <Description(""), Category("Behavior"), Browsable(True), DefaultValue(True)>
    Public Property SelectedIndexFix() As Boolean
        Get
            Return _selectedIndexFix

        End Get
        Set(value As Boolean)
            _selectedIndexFix = value
            If Me.DesignMode AndAlso value Then
                tmrSelectedIndexChanged.Enabled = True
            Else
                tmrSelectedIndexChanged.Enabled = False
            End If
        End Set
    End Property
    Private _selectedIndexFix As Boolean

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If SelectedIndexFix Then
            ' An empty selection is held back once and handed to the timer. Any event with items
            ' selected clears the flag, so a later tick has nothing to re-raise and a deselect
            ' that is quickly followed by a new selection never reaches handlers.
            If SelectedItems.Count = 0 AndAlso Not HasSelectedIndexChanged Then
                tmrSelectedIndexChanged.Enabled = True
                HasSelectedIndexChanged = True
                Exit Sub
            Else
                HasSelectedIndexChanged = False
            End If
        End If

        MyBase.OnSelectedIndexChanged(e)
    End Sub

    Private Sub tmrSelectedIndexChanged_Tick(sender As Object, e As EventArgs) Handles tmrSelectedIndexChanged.Tick
        ' The timer is stopped first so each deferral produces a single tick.
        tmrSelectedIndexChanged.Enabled = False

        ' On the re-entry the selection is still empty but the flag is set, so
        ' OnSelectedIndexChanged takes its Else branch, clears the flag and raises the held-back
        ' event exactly once.
        If HasSelectedIndexChanged Then
            OnSelectedIndexChanged(e)
        End If

    End Sub
    Public Sub AutoSizeLastColumn()
        AutoSizeLastColumn(5)
    End Sub
    Public Sub AutoSizeLastColumn(negativePadding As Integer)
        ' With no columns there is nothing to size and nothing is done.
        If Me.Columns.Count > 0 Then

            ' -2 asks the control to stretch the last column to fill the remaining client width.
            ' The padding is then subtracted, so with the default of 5 a fill width of 300 becomes
            ' 295. Mono works out the fill width only while updates are not suspended.
            Me.Columns(Me.Columns.Count - 1).Width = -2
            Me.BeginUpdate()
            Me.Columns(Me.Columns.Count - 1).Width -= negativePadding
            Me.EndUpdate()
        End If
    End Sub


    ''' <summary>
    ''' Returns a ListViewGroup instance for the specified label and key. Creates a new instance and adds it to the ListView.Groups collection if one does not already exist. If the ListView already has a value in the ListView.Groups collection with the same key (or if no key is specified, the same label), then that instance is returned.
    ''' </summary>
    ''' <param name="groupLabel">Title of the ListViewGroup to seek or create</param>
    ''' <param name="groupKey">Optional: If specified, will search the ListView.Groups collection for a ListViewGroup with a specific Name</param>
    ''' <param name="labelAlignment">Determines the position of the label</param>
    ''' <returns>Returns an existing ListViewGroup with Label of groupLabel or Name of groupKey if found, or creates a new ListViewGroup using groupLabel and groupKey, adds it to the ListView.Groups collection and returns it</returns>
    Public Function GetOrCreateGroup(groupLabel As String, groupKey As String, labelAlignment As HorizontalAlignment) As ListViewGroup
        ' Empty strings count as missing here too, even though an ArgumentNullException is thrown.
        If (groupKey Is Nothing OrElse groupKey.Length = 0) AndAlso (groupLabel Is Nothing OrElse groupLabel.Length = 0) Then

            Throw New ArgumentNullException("groupKey", "groupKey and groupLabel cannot both be null (Nothing in Visual Basic).")
        End If

        ' With no key, the label becomes the Name used for matching and for the new group.
        If (groupKey Is Nothing OrElse groupKey.Length = 0) Then
            groupKey = groupLabel
        End If

        For Each existingGroup As ListViewGroup In Me.Groups
            ' Matching compares lower-cased names, so "Files" and "files" return the same group.
            ' labelAlignment is applied only to a newly created group, never to an existing one.
            ' A group made with a header alone has no Name and never matches.
            If existingGroup.Name IsNot Nothing AndAlso existingGroup.Name.ToLower() = groupKey.ToLower() Then
                ' found match, return it
                Return existingGroup
            End If
        Next

        ' Groups.Add returns the new group's index, which is used to return the instance just
        ' added.
        Return Me.Groups(Me.Groups.Add(New ListViewGroup(groupKey, groupLabel) With {.HeaderAlignment = labelAlignment}))
    End Function

    Public Function GetOrCreateGroup(groupLabel As String, labelAlignment As HorizontalAlignment) As ListViewGroup
        Return GetOrCreateGroup(groupLabel, Nothing, labelAlignment)
    End Function

    Public Function GetOrCreateGroup(groupLabel As String, groupKey As String) As ListViewGroup
        Return GetOrCreateGroup(groupLabel, groupKey, HorizontalAlignment.Left)
    End Function

    Public Function GetOrCreateGroup(groupLabel As String) As ListViewGroup
        Return GetOrCreateGroup(groupLabel, Nothing, HorizontalAlignment.Left)
    End Function

    Private lastMousePos As Point
    Private lastItemHovered As ListViewItem
    Private Sub ListView_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' A zero interval turns hover tracking off completely.
        If Me.ItemHoverInterval <> 0 AndAlso Not DesignMode Then
            lastMousePos = e.Location
            tmrItemHover.Interval = Me.ItemHoverInterval
            ' Disabling and then re-enabling restarts the countdown, so the tick fires only after
            ' the mouse has stayed still for a whole interval.
            tmrItemHover.Enabled = False
            tmrItemHover.Enabled = True
        End If
    End Sub


    Private Sub ListView_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If Not ProcessKeyPresses Then
            Exit Sub
        End If

        ' Keys are handled on KeyUp, so holding a key down acts only once.
        Select Case e.KeyCode
            Case Keys.F2
                ' Only the first selected item enters label editing.
                If Me.LabelEdit AndAlso SelectedItems.Count > 0 Then
                    SelectedItems(0).BeginEdit()
                End If

            Case Keys.F5
                ' F5 only repaints the control and does not reload its items.
                Me.Refresh()
        End Select
    End Sub


    Private Sub tmrItemHover_Tick(sender As Object, e As System.EventArgs) Handles tmrItemHover.Tick
        ' if same position, raise an ItemHover event for the item under the mouse
        tmrItemHover.Enabled = False
        ' The event is raised only if the cursor is still where the last MouseMove left it.
        If PointToClient(Control.MousePosition).Equals(lastMousePos) Then
            ' Over empty space GetItemAt returns Nothing, and ItemHover is still raised with a
            ' Nothing item.
            Dim item As ListViewItem = Me.GetItemAt(lastMousePos.X, lastMousePos.Y)

            RaiseEvent ItemHover(Me, New ItemHoverEventArgs(item))
        End If
    End Sub

    ''' <summary>
    ''' Reads the group's internal ID through reflection
    ''' </summary>
    ''' <param name="listviewGroup">The ListViewGroup which ID to query</param>
    ''' <returns>Returns a nullable integer representing the ID if succeeded, else returns Nothing</returns>
    Private Function GetGroupID(listviewGroup As ListViewGroup) As Integer?
        ' Nothing here means the ID property was not found or held no value. Callers then fall
        ' back to the group's index in the Groups collection.
        Dim groupId As Integer? = Nothing
        Dim listviewGroupType As Type = listviewGroup.[GetType]()
        If listviewGroupType IsNot Nothing Then
            ' ID is a non-public instance property of ListViewGroup, so it can only be reached
            ' through reflection.
            Dim idProperty As PropertyInfo = listviewGroupType.GetProperty("ID", BindingFlags.NonPublic Or BindingFlags.Instance)
            If idProperty IsNot Nothing Then
                Dim value As Object
                value = idProperty.GetValue(listviewGroup, Nothing)
                If value IsNot Nothing Then
                    groupId = CType(value, Integer?)
                End If
            End If
        End If
        Return groupId
    End Function

    Public Sub SetGroupState(listviewGroup As ListViewGroup, state As ListViewGroupState)
        If Not IsWindowsVistaOrAbove() Then
            Exit Sub
        End If

        ' A group that is not yet attached to a ListView has no handle to address, so the call is
        ' a no-op.
        If listviewGroup Is Nothing OrElse listviewGroup.ListView Is Nothing Then
            Return
        End If
        ' Invoke blocks the calling thread until the UI thread has applied the state. The message
        ' must be sent from the thread that owns the handle.
        If listviewGroup.ListView.InvokeRequired Then
            Dim d As New SetGroupStateCallBack(AddressOf SetGroupState)
            listviewGroup.ListView.Invoke(d, New Object() {listviewGroup, state})
            Return
        End If
        Dim groupId As Integer? = GetGroupID(listviewGroup)
        Dim listIndex As Integer = listviewGroup.ListView.Groups.IndexOf(listviewGroup)
        Dim lvg As New LVGROUP()

        ' cbSize must be set before sending, and mask limits the control to reading the state
        ' fields only. stateMask names every state bit, so the group takes exactly state and
        ' Normal clears them all.
        lvg.cbSize = Marshal.SizeOf(lvg)
        lvg.state = state
        lvg.stateMask = &HFF
        lvg.mask = ListViewGroupMask.State
        ' The control addresses groups by the ID that wParam carries. When reflection yields no
        ' ID, the position in Groups is sent instead.
        If groupId.HasValue Then
            ' if we got the group's ID, use it
            lvg.iGroupId = groupId.Value
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(groupId.Value, IntPtr), lvg)
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(groupId.Value, IntPtr), lvg)
        Else
            ' otherwise, pass the index
            lvg.iGroupId = listIndex
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(listIndex, IntPtr), lvg)
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(listIndex, IntPtr), lvg)
        End If

        listviewGroup.ListView.Refresh()
    End Sub
    ''' <summary>
    ''' Sets the state of the specified group within a list-view control.
    ''' </summary>
    ''' <param name="state">The group state. This value can be a combination of the following values: LVGS_COLLAPSED, LVGS_HIDDEN, LVGS_NOHEADER, LVGS_COLLAPSIBLE, LVGS_FOCUSED, LVGS_SELECTED.</param>
    Public Sub SetGroupState(state As ListViewGroupState)
        If Not IsWindowsVistaOrAbove() Then
            Exit Sub
        End If

        ' Applies the same state to every group. Collapsing all groups, for example, needs
        ' Collapsible and Collapsed combined.
        For Each gp As ListViewGroup In Me.Groups
            SetGroupState(gp, state)
        Next
    End Sub

    Private Delegate Sub SetGroupStateCallBack(group As ListViewGroup, state As ListViewGroupState)

    ''' <summary>
    ''' These values are bit flags, one per LVGROUP field the control should read.
    ''' </summary>
    Public Enum ListViewGroupMask
        None = 0
        Header = 1
        Footer = 2
        State = 4
        Align = 8
        GroupId = 16
        SubTitle = 256
        Task = 512
        DescriptionTop = 1024
        DescriptionBottom = 2048
        TitleImage = 4096
        ExtendedImage = 8192
        Items = 16384
        Subset = 32768
        SubsetItems = 65536
    End Enum

    ''' <summary>
    ''' A state can be a combination of these flags.
    ''' </summary>
    <Flags()>
    Public Enum ListViewGroupState
        Normal = 0
        Collapsed = 1
        Hidden = 2
        NoHeader = 4
        Collapsible = 8
        Focused = 16
        Selected = 32
        SubSeted = 64
        SubSetLinkFocused = 128
    End Enum

    ''' <summary>
    ''' These values are the footer alignment bits; the matching header bits are 1, 2 and 4.
    ''' </summary>
    Public Enum HeaderFooterAlign As UInteger
        Left = 8
        Center = 16
        Right = 32
    End Enum

    ''' <summary>
    ''' The fields must stay in this order and with these types, because the structure is passed by
    ''' reference as the native LVGROUP layout, and cbSize tells the control which layout it was
    ''' given.
    ''' </summary>
    Friend Structure LVGROUP
        Friend cbSize As Int32
        Friend mask As ListViewGroupMask
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszHeader As [String]
        Friend cchHeader As Int32
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszFooter As [String]
        Friend cchFooter As Int32
        Friend iGroupId As Int32
        Friend stateMask As Int32
        Friend state As ListViewGroupState
        Friend uAlign As UInt32
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszSubtitle As [String]
        Friend cchSubtitle As UInt32
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszTask As [String]
        Friend cchTask As UInt32
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszDescriptionTop As [String]
        Friend cchDescriptionTop As UInt32
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszDescriptionBottom As [String]
        Friend cchDescriptionBottom As UInt32
        Friend iTitleImage As Int32
        Friend iExtendedImage As Int32
        Friend iFirstItem As Int32
        Friend cItems As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> _
        Friend pszSubsetTitle As [String]
        Friend cchSubsetTitle As UInt32
    End Structure


    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Int32, wParam As IntPtr, ByRef lParam As LVGROUP) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Int32, wParam As Int32, ByRef lParam As Int32) As Integer
    End Function

    Private Const LVM_FIRST As Integer = &H1000
    ''' <summary>
    ''' &amp;H1000 + 147, the message that updates the fields of a group selected by mask.
    ''' </summary>
    Private Const LVM_SETGROUPINFO As Integer = LVM_FIRST + 147
    ''' <summary>
    ''' &amp;H1000 + 53, the message that sets icon-view item spacing.
    ''' </summary>
    Private Const LVM_SETICONSPACING As Integer = LVM_FIRST + 53


    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", ExactSpelling:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function SetWindowTheme(hWnd As IntPtr, pszSubAppName As String, pszSubIdList As Int32) As Int32
    End Function

#Region "Unused"

    Private Delegate Sub SetGroupHeaderOrFooterCallBack(listviewGroup As ListViewGroup, mask As ListViewGroupMask, text As String, align As HeaderFooterAlign)

    Private Delegate Sub SetGroupStringCallBack(group As ListViewGroup, mask As ListViewGroupMask, value As String)


    Public Sub SetGroupTitleImage(group As ListViewGroup, imageIndex As Integer)
        ' sets only titleImage and zeros out the rest

        SetGroupItem(group, ListViewGroupMask.TitleImage, imageIndex.ToString)

    End Sub

    Public Sub SetGroupExtendedImage(group As ListViewGroup, imageIndex As Integer)
        ' sets only extended Image and zeros out the rest

        SetGroupItem(group, ListViewGroupMask.ExtendedImage, imageIndex.ToString)
    End Sub

    Public Sub SetGroupTask(group As ListViewGroup, text As String)
        ' sets only tasktext text and zeros out the rest

        SetGroupItem(group, ListViewGroupMask.Task, text)
    End Sub

    Public Sub SetGroupSubtitle(group As ListViewGroup, text As [String])
        SetGroupItem(group, ListViewGroupMask.SubTitle, text)
    End Sub


    ''' <summary>
    ''' Sets the footer text of the group
    ''' </summary>
    ''' <param name="group">the ListViewGroup to modify</param>
    ''' <param name="text">Text footer</param>
    ''' <param name="align">See: HeaderFooterAlign</param>
    Public Sub SetGroupFooter(group As ListViewGroup, text As [String], align As HeaderFooterAlign)
        SetGroupHeaderOrFooter(group, ListViewGroupMask.Footer, text, align)
    End Sub

    ''' <summary>
    ''' Sets the spacing between items in the LISTVIEW
    ''' </summary>
    ''' <param name="width">The horizontal (x) spacing between items in an icon view. This spacing is slightly over the space you want between icons.</param>
    ''' <param name="height">The vertical (y) spacing between items in an icon view. This spacing is slightly over the space you want between icons.</param>
    Public Sub SetIconSpacing(width As Integer, height As Integer)
        ' Height goes in the high word and width in the low 16 bits. For example, width 80 and
        ' height 60 become &H3C0050. The mask stops a negative width from spilling into the high
        ' word, so -1 becomes &HFFFF.
        SendMessage(Me.Handle, CUInt(LVM_SETICONSPACING), IntPtr.Zero, New IntPtr((height << 16) Or (width And &HFFFF)))
    End Sub

    ''' <summary>
    ''' Sets a group's str value to text.
    ''' </summary>
    ''' <param name="listviewGroup">The ListViewGroup of interest</param>
    ''' <param name="mask">Expressed as LVCSLISTVIEWGROUPDATAMASK</param>
    ''' <param name="text">The value to assign</param>
    ''' <remarks>Does not respect ListViewGroup.Name, rather the ordinal position in the hosting ListView is tested</remarks>
    Private Sub SetGroupItem(listviewGroup As ListViewGroup, mask As ListViewGroupMask, text As String)
        If Not IsWindowsVistaOrAbove() Then
            Exit Sub
        End If

        If listviewGroup Is Nothing OrElse listviewGroup.ListView Is Nothing Then
            Return
        End If
        If listviewGroup.ListView.InvokeRequired Then
            listviewGroup.ListView.Invoke(New SetGroupStringCallBack(AddressOf SetGroupItem), New Object() {listviewGroup, mask, text})
            Return
        End If
        ' Only the field selected by mask is filled in. Every other field keeps its zero or
        ' Nothing value, and the control ignores it because mask does not name it.
        Dim groupId As Integer? = GetGroupID(listviewGroup)
        Dim listIndex As Integer = listviewGroup.ListView.Groups.IndexOf(listviewGroup)
        Dim lvg As New LVGROUP()
        lvg.cbSize = Marshal.SizeOf(lvg)
        lvg.mask = mask
        Select Case mask
            Case ListViewGroupMask.Footer
                lvg.pszFooter = text
            Case ListViewGroupMask.Task
                lvg.pszTask = text
            Case ListViewGroupMask.SubTitle
                lvg.pszSubtitle = text
            Case ListViewGroupMask.Header
                lvg.pszHeader = text
            Case ListViewGroupMask.TitleImage
                ' The image indexes arrive as text from the Integer-based public callers and are
                ' converted back here.
                lvg.iTitleImage = CInt(text)
            Case ListViewGroupMask.ExtendedImage
                lvg.iExtendedImage = CInt(text)
        End Select

        If groupId.HasValue Then
            ' if we got the group's ID, use it
            lvg.iGroupId = groupId.Value
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(groupId.Value, IntPtr), lvg)
        Else
            ' otherwise, pass the index
            lvg.iGroupId = listIndex
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(listIndex, IntPtr), lvg)
        End If

        listviewGroup.ListView.Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Sets a group's header or footer to text per mask.
    ''' </summary>
    ''' <param name="listviewGroup">The ListViewGroup of interest</param>
    ''' <param name="mask">Expressed as LVCSLISTVIEWGROUPDATAMASK</param>
    ''' <param name="text">The header or footer text</param>
    ''' <param name="align">Align the text per LVCSLISTVIEWGROUPHEADERFOOTERALIGN</param>
    ''' <remarks>Does not respect ListViewGroup.Name, rather the ordinal position in the hosting ListView is tested</remarks>
    Private Sub SetGroupHeaderOrFooter(listviewGroup As ListViewGroup, mask As ListViewGroupMask, text As String, align As HeaderFooterAlign)
        If Not IsWindowsVistaOrAbove() Then

            Exit Sub
        End If

        If listviewGroup Is Nothing OrElse listviewGroup.ListView Is Nothing Then
            Return
        End If
        If listviewGroup.ListView.InvokeRequired Then
            listviewGroup.ListView.Invoke(New SetGroupHeaderOrFooterCallBack(AddressOf SetGroupHeaderOrFooter), New Object() {listviewGroup, mask, text, align})
            Return
        End If
        Dim groupId As Integer? = GetGroupID(listviewGroup)
        Dim listIndex As Integer = listviewGroup.ListView.Groups.IndexOf(listviewGroup)


        Dim lvg As New LVGROUP()
        lvg.cbSize = Marshal.SizeOf(lvg)
        ' Align is added to the mask so that the control reads uAlign as well as the text.
        lvg.mask = mask Or ListViewGroupMask.Align
        lvg.uAlign = CUInt(align)
        Select Case mask
            Case ListViewGroupMask.Footer
                lvg.pszFooter = text
            Case ListViewGroupMask.Header
                lvg.pszHeader = text
        End Select

        If groupId.HasValue Then
            ' if we got the group's ID, use it
            lvg.iGroupId = groupId.Value
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(groupId.Value, IntPtr), lvg)
        Else
            ' otherwise, pass the index
            lvg.iGroupId = listIndex
            SendMessage(listviewGroup.ListView.Handle, LVM_SETGROUPINFO, CType(listIndex, IntPtr), lvg)
        End If

        listviewGroup.ListView.Refresh()
    End Sub


    Private _isWindowsVistaOrAbove As Boolean?
    ''' <summary>
    ''' The check runs once and is cached. Major version 6 and above covers Vista and every later
    ''' release, which all report at least 6.
    ''' </summary>
    Private Function IsWindowsVistaOrAbove() As Boolean
        If Not _isWindowsVistaOrAbove.HasValue Then
            _isWindowsVistaOrAbove = Environment.OSVersion.Version.Major >= 6
        End If

        Return _isWindowsVistaOrAbove.Value
    End Function


    ''' <summary>
    ''' Determines the color of alternating lines in the listview. Defaults to Empty (in which case the current BackColor is used instead)
    ''' </summary>
    <CategoryAttribute("Appearance"), Browsable(True), DefaultValueAttribute(GetType(Color), "Empty"), Description("")> _
    Public Property AlternateLineColor() As Color
        Get
            Return _alternateLineColor
        End Get
        Set(value As Color)
            _alternateLineColor = value
            ' The counter starts at 1, so the 2nd, 4th and following even-numbered rows get the
            ' colour while the odd rows keep theirs.
            Dim counter As Integer = 1
            For Each lvi As ListViewItem In Items
                ' Setting Empty leaves every item's current BackColor unchanged, including rows
                ' that were coloured earlier.
                If Not _alternateLineColor.Equals(Drawing.Color.Empty) Then
                    lvi.BackColor = If(counter Mod 2 = 0, _alternateLineColor, lvi.BackColor)
                    counter += 1
                Else
                    lvi.BackColor = lvi.BackColor
                End If
            Next
        End Set
    End Property
    Private _alternateLineColor As Color

    ''' <summary>
    ''' Determines the interval to delay firing the ItemHover event
    ''' </summary>
    Private _itemHoverInterval As Integer
    ''' <summary>
    ''' Handles item reordering through drag-drop on the Listview. If true, allows dropping items over the control by setting AllowDrop = True.
    ''' </summary>
    <Description(""), Category("Behavior"), Browsable(True), DefaultValue(False)>
    Public Property DragDropItemReordering() As Boolean
        Get
            Return _dragDropItemReordering
        End Get
        Set(value As Boolean)
            _dragDropItemReordering = value
            ' Turning this off leaves AllowDrop as it is.
            If _dragDropItemReordering Then
                AllowDrop = True
            End If
        End Set
    End Property
    Private _dragDropItemReordering As Boolean

    Private Sub ListView_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles Me.ItemDrag
        If _dragDropItemReordering Then
            DoDragDrop(e.Item, DragDropEffects.Move)
        End If
    End Sub

    Private Sub ListView_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragEnter, Me.DragOver
        If _dragDropItemReordering AndAlso e.Data.GetDataPresent(GetType(ListViewItem)) Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    ''' <summary>
    ''' The dragged item takes the place of the item it is dropped on, which moves one row towards
    ''' where the dragged item came from.
    ''' </summary>
    Private Sub ListView_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        If Not _dragDropItemReordering OrElse Not e.Data.GetDataPresent(GetType(ListViewItem)) Then
            Exit Sub
        End If

        Dim item As ListViewItem = DirectCast(e.Data.GetData(GetType(ListViewItem)), ListViewItem)
        Dim dropPoint As Point = PointToClient(New Point(e.X, e.Y))
        Dim target As ListViewItem = GetItemAt(dropPoint.X, dropPoint.Y)
        If target Is Nothing OrElse target Is item OrElse item.ListView IsNot Me Then
            Exit Sub
        End If

        Dim index As Integer = target.Index
        Items.Remove(item)
        Items.Insert(index, item)
    End Sub


End Class
End Namespace
