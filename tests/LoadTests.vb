''' <summary>
''' Form1_Load: the tree of entries, the service labels and buttons, and the checks that stop it.
''' </summary>
Public Class LoadTests
    Inherits FormTest

    <Test>
    Public Sub LoadListsEachEntryAndTheServices()
        ' Both services start stopped in ResetMachine, so each Start button is expected to be
        ' enabled and each Stop button disabled.
        WriteEntry("5000", "Description", "Sales", "TargetDSN", "SalesDSN", "64Bit", "N")
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()

        Assert.That(TreeEntries(), [Is].EquivalentTo({"5000 : Sales", "6000"}))
        Assert.That(Form.labService32.Text, [Is].EqualTo("Stopped"))
        Assert.That(Form.labService64.Text, [Is].EqualTo("Stopped"))
        Assert.That({Form.StartServ32.Enabled, Form.StopServ32.Enabled, Form.StartServ64.Enabled, Form.StopServ64.Enabled}, [Is].EqualTo({True, False, True, False}))
        Assert.That(Messages, [Is].Empty)
    End Sub

    <Test>
    Public Sub LoadStopsWithoutTheTdsServerKey()
        ' With the Entries key gone, loading shows one message and adds no root node to the tree.
        DeleteKey(Entries)
        OpenForm()

        Assert.That(Messages, [Is].EqualTo({"The TDS Server Registry Key can not be found."}))
        Assert.That(Form.TreeView1.Nodes, [Is].Empty)
    End Sub

    <Test>
    Public Sub LoadStopsWithNeitherService()
        ' Deleting the whole Services key leaves the 32-bit label at its initial text.
        DeleteKey(Services)
        OpenForm()

        Assert.That(Messages, [Is].EqualTo({"There are no Valdalor TDS Servers setup yet."}))
        Assert.That(Form.labService32.Text, [Is].EqualTo("32-bit Service Status"))
    End Sub

    <Test>
    Public Sub LoadMarksAMissingX64ServiceNotAvailable()
        ' Only the x64 service key is removed; the 32-bit service must still load with no message.
        DeleteKey(Services & "\" & Service64)
        OpenForm()

        Assert.That(Messages, [Is].Empty)
        Assert.That(Form.labService32.Text, [Is].EqualTo("Stopped"))
        Assert.That(Form.labService64.Text, [Is].EqualTo("Not Available"))
        Assert.That({Form.StartServ32.Enabled, Form.StartServ64.Enabled, Form.StopServ64.Enabled}, [Is].EqualTo({True, False, False}))
    End Sub

    <Test>
    Public Sub WithOnlyTheX64ServiceThe32BitOneIsNotAvailable()
        DeleteKey(Services & "\" & Service32)
        OpenForm()
        NewEntry("5000", "SalesDSN")
        SetEditValue("64Bit", "N")
        ' The entry is 64Bit=N but the 32-bit service is absent, so an empty Messages shows that
        ' no start question was asked.
        Form.SaveButton.PerformClick()

        Assert.That(Messages, [Is].Empty)
        Assert.That(ReadEntry("5000"), [Does].Contain("TargetDSN=SalesDSN"))
        Assert.That({Form.labService32.Text, Form.labService64.Text}, [Is].EqualTo({"Not Available", "Stopped"}))
        Assert.That({Form.StartServ32.Enabled, Form.StopServ32.Enabled, Form.StartServ64.Enabled}, [Is].EqualTo({False, False, True}))
    End Sub

    <Test>
    Public Sub StartWithLogFileLogsTheServices()
        Dim LogFile As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "tdss test.log")
        IO.File.Delete(LogFile)
        ' The running assembly is launched under mono with -l and a log path containing a space,
        ' hence the quoting.
        Dim Program As Process = Process.Start("mono", """" & GetType(Form1).Assembly.Location & """ -l """ & LogFile & """")
        Dim Deadline As Date = Now.AddSeconds(30)
        ' Poll every 200 ms for up to 30 seconds until the last expected line appears, then kill
        ' the program, which keeps running.
        While Now < Deadline AndAlso Not (IO.File.Exists(LogFile) AndAlso IO.File.ReadAllText(LogFile).Contains("64-bit Service Stopped"))
            Threading.Thread.Sleep(200)
        End While
        Program.Kill()

        ' The first eleven characters of each line are dropped, so only the text after them is
        ' compared.
        Assert.That(IO.File.ReadAllLines(LogFile).Select(Function(Line) Line.Substring(11)), [Is].EqualTo({"TDSS Logging Started", "32-bit Service Stopped", "64-bit Service Stopped"}))
    End Sub

End Class
