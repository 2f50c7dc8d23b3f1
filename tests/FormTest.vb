Imports System.Reflection
Imports System.ServiceProcess

''' <summary>
''' Base of the tests: each starts from a registry of its own (MONO_REGISTRY_PATH, set by test.sh)
''' holding an empty TDS Server key and both services, stopped, and answers the message boxes and
''' file dialogs that Form1 opens.
''' </summary>
Public MustInherit Class FormTest

    Public Const Entries As String = "SOFTWARE\Valdalor Limited\TDS Server\"
    Public Const Services As String = "SYSTEM\CurrentControlSet\Services"
    Public Const Service32 As String = "Valdalor TDS Server"
    Public Const Service64 As String = "Valdalor TDS Server x64"

    Protected Form As Form1
    ''' <summary>
    ''' The text of each message box shown, in order.
    ''' </summary>
    Protected Messages As List(Of String)
    ''' <summary>
    ''' Answers for the Yes/No message boxes, in order; Yes once they run out. Others get OK.
    ''' </summary>
    Protected Answers As Queue(Of DialogResult)
    ''' <summary>
    ''' What the next file dialog is given.
    ''' </summary>
    Protected DialogFileName As String
    Private WithEvents Ticker As New Timer With {.Interval = 50}

    <SetUp>
    Public Sub ResetMachine()
        StopServices()
        DeleteKey(Entries)
        DeleteKey(Services)
        Registry.LocalMachine.CreateSubKey(Entries).Flush()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full").Flush()
        RegisterService(Service32, "TDSServer.exe")
        RegisterService(Service64, "TDSServer.exe")
        Form = Nothing
        Messages = New List(Of String)
        Answers = New Queue(Of DialogResult)
        Ticker.Start()
    End Sub

    <TearDown>
    Public Sub CloseForm()
        If Form IsNot Nothing Then
            Form.blEditGridChanged = False
            Form.Close()
            Form.Dispose()
        End If
        Ticker.Stop()
        StopServices()
    End Sub

    ''' <summary>
    ''' Mono's registry forgets only the key it deletes, under the name it was deleted by, and not
    ''' the subkeys it has read, so those go first; Form1's keys go by the names Form1 uses.
    ''' </summary>
    Protected Shared Sub DeleteKey(ByVal KeyName As String)
        Dim Key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
        If Key IsNot Nothing Then
            For Each SubKeyName As String In Key.GetSubKeyNames()
                DeleteKey(KeyName.TrimEnd("\"c) & "\" & SubKeyName)
            Next
            Registry.LocalMachine.DeleteSubKey(KeyName)
        End If
    End Sub

    Protected Sub RegisterService(ByVal ServiceName As String, ByVal ImagePath As String)
        Dim ServiceKey As RegistryKey = Registry.LocalMachine.CreateSubKey(Services & "\" & ServiceName)
        ServiceKey.SetValue("DisplayName", ServiceName)
        ServiceKey.SetValue("ImagePath", ImagePath)
        ServiceKey.Flush()
    End Sub

    Private Sub StopServices()
        For Each Service As ServiceController In ServiceController.GetServices()
            If Service.Status = ServiceControllerStatus.Running Then
                Service.Stop()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes an entry from pairs of value names and values.
    ''' </summary>
    Protected Sub WriteEntry(ByVal Port As String, ByVal ParamArray NamesAndValues As String())
        Dim EntryKey As RegistryKey = Registry.LocalMachine.CreateSubKey(Entries & Port)
        For Index As Integer = 0 To NamesAndValues.Length - 1 Step 2
            EntryKey.SetValue(NamesAndValues(Index), NamesAndValues(Index + 1))
        Next
        EntryKey.Flush()
    End Sub

    ''' <summary>
    ''' The entry's values as "name=value" in name order, joined by "; ", or Nothing when it is gone.
    ''' </summary>
    Protected Function ReadEntry(ByVal Port As String) As String
        Dim EntryKey As RegistryKey = Registry.LocalMachine.OpenSubKey(Entries & Port)
        If EntryKey Is Nothing Then
            Return Nothing
        End If
        Return String.Join("; ", EntryKey.GetValueNames().OrderBy(Function(Name) Name).Select(Function(Name) Name & "=" & EntryKey.GetValue(Name).ToString()))
    End Function

    Protected Function OpenForm() As Form1
        Form = New Form1()
        Form.StartPosition = FormStartPosition.Manual
        Form.Location = New Drawing.Point(0, 0)
        Form.Show()
        Pump()
        Return Form
    End Function

    Protected Shared Sub Pump()
        For Turn As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    Protected Function TreeEntries() As String()
        Return Form.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(Node) Node.Text).ToArray()
    End Function

    Protected Sub SelectEntry(ByVal NodeText As String)
        Form.TreeView1.SelectedNode = Form.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(Node) Node.Text = NodeText)
    End Sub

    ''' <summary>
    ''' The rows of a grid as "attribute=value", the new-row placeholder left out.
    ''' </summary>
    Protected Shared Function GridRows(ByVal Grid As DataGridView) As String()
        Return Grid.Rows.Cast(Of DataGridViewRow)().Where(Function(Row) Not Row.IsNewRow).Select(Function(Row) String.Concat(Row.Cells(0).Value, "=", Row.Cells(1).Value)).ToArray()
    End Function

    ''' <summary>
    ''' Sets the value of the edit grid's row for this attribute, adding the row when there is none.
    ''' </summary>
    Protected Sub SetEditValue(ByVal Attribute As String, ByVal Value As String)
        For Each Row As DataGridViewRow In Form.EditGrid.Rows
            If Not Row.IsNewRow AndAlso Row.Cells(0).Value.ToString() = Attribute Then
                Row.Cells(1).Value = Value
                Return
            End If
        Next
        Form.EditGrid.Rows.Add(Attribute, Value)
    End Sub

    ''' <summary>
    ''' Clicks New and fills in the template's Port and TargetDSN.
    ''' </summary>
    Protected Sub NewEntry(ByVal Port As String, ByVal TargetDSN As String)
        Form.NewButton.PerformClick()
        SetEditValue("Port", Port)
        SetEditValue("TargetDSN", TargetDSN)
    End Sub

    ''' <summary>
    ''' Mono shows message boxes and file dialogs as forms of its own; this answers them from their
    ''' modal loops.
    ''' </summary>
    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            Select Case Open.GetType().Name
                Case "MessageBoxForm"
                    Messages.Add(Field(Open, "msgbox_text").ToString())
                    If CType(Field(Open, "msgbox_buttons"), MessageBoxButtons) = MessageBoxButtons.OK Then
                        Open.DialogResult = DialogResult.OK
                    ElseIf Answers.Count > 0 Then
                        Open.DialogResult = Answers.Dequeue()
                    Else
                        Open.DialogResult = DialogResult.Yes
                    End If
                Case "DialogForm"
                    Dim Dialog As Object = Field(Open, "owner")
                    CType(Field(Dialog, "fileNameComboBox"), ComboBox).Text = DialogFileName
                    CType(Field(Dialog, "openSaveButton"), Button).PerformClick()
            End Select
        Next
    End Sub

    Private Shared Function Field(ByVal Owner As Object, ByVal Name As String) As Object
        Dim Type As Type = Owner.GetType()
        While Type.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
            Type = Type.BaseType
        End While
        Return Type.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Owner)
    End Function

End Class
