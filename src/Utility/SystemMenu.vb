Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Utility
Friend Class Form
    ''' <summary>
    ''' Mirrors the items of a ContextMenuStrip into a window's native system menu. Each native
    ''' entry uses its ToolStripItem's GetHashCode value as the command ID, and WndProc maps
    ''' WM_SYSCOMMAND messages back to items by that same value. Hash codes must therefore stay
    ''' unchanged while attached. This class does not hook the window itself, so the host form has
    ''' to pass its messages to WndProc for any click to be seen.
    ''' </summary>
    Friend Class SystemMenu

#Region "Event Handlers and Event Arguments"
        Friend Delegate Sub MenuItemClickEventHandler(Sender As Object, e As ToolStripItemClickedEventArgs)
        Friend Event MenuItemClick As MenuItemClickEventHandler
        ''' <summary>
        ''' Shares its name with the Windows Forms class. Inside SystemMenu the unqualified name
        ''' refers to this nested type, which carries only the clicked item.
        ''' </summary>
        Friend Class ToolStripItemClickedEventArgs : Inherits EventArgs
            Private _toolStripItem As ToolStripItem

            Public ReadOnly Property ToolStripItem As ToolStripItem
                Get
                    Return _toolStripItem
                End Get
            End Property

            Public Sub New(ByVal toolStripItem As ToolStripItem)
                _toolStripItem = toolStripItem
            End Sub
        End Class
#End Region

        ' Constant value for WM_SYSCOMMAND
        Private Const WM_SYSCOMMAND As Integer = &H112

        ' Private fields
        Private _isAttached As Boolean
        ''' <summary>
        ''' Fully qualified because the enclosing class is itself named Form, which would shadow the
        ''' Windows Forms type.
        ''' </summary>
        Private _form As System.Windows.Forms.Form
        Private _contextMenuStrip As ContextMenuStrip
        ''' <summary>
        ''' Set by GetSystemMenu when attaching. Every later insert, check, enable and remove call
        ''' targets this handle.
        ''' </summary>
        Private _systemMenuHandle As IntPtr
        ''' <summary>
        ''' The submenu handle of each item inserted as a popup, which is that entry's command ID.
        ''' </summary>
        Private _popupMenus As New Dictionary(Of ToolStripItem, IntPtr)

        ' Properties
        Friend ReadOnly Property IsAttached As Boolean
            Get
                Return _isAttached
            End Get
        End Property

        Friend ReadOnly Property Form As System.Windows.Forms.Form
            Get
                Return _form
            End Get
        End Property

        Friend ReadOnly Property ContextMenuStrip As ContextMenuStrip
            Get
                Return _contextMenuStrip
            End Get
        End Property

        Friend ReadOnly Property SystemMenuHandle As IntPtr
            Get
                Return _systemMenuHandle
            End Get
        End Property

        ' Constructor(s)
        Public Sub New(ByVal form As System.Windows.Forms.Form, ByVal contextMenuStrip As ContextMenuStrip, ByVal attach As Boolean)
            ' With a supplied strip, no default items are added and only the strip's own items are
            ' inserted. Its items should not change between Attach and Detach, because removal
            ' walks the same collection to find the native entries.
            Me._form = form
            Me._contextMenuStrip = contextMenuStrip

            If attach Then
                Me.Attach()
            End If
        End Sub
        Public Sub New(ByVal form As System.Windows.Forms.Form, ByVal contextMenuStrip As ContextMenuStrip)
            Me.New(form, contextMenuStrip, True)
        End Sub
        Public Sub New(ByVal form As System.Windows.Forms.Form, ByVal attach As Boolean)
            ' _form must be set before PopulateWithDefaultItems, because the transparency items
            ' read its Opacity to choose their initial check marks.
            Me._form = form

            ' Populate our ContextMenuStrip with some useful default options
            PopulateWithDefaultItems()

            If attach Then
                Me.Attach()
            End If
        End Sub
        Public Sub New(ByVal form As System.Windows.Forms.Form)
            Me.New(form, True)
        End Sub

        ' Subroutines & functions
        Friend Sub Attach()
            ' Attach and Detach do nothing when already in the requested state, so repeated calls
            ' never insert duplicate native entries.
            If Not IsAttached Then
                AddMenuStrip()
            End If
        End Sub
        Friend Sub Detach()
            If IsAttached Then
                RemoveMenuStrip()
            End If
        End Sub
        ''' <summary>
        ''' Any WM_SYSCOMMAND whose WParam equals an item's hash code is treated as a click on that
        ''' item. Other system commands run through the loop without effect, and the message is
        ''' never modified. Only top-level items and one level of dropdown items are searched, the
        ''' same depth AddMenuStrip inserts.
        ''' </summary>
        Friend Sub WndProc(ByRef m As Message)
            ' We just received a WM_SYSCOMMAND, probably clicked our custom menu item
            If m.Msg = WM_SYSCOMMAND Then
                For Each item As ToolStripItem In _contextMenuStrip.Items
                    ' The first match ends the search. If two items shared a hash code, only the
                    ' earlier one would ever receive clicks.
                    If item.GetHashCode() = m.WParam.ToInt32() Then
                        If item Is itemAlwaysOnTop Then
                            ' Toggles TopMost state of the form
                            ItemAlwaysOnTopClick(item, Nothing)
                            Return ' We are handling the event according to
                                   ' defaultItems

                        Else
                            ' Tell the user something happened
                            RaiseEvent MenuItemClick(Me, New ToolStripItemClickedEventArgs(item))
                            Return ' We already found it; no need to look further
                        End If
                    ElseIf TypeOf (item) Is ToolStripMenuItem Then
                        If CType(item, ToolStripMenuItem).HasDropDownItems Then
                            For Each subItem As ToolStripItem In CType(item, ToolStripMenuItem).DropDownItems
                                If subItem.GetHashCode() = m.WParam.ToInt32() Then
                                    If subItem Is itemPriority_High Then
                                        ' Changes thread priority
                                        ItemPriorityClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemPriority_AboveNormal Then
                                        ' Changes thread priority
                                        ItemPriorityClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemPriority_Normal Then
                                        ' Changes thread priority
                                        ItemPriorityClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemPriority_BelowNormal Then
                                        ' Changes thread priority
                                        ItemPriorityClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemPriority_Low Then
                                        ' Changes thread priority
                                        ItemPriorityClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemTransparency_100 Then
                                        ' Changes the opacity of the form
                                        ItemTransparencyClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemTransparency_75 Then
                                        ' Changes the opacity of the form
                                        ItemTransparencyClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemTransparency_50 Then
                                        ' Changes the opacity of the form
                                        ItemTransparencyClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    ElseIf subItem Is itemTransparency_25 Then
                                        ' Changes the opacity of the form
                                        ItemTransparencyClick(subItem, Nothing)
                                        Return ' We are handling the event according to
                                               ' defaultItems

                                    Else
                                        ' Tell the user something happened
                                        RaiseEvent MenuItemClick(Me, New ToolStripItemClickedEventArgs(subItem))
                                        Return ' We already found it; no need to look further
                                    End If
                                End If
                            Next
                        End If

                    End If
                Next

            End If
        End Sub


