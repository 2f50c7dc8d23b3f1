Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The only form: port entries under StartReg on the left, the selected entry read-only in the
''' middle, an editable copy on the right, plus service start and stop and registry export and
''' import.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Name of the table DataSet1 currently holds; "" before any entry is shown.
    ''' </summary>
    Public LastTableName As String = ""
    ''' <summary>
    ''' Ends with a backslash, so a port appended directly gives the entry's key path.
    ''' </summary>
    Public StartReg As String = "SOFTWARE\Valdalor Limited\TDS Server\"
    ''' <summary>
    ''' Set by edits in EditGrid; cleared when the grid is refilled, a view is drawn or the form is
    ''' rebuilt.
    ''' </summary>
    Public blEditGridChanged As Boolean = False
    Public blIsLog As Boolean = False
    Public LogFileName As String = ""
    ''' <summary>
    ''' Row picked by the last right click in EditGrid, used by ContextEditClick.
    ''' </summary>
    Private EditRowIndex As Integer

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        ' Get any command line parameters.

        Dim CLArgs As String() = System.Environment.GetCommandLineArgs
        ' Expects exactly "-l <logfile>" after the program path. Any other argument count leaves
        ' logging off.
        If CLArgs.Count = 3 Then
            ' Check for logging parameter in command line
            If LCase(CLArgs(1)) = "-l" Then
                LogFileName = CLArgs(2)

                ' Logging is switched on only after this first write succeeds; a failed write
                ' calls Application.Exit.
                If WriteLog("TDSS Logging Started") <> 0 Then
                    Application.Exit()
                    Exit Sub
                End If

                blIsLog = True

            End If
        End If

        ' Some basic checks.
        ' Registry key must exist to get any further.

        If Registry.LocalMachine.OpenSubKey(StartReg) Is Nothing Then
            MsgBox("The TDS Server Registry Key can not be found.", vbCritical)
            If blIsLog Then
                WriteLog("The TDS Server Registry Key can not be found." & StartReg)
            End If
            Application.Exit()
            ' Application.Exit returns to this handler, so Exit Sub keeps the rest of Load from
            ' running.
            Exit Sub
        End If

        If Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full") Is Nothing Then
            MsgBox(".Net 4.5 is the minimum .Net version required.", vbCritical)
            If blIsLog Then
                WriteLog(".Net 4.5 is the minimum .Net version required.")
            End If
            Application.Exit()
        End If

        'Map the registry into a TreeView
        Dim TreeViewHolder As RegistryKey = Registry.LocalMachine.OpenSubKey(StartReg)

        Dim NewParentNode As New System.Windows.Forms.TreeNode("TDSS Config Ports")
        NewParentNode = CreateNodes(NewParentNode, TreeViewHolder)
        TreeView1.Nodes.Add(NewParentNode)
        TreeView1.ExpandAll()

        ' Check is either service 32 bit or 64 bit exist
        Dim intRetCode As Integer = 0
        Dim intRetCode64 As Integer = 0

        intRetCode = ServiceExists("Valdalor TDS Server")
        intRetCode64 = ServiceExists("Valdalor TDS Server x64")

        ' At least one of the two services must be installed; with neither, the form exits.
        If intRetCode <> 0 And intRetCode64 <> 0 Then
            MsgBox("There are no Valdalor TDS Servers setup yet.", vbCritical)
            If blIsLog Then
                WriteLog("There are no Valdalor TDS Servers setup yet")
            End If
            Application.Exit()
            Exit Sub
        End If

        ' Check is 32 bit TDS Service Stopped  or Running

        If intRetCode <> 0 Then
            labService32.Text = "Not Available"
        ElseIf ServiceStaus("Valdalor TDS Server") = 0 Then
            labService32.Text = "Running"
            If blIsLog Then
                WriteLog("32-bit Service Running")
            End If
        Else
            labService32.Text = "Stopped"
            If blIsLog Then
                WriteLog("32-bit Service Stopped")
            End If
        End If

        ' If 64-bit service does not exist do not carry out service check

        If intRetCode64 <> 0 Then
            ' This exact text marks the x64 service as absent. NewButton, SaveButton, export and
            ' import all compare against it, so the wording must stay the same.
            labService64.Text = "Not Available"
            If blIsLog Then
                WriteLog("64-bit Service Not Available")
            End If
        Else
            ' Check is 64 bit TDS Service Stopped  or Running

            intRetCode64 = ServiceStaus("Valdalor TDS Server x64")

            If intRetCode64 = 0 Then
                labService64.Text = "Running"
                If blIsLog Then
                    WriteLog("64-bit Service Running")
                End If
            Else
                labService64.Text = "Stopped"
                If blIsLog Then
                    WriteLog("64-bit Service Stopped")
                End If
            End If
        End If

        ' Control the buttons to Start/ Stop the services

        ServiceButtonControl()

    End Sub

    Private Function CreateNodes(ByVal vParentNode As System.Windows.Forms.TreeNode, ByVal vRegKey As RegistryKey) As System.Windows.Forms.TreeNode
        'This function recursively creates nodes for our treeview.
        'Visit all the SubKeys on our list
        Dim strDescription As String
        ' Only the direct subkeys of StartReg appear, each as "name" or "name : description".
        ' DrawViewGrid parses that text, so the separator must stay " : ".
        For Each SubKeyName As String In vRegKey.GetSubKeyNames
            ' ExecuteKey opens the subkey read-only.
            Dim SubKey As RegistryKey = vRegKey.OpenSubKey(SubKeyName, RegistryKeyPermissionCheck.Default, RegistryRights.ExecuteKey)
            'Make a new Node for each SubKey
            Dim Node As New System.Windows.Forms.TreeNode(SubKey.Name)
            'Then recursively call this same function for each SubKey
            Node = CreateNodes(Node, SubKey)
            'Add each node to the Parent Node
            strDescription = GetEntryDescription(SubKeyName)
            If Len(strDescription) = 0 Then
                vParentNode.Nodes.Add(SubKeyName)
            Else
                vParentNode.Nodes.Add(SubKeyName & " : " & strDescription)
            End If
        Next
        Return vParentNode
    End Function

    ''' <summary>
    ''' Returns the value named "description" in any letter case, or "" when the entry has none. The
    ''' key is looked up directly under StartReg.
    ''' </summary>
    Public Function GetEntryDescription(ByVal vKeyName As String) As String
        ' Get the description from the entry (if exists)
        Dim RegSubKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StartReg & vKeyName)
        Dim RegKeyDesc As String = ""
        Dim Valuename As String

        For Each Valuename In RegSubKey.GetValueNames
            If LCase(Valuename) = "description" Then
                RegKeyDesc = RegSubKey.GetValue(Valuename).ToString
            End If
        Next

        GetEntryDescription = RegKeyDesc

    End Function

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect

        ' Get the port number of the selected tree item
        DrawViewGrid(e.Node.Text)

    End Sub

    Public Sub DrawViewGrid(ByVal PortText As String)

        ' Get the port number of the selected tree item
        Dim RegText As String = PortText
        Dim MyLoc As Int16 = InStr(RegText, ":")
        If MyLoc > 0 Then
            ' Node text is "port : description", as built in CreateNodes. InStr is 1-based and a
            ' space comes before the colon, so MyLoc - 2 keeps only the port. For "5000 : Sales"
            ' the colon is at 6, and Substring(0, 4) gives "5000".
            RegText = RegText.Substring(0, (MyLoc - 2))
        End If

        If RegText <> "TDSS Config Ports" Then
            Dim dtDataTable As DataTable = New DataTable()
            Dim NewKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StartReg & RegText)

            ' Each draw names its table by the clock's ticks, so the name differs from
            ' LastTableName and the block below replaces the table already shown.
            Dim strTableName As String = "TDSS_" & Now().Ticks
            If strTableName <> LastTableName Then
                ' DataSet1 holds only the current table. The previous one is removed and the grid
                ' unbound before the new table is added.
                If Not DataSet1.Tables(LastTableName) Is Nothing Then
                    DataSet1.Tables.Remove(LastTableName)
                    DataSet1.Clear()
                    DataGridView1.DataSource = Nothing
                    DataGridView1.Rows.Clear()
                    DataGridView1.Columns.Clear()
                    DataGridView1.Refresh()
                End If
                dtDataTable.TableName = strTableName
                dtDataTable.Columns.Add("Attribute", GetType(System.String))
                dtDataTable.Columns.Add("Value", GetType(System.String))

                ' First row is always the port number

                dtDataTable.Rows.Add("Port", RegText)

                ' Now read every subkey in selected port number
                Dim Valuename As String

                For Each Valuename In NewKey.GetValueNames
                    ' Every registry value becomes a row, read as text.
                    dtDataTable.Rows.Add(Valuename, NewKey.GetValue(Valuename).ToString)
                Next

                ' Write datatable to DataSet
                DataSet1.Tables.Add(dtDataTable)
                With DataGridView1
                    .AllowUserToAddRows = False
                    .AllowUserToDeleteRows = False
                    .AllowDrop = False
                    ' The view grid is read-only; editing happens in EditGrid after EditButton
                    ' copies the rows across.
                    .ReadOnly = True
                    .AutoGenerateColumns = True
                    .DataSource = DataSet1
                    .DataMember = strTableName
                End With
            End If
            LastTableName = strTableName
            ' Edit and Delete become available only once an entry has been shown.
            EditButton.Enabled = True
            DeleteButton.Enabled = True
            blEditGridChanged = False
        End If

    End Sub

    Private Sub EditGrid_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles EditGrid.CellValueChanged

        blEditGridChanged = True

    End Sub

    ''' <summary>
    ''' This fires while the user is typing, before the value is committed, so an edit still open in
    ''' its cell also counts as a change.
    ''' </summary>
    Private Sub EditGrid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditGrid.CurrentCellDirtyStateChanged

        blEditGridChanged = True

    End Sub

    Private Sub NewButton_Click(sender As Object, e As EventArgs) Handles NewButton.Click

        ' Test if edit grid contents changed
        Dim intRetCode As Integer = TestEditGrid("start a new DSN")
        ' TestEditGrid returns 0 when nothing changed, so only an explicit No cancels.
        If intRetCode = vbNo Then
            Exit Sub
        End If

        Dim AttrColumn As New DataGridViewTextBoxColumn
        Dim ValuesColumn As New DataGridViewTextBoxColumn

        AttrColumn.HeaderText = "Attribute"
        AttrColumn.Name = "Attribute"
        ValuesColumn.HeaderText = "Value"
        ValuesColumn.Name = "Value"
        With EditGrid
            .Columns.Clear()
            .Columns.Add(AttrColumn)
            .Columns.Add(ValuesColumn)
            .Rows.Add("Port", "")
            .Rows.Add("Description", "")
            .Rows.Add("TargetDSN", "")
            ' The 64Bit default follows whether the x64 service exists on this machine.
            If labService64.Text.Equals("Not Available") Then
                .Rows.Add("64Bit", "N")
            Else
                .Rows.Add("64Bit", "Y")
            End If
            .Rows.Add("LogFile", "")
            .Rows.Add("SortId", "")
            .Rows.Add("Collation", "")
            .AutoGenerateColumns = True
        End With

        ' Cleared after the template rows are added, so the template itself does not count as an
        ' unsaved edit.
        blEditGridChanged = False
        SaveButton.Enabled = True


    End Sub

    ''' <summary>
    ''' Returns 0 when the edit grid is unchanged, otherwise the MsgBox result, vbYes or vbNo.
    ''' </summary>
    Public Function TestEditGrid(EditText As String) As Integer

        Dim intRetCode As Integer = 0 ' Assume everything is OK

        If blEditGridChanged = True Then
            intRetCode = MsgBox("Edit grid changed. Drop changes and " & EditText & " ?", vbYesNo)
            If blIsLog = True Then
                WriteLog("Edit grid changed.")
            End If
        End If

        TestEditGrid = intRetCode
    End Function

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click

        ' Save processing
        ' Some testing carried out to test whether entry is valid or not

        Dim x, y As Integer

        ' EditGrid allows user-added rows, so RowCount includes the empty new row at the end.
        ' Fewer than 4 means fewer than three real rows, and the loops below stop at RowCount - 2
        ' for the same reason.
        If EditGrid.RowCount < 4 Then
            MsgBox("Too few attributes to be able to process this request ( Port,  DSN and 64Bit) are required.", vbCritical)
            If blIsLog Then
                WriteLog("Missing Attribute.")
            End If
            Exit Sub
        End If
        Dim intRetCode As Integer
        Dim strChkStr As String
        Dim strNewRegPortPath As String
        Dim strNewPortPath As String

        ' Make sure port entry exists

        Dim strAttrVal As String = GetAttrVal(EditGrid, "Port")
        If Len(strAttrVal) < 1 Then
            MsgBox("You must have a Port attribute and value.", vbCritical)
            If blIsLog Then
                WriteLog("Missing Port / Value.")
            End If
            Exit Sub
        End If

        ' Port entry must be in between 512 and 65535

        If Val(strAttrVal) < 512 Or Val(strAttrVal) > 65535 Then
            MsgBox("Port value should be between 512 and 65535.", vbCritical)
            If blIsLog Then
                WriteLog("Port value incorrect.")
            End If
            Exit Sub
        End If

        strNewRegPortPath = StartReg & strAttrVal
        strNewPortPath = strAttrVal

        ' Make sure the Target DSN attribute exists

        strAttrVal = GetAttrVal(EditGrid, "TargetDSN")
        If Len(strAttrVal) < 1 Then
            MsgBox("You must have a TargetDSN attribute and value.", vbCritical)
            If blIsLog Then
                WriteLog("Missing TargetDSN.")
            End If
            Exit Sub
        End If

        ' Make sure 64-bit attribute added  to Edit Grid

        strAttrVal = GetAttrVal(EditGrid, "64Bit")
        ' 64Bit must be exactly one character; Y or N in either case is accepted.
        If Len(strAttrVal) <> 1 Then
            MsgBox("The attribute 64Bit needs to be set to a Y or N.", vbCritical)
            If blIsLog Then
                WriteLog("Missing Attribute 64Bit.")
            End If
            Exit Sub
        End If

        ' Attribute value for 64-bit must be Y or N

        strChkStr = UCase(strAttrVal)
        If strChkStr <> "Y" And strChkStr <> "N" Then
            MsgBox("The attribute 64bit needs to be set to a Y or N.", vbCritical)
            If blIsLog Then
                WriteLog("Attribute 64Bit incorrectly set.")
            End If
            Exit Sub
        End If

        Dim intBitSize As Integer
        ' Bit size (32-bit or 64-bit)

        If labService64.Text.Equals("Not Available") And UCase(strAttrVal) = "Y" Then
            intRetCode = MsgBox("You will not be able to use this setup on this machine as 64-bit is not available. " & vbCrLf & _
                                    "Do you still wish to save this ?", vbYesNo)
            If blIsLog Then
                WriteLog("Can't use 64Bit setup here.")
            End If
            If intRetCode = vbNo Then
                Exit Sub
            End If
        End If
        If UCase(strAttrVal) = "Y" Then
            intBitSize = 64
            If blIsLog Then
                WriteLog("64-Bit Yes")
            End If
        Else
            intBitSize = 32
            If blIsLog Then
                WriteLog("32-Bit Yes")
            End If
        End If

        ' Attribute names must be unique ignoring case, since registry value names are
        ' case-insensitive.
        For x = 0 To EditGrid.RowCount - 2
            strChkStr = LCase(Convert.ToString(EditGrid.Rows(x).Cells(0).Value))
            If Len(strChkStr) > 0 Then
                For y = x + 1 To EditGrid.RowCount - 2
                    If strChkStr = LCase(Convert.ToString(EditGrid.Rows(y).Cells(0).Value)) Then
                        MsgBox("There is more than one row with the attribute : " & strChkStr, vbCritical)
                        If blIsLog Then
                            WriteLog("Duplicate attribute : " & strChkStr)
                            Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                Next
            End If
        Next

        ' Looks OK so write registry !
        ' If Port number registry entry already exists  ask to delete entry

        If Not Registry.LocalMachine.OpenSubKey(strNewRegPortPath) Is Nothing Then
            If MsgBox("Are you sure you wish to replace the existing entry ?", vbYesNo) = vbNo Then
                Exit Sub
            End If
            If blIsLog = True Then
                WriteLog("Replace existing reg entry.")
            End If
            ' The existing entry is deleted rather than merged, so values not listed in the grid
            ' are dropped. DeleteSubKey fails if the entry has subkeys of its own.
            Registry.LocalMachine.DeleteSubKey(strNewRegPortPath)
        End If


        ' Now create new entry in Edit Grid
        Dim NewRegKey As RegistryKey = Registry.LocalMachine.CreateSubKey(strNewRegPortPath)
        Dim strRegName As String
        Dim strRegVal As String
        For x = 0 To EditGrid.RowCount - 2
            strRegName = Convert.ToString(EditGrid.Rows(x).Cells(0).Value)
            strRegVal = ""
            If Not EditGrid.Rows(x).Cells(1).Value Is Nothing Then
                strRegVal = EditGrid.Rows(x).Cells(1).Value.ToString()
            End If
            If Len(strRegName) > 0 Then
                ' Port is the key name, so it is not also stored as a value.
                If LCase(strRegName) <> "port" Then
                    ' Rows with an empty attribute name are skipped; an empty value is stored as
                    ' "".
                    NewRegKey.SetValue(strRegName, strRegVal)
                End If
            End If
        Next
        NewRegKey.Close()

        If blIsLog Then
            WriteLog("Registry Written")
        End If

        intRetCode = ServiceExists("Valdalor TDS Server")
        Dim intRetCode64 As Integer = ServiceExists("Valdalor TDS Server x64")
        'Handle 32 bit services
        If intBitSize = 32 Then
            If labService32.Text = "Running" Then
                intRetCode = MsgBox("Do you wish to restart the 32-bit service to implement your changes ?", vbYesNo)
                If intRetCode = vbYes Then
                    ' Restart means stop and then start; the start is attempted only when the stop
                    ' returned 0.
                    intRetCode = ServiceStop("Valdalor TDS Server")
                    If intRetCode = 0 Then
                        intRetCode = ServiceStart("Valdalor TDS Server")
                    End If
                End If
            ElseIf Not labService32.Text.Equals("Not Available") Then
                intRetCode = MsgBox("Do you wish to start the 32-bit service to implement your changes ?", vbYesNo)
                If intRetCode = vbYes Then
                    intRetCode = ServiceStart("Valdalor TDS Server")
                End If
            End If
        Else
            ' With no x64 service, a 64-bit entry is saved without any service prompt.
            If Not labService64.Text.Equals("Not Available") Then
                'Handle 64 bit services
                If labService64.Text = "Running" Then
                    intRetCode = MsgBox("Do you wish to restart the 64-bit service to implement your changes ?", vbYesNo)
                    If intRetCode = vbYes Then
                        intRetCode = ServiceStop("Valdalor TDS Server x64")
                        If intRetCode = 0 Then
                            intRetCode = ServiceStart("Valdalor TDS Server x64")
                        End If
                    End If
                Else
                    intRetCode = MsgBox("Do you wish to start the 64-bit service to implement your changes ?", vbYesNo)
                    If intRetCode = vbYes Then
                        intRetCode = ServiceStart("Valdalor TDS Server x64")
                    End If
                End If
            End If
        End If

        ServiceButtonControl()

        ' The form is rebuilt first, then the saved entry is shown again by its port text.
        RefreshRegTree(e)
        DrawViewGrid(strNewPortPath)

    End Sub

    ''' <summary>
    ''' Returns the value of the first row whose attribute matches AttrName in any letter case, or
    ''' "" when none does. The grid's last row is never read, since it is taken to be the new-row
    ''' placeholder.
    ''' </summary>
    Public Function GetAttrVal(sourceGrid As DataGridView, AttrName As String)
        Dim intCount As Integer
        GetAttrVal = ""
        For intCount = 0 To sourceGrid.RowCount - 2
            If sourceGrid.Rows(intCount).Cells(0).Value Is Nothing Then

            Else
                If LCase(AttrName) = LCase(sourceGrid.Rows(intCount).Cells(0).Value.ToString()) Then
                    GetAttrVal = Convert.ToString(sourceGrid.Rows(intCount).Cells(1).Value)
                    ' Setting the counter past the upper bound ends the For loop after the first
                    ' match.
                    intCount = sourceGrid.RowCount
                End If
            End If
        Next

    End Function

    Private Sub DeleteButton_Click(sender As Object, e As EventArgs) Handles DeleteButton.Click

        'Delete Entry Processing


        Dim ViewGrid As DataGridView = DataGridView1

        ' Port is always the first row DrawViewGrid adds, so GetAttrVal finds it even though it
        ' skips the grid's last row.
        Dim strKeyToDelete As String = StartReg & GetAttrVal(ViewGrid, "Port")

        If Not Registry.LocalMachine.OpenSubKey(strKeyToDelete) Is Nothing Then
            If MsgBox("Are you sure you wish to delete the existing entry ?", vbYesNo) = vbNo Then
                Exit Sub
            End If
            ' DeleteSubKey removes only an entry that has no subkeys.
            Registry.LocalMachine.DeleteSubKey(strKeyToDelete)
            RefreshRegTree(e)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole form, not just the tree. All controls are discarded, and
    ''' InitializeComponent creates new ones, including a new DataSet1. Form1_Load then runs again
    ''' with its registry and service checks, which can exit the application. Labels, the edit grid
    ''' and the button states all return to what the designer and Load set.
    ''' </summary>
    Public Sub RefreshRegTree(e As EventArgs)

        ' Delete the treeview and draw it again with new contents 
        Me.Controls.Clear()
        InitializeComponent()
        ' Load reads neither sender nor e, so the EventArgs is passed for both.
        Form1_Load(e, e)
        blEditGridChanged = False

    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Fom closing. Check what has happenned before exiting.

        ' Commits an edit still open in its cell, so that it counts as a change where the grid
        ' raises no CurrentCellDirtyStateChanged while the user types (Mono).
        EditGrid.EndEdit()
        If blEditGridChanged = True Then
            If MsgBox("Are you sure you wish to close without saving?", vbYesNo) = vbNo Then
                ' Cancelling keeps the form open with the unsaved edit.
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub EditButton_Click(sender As Object, e As EventArgs) Handles EditButton.Click
        Dim intRetCode As Integer = TestEditGrid("copy the details over")
        If intRetCode = vbNo Then
            Exit Sub
        End If

        Dim SourceGrid As DataGridView = DataGridView1
        Dim TargetGrid As DataGridView = EditGrid

        ' Get rows out first. Indirectly remove binding.
        Dim rows As New List(Of DataGridViewRow)
        ' Rows of a data-bound grid cannot be added to another grid, so each row is cloned and its
        ' values are copied cell by cell.
        For Each r As DataGridViewRow In SourceGrid.Rows
            If Not r.IsNewRow Then
                Dim r2 As DataGridViewRow = DirectCast(r.Clone(), DataGridViewRow)
                For Each c As DataGridViewCell In r.Cells
                    r2.Cells(c.ColumnIndex).Value = c.Value
                Next
                rows.Add(r2)
            End If
        Next
        ' Now that no rows contained in SourceGrid are bound, you can switch the DataSource.
        ' Clear columns.
        TargetGrid.Columns.Clear()
        ' Clone columns in addition to rows.
        For Each c As DataGridViewColumn In SourceGrid.Columns
            TargetGrid.Columns.Add(DirectCast(c.Clone(), DataGridViewColumn))
        Next
        ' Add cloned rows and columns to TargetGrid.
        TargetGrid.Rows.AddRange(rows.ToArray())

        EditGrid.AutoGenerateColumns = True

        ' Save becomes available only after New or Edit fills the grid.
        SaveButton.Enabled = True

    End Sub
    Public Function ServiceStaus(ServiceName As String) As Integer

        ' Check is Service Name  In Stopped state, else return fail code
        ' sc query state=all | find "SERVICE_NAME"

        ServiceStaus = -1

        Dim sc As New ServiceController(ServiceName)

        ' StartPending counts as running, so a service that is still starting is not offered a
        ' Start button.
        If sc.Status.Equals(ServiceControllerStatus.Running) Or sc.Status.Equals(ServiceControllerStatus.StartPending) Then
            ServiceStaus = 0
        End If

    End Function

    ''' <summary>
    ''' Returns 0 when a service with this service name (not display name) is installed, -1
    ''' otherwise.
    ''' </summary>
    Public Function ServiceExists(ServiceName As String) As Integer


        Dim services() As ServiceController = ServiceController.GetServices()

        ServiceExists = -1

        For Each service As ServiceController In services
            If service.ServiceName = ServiceName Then
                ServiceExists = 0
                Exit For
            End If
        Next

    End Function

    Public Function ServiceStart(ServiceName As String) As Integer

        Dim sc As New ServiceController(ServiceName)
        Dim intReturnCode As Integer = -1
        Dim dateToQuitLoop As DateTime
        Dim strStoppedReason As String = ""
        Dim strServiceType As String

        Me.Cursor = Cursors.WaitCursor

        strServiceType = "N"

        ' Make sure we pass just the type of service to the registry verification.

        If ServiceName.Substring((ServiceName.Length - 1), 1) = "4" Then
            strServiceType = "Y"
        End If

        ' Make sure matching bitsized reg entry exists first before starting services

        intReturnCode = CheckRegForBitSize(strServiceType)

        If intReturnCode <> 0 Then
            If strServiceType = "Y" Then
                strServiceType = "64Bit"
            Else
                strServiceType = "32Bit"
            End If
            MsgBox("There are no " & strServiceType & " registry entries setup yet.")
        Else

            ' Only if the service is stopped we can try and start it

            If sc.Status.Equals(ServiceControllerStatus.Stopped) Then

                'try to start it.
                Try
                    sc.Start()
                    intReturnCode = 0

                Catch e As Exception
                    If blIsLog = True Then
                        intReturnCode = WriteLog("Reg start exception : " & e.Message)
                    End If
                    intReturnCode = -1
                End Try

                ' Try for a minute to check if service is started, unless Start threw
                dateToQuitLoop = DateAdd(DateInterval.Minute, 1, Now())
                ' DateDiff stays negative while Now is still before the deadline.
                While intReturnCode = 0 And DateDiff(DateInterval.Second, dateToQuitLoop, Now()) < 0
                    sc.Refresh()
                    If sc.Status.Equals(ServiceControllerStatus.Running) Then
                        Exit While
                    End If
                    Thread.Sleep(500)
                End While

                ' If after timeout loop the Service is still running, return fail

                If Not sc.Status.Equals(ServiceControllerStatus.Running) Then
                    intReturnCode = -1
                End If

            Else
                'If status was not stopped instead of "retrying" on the start, we just popup a note
                'that the service is in the wrong state. On a subsequent button push, the click
                'event should handle the attempt to start.
                MsgBox("The " & ServiceName & " failed to be started as the service is " & sc.Status.ToString, vbCritical)
            End If

            ' Control Status message box showing whether services worked or not

            If intReturnCode = 0 Then
                If ServiceName.Substring((ServiceName.Length - 1), 1) = "4" Then
                    labService64.Text = "Running"
                Else
                    labService32.Text = "Running"
                End If
            Else
                ' On failure the service executable is run directly to capture its error text, see
                ' GetFailedServiceError.
                strStoppedReason = GetFailedServiceError(ServiceName)
                MsgBox("The " & ServiceName & " failed to be started." & vbCrLf & _
                           strStoppedReason, vbCritical)
                If ServiceName.Substring((ServiceName.Length - 1), 1) = "4" Then
                    labService64.Text = "Unknown Status"
                Else
                    labService32.Text = "Unknown Status"
                End If
            End If
        End If

        ServiceStart = intReturnCode

        Me.Cursor = Cursors.Default

    End Function

    ''' <summary>
    ''' Only a Running service is stopped. Any other state, including already Stopped, returns -1
    ''' and sets the label to "Unknown Status", which leaves both of that service's buttons
    ''' disabled.
    ''' </summary>
    Public Function ServiceStop(ServiceName As String) As Integer
        ' Stop processing

        Dim sc As New ServiceController(ServiceName)
        Dim intReturnCode As Integer = -1
        Dim dateToQuitLoop As DateTime

        Me.Cursor = Cursors.WaitCursor

        ' Only if the service is running can it stop  it
        If sc.Status.Equals(ServiceControllerStatus.Running) Then
            'try to stop it.
            Try

                sc.Stop()
                intReturnCode = 0

            Catch e As Exception
                MsgBox("Stop Failed : " & e.Message)
                intReturnCode = -1
            End Try

            ' Try for up to 2 minutes to stop the service, unless Stop threw

            dateToQuitLoop = DateAdd(DateInterval.Minute, 2, Now())
            While intReturnCode = 0 And DateDiff(DateInterval.Second, dateToQuitLoop, Now()) < 0
                sc.Refresh()
                If sc.Status.Equals(ServiceControllerStatus.Stopped) Then
                    Exit While
                End If
                Thread.Sleep(500)
            End While

            ' If after timeout loop the Service is still running, return fail

            If Not sc.Status.Equals(ServiceControllerStatus.Stopped) Then
                MsgBox("The " & ServiceName & " failed to be stopped.", vbCritical)
                intReturnCode = -1
            End If

        End If

        ' If stopped OK sent control message, instruct the correct stop message

        If intReturnCode = 0 Then
            If ServiceName.Substring((ServiceName.Length - 1), 1) = "4" Then
                labService64.Text = "Stopped"
            Else
                labService32.Text = "Stopped"
            End If
        Else
            If ServiceName.Substring((ServiceName.Length - 1), 1) = "4" Then
                labService64.Text = "Unknown Status"
            Else
                labService32.Text = "Unknown Status"
            End If
        End If

        ServiceStop = intReturnCode

        Me.Cursor = Cursors.Default

    End Function

    ''' <summary>
    ''' The label text is the only service state the form keeps. "Not Available" and "Unknown
    ''' Status" match no Case, so both buttons of that service stay disabled.
    ''' </summary>
    Public Sub ServiceButtonControl()

        'Depending on the status of the services,  set buttons available as start or stop

        StartServ32.Enabled = False
        StopServ32.Enabled = False
        StartServ64.Enabled = False
        StopServ64.Enabled = False

        Select Case labService32.Text
            Case "Running"
                StopServ32.Enabled = True
            Case "Stopped"
                StartServ32.Enabled = True
        End Select
        Select Case labService64.Text
            Case "Running"
                StopServ64.Enabled = True
            Case "Stopped"
                StartServ64.Enabled = True
        End Select

    End Sub

    Private Sub StartServ32_Click(sender As Object, e As EventArgs) Handles StartServ32.Click

        ServiceStart("Valdalor TDS Server")
        ServiceButtonControl()

    End Sub

    Private Sub StopServ32_Click(sender As Object, e As EventArgs) Handles StopServ32.Click

        ServiceStop("Valdalor TDS Server")
        ServiceButtonControl()

    End Sub

    Private Sub StopServ64_Click(sender As Object, e As EventArgs) Handles StopServ64.Click

        ServiceStop("Valdalor TDS Server x64")
        ServiceButtonControl()

    End Sub

    Private Sub StartServ64_Click(sender As Object, e As EventArgs) Handles StartServ64.Click

        ServiceStart("Valdalor TDS Server x64")
        ServiceButtonControl()

    End Sub

    Private Sub ButtonExport_Click(sender As Object, e As EventArgs) Handles ButtonExport.Click

        ' Export Registry Entries
        ' It uses the inbuilt REG Export command 
        ' The parameters could be a bit iffy. We ask if a change has been made before running the command.

        Dim objReg As New Process
        Dim strParm As String
        Dim DialogBox As New SaveFileDialog()
        Dim strFileName As String

        If blEditGridChanged = True Then
            If MsgBox("Are you sure you wish to export without saving the current edit?", vbYesNo) = vbNo Then
                Exit Sub
            End If
        End If

        ' Standard dialogue box with specified filter and return name

        DialogBox.Filter = "Registration Files (*.reg)|*.reg|Text file (*.txt)|*.txt"
        If DialogBox.ShowDialog() = DialogResult.OK Then
            strFileName = DialogBox.FileName
            ' reg.exe takes the key without a trailing backslash, so the one StartReg ends with is
            ' cut off. Both paths are quoted because they may contain spaces.
            strParm = "/C reg.exe export " & Chr(34) & "HKEY_LOCAL_MACHINE\" & StartReg.Substring(0, StartReg.Length - 1) & Chr(34) & " " & Chr(34) & strFileName & Chr(34)

            ' If there are any 64-bit entries the 32-bit ones are held in a different registry area
            ' If 64-bit is available put its contents into the file

            If Not labService64.Text = "Not Available" Then
                ' /reg:32 makes reg.exe use the 32-bit registry view. It is added whenever the x64
                ' service exists.
                strParm = strParm & " /reg:32"
            End If

            ' Hide the output from the file in the output window

            strParm = strParm & " > NULL"
            With objReg
                .StartInfo.FileName = "cmd.exe"
                .StartInfo.WorkingDirectory = Environ("TEMP")
                .StartInfo.Arguments = strParm
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                .Start()
                ' Blocks until reg.exe exits. Its exit code is not read, so the message below
                ' appears either way.
                .WaitForExit()
            End With

            ' Let user know the file has been created

            MsgBox("Registry Details exported as : " & strFileName)

        End If

    End Sub

    Private Sub ButtonImport_Click(sender As Object, e As EventArgs) Handles ButtonImport.Click

        ' Import Reg entries
        ' It uses the inbuilt REG Import screen 
        ' The parameters could be a bit iffy. We ask if a change has been made before running the command.

        Dim objReg As New Process
        Dim strParm As String
        Dim DialogBox As New OpenFileDialog()
        Dim strFileName As String

        ' Make user certain they don't batch up a few edits before importing. 
        If MsgBox("Are you sure you wish to replace your current registry entries?", vbYesNo) = vbNo Then
            Exit Sub
        End If

        ' Standard dialogue box with specified filter and return name

        DialogBox.Filter = "Registration Files (*.reg)|*.reg|Text file (*.txt)|*.txt"
        ' Once reg.exe has taken the chosen file, the whole StartReg tree is deleted and the file
        ' imported again, so afterwards the registry holds only what the file restores.
        If DialogBox.ShowDialog() = DialogResult.OK Then
            strFileName = DialogBox.FileName
            strParm = "/C reg.exe import " & Chr(34) & strFileName & Chr(34)

            ' If 64-bit is available snapshot both sets of registry settings for 32 and 64 bit

            ' Uses the same /reg:32 rule as export, so import writes the view that export read.
            If Not labService64.Text = "Not Available" Then
                strParm = strParm & " /reg:32"
            End If

            ' Hide the output from the file in the output window
            strParm = strParm & " > NULL"
            With objReg
                .StartInfo.FileName = "cmd.exe"
                .StartInfo.WorkingDirectory = Environ("TEMP")
                .StartInfo.Arguments = strParm
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                .Start()
                .WaitForExit()
                ' A file that reg.exe refuses leaves the current entries as they were.
                If .ExitCode <> 0 Then
                    MsgBox("Registry Details could not be imported from : " & strFileName, vbCritical)
                    Exit Sub
                End If
                Registry.LocalMachine.DeleteSubKeyTree(StartReg)
                .Start()
                .WaitForExit()
            End With


            ' The services are checked and the registry tree is refreshed on the current 'monitor'

            ServiceButtonControl()
            ' Load runs again. If the file did not recreate StartReg, Load reports the key as
            ' missing and exits.
            RefreshRegTree(e)

            ' Let user know the reg entries have been imported

            MsgBox("Registry Details Imported")

        End If

    End Sub

    ''' <summary>
    ''' Returns 0 if any direct subkey of StartReg has a 64Bit value equal to BitSize ignoring case,
    ''' -1 otherwise. BitSize "Y" matches a stored "y".
    ''' </summary>
    Public Function CheckRegForBitSize(BitSize As String)

        ' Checks whether 64-bit reg entries are defined and returns -1 is they aren't 

        Dim intRetCodeLocal As Integer

        ' Assume fail
        intRetCodeLocal = -1

        ' Checking using bit size.
        ' Get every sub key under the start reg point
        ' Loop through every key to find value
        ' Test the value name is 64bit and == the parameter value passed BitSize
        '    eg : 64bit = Y
        '
        ' To test for 32-bit we call this function with parameter N

        Dim RegSubKey As RegistryKey

        Dim valueName As String
        For Each strKeyName As String In Registry.LocalMachine.OpenSubKey(StartReg).GetSubKeyNames()
            RegSubKey = Registry.LocalMachine.OpenSubKey(StartReg & strKeyName)
            For Each valueName In RegSubKey.GetValueNames()
                If LCase(valueName) = "64bit" Then
                    If LCase(RegSubKey.GetValue(valueName).ToString) = LCase(BitSize) Then
                        intRetCodeLocal = 0
                        ' Leaves only the value loop; the check below ends the key loop.
                        Exit For
                    End If
                End If
            Next
            If intRetCodeLocal = 0 Then
                Exit For
            End If
        Next

        Return intRetCodeLocal

    End Function

    ''' <summary>
    ''' Reads the service's ImagePath and drops everything from the first "/" on. It runs that
    ''' command with /w, sends standard error to a temp file, and returns the file's text.
    ''' "C:\svc\server.exe /x" runs as "C:\svc\server.exe  /w 2&gt; &lt;tempfile&gt;".
    ''' </summary>
    Public Function GetFailedServiceError(ServiceName As String) As String

        ' Windows doesn't give a reason for not starting a service. 
        ' All commercial software runs windows terminal from cmd.exe and pulls output from there.
        ' So,  run command line from Windows terminal from the service imagePath
        ' The imagePath may also have arguments appended onto the end of the path

        ' Part 1 : Path and runtime switch removal.
        ' As commands from TDSS are case sensitive , the reg value needs to be extracted from windows reg program

        Dim strStoppedReason As String = ""

        Dim objReg As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName)

        Dim objCMD As New Process
        Dim cmnd As String
        Dim MyLoc As Int32

        ' We will try and capture any errors by opening a file called error 
        ' Windows does not allow special TDSS output to be displayed,  even in an output window

        Dim ErrorTempDirectory As String = Environ("TEMP")
        ' Falls back to the profile's local temp folder when TEMP is unset.
        If Len(ErrorTempDirectory) = 0 Then
            ErrorTempDirectory = Environ("USERPROFILE") & "\AppData\Local\Temp"
        End If

        cmnd = objReg.GetValue("ImagePath").ToString()

        MyLoc = InStr(cmnd, "/")

        If MyLoc > 0 Then
            cmnd = cmnd.Substring(0, MyLoc - 1)
        End If

        ' The name carries yyyyMMddhhmmss on the 12-hour clock, so two failures in the same second
        ' share one file name.
        ErrorTempDirectory = ErrorTempDirectory & "\" & "Valdalor_TDSS_Error_" & Format(Now(), "yyyyMMddhhmmss") & ".log"
        ' Only standard error goes to the file; standard output is redirected to this process and
        ' not read.
        cmnd = cmnd & " /w 2> " & Chr(34) & ErrorTempDirectory & Chr(34)

        ' Part 2 : Get the output from windows

        With objCMD
            .StartInfo.FileName = "cmd.exe"
            .StartInfo.WorkingDirectory = Environ("TEMP")
            .StartInfo.Arguments = " /c " & Chr(34) & cmnd & Chr(34)
            If blIsLog Then
                WriteLog("Trying command : " & cmnd)
            End If
            .StartInfo.UseShellExecute = False
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.CreateNoWindow = True
            .Start()
            .WaitForExit()
        End With

        ' Part 3 : Read  output. Return to user.

        strStoppedReason = My.Computer.FileSystem.ReadAllText(ErrorTempDirectory)
        ' Line breaks are removed so the reason sits on one line of the message box.
        strStoppedReason = strStoppedReason.Replace(vbCr, "").Replace(vbLf, "")
        ' The temp file is deleted once it has been read.
        My.Computer.FileSystem.DeleteFile(ErrorTempDirectory)
        If blIsLog Then
            WriteLog("Failed : " & strStoppedReason)
        End If

        Return strStoppedReason

    End Function

    Private Sub EditGrid_MouseClick(sender As Object, e As MouseEventArgs) Handles EditGrid.MouseClick

        ' Handle managing rows in the edit grid
        ' Add a right mouse click function so that users can delete a row if necessary.

        ' Allow edit only via the right mouse menu

        If e.Button = MouseButtons.Right Then
            Dim RowIndex As Integer = EditGrid.HitTest(e.X, e.Y).RowIndex

            ' Excludes the header (-1) and the last row, which is the new-row placeholder.
            If RowIndex > -1 And RowIndex < EditGrid.Rows.Count - 1 Then

                ' Kept in a field because the menu's click event carries no row.
                EditRowIndex = RowIndex

                Dim AttrName As String = Convert.ToString(EditGrid.Rows(RowIndex).Cells(0).Value)

                Dim NewEditMenu As New ContextMenuStrip()

                NewEditMenu.Name = "ContextEdit"

                NewEditMenu.Items.Add("Delete row - " & AttrName)
                ' A new menu and handler are created on every right click.
                AddHandler NewEditMenu.ItemClicked, AddressOf ContextEditClick
                NewEditMenu.Show(EditGrid, New Point(e.X, e.Y))
            End If
        End If
    End Sub

    Private Sub ContextEditClick(sender As Object, e As ToolStripItemClickedEventArgs)

        EditGrid.Rows.Remove(EditGrid.Rows(EditRowIndex))
        ContextEdit.Close()

    End Sub

    ''' <summary>
    ''' Returns 0 on success and -1 on an IOException, which is also shown in a message box. Other
    ''' exceptions are not caught.
    ''' </summary>
    Public Function WriteLog(LogMessage As String) As Integer

        ' Writes optional log data to a file.

        Dim LogWriter As System.IO.StreamWriter
        WriteLog = -1
        Try
            If Not System.IO.File.Exists(LogFileName) Then
                LogWriter = System.IO.File.CreateText(LogFileName)
            Else
                LogWriter = System.IO.File.AppendText(LogFileName)
            End If

            ' hh is the 12-hour clock with no AM/PM marker.
            LogWriter.WriteLine(Format(Now(), "hh:mm:ss") & " : " & LogMessage)
            LogWriter.Close()
            WriteLog = 0

        Catch e As System.IO.IOException
            MsgBox("Log file error : " & e.Message)

        End Try

    End Function

End Class
