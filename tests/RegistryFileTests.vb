''' <summary>
''' Export Registry and Import Registry, through reg.exe and cmd.exe as the program runs them.
''' </summary>
Public Class RegistryFileTests
    Inherits FormTest

    <Test>
    Public Sub ImportRestoresWhatExportWrote()
        ' Backslashes and quotes in the value exercise the escaping that the reg stub applies on
        ' export and undoes on import.
        WriteEntry("5000", "Description", "Sales", "TargetDSN", "C:\Data\Sales ""2026""", "64Bit", "N")
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        Dim FileName As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "TDS Server export.reg")
        IO.File.Delete(FileName)
        OpenForm()
        DialogFileName = FileName
        ' The Ticker types DialogFileName into the save dialog and presses its button.
        Form.ButtonExport.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Registry Details exported as : " & FileName}))

        ' After the export, 5000 is removed, 6000's TargetDSN is changed and 7000 is added; the
        ' import is expected to restore the exported set exactly, with 7000 gone.
        DeleteKey(Entries & "5000")
        WriteEntry("6000", "TargetDSN", "Changed")
        WriteEntry("7000", "TargetDSN", "NewDSN", "64Bit", "N")
        Answers.Enqueue(DialogResult.Yes)
        Form.ButtonImport.PerformClick()

        ' Skip(1) passes over the export message from earlier in the test.
        Assert.That(Messages.Skip(1), [Is].EqualTo({"Are you sure you wish to replace your current registry entries?", "Registry Details Imported"}))
        Assert.That(ReadEntry("5000"), [Is].EqualTo("64Bit=N; Description=Sales; TargetDSN=C:\Data\Sales ""2026"""))
        Assert.That(ReadEntry("6000"), [Is].EqualTo("64Bit=Y; TargetDSN=StockDSN"))
        Assert.That(ReadEntry("7000"), [Is].Null)
        Assert.That(TreeEntries(), [Is].EquivalentTo({"5000 : Sales", "6000"}))
    End Sub

    <Test>
    Public Sub ImportOfAFileRegExeRefusesKeepsTheEntries()
        WriteEntry("5000", "TargetDSN", "SalesDSN", "64Bit", "N")
        Dim FileName As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "notes.txt")
        ' Without the .reg header, the reg stub exits with 1; the Yes default answers the
        ' confirmation, and the entries must survive.
        IO.File.WriteAllText(FileName, "Not a registry file")
        OpenForm()
        DialogFileName = FileName
        Form.ButtonImport.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Are you sure you wish to replace your current registry entries?", "Registry Details could not be imported from : " & FileName}))
        Assert.That(ReadEntry("5000"), [Is].EqualTo("64Bit=N; TargetDSN=SalesDSN"))
        Assert.That(TreeEntries(), [Is].EqualTo({"5000"}))
    End Sub

End Class
