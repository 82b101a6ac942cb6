''' <summary>
''' Tests the checksum check end to end through the main window, and separately the list parsing and
''' hashing it relies on. Window tests start the program on its own thread with Program.Start, make
''' each change to controls through OnForm so it runs on the window's thread, wait with WaitIdle for
''' the worker and the idle button state, and close the window in a Finally so the program thread
''' ends. Listed flattens the list view and header into strings so a whole result is compared in one
''' assertion. Checksum.Check's counters are shared statics, which the header test sets directly.
''' </summary>
Public Class CheckTests
  ''' <summary>
  ''' Runs the list through the window's Check button and returns each item's name, status, colour
  ''' and image key, then the header's colour.
  ''' </summary>
  Private Shared Function Run(ByVal list As String) As String()
    Dim thread As Threading.Thread = Program.Start()
    Try
      OnForm(Function(f)
               f.txtFile.Text = list
               ' With no worker alive, Button2's handler starts a check on the list named in the
               ' text box.
               f.graFooter.Button2.PerformClick()
               Return True
             End Function)
      ' The click returns once the worker starts, so rows are read only after it has ended and the
      ' window is idle again.
      WaitIdle()
      Return OnForm(Function(f) Listed(f))
    Finally
      ' Closing the window ends Application.Run on the program thread, and Close joins that thread
      ' before the next test starts its own window.
      Close(thread)
    End Try
  End Function

  Friend Shared Function Listed(ByVal f As Forms.frmMain) As String()
    Dim result As New List(Of String)
    For Each item As ListViewItem In f.lvwList.Items
      ' Each row reads name|status|colour name|image key, for example
      ' good.bin|OK|DarkGreen|statusValid; SubItems(1) is the status column.
      result.Add(item.Text & "|" & item.SubItems(1).Text & "|" & item.ForeColor.Name & "|" & item.ImageKey)
    Next
    ' The header's start colour comes last, so a test also checks the summary colour the run left.
    result.Add("header|" & f.graHeader.StartColor.Name)
    Return result.ToArray()
  End Function

  <Fact>
  Public Sub SfvListGivesOkInvalidAndMissing()
    ' Folder takes name and content pairs. The comment and blank lines must give no rows; the
    ' lower-case checksum still matches, as listed values are upper-cased; my file.bin has a space
    ' in its name and content that doesn't match; gone.bin is never written, so it is MISSING.
    Dim path As String = Folder("good.bin", "123456789", "my file.bin", "changed", "list.sfv", "; made by hand" & vbCrLf & vbCrLf & "good.bin cbf43926" & vbCrLf & "my file.bin CBF43926" & vbCrLf & "gone.bin 12345678" & vbCrLf)
    Dim rows As String() = Run(IO.Path.Combine(path, "list.sfv"))
    ' One result of each kind leaves the header on the missing colour, as missing ranks above
    ' invalid and valid.
    Assert.Equal({"good.bin|OK|DarkGreen|statusValid", "my file.bin|INVALID|DarkRed|statusInvalid", "gone.bin|MISSING|SaddleBrown|statusMissing", "header|SandyBrown"}, rows)
    Assert.Equal({1, 1, 1}, {Checksum.Check.ResultValids, Checksum.Check.ResultInvalids, Checksum.Check.ResultMissing})
  End Sub

  <Theory>
  <InlineData("list.md5")>
  <InlineData("list.lst")>
  Public Sub Md5ListGivesOkInvalidAndMissing(ByVal name As String)
    ' The same three outcomes for MD5 lists, with and without the asterisk before the name and
    ' with LF-only line ends; both .md5 and .lst are read as MD5.
    Dim path As String = Folder("good.bin", "abc", "bad.bin", "abd", name, "900150983cd24fb0d6963f7d28e17f72 *good.bin" & vbLf & "900150983CD24FB0D6963F7D28E17F72 bad.bin" & vbLf & "00000000000000000000000000000000 *gone.bin" & vbLf)
    Dim rows As String() = Run(IO.Path.Combine(path, name))
    Assert.Equal({"good.bin|OK|DarkGreen|statusValid", "bad.bin|INVALID|DarkRed|statusInvalid", "gone.bin|MISSING|SaddleBrown|statusMissing", "header|SandyBrown"}, rows)
    Assert.Equal({1, 1, 1}, {Checksum.Check.ResultValids, Checksum.Check.ResultInvalids, Checksum.Check.ResultMissing})
  End Sub

  <Fact>
  Public Sub StopEndsTheRunEarlyAndLeavesTheWindowIdle()
    Dim files As New List(Of String)
    Dim list As New Text.StringBuilder
    For index As Integer = 1 To 20
      ' Twenty files of a million bytes, each listed with a checksum it won't match, so the run
      ' lasts long enough to be stopped part way.
      files.AddRange({"file" & index & ".bin", New String("x"c, 1000000)})
      list.AppendLine("file" & index & ".bin 00000000")
    Next
    files.AddRange({"list.sfv", list.ToString()})
    Dim path As String = Folder(files.ToArray())
    Dim thread As Threading.Thread = Program.Start()
    Try
      Dim states As String = OnForm(Function(f)
                                      f.txtFile.Text = IO.Path.Combine(path, "list.sfv")
                                      f.graFooter.Button2.PerformClick()
                                      ' After the first click the button reads Stop and the file
                                      ' box is disabled; the second click stops the run and
                                      ' disables the button, giving StopFalseFalse.
                                      Dim busy As String = f.graFooter.Button2.Text & f.txtFile.Enabled
                                      f.graFooter.Button2.PerformClick()
                                      Return busy & f.graFooter.Button2.Enabled
                                    End Function)
      Assert.Equal("StopFalseFalse", states)
      WaitIdle()
      Dim rows As String() = OnForm(Function(f) Listed(f))
      ' The last file was never reached: status "-", the default WindowText colour and the
      ' statusUnknown key.
      Assert.Contains("file20.bin|-|WindowText|statusUnknown", rows)
      Assert.True(Checksum.Check.ResultInvalids < 20)
    Finally
      Close(thread)
    End Try
  End Sub

  <Fact>
  Public Sub HeaderColourRanksMissingOverInvalidOverValid()
    Dim thread As Threading.Thread = Program.Start()
    Try
      Dim colours As New List(Of String)
      For Each counts As Integer() In New Integer()() {New Integer() {1, 1, 1}, New Integer() {1, 1, 0}, New Integer() {1, 0, 0}, New Integer() {0, 0, 0}}
        Checksum.Check.ResultValids = counts(0)
        Checksum.Check.ResultInvalids = counts(1)
        Checksum.Check.ResultMissing = counts(2)
        Common.Gui.SetResultsState()
        colours.Add(OnForm(Function(f) f.graHeader.StartColor.Name))
      Next
      Assert.Equal({"SandyBrown", "Salmon", "PaleGreen", "PapayaWhip"}, colours)
    Finally
      Close(thread)
    End Try
  End Sub

  <Fact>
  Public Sub GetFileTypeMapsExtensionsInAnyCase()
    Assert.Equal(Checksum.Check.FileTypes.SFV, Checksum.Check.GetFileType("C:\lists\a.SFV"))
    Assert.Equal(Checksum.Check.FileTypes.MD5, Checksum.Check.GetFileType("a.Md5"))
    Assert.Equal(Checksum.Check.FileTypes.MD5, Checksum.Check.GetFileType("a.lst"))
    Assert.Equal(Checksum.Check.FileTypes.Unknown, Checksum.Check.GetFileType("a.txt"))
    Assert.Equal(Checksum.Check.FileTypes.Unknown, Checksum.Check.GetFileType("sfv"))
    Assert.Equal(Checksum.Check.FileTypes.Unknown, Checksum.Check.GetFileType(""))
    Assert.Equal(Checksum.Check.FileTypes.Unknown, Checksum.Check.GetFileType(Nothing))
  End Sub

  <Fact>
  Public Sub SfvLinesSplitAtTheLastSpace()
    Dim entry As Checksum.Check.FileEntry = Checksum.Check.GetEntry_SFV("my file.bin 1a2b3c4d")
    Assert.Equal({"my file.bin", "1A2B3C4D"}, {entry.FileName, entry.Checksum})
    ' A leading semicolon marks a comment; a line with no space, or nothing after the last space,
    ' gives Nothing.
    Assert.Null(Checksum.Check.GetEntry_SFV("; my file.bin 1a2b3c4d"))
    Assert.Null(Checksum.Check.GetEntry_SFV("1a2b3c4d"))
    Assert.Null(Checksum.Check.GetEntry_SFV("name.bin "))
  End Sub

  <Fact>
  Public Sub Md5LinesSplitAtTheFirstSpace()
    ' MD5 lines split at the first space and keep the asterisk in the name here; ReadFile drops
    ' it, as the next test shows.
    Dim entry As Checksum.Check.FileEntry = Checksum.Check.GetEntry_MD5("abc123 *my file.bin")
    Assert.Equal({"*my file.bin", "ABC123"}, {entry.FileName, entry.Checksum})
    Assert.Null(Checksum.Check.GetEntry_MD5("; abc123 *my file.bin"))
    Assert.Null(Checksum.Check.GetEntry_MD5("abc123"))
    ' A leading space leaves an empty checksum, which gives Nothing.
    Assert.Null(Checksum.Check.GetEntry_MD5(" my file.bin"))
  End Sub

  <Fact>
  Public Sub ReadFileSkipsBlankLinesAndResolvesBareNames()
    Dim path As String = Folder("list.md5", "; comment" & vbCrLf & vbCrLf & "aa *a.bin" & vbCrLf & "bb sub/b.bin" & vbCrLf)
    ' ReadFile parses with the current FileType and adds to FileEntries, so both shared values are
    ' set first.
    Checksum.Check.FileType = Checksum.Check.FileTypes.MD5
    Checksum.Check.FileEntries.Clear()
    Checksum.Check.ReadFile(IO.Path.Combine(path, "list.md5"))
    ' Bare names are joined to the list's folder and lose the asterisk; a name holding a separator
    ' is kept as written.
    Assert.Equal({IO.Path.Combine(path, "a.bin"), "sub/b.bin"}, Checksum.Check.FileEntries.ConvertAll(Function(e) e.FileName).ToArray())
  End Sub

  <Fact>
  Public Sub HashesGiveUpperCaseHexOrEmptyForAnUnreadableFile()
    Dim path As String = Folder("digits", "123456789", "abc", "abc")
    Dim hasher As New Utility.Hashing.crc32
    Assert.Equal("CBF43926", hasher.CRC(IO.Path.Combine(path, "digits")))
    Assert.Equal("900150983CD24FB0D6963F7D28E17F72", Utility.Hashing.MD5Hash(IO.Path.Combine(path, "abc")))
    ' An unreadable file gives an empty string from both hashes, not an exception.
    Assert.Equal("", hasher.CRC(IO.Path.Combine(path, "none")))
    Assert.Equal("", Utility.Hashing.MD5Hash(IO.Path.Combine(path, "none")))
  End Sub
End Class
