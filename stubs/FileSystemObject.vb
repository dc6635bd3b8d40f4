' Stand-in for the Scripting.FileSystemObject drive device: there is no COM here, so
' CreateObject("Scripting.FileSystemObject") makes this class by its ProgId.
' The serial number is the first 8 hex digits of /etc/machine-id, the same on every run.
<Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Function GetDriveName(path As String) As String
        Return IO.Path.GetPathRoot(IO.Path.GetFullPath(path))
    End Function

    Public Function GetDrive(name As String) As Drive
        Return New Drive With {.IsReady = IO.Directory.Exists(name),
            .SerialNumber = Convert.ToInt32(IO.File.ReadAllText("/etc/machine-id").Substring(0, 8), 16)}
    End Function
End Class

Public Class Drive
    Public IsReady As Boolean
    Public SerialNumber As Integer
End Class