#Region "defaultItems"
        Friend Sub PopulateWithDefaultItems()
            ' If there's no ContextMenuStrip to populate, add one
            If Me._contextMenuStrip Is Nothing Then
                ' The constructors that take only a form always arrive here, so their default
                ' items live in a strip created by this instance.
                Me._contextMenuStrip = New ContextMenuStrip
            Else
                ' If we ARE populating an existing ContextMenuStrip, then
                '   A) detach it from existing SystemMenu sessions and
                '   B) remove all existing ToolStripItems, leaving only
                '      the parts we add.
                Detach()
                Me._contextMenuStrip.Items.Clear()
            End If

            ' Add a separator
            If itemSeparator Is Nothing Then
                itemSeparator = New ToolStripSeparator
            End If

            ' Add a dropdown list to select thread priority
            If itemPriority Is Nothing Then
                itemPriority = New ToolStripMenuItem("Priority")
                ' Checks the level matching the priority of the thread calling this method at that
                ' moment. The click handler later changes the priority of whichever thread runs
                ' WndProc.
                itemPriority_High = New ToolStripMenuItem("Highest") With {.Checked = (Threading.Thread.CurrentThread.Priority = ThreadPriority.Highest)}
                itemPriority_AboveNormal = New ToolStripMenuItem("Above Normal") With {.Checked = (Threading.Thread.CurrentThread.Priority = ThreadPriority.AboveNormal)}
                itemPriority_Normal = New ToolStripMenuItem("Normal") With {.Checked = (Threading.Thread.CurrentThread.Priority = ThreadPriority.Normal)}
                itemPriority_BelowNormal = New ToolStripMenuItem("Below Normal") With {.Checked = (Threading.Thread.CurrentThread.Priority = ThreadPriority.BelowNormal)}
                itemPriority_Low = New ToolStripMenuItem("Lowest") With {.Checked = (Threading.Thread.CurrentThread.Priority = ThreadPriority.Lowest)}
            End If

            ' Add a dropdown list to change form opacity
            If itemTransparency Is Nothing Then
                itemTransparency = New ToolStripMenuItem("Transparency")
                ' Opacity is compared exactly, so any value other than 1, 0.75, 0.5 or 0.25 leaves
                ' all four items unchecked.
                itemTransparency_100 = New ToolStripMenuItem("100% (normal)") With {.Checked = (Me._form.Opacity = 1)}
                itemTransparency_75 = New ToolStripMenuItem("75%") With {.Checked = (Me._form.Opacity = 0.75)}
                itemTransparency_50 = New ToolStripMenuItem("50%") With {.Checked = (Me._form.Opacity = 0.5)}
                itemTransparency_25 = New ToolStripMenuItem("25%") With {.Checked = (Me._form.Opacity = 0.25)}
            End If

            ' Add an item to toggle the form's TopMost value
            If itemAlwaysOnTop Is Nothing Then
                ' Starts unchecked regardless of the form's current TopMost value.
                itemAlwaysOnTop = New ToolStripMenuItem("Always On Top")
            End If

            ' Populate submenus in 'Thread Priority'
            With itemPriority.DropDownItems
            .AddRange({itemPriority_High, itemPriority_AboveNormal, itemPriority_Normal, itemPriority_BelowNormal, itemPriority_Low})
            End With

            ' Populate submenus in 'Transparency'
            With itemTransparency.DropDownItems
                .AddRange({itemTransparency_100, itemTransparency_75, itemTransparency_50, itemTransparency_25})
            End With

            ' Populate custom ToolStripItems
            With _contextMenuStrip
                .Items.Add(itemSeparator)                      ' Add a line
                .Items.Add(itemPriority)                       ' Add "Thread Priority" submenu
                .Items.Add(itemTransparency)                   ' Add "Transparency" submenu
                .Items.Add(itemAlwaysOnTop)                    ' Add "Always On Top" element
            End With

            defaultItems = True
        End Sub
        Private defaultItems As Boolean
        Private itemSeparator            As ToolStripSeparator
        Private itemPriority             As ToolStripMenuItem
        Private itemPriority_High        As ToolStripMenuItem
        Private itemPriority_AboveNormal As ToolStripMenuItem
        Private itemPriority_Normal      As ToolStripMenuItem
        Private itemPriority_BelowNormal As ToolStripMenuItem
        Private itemPriority_Low         As ToolStripMenuItem
        Private itemTransparency_100     As ToolStripMenuItem
        Private itemTransparency_75      As ToolStripMenuItem
        Private itemTransparency_50      As ToolStripMenuItem
        Private itemTransparency_25      As ToolStripMenuItem
        Private itemTransparency         As ToolStripMenuItem
        Private itemAlwaysOnTop          As ToolStripMenuItem
