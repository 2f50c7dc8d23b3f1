''' <summary>
''' The entry jobs: view, New, Edit, Save with its checks, Delete, deleting a row, and closing.
''' </summary>
Public Class EntryTests
    Inherits FormTest

    <Test>
    Public Sub SelectingAnEntryShowsItsValues()
        WriteEntry("5000", "Description", "Sales", "TargetDSN", "SalesDSN", "64Bit", "N")
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()
        SelectEntry("5000 : Sales")

        ' EquivalentTo ignores order, so the next assertion is what pins the Port row to the top
        ' of the grid.
        Assert.That(GridRows(Form.DataGridView1), [Is].EquivalentTo({"Port=5000", "Description=Sales", "TargetDSN=SalesDSN", "64Bit=N"}))
        Assert.That(GridRows(Form.DataGridView1)(0), [Is].EqualTo("Port=5000"))
        ' VB's And on Booleans evaluates both operands, so this single assertion requires both
        ' buttons enabled.
        Assert.That(Form.EditButton.Enabled And Form.DeleteButton.Enabled)

        SelectEntry("6000")

        ' Only 6000's three rows are expected, so changing the selection must replace the grid's
        ' rows rather than add to them.
        Assert.That(GridRows(Form.DataGridView1), [Is].EquivalentTo({"Port=6000", "TargetDSN=StockDSN", "64Bit=Y"}))
    End Sub

    <Test>
    Public Sub NewFillsTheTemplate()
        OpenForm()
        Form.NewButton.PerformClick()

        ' EqualTo fixes both the row order and the values; 64Bit starts as Y here because
        ' ResetMachine registers the x64 service.
        Assert.That(GridRows(Form.EditGrid), [Is].EqualTo({"Port=", "Description=", "TargetDSN=", "64Bit=Y", "LogFile=", "SortId=", "Collation="}))
        Assert.That(Form.SaveButton.Enabled)
    End Sub

    <Test>
    Public Sub NewDefaults64BitToNWithoutTheX64Service()
        ' With the x64 service key gone, the template's 64Bit default is expected to flip to N.
        DeleteKey(Services & "\" & Service64)
        OpenForm()
        Form.NewButton.PerformClick()

        Assert.That(GridRows(Form.EditGrid), Has.Member("64Bit=N"))
    End Sub

    <Test>
    Public Sub EditCopiesTheEntryAndAsksBeforeDroppingEdits()
        WriteEntry("5000", "Description", "Sales", "TargetDSN", "SalesDSN", "64Bit", "N")
        OpenForm()
        SelectEntry("5000 : Sales")
        Form.EditButton.PerformClick()
        Assert.That(GridRows(Form.EditGrid), [Is].EqualTo(GridRows(Form.DataGridView1)))
        Assert.That(Form.SaveButton.Enabled)

        ' Changing a cell and clicking Edit again must ask first; the No queued for the Ticker
        ' keeps the changed value in the edit grid.
        SetEditValue("TargetDSN", "Changed")
        Answers.Enqueue(DialogResult.No)
        Form.EditButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Edit grid changed. Drop changes and copy the details over ?"}))
        Assert.That(GridRows(Form.EditGrid), Has.Member("TargetDSN=Changed"))
    End Sub

    <Test>
    Public Sub SaveWritesTheEntryAndShowsIt()
        OpenForm()
        NewEntry("7000", "DSN7")
        SetEditValue("Description", "Test")
        ' This No answers the start question, so the x64 service stays stopped and its label reads
        ' Stopped.
        Answers.Enqueue(DialogResult.No)
        Form.SaveButton.PerformClick()

        ' Port is absent from the stored values because it names the key; the blank template rows
        ' are still saved as empty strings.
        Assert.That(ReadEntry("7000"), [Is].EqualTo("64Bit=Y; Collation=; Description=Test; LogFile=; SortId=; TargetDSN=DSN7"))
        Assert.That(Messages, [Is].EqualTo({"Do you wish to start the 64-bit service to implement your changes ?"}))
        Assert.That(TreeEntries(), [Is].EqualTo({"7000 : Test"}))
        Assert.That(GridRows(Form.DataGridView1), Has.Member("Port=7000"))
        Assert.That(Form.labService64.Text, [Is].EqualTo("Stopped"))
    End Sub

    ''' <summary>
    ''' Nothing covers a null value cell, and YN and X expect different casings of "64Bit".
    ''' SetEditValue compares attribute names case-sensitively, so "targetdsn" is added as a second
    ''' row, and the save is expected to treat it as a duplicate of TargetDSN.
    ''' </summary>
    <TestCase("Port", "", "You must have a Port attribute and value.")>
    <TestCase("Port", "80", "Port value should be between 512 and 65535.")>
    <TestCase("TargetDSN", "", "You must have a TargetDSN attribute and value.")>
    <TestCase("TargetDSN", Nothing, "You must have a TargetDSN attribute and value.")>
    <TestCase("64Bit", "YN", "The attribute 64Bit needs to be set to a Y or N.")>
    <TestCase("64Bit", "X", "The attribute 64bit needs to be set to a Y or N.")>
    <TestCase("targetdsn", "Other", "There is more than one row with the attribute : targetdsn")>
    Public Sub SaveRefusesAnInvalidEntry(ByVal Attribute As String, ByVal Value As String, ByVal Message As String)
        OpenForm()
        NewEntry("7000", "DSN7")
        SetEditValue(Attribute, Value)
        Form.SaveButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({Message}))
        ' No answer is queued because the refusal is an OK box; an empty Entries key shows that
        ' nothing was written.
        Assert.That(Registry.LocalMachine.OpenSubKey(Entries).GetSubKeyNames(), [Is].Empty)
    End Sub

    <Test>
    Public Sub SaveSkipsARowWithNoAttribute()
        OpenForm()
        NewEntry("7000", "DSN7")
        ' Index 2 is the template's TargetDSN row, which is re-added last after a row with no
        ' attribute; the stored values are expected to leave that row out.
        Form.EditGrid.Rows.RemoveAt(2)
        Form.EditGrid.Rows.Add(Nothing, "Orphan")
        Form.EditGrid.Rows.Add("TargetDSN", "DSN7")
        Answers.Enqueue(DialogResult.No)
        Form.SaveButton.PerformClick()

        Assert.That(ReadEntry("7000"), [Is].EqualTo("64Bit=Y; Collation=; Description=; LogFile=; SortId=; TargetDSN=DSN7"))
    End Sub

    <Test>
    Public Sub SaveRefusesTooFewRows()
        OpenForm()
        NewEntry("7000", "DSN7")
        ' Removing row 1 until at most three rows remain drops TargetDSN and 64Bit too, yet the
        ' expected message is the row-count one, so that check is expected to come first.
        While Form.EditGrid.Rows.Count > 3
            Form.EditGrid.Rows.RemoveAt(1)
        End While
        Form.SaveButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Too few attributes to be able to process this request ( Port,  DSN and 64Bit) are required."}))
        Assert.That(Registry.LocalMachine.OpenSubKey(Entries).GetSubKeyNames(), [Is].Empty)
    End Sub

    <Test>
    Public Sub SaveAsksBeforeReplacingAnEntry()
        WriteEntry("5000", "TargetDSN", "SalesDSN", "64Bit", "N")
        OpenForm()
        NewEntry("5000", "Other")
        Answers.Enqueue(DialogResult.No)
        Form.SaveButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Are you sure you wish to replace the existing entry ?"}))
        ' Answering No to the replace question leaves the old entry's values untouched.
        Assert.That(ReadEntry("5000"), [Is].EqualTo("64Bit=N; TargetDSN=SalesDSN"))
    End Sub

    <Test>
    Public Sub DeleteRemovesTheShownEntry()
        WriteEntry("5000", "Description", "Sales", "TargetDSN", "SalesDSN", "64Bit", "N")
        WriteEntry("6000", "TargetDSN", "StockDSN", "64Bit", "Y")
        OpenForm()
        SelectEntry("5000 : Sales")
        Form.DeleteButton.PerformClick()

        Assert.That(Messages, [Is].EqualTo({"Are you sure you wish to delete the existing entry ?"}))
        ' ReadEntry gives Nothing once the key itself is gone.
        Assert.That(ReadEntry("5000"), [Is].Null)
        Assert.That(TreeEntries(), [Is].EqualTo({"6000"}))
    End Sub

    <Test>
    Public Sub RightClickDeletesAnEditRow()
        OpenForm()
        Form.NewButton.PerformClick()
        Form.EditGrid.Rows.Add(Nothing, "Orphan")
        ' Row 7 is the Orphan row, after the seven template rows at 0 to 6. Its attribute cell's
        ' rectangle is turned into a screen point 10 pixels in and at mid-height, because xdotool
        ' moves the real pointer.
        Dim Cell As Drawing.Rectangle = Form.EditGrid.GetCellDisplayRectangle(0, 7, False)
        Dim Click As Drawing.Point = Form.EditGrid.PointToScreen(New Drawing.Point(Cell.X + 10, Cell.Y + Cell.Height \ 2))
        Xdotool("mousemove " & Click.X & " " & Click.Y & " click 3")
        ' The left click is offset from the right-click point; after it, the Orphan row is
        ' expected to be gone and the template rows left in place.
        Xdotool("mousemove " & Click.X + 30 & " " & Click.Y + 12 & " click 1")

        Assert.That(GridRows(Form.EditGrid), [Is].EqualTo({"Port=", "Description=", "TargetDSN=", "64Bit=Y", "LogFile=", "SortId=", "Collation="}))
    End Sub

    <Test>
    Public Sub CloseAsksAboutAnEditStillOpen()
        OpenForm()
        Form.NewButton.PerformClick()
        ' Typing into the editing control without ending the edit leaves the value uncommitted, so
        ' closing is expected to ask; answering No keeps the form visible.
        Form.EditGrid.CurrentCell = Form.EditGrid.Rows(0).Cells(1)
        Form.EditGrid.BeginEdit(True)
        Form.EditGrid.EditingControl.Text = "7000"
        Answers.Enqueue(DialogResult.No)
        Form.Close()

        Assert.That(Messages, [Is].EqualTo({"Are you sure you wish to close without saving?"}))
        Assert.That(Form.Visible)
    End Sub

    ''' <summary>
    ''' Sends a real mouse action, then lets the form handle it.
    ''' </summary>
    Private Shared Sub Xdotool(ByVal Arguments As String)
        ' Each Pump runs ten DoEvents with 10 ms sleeps, so five turns give the form about half a
        ' second to handle the click.
        Process.Start("xdotool", Arguments).WaitForExit()
        For Turn As Integer = 1 To 5
            Pump()
        Next
    End Sub

End Class
