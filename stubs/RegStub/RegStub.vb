' Stand-in for Windows' reg.exe on this machine's registry: "import FILE" and "export KEY FILE" of
' HKEY_LOCAL_MACHINE keys with string values, in .reg text; import refuses a file without the .reg
' header. /reg:32 is accepted and ignored, as this registry has only one view.
Imports Microsoft.Win32
Imports System.IO

Module RegStub

    Private Const Machine As String = "HKEY_LOCAL_MACHINE\"
    Private Const Header As String = "Windows Registry Editor Version 5.00"

    Function Main(ByVal Args As String()) As Integer
        Select Case LCase(Args(0))
            Case "import"
                If File.ReadLines(Args(1)).FirstOrDefault() <> Header Then
                    Console.Error.WriteLine("ERROR: The file is not a registry script.")
                    Return 1
                End If
                Import(Args(1))
            Case "export"
                Using Writer As New StreamWriter(Args(2), False, System.Text.Encoding.Unicode)
                    Writer.WriteLine(Header)
                    Export(Writer, Args(1).Substring(Machine.Length))
                End Using
            Case Else
                Console.Error.WriteLine("ERROR: Invalid syntax.")
                Return 1
        End Select
        Console.WriteLine("The operation completed successfully.")
        Return 0
    End Function

    Private Sub Export(ByVal Writer As StreamWriter, ByVal KeyPath As String)
        Dim Key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath)
        Writer.WriteLine()
        Writer.WriteLine("[" & Machine & KeyPath & "]")
        For Each ValueName As String In Key.GetValueNames()
            Writer.WriteLine(Quote(ValueName) & "=" & Quote(Key.GetValue(ValueName).ToString()))
        Next
        For Each SubKeyName As String In Key.GetSubKeyNames()
            Export(Writer, KeyPath & "\" & SubKeyName)
        Next
    End Sub

    Private Sub Import(ByVal FileName As String)
        Dim Key As RegistryKey = Nothing
        Dim Position As Integer
        For Each Line As String In File.ReadAllLines(FileName)
            If Line.StartsWith("[" & Machine) Then
                Key = Registry.LocalMachine.CreateSubKey(Line.Substring(Machine.Length + 1, Line.Length - Machine.Length - 2))
            ElseIf Line.StartsWith("""") Then
                Position = 0
                Dim ValueName As String = ReadQuoted(Line, Position)
                Position += 1
                Key.SetValue(ValueName, ReadQuoted(Line, Position))
            End If
        Next
    End Sub

    Private Function Quote(ByVal Value As String) As String
        Return """" & Value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' Reads the quoted string that starts at Line(Position), undoing \\ and \", and leaves
    ''' Position just past its closing quote.
    ''' </summary>
    Private Function ReadQuoted(ByVal Line As String, ByRef Position As Integer) As String
        Dim Value As New System.Text.StringBuilder()
        Position += 1
        While Line(Position) <> """"c
            If Line(Position) = "\"c Then
                Position += 1
            End If
            Value.Append(Line(Position))
            Position += 1
        End While
        Position += 1
        Return Value.ToString()
    End Function

End Module