#End Region

#Region "Private subroutines"
        Private Sub AddMenuStrip()
            ' Get the system menu
            _systemMenuHandle = SystemMenu.UnsafeNativeMethods.GetSystemMenu(_form.Handle, False)

            ' We need to know the position to insert the first element
            ' at, hold that information here
            Dim currentIndex As Integer = &H5

            ' Insert contextMenuStrip items into the system menu
            For Each item As ToolStripItem In _contextMenuStrip.Items
                If TypeOf (item) Is ToolStripSeparator Then
                    ' Insert a separator
                    SystemMenu.UnsafeNativeMethods.InsertMenu(_systemMenuHandle,
                                           currentIndex,
                                           MFStyle.MF_SEPARATOR Or MFStyle.MF_BYPOSITION,
                                           item.GetHashCode(),
                                           String.Empty)
                    ' Keep track of how many items are in the window
                    currentIndex += 1

                ElseIf TypeOf (item) Is ToolStripMenuItem Then
                    ' Insert menu item as well as any children
                    With DirectCast(item, ToolStripMenuItem)
                        ' Items without dropdowns become plain commands. Items with dropdowns
                        ' become popups holding one level of children, and deeper nesting is not
                        ' copied.
                        If Not .HasDropDownItems Then
                            ' Insert single item
                            SystemMenu.UnsafeNativeMethods.InsertMenu(_systemMenuHandle,
                                                       currentIndex,
                                                       MFStyle.MF_BYPOSITION,
                                                       item.GetHashCode(),
                                                       .Text)
                        Else
                            ' Create child menu
                            Dim popupMenu As IntPtr = SystemMenu.UnsafeNativeMethods.CreatePopupMenu()
                            _popupMenus(item) = popupMenu
                            ' Starts at 0 and advances for every dropdown entry, including skipped
                            ' non-menu items, so positions follow the dropdown's own indexes.
                            Dim subItemIndex As Integer
                            For Each subItem As ToolStripItem In .DropDownItems
                                If TypeOf (subItem) Is ToolStripMenuItem Then
                                    With DirectCast(subItem, ToolStripMenuItem)
                                        ' Insert subitem in submenu 'popupMenu'
                                        SystemMenu.UnsafeNativeMethods.InsertMenu(popupMenu,
                                                               subItemIndex,
                                                               MFStyle.MF_BYPOSITION,
                                                               subItem.GetHashCode,
                                                               .Text)
                                        ' If the item has an image, insert it
                                        If .Image IsNot Nothing Then
                                            ' The image must be a Bitmap or the cast throws.
                                            ' GetHbitmap creates a new GDI bitmap on each call,
                                            ' and that handle must stay valid while the item is in
                                            ' the menu.
                                            SystemMenu.UnsafeNativeMethods.SetMenuItemBitmaps(popupMenu,
                                                                           .GetHashCode(),
                                                                           MFStyle.MF_BYCOMMAND,
                                                                           DirectCast(.Image, Bitmap).GetHbitmap(),
                                                                           IntPtr.Zero)
                                        End If
                                        ' If this menu item is supposed to be checked
                                        ' mark it checked.
                                        If .Checked Then
                                            ' The child is found by command ID, so its hash code
                                            ' identifies it within the popup.
                                            SystemMenu.UnsafeNativeMethods.CheckMenuItem(popupMenu, .GetHashCode, MFStyle.MF_CHECKED)
                                        End If
                                        ' If checked status changes after being
                                        ' inserted change the menu in _systemMenuHandle
                                        ' accordingly (via MenuItemCheckChanged event
                                        AddHandler .CheckedChanged, AddressOf MenuItemCheckChanged
                                        ' If enabled status changes after being inserted,
                                        ' change the menu in _systemMenuHandle
                                        ' accordingly (via MenuItemEnabledChanged event
                                        AddHandler .EnabledChanged, AddressOf MenuItemEnabledChanged
                                    End With
                                End If
                                ' Increase the index.
                                subItemIndex += 1
                            Next

                            ' The popup is inserted only after its children are filled, at the
                            ' position a plain item would take. MF_POPUP makes the ID argument
                            ' carry the submenu handle.
                            SystemMenu.UnsafeNativeMethods.InsertMenu(_systemMenuHandle,
                                                   currentIndex,
                                                   MFStyle.MF_BYPOSITION Or MFStyle.MF_POPUP,
                                                   popupMenu,
                                                   .Text)
                        End If

                        ' If the menu item has an image, insert it
                        If item.Image IsNot Nothing Then
                            SystemMenu.UnsafeNativeMethods.SetMenuItemBitmaps(_systemMenuHandle,
                                                               item.GetHashCode,
                                                               MFStyle.MF_BYCOMMAND,
                                                               DirectCast(item.Image, Bitmap).GetHbitmap(),
                                                               IntPtr.Zero)
                        End If

                        ' If this menu item is supposed to be checked
                        ' mark it checked.
                        If .Checked Then
                            SystemMenu.UnsafeNativeMethods.CheckMenuItem(_systemMenuHandle, item.GetHashCode, MFStyle.MF_CHECKED)
                        End If
                        ' If checked status changes after being inserted
                        ' change the menu in _systemMenuHandle accordingly
                        ' (via MenuItemCheckChanged event
                        AddHandler .CheckedChanged, AddressOf MenuItemCheckChanged

                        ' If enabled status changes after being inserted,
                        ' change the menu in _systemMenuHandle accordingly
                        ' (via MenuItemEnabledChanged event
                        AddHandler .EnabledChanged, AddressOf MenuItemEnabledChanged

                        ' Keep track of how many items are in the window
                        currentIndex += 1
                    End With
                End If
            Next

            Me._isAttached = True
        End Sub

        Private Sub RemoveMenuStrip()
            ' Walks the strip as it is now and removes each top-level entry by its hash code, or a
            ' popup by its submenu handle. An item added after Attach has no native entry, so its
            ' removal finds nothing.
            For Each item As ToolStripItem In _contextMenuStrip.Items
                ' Remove STIs which are a separator
                If TypeOf (item) Is ToolStripSeparator Then
                    ' Separators were inserted with their hash code as command ID, which is what
                    ' lets them be removed by command here.
                    SystemMenu.UnsafeNativeMethods.RemoveMenu(_systemMenuHandle,
                                           item.GetHashCode,
                                           MFStyle.MF_BYCOMMAND)

                    ' Remove STMIs
                ElseIf TypeOf (item) Is ToolStripMenuItem Then
                    ' Detach event handlers
                    RemoveHandler DirectCast(item, ToolStripMenuItem).CheckedChanged, AddressOf MenuItemCheckChanged
                    RemoveHandler DirectCast(item, ToolStripMenuItem).EnabledChanged, AddressOf MenuItemEnabledChanged
                    For Each subItem As ToolStripItem In DirectCast(item, ToolStripMenuItem).DropDownItems
                        If TypeOf (subItem) Is ToolStripMenuItem Then
                            RemoveHandler DirectCast(subItem, ToolStripMenuItem).CheckedChanged, AddressOf MenuItemCheckChanged
                            RemoveHandler DirectCast(subItem, ToolStripMenuItem).EnabledChanged, AddressOf MenuItemEnabledChanged
                        End If
                    Next


                    SystemMenu.UnsafeNativeMethods.RemoveMenu(_systemMenuHandle,
                                           If(_popupMenus.ContainsKey(item), _popupMenus(item).ToInt32(), item.GetHashCode),
                                           MFStyle.MF_BYCOMMAND)
                End If
            Next
            _popupMenus.Clear()

            Me._isAttached = False
        End Sub
        ' If checked status changes after being inserted
        ' change the menu in _systemMenuHandle accordingly
        ' (via MenuItemCheckChanged event
        Private Sub MenuItemCheckChanged(sender As Object, e As EventArgs)
            If Not TypeOf (sender) Is ToolStripMenuItem Then Return
            With DirectCast(sender, ToolStripMenuItem)
                ' The item is found by command ID in the system menu, and MF_UNCHECKED clears the
                ' mark when Checked turns False.
                SystemMenu.UnsafeNativeMethods.CheckMenuItem(_systemMenuHandle, sender.GetHashCode, If(.Checked, MFStyle.MF_CHECKED, MFStyle.MF_UNCHECKED))
            End With
        End Sub
        ' If enabled status changes after being inserted, change
        ' the menu in _systemMenuHandle accordingly (via
        ' MenuItemEnabledChanged event
        Private Sub MenuItemEnabledChanged(sender As Object, e As EventArgs)
            If Not TypeOf (sender) Is ToolStripMenuItem Then Return
            ' Enabled maps to MF_ENABLED and disabled maps to MF_GRAYED.
            If sender Is itemAlwaysOnTop Then
                ' Toggles Enabled state of AlwaysOnTop in Form
                SystemMenu.UnsafeNativeMethods.EnableMenuItem(_systemMenuHandle, itemAlwaysOnTop.GetHashCode, If(itemAlwaysOnTop.Enabled, MFStyle.MF_ENABLED, MFStyle.MF_GRAYED))
            Else
                With DirectCast(sender, ToolStripMenuItem)
                    SystemMenu.UnsafeNativeMethods.EnableMenuItem(_systemMenuHandle, sender.GetHashCode, If(.Enabled, MFStyle.MF_ENABLED, MFStyle.MF_GRAYED))
                End With
            End If
        End Sub
