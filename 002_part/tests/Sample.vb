' Test helper: the sample door databases (stubs/sample), made anew in a temporary folder, and
' the SQL Server stand-in serving them.
Friend Class Sample
    Implements IDisposable

    Public Shared ReadOnly Stubs As String = FindStubs(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private mServer As Process

    Public Sub New()
        Run("python3", Path.Combine(Stubs, "sample", "make.py"), Folder).WaitForExit()
    End Sub

    Public ReadOnly Property AccessPath As String
        Get
            Return Path.Combine(Folder, "door.mdb")
        End Get
    End Property

    ' Starts the SQL Server stand-in on a free port over this folder; returns its address.
    Public Function StartServer() As String
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort = DirectCast(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        mServer = Run("python3", Path.Combine(Stubs, "sqlserver.py"), Folder, "--port", iPort.ToString())
        For i As Integer = 1 To 100
            Try
                Using oClient As New Net.Sockets.TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "127.0.0.1," & iPort
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mServer IsNot Nothing Then
            If Not mServer.HasExited Then mServer.Kill()
            mServer.WaitForExit()
        End If
        Directory.Delete(Folder, True)
    End Sub

    ' The first value that a query gives on one of the sample's files (door.mdb or door.db).
    Public Function Scalar(sFile As String, sSql As String) As Object
        Using oConnection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Folder, sFile))
            oConnection.Open()
            Using oCommand = oConnection.CreateCommand()
                oCommand.CommandText = sSql
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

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
