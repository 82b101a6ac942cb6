''' <summary>
''' Starts the program as its own start does, with Startup.Main on a thread of its own, and works
''' on the window through Invoke.
''' </summary>
Friend Module Program
  Friend Function Start(ByVal ParamArray args() As String) As Threading.Thread
    Common.Gui.NoAutoResize = False
    Common.Gui.NoColourChange = False
    Common.Gui.AutoCloseOnSuccess = False
    Startup.MainForm = Nothing
    Dim thread As New Threading.Thread(Sub() Startup.Main(args))
    thread.Start()
    ' Mono's form notes when it has raised Shown, whose handler may start a check.
    Dim shown As Reflection.FieldInfo = GetType(Form).GetField("shown_raised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    WaitFor(Function() Startup.MainForm IsNot Nothing AndAlso CBool(shown.GetValue(Startup.MainForm)))
    Return thread
  End Function

  Friend Function OnForm(Of T)(ByVal action As Func(Of Forms.frmMain, T)) As T
    Return CType(Startup.MainForm.Invoke(Function() action(Startup.MainForm)), T)
  End Function

  Friend Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
    Dim limit As Date = Date.Now.AddSeconds(seconds)
    Do Until condition()
      If Date.Now > limit Then Throw New TimeoutException()
      Threading.Thread.Sleep(20)
    Loop
  End Sub

  ''' <summary>
  ''' Waits for the worker to end and the window to take the idle state that it sets.
  ''' </summary>
  Friend Sub WaitIdle()
    WaitFor(Function() Checksum.Check.ChecksumThread Is Nothing OrElse Not Checksum.Check.ChecksumThread.IsAlive)
    WaitFor(Function() OnForm(Function(f) f.graFooter.Button2.Text = "Check" AndAlso f.graFooter.Button2.Enabled AndAlso f.txtFile.Enabled))
  End Sub

  Friend Sub Close(ByVal thread As Threading.Thread)
    OnForm(Function(f)
             f.Close()
             Return True
           End Function)
    thread.Join()
  End Sub

  ''' <summary>
  ''' Writes the files into a new folder and returns its path.
  ''' </summary>
  Friend Function Folder(ByVal ParamArray files() As String) As String
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    IO.Directory.CreateDirectory(path)
    For index As Integer = 0 To files.Length - 1 Step 2
      IO.File.WriteAllText(IO.Path.Combine(path, files(index)), files(index + 1))
    Next
    Return path
  End Function
End Module
