' Stand-in for the Windows service control manager's client class, for machines that have none.
' A service is a key under HKLM\SYSTEM\CurrentControlSet\Services holding its DisplayName and the
' ImagePath command line; a started service is the process that ImagePath launches, and its
' ProcessId and ProcessStarted values are kept in that key so that later runs still find it.
Imports Microsoft.Win32

Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController

        Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"
        Private ReadOnly Name As String

        Public Sub New(ByVal ServiceName As String)
            Name = ServiceName
        End Sub

        Public ReadOnly Property ServiceName As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' Mono's registry lowercases key names, so each service's name is read from its DisplayName.
        ''' </summary>
        Public Shared Function GetServices() As ServiceController()
            Dim Services As New List(Of ServiceController)
            Dim ServicesRoot As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If ServicesRoot IsNot Nothing Then
                For Each KeyName As String In ServicesRoot.GetSubKeyNames()
                    Dim DisplayName As Object = ServicesRoot.OpenSubKey(KeyName).GetValue("DisplayName")
                    If DisplayName IsNot Nothing Then
                        Services.Add(New ServiceController(DisplayName.ToString()))
                    End If
                Next
            End If
            Return Services.ToArray()
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Dim Server As Process = ServerProcess()
                If Server IsNot Nothing AndAlso Not Server.HasExited Then
                    Return ServiceControllerStatus.Running
                End If
                Return ServiceControllerStatus.Stopped
            End Get
        End Property

        ''' <summary>
        ''' Status is read afresh on every call, so there is nothing to refresh.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        ''' <summary>
        ''' Runs ImagePath: its first word is the program, the rest its arguments. A program that
        ''' cannot be run throws, as the real Start does.
        ''' </summary>
        Public Sub Start()
            Dim ServiceKey As RegistryKey = OpenServiceKey(True)
            Dim CommandLine As String() = ServiceKey.GetValue("ImagePath").ToString().Trim().Split(New Char() {" "c}, 2)
            Dim Server As Process = Process.Start(CommandLine(0), If(CommandLine.Length > 1, CommandLine(1), ""))
            ServiceKey.SetValue("ProcessId", Server.Id.ToString())
            ServiceKey.SetValue("ProcessStarted", Server.StartTime.Ticks.ToString())
            ServiceKey.Flush()
        End Sub

        Public Sub [Stop]()
            Dim Server As Process = ServerProcess()
            If Server IsNot Nothing Then
                Server.Kill()
                Server.WaitForExit()
            End If
        End Sub

        Private Function OpenServiceKey(ByVal Writable As Boolean) As RegistryKey
            Dim ServiceKey As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & "\" & Name, Writable)
            If ServiceKey Is Nothing Then
                Throw New InvalidOperationException("Service " & Name & " was not found on computer '.'.")
            End If
            Return ServiceKey
        End Function

        ''' <summary>
        ''' The process that Start launched, while it lives; a process that has since been given
        ''' the same id does not count.
        ''' </summary>
        Private Function ServerProcess() As Process
            Dim ServiceKey As RegistryKey = OpenServiceKey(False)
            Dim ProcessId As Object = ServiceKey.GetValue("ProcessId")
            If ProcessId IsNot Nothing Then
                Try
                    Dim Server As Process = Process.GetProcessById(CInt(ProcessId))
                    If Server.StartTime.Ticks.ToString() = ServiceKey.GetValue("ProcessStarted").ToString() Then
                        Return Server
                    End If
                Catch e As ArgumentException
                End Try
            End If
            Return Nothing
        End Function

    End Class

End Namespace
