''' <summary>
''' The main window. Its menu connects to the ECU and opens the ETC window, and its timer
''' refreshes that window's live readings while it is shown. The ECU's host:port is the first
''' argument on the command line.
''' </summary>
Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Tool windows are only hidden when closed while the program runs.
        overrideDisposeFlag = True
        If My.Application.CommandLineArgs.Count > 0 Then frmEthernet.ecuAddress = My.Application.CommandLineArgs(0)
        outputTimer.Start()
    End Sub
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        overrideDisposeFlag = False
    End Sub
    Private Sub menuConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuConnect.Click
        frmEthernet.Connect()
        If Not ecuOnline Then myMsgBox("No answer from the ECU at " + frmEthernet.ecuAddress, myMsgBoxType.Critical)
    End Sub
    Private Sub menuEtc_Click(ByVal sender As Object, ByVal e As EventArgs) Handles menuEtc.Click
        frmEtc.SetupWindow()
    End Sub
    Private Sub outputTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles outputTimer.Tick
        If frmEtc.Visible Then frmEtc.updateOutputs()
    End Sub
    Public Sub myMsgBox(ByVal text As String, ByVal type As myMsgBoxType)
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        If type = myMsgBoxType.Critical Then icon = MessageBoxIcon.Error
        MessageBox.Show(text, Me.Text, MessageBoxButtons.OK, icon)
    End Sub
End Class