#End Region

#Region "'defaultItems' event handlers"
        Private Sub ItemAlwaysOnTopClick(sender As Object, e As EventArgs)
            ' TopMost follows the check mark, not the other way round. If the form was already
            ' topmost, the first click still sets TopMost to True.
            itemAlwaysOnTop.Checked = Not (itemAlwaysOnTop.Checked)
            Me._form.TopMost = itemAlwaysOnTop.Checked
        End Sub

        ''' <summary>
        ''' Behaves like a radio group. Clicking the level already checked returns at once.
        ''' Otherwise the clicked item is checked and the other four are cleared, so exactly one
        ''' stays checked. Each Checked change raises CheckedChanged, which updates the native check
        ''' mark while attached.
        ''' </summary>
        Private Sub ItemPriorityClick(sender As Object, e As EventArgs)
            With DirectCast(sender, ToolStripMenuItem)
                If .Checked = True Then Return
                .Checked = Not (.Checked)

                If sender Is itemPriority_High Then
                    itemPriority_AboveNormal.Checked = False
                    itemPriority_Normal.Checked = False
                    itemPriority_BelowNormal.Checked = False
                    itemPriority_Low.Checked = False
                    ' Changes the priority of the current thread, which is the thread processing
                    ' the form's messages when this is reached from WndProc. Any exception is
                    ' discarded after the check marks have already moved.
                    Try : Threading.Thread.CurrentThread.Priority = ThreadPriority.Highest : Catch ex As Exception : End Try
                ElseIf sender Is itemPriority_AboveNormal Then
                    itemPriority_High.Checked = False
                    itemPriority_Normal.Checked = False
                    itemPriority_BelowNormal.Checked = False
                    itemPriority_Low.Checked = False
                    Try : Threading.Thread.CurrentThread.Priority = ThreadPriority.AboveNormal : Catch ex As Exception : End Try
                ElseIf sender Is itemPriority_Normal Then
                    itemPriority_High.Checked = False
                    itemPriority_AboveNormal.Checked = False
                    itemPriority_BelowNormal.Checked = False
                    itemPriority_Low.Checked = False
                    Try : Threading.Thread.CurrentThread.Priority = ThreadPriority.Normal : Catch ex As Exception : End Try
                ElseIf sender Is itemPriority_BelowNormal Then
                    itemPriority_High.Checked = False
                    itemPriority_AboveNormal.Checked = False
                    itemPriority_Normal.Checked = False
                    itemPriority_Low.Checked = False
                    Try : Threading.Thread.CurrentThread.Priority = ThreadPriority.BelowNormal : Catch ex As Exception : End Try
                ElseIf sender Is itemPriority_Low Then
                    itemPriority_High.Checked = False
                    itemPriority_AboveNormal.Checked = False
                    itemPriority_Normal.Checked = False
                    itemPriority_BelowNormal.Checked = False
                    Try : Threading.Thread.CurrentThread.Priority = ThreadPriority.Lowest : Catch ex As Exception : End Try
                End If
            End With
        End Sub

        ''' <summary>
        ''' Same radio-group rule as the priority items. Opacity is set to the clicked item's level,
        ''' for example 0.75 for "75%".
        ''' </summary>
        Private Sub ItemTransparencyClick(sender As Object, e As EventArgs)
            With DirectCast(sender, ToolStripMenuItem)
                If .Checked = True Then Return
                .Checked = Not (.Checked)

                If sender Is itemTransparency_100 Then
                    itemTransparency_75.Checked = False
                    itemTransparency_50.Checked = False
                    itemTransparency_25.Checked = False
                    Me._form.Opacity = 1
                ElseIf sender Is itemTransparency_75 Then
                    itemTransparency_100.Checked = False
                    itemTransparency_50.Checked = False
                    itemTransparency_25.Checked = False
                    Me._form.Opacity = 0.75
                ElseIf sender Is itemTransparency_50 Then
                    itemTransparency_100.Checked = False
                    itemTransparency_75.Checked = False
                    itemTransparency_25.Checked = False
                    Me._form.Opacity = 0.5
                ElseIf sender Is itemTransparency_25 Then
                    itemTransparency_100.Checked = False
                    itemTransparency_75.Checked = False
                    itemTransparency_50.Checked = False
                    Me._form.Opacity = 0.25
                End If
            End With
        End Sub
