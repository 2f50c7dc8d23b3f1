''' <summary>
''' The service jobs: start and stop, a start refused or failed, and the restart that Save offers.
''' </summary>
Public Class ServiceTests
    Inherits FormTest

    <Test>
    Public Sub StartAndStopTheServices()
        WriteEntry("5000", "TargetDSN", "SalesDSN", "64Bit", "N")
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()
        Form.StartServ32.PerformClick()
        Form.StartServ64.PerformClick()
        Dim Server32 As Integer = ServerProcessId(Service32)
        Dim Server64 As Integer = ServerProcessId(Service64)

        Assert.That(Alive(Server32) And Alive(Server64))
        Assert.That({Form.labService32.Text, Form.labService64.Text}, [Is].EqualTo({"Running", "Running"}))
        Assert.That({Form.StartServ32.Enabled, Form.StopServ32.Enabled}, [Is].EqualTo({False, True}))

        ' Stopping the 32-bit service must leave the x64 server alive.
        Form.StopServ32.PerformClick()

        Assert.That(Alive(Server32), [Is].False)
        Assert.That(Alive(Server64))
        Assert.That({Form.labService32.Text, Form.labService64.Text}, [Is].EqualTo({"Stopped", "Running"}))
        Assert.That({Form.StartServ32.Enabled, Form.StopServ32.Enabled}, [Is].EqualTo({True, False}))
        Assert.That(Messages, [Is].Empty)
    End Sub

    <Test>
    Public Sub StartIsRefusedWithoutAnEntryOfItsBitness()
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()
        Form.StartServ32.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"There are no 32Bit registry entries setup yet."}))
        ' Without a 64Bit=N entry the start is refused before launch, so no ProcessId is written
        ' and the default 0 comes back.
        Assert.That(ServerProcessId(Service32), [Is].EqualTo(0))
        Assert.That(Form.labService32.Text, [Is].EqualTo("Stopped"))
    End Sub

    <Test>
    Public Sub FailedStartShowsTheReason()
        ' The service's ImagePath is rewritten. Start splits it at the first space, so the program
        ' is NoSuchServer.exe with argument /s; launching it throws, and the message is expected
        ' to end with the launch error's text.
        RegisterService(Service32, "NoSuchServer.exe /s")
        WriteEntry("5000", "TargetDSN", "SalesDSN", "64Bit", "N")
        OpenForm()
        Form.StartServ32.PerformClick()

        Assert.That(Messages.Single(), [Does].StartWith("The Valdalor TDS Server failed to be started." & vbCrLf))
        Assert.That(Messages.Single(), [Does].EndWith("NoSuchServer.exe: not found"))
        Assert.That(Form.labService32.Text, [Is].EqualTo("Unknown Status"))
        ' Or is false only when both buttons are disabled after the failed start.
        Assert.That(Form.StartServ32.Enabled Or Form.StopServ32.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub SaveRestartsTheRunningService()
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()
        Form.StartServ64.PerformClick()
        ' The id from before the save is kept so the restart can be checked as a new process with
        ' a different id.
        Dim Before As Integer = ServerProcessId(Service64)
        NewEntry("7000", "DSN7")
        Answers.Enqueue(DialogResult.Yes)
        Form.SaveButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Do you wish to restart the 64-bit service to implement your changes ?"}))
        Assert.That(Alive(Before), [Is].False)
        Assert.That(Alive(ServerProcessId(Service64)))
        Assert.That(Form.labService64.Text, [Is].EqualTo("Running"))
    End Sub

    ''' <summary>
    ''' The process id that the service control stand-in keeps for a started service, 0 if none.
    ''' </summary>
    Private Function ServerProcessId(ByVal ServiceName As String) As Integer
        ' GetValue falls back to "0" for a service never started, and CInt converts the stored
        ' string.
        Return CInt(Registry.LocalMachine.OpenSubKey(Services & "\" & ServiceName).GetValue("ProcessId", "0"))
    End Function

    Private Shared Function Alive(ByVal ProcessId As Integer) As Boolean
        Try
            Return Not Process.GetProcessById(ProcessId).HasExited
        Catch e As ArgumentException
            Return False
        End Try
    End Function

End Class
