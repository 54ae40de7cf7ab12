Imports System.IO
Imports System.Runtime.InteropServices

' STAND-IN for the Windows Script Host's WScript.Shell COM object, which does not exist here:
' CreateObject("WScript.Shell") makes this class, built into the launcher. Its shortcut is a small
' text file (target and working folder) at the .lnk path, not a Windows shell link.
<ProgId("WScript.Shell")>
Public Class WshShell

    Public Function CreateShortcut(pathLink As String) As WshShortcut
        Return New WshShortcut With {.FullName = pathLink}
    End Function

End Class

Public Class WshShortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String

    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FullName))
        File.WriteAllText(FullName, String.Format("[Shortcut]{0}TargetPath={1}{0}WorkingDirectory={2}{0}", vbLf, TargetPath, WorkingDirectory))
    End Sub
End Class
