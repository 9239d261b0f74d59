<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows on one UI thread, as the program does, with the stand-in ECU
''' (stubs/ecu) started as its ECU on a free port. Every message box is closed at once and its text
''' kept in messages.
''' </summary>
Public Module Harness
    Public messages As New List(Of String)
    Public readingsFile As String = IO.Path.GetTempFileName()
    Public ecuAddress As String
    Private ecuOutput As New List(Of String)
    Private uiThread As Threading.Thread
    Private mainForm As Form

    ''' <summary>
    ''' Runs action on the UI thread; the first call starts the ECU and shows the main window.
    ''' </summary>
    Public Sub ui(ByVal action As Action)
        If uiThread Is Nothing Then start()
        mainForm.Invoke(action)
    End Sub
    Public ReadOnly Property main As frmMain
        Get
            Return Global.syvaRia.My.MyProject.Forms.frmMain
        End Get
    End Property
    Public ReadOnly Property ethernet As frmEthernet
        Get
            Return Global.syvaRia.My.MyProject.Forms.frmEthernet
        End Get
    End Property
    Public ReadOnly Property etc As frmEtc
        Get
            Return Global.syvaRia.My.MyProject.Forms.frmEtc
        End Get
    End Property

    ''' <summary>
    ''' Zeroes every setting in the stand-in ECU, then connects to it with the main window's menu and
    ''' opens the ETC window from it.
    ''' </summary>
    Public Sub openConnected()
        ethernet.ecuAddress = ecuAddress
        main.menuConnect.PerformClick()
        engineData = engineDataType.sized()
        For block As Integer = 0 To 19
            ethernet.WriteEtc(block)
        Next
        main.menuConnect.PerformClick()
        main.menuEtc.PerformClick()
        ' A code the program never sends marks the end of what opening printed.
        ethernet.ResetEventCounters(0)
        ecuSaid("reset event counters: 0")
        messages.Clear()
    End Sub
    ''' <summary>
    ''' A private field of the ETC window, such as one of its controls.
    ''' </summary>
    Public Function etcField(ByVal name As String) As Object
        Dim field As FieldInfo = GetType(frmEtc).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        If field Is Nothing Then Return GetType(frmEtc).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(etc)
        Return field.GetValue(etc)
    End Function
    ''' <summary>
    ''' Calls a non-public method, such as a control's OnLostFocus, as Windows Forms would.
    ''' </summary>
    Public Function raise(ByVal target As Object, ByVal method As String, ByVal ParamArray args() As Object) As Object
        Return target.GetType.GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function
    ''' <summary>
    ''' Types text into a value box and leaves it.
    ''' </summary>
    Public Sub typeInto(ByVal box As TextBox, ByVal text As String)
        box.Text = text
        raise(box, "OnLostFocus", EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Edits a map grid as a user does: selects the cells from col to lastCol, types into col.
    ''' </summary>
    Public Sub editCells(ByVal grid As DataGridView, ByVal col As Integer, ByVal lastCol As Integer, ByVal text As String)
        selectCells(grid, col, lastCol)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    Public Sub showTab(ByVal name As String)
        CType(etcField("etcTabControl"), TabControl).SelectedTab = etcField(name)
    End Sub
    Public Sub selectCells(ByVal grid As DataGridView, ByVal col As Integer, ByVal lastCol As Integer)
        raise(grid, "OnGotFocus", EventArgs.Empty)
        grid.CurrentCell = grid(col, 0)
        For i As Integer = col To lastCol
            grid(i, 0).Selected = True
        Next
    End Sub
    ''' <summary>
    ''' An address on this machine where nothing answers.
    ''' </summary>
    Public Function deadAddress() As String
        Dim probe As New Net.Sockets.UdpClient(0)
        deadAddress = "127.0.0.1:" & CType(probe.Client.LocalEndPoint, Net.IPEndPoint).Port
        probe.Close()
    End Function
    Public Sub ecuPrinted(ByVal expected As String)
        Assert.Contains(expected, ecuSaid(expected))
    End Sub
    ''' <summary>
    ''' The lines the ECU printed and no call took yet: all of them, or those up to the first that holds
    ''' expected, waiting for it a while; all, and none taken, when it does not come.
    ''' </summary>
    Public Function ecuSaid(ByVal expected As String) As String
        Dim count As Integer, text As String = ""
        For tries As Integer = 1 To 40
            SyncLock ecuOutput
                count = If(expected Is Nothing, ecuOutput.Count, ecuOutput.FindIndex(Function(line) line.Contains(expected)) + 1)
                text = String.Join(vbLf, ecuOutput.Take(If(count > 0, count, ecuOutput.Count)))
                ecuOutput.RemoveRange(0, count)
                If count > 0 OrElse expected Is Nothing Then Return text
            End SyncLock
            Threading.Thread.Sleep(50)
        Next
        Return text
    End Function

    Private Sub start()
        Dim ready As New Threading.ManualResetEvent(False)
        ecuAddress = deadAddress()
        Dim port As String = ecuAddress.Split(":"c)(1)
        Dim ecu As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""",
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ecu.exe"), port, readingsFile)) With
            {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler ecu.OutputDataReceived, Sub(sender, e)
                                               SyncLock ecuOutput
                                                   ecuOutput.Add(e.Data)
                                               End SyncLock
                                           End Sub
        ecu.BeginOutputReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub()
                                                             ecu.Kill()
                                                             IO.File.Delete(readingsFile)
                                                         End Sub
        ecuSaid("listening")
        uiThread = New Threading.Thread(
            Sub()
                ' Visual styles first, as the program's start does, so that the display opens before
                ' drawing opens and closes a connection of its own, which resets Xvfb under the next one.
                Application.EnableVisualStyles()
                mainForm = main
                mainForm.Show()
                Dim closer As New Timer With {.Interval = 50}
                AddHandler closer.Tick, AddressOf closeMessageBoxes
                closer.Start()
                ready.Set()
                Application.Run()
            End Sub)
        uiThread.SetApartmentState(Threading.ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        ready.WaitOne()
    End Sub
    Private Sub closeMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms
            If box.GetType.Name = "MessageBoxForm" Then
                messages.Add(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                box.Close()
                Exit For
            End If
        Next
    End Sub
End Module
