' Verifies the files listed in an SFV or MD5 checksum list against their current contents. Perform
' runs on the UI thread. It resets the shared counters and picks the list format from the
' extension. It then parses each line into FileEntries through ReadFile and the matching GetEntry_
' parser, and shows the entries with DisplayEntries. Last, it starts a background thread,
' DoChecksum, which hashes each entry, updates the result counters and reports each outcome
' through Common.Gui, which passes the changes back to the form. All state is Shared, so every run
' uses one set of fields, and Stop only raises a flag that the worker reads between files.
Namespace Checksum
  Friend Class Check
#Region "Variables"

    ''' <summary>
    ''' Unknown marks a list that Perform will not check.
    ''' </summary>
    Friend Enum FileTypes
      Unknown
      SFV
      MD5
    End Enum

    ''' <summary>
    ''' One parsed list line. ListViewItem links it to its row so Gui.UpdateItem can redraw that
    ''' row, and Status holds the text last shown in the row.
    ''' </summary>
    Friend Class FileEntry
      Friend Property FileName As String
      Friend Property Checksum As String
      Friend Property ActualChecksum As String
      Friend Property ListViewItem As System.Windows.Forms.ListViewItem
      Friend Property Status As String = String.Empty

      Public Sub New(ByVal fileName As String, ByVal checksum As String)
        Me.FileName = fileName
        Me.Checksum = checksum
      End Sub
    End Class

    Private Shared _ChecksumThread As System.Threading.Thread
    ''' <summary>
    ''' Set by Stop on the UI thread and read by DoChecksum between files.
    ''' </summary>
    Private Shared _StopChecking As Boolean
    Private Shared _AutoClose As Boolean
    Private Shared _FileEntries As New List(Of FileEntry)
    Private Shared _FileType As FileTypes
    ''' <summary>
    ''' Created by the first Perform that gets past validation, then reused by later runs.
    ''' </summary>
    Private Shared _CrcHasher As Utility.Hashing.crc32

    ''' <summary>
    ''' Counters for the current run. Perform resets them, and Gui.SetResultsState reads them to
    ''' colour the header.
    ''' </summary>
    Private Shared _ResultValids As Integer
    Private Shared _ResultInvalids As Integer
    Private Shared _ResultMissing As Integer

#End Region
#Region "Properties"

    Friend Shared Property ChecksumThread As System.Threading.Thread
      Get
        Return _ChecksumThread
      End Get
      Set(ByVal value As System.Threading.Thread)
        _ChecksumThread = value
      End Set
    End Property

    Private Shared Property StopChecking As Boolean
      Get
        Return _StopChecking
      End Get
      Set(ByVal value As Boolean)
        _StopChecking = value
      End Set
    End Property

    Friend Shared Property AutoClose As Boolean
      Get
        Return _AutoClose
      End Get
      Set(ByVal value As Boolean)
        _AutoClose = value
      End Set
    End Property

    Friend Shared Property FileEntries As List(Of FileEntry)
      Get
        Return _FileEntries
      End Get
      Set(ByVal value As List(Of FileEntry))
        _FileEntries = value
      End Set
    End Property

    Friend Shared Property FileType As FileTypes
      Get
        Return _FileType
      End Get
      Set(ByVal value As FileTypes)
        _FileType = value
      End Set
    End Property

    Private Shared Property CrcHasher As Utility.Hashing.crc32
      Get
        Return _CrcHasher
      End Get
      Set(ByVal value As Utility.Hashing.crc32)
        _CrcHasher = value
      End Set
    End Property

    Friend Shared Property ResultValids As Integer
      Get
        Return _ResultValids
      End Get
      Set(ByVal value As Integer)
        _ResultValids = value
      End Set
    End Property

    Friend Shared Property ResultInvalids As Integer
      Get
        Return _ResultInvalids
      End Get
      Set(ByVal value As Integer)
        _ResultInvalids = value
      End Set
    End Property

    Friend Shared Property ResultMissing As Integer
      Get
        Return _ResultMissing
      End Get
      Set(ByVal value As Integer)
        _ResultMissing = value
      End Set
    End Property

#End Region
#Region "Methods"

    ''' <summary>
    ''' Looks only at the extension, ignoring case: "Disk1.SFV" gives ".sfv" and so SFV, and ".lst"
    ''' is read as an MD5 list. A path error or a missing extension gives Unknown.
    ''' </summary>
    Friend Shared Function GetFileType(ByVal fileName As String) As FileTypes
      If String.IsNullOrEmpty(fileName) Then Return FileTypes.Unknown
      Dim buffer As String = fileName

      Try
        buffer = IO.Path.GetExtension(buffer)
      Catch ex As Exception
        Return FileTypes.Unknown
      End Try

      If buffer Is Nothing OrElse buffer.Length = 0 Then Return FileTypes.Unknown

      Select Case buffer.ToLower
        Case ".sfv" : Return FileTypes.SFV
        Case ".md5" : Return FileTypes.MD5
        Case ".lst" : Return FileTypes.MD5
      End Select

      Return FileTypes.Unknown
    End Function

    ''' <summary>
    ''' Must be called on the UI thread, because it shows message boxes and fills the list directly.
    ''' It returns once the worker starts, not when checking ends.
    ''' </summary>
    Friend Shared Sub Perform(ByVal fileName As String)
      StopChecking = False
      ResultValids = 0
      ResultInvalids = 0
      ResultMissing = 0
      Common.Gui.SetResultsState()

      Try
        If Not IO.File.Exists(fileName) Then
          ' Each abort redraws FileEntries before they are cleared, so the previous run's list
          ' stays on screen.
          DisplayEntries()
          System.Windows.Forms.MessageBox.Show("The selected file does not appear to exist.", "Checking Aborted", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
          Exit Sub
        End If
      Catch ex As Exception
        DisplayEntries()
        System.Windows.Forms.MessageBox.Show("There was an error checking to see if the selected file exists." & vbCrLf & vbCrLf & "    Error: " & ex.Message, "Checking Aborted", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Exit Sub
      End Try

      FileType = GetFileType(fileName)
      If Check.FileType = FileTypes.Unknown Then
        DisplayEntries()
        System.Windows.Forms.MessageBox.Show("The selected file is not a supported checksum file.", "Checking Aborted", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Exit Sub
      End If

      Common.Gui.SetState(True)
      If CrcHasher Is Nothing Then CrcHasher = New Utility.Hashing.crc32
      FileEntries.Clear()
      ReadFile(fileName)
      DisplayEntries()

      ' A list with no usable lines, or one that could not be opened, ends here: the form goes
      ' back to idle and no thread is started.
      If FileEntries.Count = 0 Then
        Common.Gui.SetState(False)
        Exit Sub
      End If

      ChecksumThread = New System.Threading.Thread(AddressOf DoChecksum)
      ChecksumThread.Priority = System.Threading.ThreadPriority.Normal
      ChecksumThread.Name = "Checksum"
      ' As a background thread it does not keep the application running if the form closes during
      ' a check.
      ChecksumThread.IsBackground = True
      ChecksumThread.Start()
    End Sub

    ''' <summary>
    ''' Does not halt the current hash. DoChecksum sees the flag before its next entry and then
    ''' restores the idle state itself.
    ''' </summary>
    Friend Shared Sub [Stop]()
      StopChecking = True
      Common.Gui.SetResultsState()
    End Sub

    ''' <summary>
    ''' Parses each line with the format already stored in FileType, so Perform must set FileType
    ''' first. If the file cannot be opened, nothing is added; if a read fails, the entries parsed
    ''' so far are kept.
    ''' </summary>
    Friend Shared Sub ReadFile(ByVal fileName As String)
      Dim reader As IO.TextReader

      Try
        reader = IO.File.OpenText(fileName)
      Catch ex As Exception
        System.Windows.Forms.MessageBox.Show("There was an error opening the checksum file." & vbCrLf & vbCrLf & "    Error: " & ex.Message, "Checking Aborted", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Exit Sub
      End Try

      Dim buffer As String = Nothing
      Dim entry As FileEntry = Nothing

      Do While reader.Peek <> -1
        Try
          buffer = reader.ReadLine
        Catch ex As Exception
          System.Windows.Forms.MessageBox.Show("There was an error reading the checksum file." & vbCrLf & vbCrLf & "    Error: " & ex.Message, "Checking Aborted", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
          reader.Close()
          Exit Sub
        End Try

        ' Skips empty lines; a non-zero Length counts as True here.
        If buffer IsNot Nothing AndAlso buffer.Length Then
          Select Case Check.FileType
            Case FileTypes.SFV : entry = GetEntry_SFV(buffer)
            Case FileTypes.MD5 : entry = GetEntry_MD5(buffer)
          End Select

          If entry IsNot Nothing Then
            ' Removes asterisks from the name, such as the marker in "hash *name".
            entry.FileName = entry.FileName.Replace("*", Nothing)

            ' Resolves a bare file name against the checksum file's folder, so "a.bin" listed in
            ' "C:\x\set.sfv" becomes "C:\x\a.bin". Names that contain a separator are kept as
            ' written.
            If Not entry.FileName.Contains("\") AndAlso Not entry.FileName.Contains("/") Then
              entry.FileName = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), entry.FileName)
            End If

            FileEntries.Add(entry)
          End If
        End If
      Loop

      reader.Close()
    End Sub

    ''' <summary>
    ''' Splits on the last space, so names may contain spaces: "my file.bin 1a2b3c4d" gives "my
    ''' file.bin" and "1A2B3C4D". A line that starts with a semicolon returns Nothing.
    ''' </summary>
    Friend Shared Function GetEntry_SFV(ByVal line As String) As FileEntry
      If line.Length = 0 Then Return Nothing
      If line.StartsWith(";"c) Then Return Nothing
      If Not line.Contains(" "c) Then Return Nothing

      Dim fileName As String = line.Substring(0, line.LastIndexOf(" "c))
      Dim checksum As String = line.Substring(line.LastIndexOf(" "c) + 1)

      If fileName.Length > 0 AndAlso checksum.Length > 0 Then Return New FileEntry(fileName, checksum.ToUpper)
      Return Nothing
    End Function

    ''' <summary>
    ''' Splits on the first space, with the hash first: "abc123 *name.txt" gives checksum "ABC123"
    ''' and file name "*name.txt", and ReadFile then removes the asterisk.
    ''' </summary>
    Friend Shared Function GetEntry_MD5(ByVal line As String) As FileEntry
      If line.Length = 0 Then Return Nothing
      If line.StartsWith(";"c) Then Return Nothing
      If Not line.Contains(" "c) Then Return Nothing

      Dim checksum As String = line.Substring(0, line.IndexOf(" "))
      Dim filename As String = line.Substring(line.IndexOf(" ") + 1)

      If filename.Length > 0 AndAlso checksum.Length > 0 Then Return New FileEntry(filename, checksum.ToUpper)
      Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the list from FileEntries and links each row and entry both ways, through Tag and
    ''' ListViewItem. Gui.UpdateItem depends on that link and on the "-" placeholder at sub-item 1.
    ''' </summary>
    Friend Shared Sub DisplayEntries()
      With Startup.MainForm
        .lvwList.BeginUpdate()
        .lvwList.Items.Clear()

        If FileEntries IsNot Nothing AndAlso FileEntries.Count > 0 Then
          For Each entry As FileEntry In FileEntries
            Dim item As New System.Windows.Forms.ListViewItem(IO.Path.GetFileName(entry.FileName)) With {.Checked = True, .ImageKey = "statusUnknown", .Tag = entry}
            item.SubItems.Add("-")
            item.ToolTipText = "Checksum: " & vbTab & entry.Checksum
            .lvwList.Items.Add(item)
            entry.ListViewItem = item
          Next
        End If

        .lvwList.EndUpdate()
      End With
    End Sub

    Private Shared Sub DoChecksum()
      Dim status As Common.Gui.Statuses

      For Each entry As FileEntry In FileEntries
        ' Checked once per entry, so a stop takes effect after the file now being hashed.
        If StopChecking Then
          Common.Gui.SetState(False)
          Exit Sub
        End If

        Common.Gui.UpdateItem(entry, "Checking")
        ' Cleared so that, while this file is hashed, the tooltip shows "-" and not a value from
        ' an earlier run.
        entry.ActualChecksum = String.Empty

        ' A missing file counts only toward ResultMissing and is never hashed.
        If Utility.File.Exists(entry.FileName) = False Then
          ResultMissing += 1
          Common.Gui.UpdateItem(entry, "MISSING", Common.Gui.Statuses.Missing, Color.SaddleBrown)
          Common.Gui.SetResultsState()
          Continue For
        End If

        Select Case FileType
          Case FileTypes.SFV : status = DoChecksum_SFV(entry)
          Case FileTypes.MD5 : status = DoChecksum_MD5(entry)
        End Select

        Select Case status
          Case Common.Gui.Statuses.Valid
            ResultValids += 1
            Common.Gui.UpdateItem(entry, "OK", Common.Gui.Statuses.Valid, System.Drawing.Color.DarkGreen)
          Case Common.Gui.Statuses.Invalid
            ResultInvalids += 1
            Common.Gui.UpdateItem(entry, "INVALID", Common.Gui.Statuses.Invalid, System.Drawing.Color.DarkRed)
        End Select

        Common.Gui.SetResultsState()
      Next

      Common.Gui.SetState(False)

      ' Closes only when at least one file passed and none failed or went missing, and the run was
      ' not stopped, even during its last file.
      If Common.Gui.AutoCloseOnSuccess AndAlso Not StopChecking AndAlso ResultInvalids = 0 AndAlso ResultMissing = 0 AndAlso ResultValids > 0 Then
        Common.Gui.AutoClose()
      End If
    End Sub

    ''' <summary>
    ''' Compares the computed CRC with the listed value, which was uppercased when the line was
    ''' parsed. An empty or Nothing result counts as Invalid, and ActualChecksum is uppercased only
    ''' after a match.
    ''' </summary>
    Private Shared Function DoChecksum_SFV(ByRef entry As FileEntry) As Common.Gui.Statuses
      entry.ActualChecksum = CrcHasher.CRC(entry.FileName)

      If entry.ActualChecksum IsNot Nothing AndAlso entry.ActualChecksum.Length > 0 AndAlso (entry.Checksum = entry.ActualChecksum) Then
        entry.ActualChecksum = entry.ActualChecksum.ToUpper
        Return Common.Gui.Statuses.Valid
      End If

      Return Common.Gui.Statuses.Invalid
    End Function

    ''' <summary>
    ''' Follows the same rules as DoChecksum_SFV, but with an MD5 hash of the file.
    ''' </summary>
    Private Shared Function DoChecksum_MD5(ByRef entry As FileEntry) As Common.Gui.Statuses
      entry.ActualChecksum = QC.Utility.Hashing.MD5Hash(entry.FileName)

      If entry.ActualChecksum IsNot Nothing AndAlso entry.ActualChecksum.Length > 0 AndAlso (entry.Checksum = entry.ActualChecksum) Then
        entry.ActualChecksum = entry.ActualChecksum.ToUpper
        Return Common.Gui.Statuses.Valid
      End If

      Return Common.Gui.Statuses.Invalid
    End Function

#End Region
  End Class
End Namespace