#End Region

#Region "Native methods and constants"
        ''' <summary>
        ''' Several names share a value. MF_BYCOMMAND, MF_STRING, MF_UNCHECKED, MF_ENABLED,
        ''' MF_UNHILITE and MF_INSERT are all 0. The values &amp;H80, &amp;H100, &amp;H200,
        ''' &amp;H1000 and &amp;H4000 each have two names. Zero-valued flags cannot be detected with
        ''' And, and ToString may show either name of a pair.
        ''' </summary>
        <Flags()>
        Friend Enum MFStyle As Integer
            ' Sets a separator or a top-level menu item, see:
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_SEPARATOR = &H800

            ' Determines how 'uItem' behaves, see:
            ' msdn.microsoft.com/en-us/library/ms647621
            ' msdn.microsoft.com/en-us/library/ms647616
            ' msdn.microsoft.com/en-us/library/ms647618
            ' msdn.microsoft.com/en-us/library/ms647573
            MF_BYCOMMAND = &H0
            MF_BYPOSITION = &H400

            ' Determines how a menu item behaves, see:
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_STRING = &H0

            ' Determines appearance of menu item, see:
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_MENUBARBREAK = &H20
            MF_MENUBREAK = &H40
            MF_OWNERDRAW = &H100
            MF_POPUP = &H10

            ' Determines the state of appearance of a menu item
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_CHECKED = &H8
            MF_UNCHECKED = &H0
            MF_DEFAULT = &H1000
            MF_DISABLED = &H2
            MF_ENABLED = &H0
            MF_GRAYED = &H1
            MF_HILITE = &H80
            MF_UNHILITE = &H0

            ' Determines where on the screen the menu appears
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_RIGHTJUSTIFY = &H4000
            MF_MOUSESELECT = &H8000

            ' Sets bitmap on menu item, see:
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_BITMAP = &H4

            ' Appends new menu as a submenu, see:
            ' msdn.microsoft.com/en-us/library/ms647615
            MF_APPEND = &H100

            ' Modifies an existing menu item, see:
            ' msdn.microsoft.com/en-us/library/ms647615(VS.85).aspx
            MF_CHANGE = &H80

            ' Deletes a menu item, see:
            ' msdn.microsoft.com/en-us/library/ms647616(VS.85).aspx
            MF_DELETE = &H200

            ' Inserts a menu item at the given position, see:
            ' msdn.microsoft.com/en-us/library/ms647618(VS.85).aspx
            MF_INSERT = &H0

            ' Removes a menu item, all submenus and data, see:
            ' msdn.microsoft.com/en-us/library/ms647620(VS.85).aspx
            MF_REMOVE = &H1000

            ' Use of checkmark bitmaps, see:
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            MF_USECHECKBITMAPS = &H200

            MF_SYSMENU = &H2000
            MF_HELP = &H4000
        End Enum

        ' msdn.microsoft.com/en-us/library/ms647980(VS.85).aspx
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure MENUITEMINFO
            ''' <summary>
            ''' Must hold the structure's size, from Marshal.SizeOf, before the structure is passed
            ''' to GetMenuItemInfo or SetMenuItemInfo.
            ''' </summary>
            Public cbSize As Integer
            Public fMask As Integer
            Public fType As Integer
            Public fState As Integer
            Public wID As Integer
            Public hSubMenu As IntPtr
            Public hbmpChecked As IntPtr
            Public hbmpUnchecked As IntPtr
            Public dwItemData As IntPtr
            Public dwTypeData As String
            Public cch As Integer
            Public hbmpItem As IntPtr
        End Structure


        Friend Class UnsafeNativeMethods
            ' this function returns the HMENU handle of a window
            <DllImport("user32.dll", EntryPoint:="GetSystemMenu")>
            Friend Shared Function GetSystemMenu(ByVal hWnd As IntPtr,
                                                 ByVal bRevert As Boolean) As IntPtr
            End Function

            ' adds a menu item at the end of a menu
            ' msdn.microsoft.com/en-us/library/ms647610(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="AppendMenu")>
            Friend Shared Function AppendMenu(ByVal hMenu As IntPtr,
                                              ByVal uFlags As MFStyle,
                                              ByVal uIDNewItem As IntPtr,
                                              ByVal lpNewItem As String) As Boolean
            End Function

            ' inserts a new menu item at a certain position,
            ' shifting the rest over
            ' msdn.microsoft.com/en-us/library/ms647618(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="InsertMenu")>
            Friend Shared Function InsertMenu(ByVal hMenu As IntPtr,
                                              ByVal uPosition As Integer,
                                              ByVal uFlags As MFStyle,
                                              ByVal uIDNewItem As IntPtr,
                                              ByVal lpNewItem As String) As Boolean
            End Function

            ' removes a menu item
            ' msdn.microsoft.com/en-us/library/ms647620(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="RemoveMenu")>
            Friend Shared Function RemoveMenu(ByVal hMenu As IntPtr,
                                              ByVal uPosition As Int32,
                                              ByVal uFlags As MFStyle) As Boolean
            End Function


            ' sets the bitmap for a menu item
            ' msdn.microsoft.com/en-us/library/ms647626(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="SetMenuItemBitmaps")>
            Friend Shared Function SetMenuItemBitmaps(ByVal hMenu As IntPtr,
                                                      ByVal uPosition As Integer,
                                                      ByVal uFlags As MFStyle,
                                                      ByVal hBitmapUnchecked As IntPtr,
                                                      ByVal hBitmapChecked As IntPtr) As Boolean
            End Function

            ' sets information about a menu item
            ' msdn.microsoft.com/en-us/library/ms647979(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="SetMenuItemInfo")>
            Friend Shared Function SetMenuItemInfo(ByVal hMenu As IntPtr,
                                                   ByVal uItem As UInt32,
                                                   ByVal fByPosition As Boolean,
                                                   ByRef lpmii As MENUITEMINFO) As Boolean
            End Function

            ' gets information about a menu item
            <DllImport("user32.dll", EntryPoint:="GetMenuItemInfo")>
            Friend Shared Function GetMenuItemInfo(ByVal hMenu As IntPtr,
                                       ByVal uItem As UInt32,
                                       ByVal fByPosition As Boolean,
                                       ByRef lpmii As MENUITEMINFO) As Boolean
            End Function

            ' places a checkmark beside the menu item
            ' msdn.microsoft.com/en-us/library/ms647578(VS.85).aspx
            <DllImport("user32.dll", EntryPoint:="CheckMenuItem")>
            Friend Shared Function CheckMenuItem(ByVal hMenu As IntPtr,
                                                 ByVal uIDCheckItem As Int32,
                                                 ByVal uCheck As MFStyle) As UInt32
            End Function

            ' enables, disables or grays a menu item
            <DllImport("user32.dll", EntryPoint:="EnableMenuItem")>
            Friend Shared Function EnableMenuItem(ByVal hMenu As IntPtr,
                                                  ByVal wIDEnableItem As Int32,
                                                  ByVal wEnable As MFStyle) As IntPtr
            End Function

            ' sets the default item of a menu
            <DllImport("user32.dll", EntryPoint:="SetMenuDefaultItem")>
            Friend Shared Function SetMenuDefaultItem(ByVal hMenu As IntPtr,
                                                      ByVal uItem As UInt32,
                                                      ByVal uFlags As MFStyle) As IntPtr
            End Function

            ''' <summary>
            ''' The returned menu is empty. AddMenuStrip fills it before inserting it as a popup.
            ''' </summary>
            <DllImport("user32.dll", EntryPoint:="CreatePopupMenu")>
            Friend Shared Function CreatePopupMenu() As IntPtr
            End Function

        End Class
#End Region

    End Class ' End of Form.SystemMenu

End Class ' End of Form
End Namespace
