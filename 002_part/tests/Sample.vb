' Test helper: the sample door databases (stubs/sample), made anew in a temporary folder.
Friend Class Sample
    Public Shared ReadOnly Stubs As String = FindStubs(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Run("python3", Path.Combine(Stubs, "sample", "make.py"), Folder).WaitForExit()
    End Sub

    Public ReadOnly Property AccessPath As String
        Get
            Return Path.Combine(Folder, "door.mdb")
        End Get
    End Property

    Public Shared Function Run(sProgram As String, ParamArray aArgs() As String) As Process
        Return Process.Start(New ProcessStartInfo(sProgram, String.Join(" ", aArgs.Select(Function(s) """" & s & """"))) With {.UseShellExecute = False})
    End Function

    Private Shared Function FindStubs(sFolder As String) As String
        Do Until Directory.Exists(Path.Combine(sFolder, "stubs"))
            sFolder = Path.GetDirectoryName(sFolder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(sFolder, "stubs")
    End Function
End Class
