' Stand-in for Microsoft.VisualBasic's ChDrive and Shell, compiled into the program in builds off
' Windows only. Mono has no drive letters: ChDrive has nothing to change, and Shell takes a drive
' such as "e:\" for the folder of that name under the working folder and runs a .exe with mono.
Module Interaction
    Public Sub ChDrive(ByVal Drive As String)
    End Sub

    Public Function Shell(ByVal PathName As String, ByVal Style As AppWinStyle, ByVal Wait As Boolean) As Integer
        Dim i_parts() As String = PathName.Split(New Char() {" "c}, 2)
        Dim i_file As String = IO.Path.GetFullPath(i_parts(0).Replace("\", "/"))
        If Not IO.File.Exists(i_file) Then Err.Raise(53)
        Dim i_info As New Diagnostics.ProcessStartInfo("mono", """" & i_file & """ " & If(i_parts.Length > 1, i_parts(1), ""))
        i_info.UseShellExecute = False
        i_info.WorkingDirectory = IO.Path.GetDirectoryName(i_file)
        Shell = Diagnostics.Process.Start(i_info).Id
    End Function
End Module
