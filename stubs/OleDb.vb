' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement.
' Compiled into part.vbproj only off Windows; on Windows the real provider is used. It has only
' the members FrmDB calls and hands the work to SQLite through Mono.Data.Sqlite: the .mdb path
' names a SQLite file. Where Jet and SQLite differ on what FrmDB sends, it behaves like Jet.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnectionStringBuilder
        Inherits Common.DbConnectionStringBuilder
    End Class

    Public Class OleDbConnection
        Private ReadOnly mPath As String
        Private mConnection As SqliteConnection

        Public Sub New(sConnectionString As String)
            Dim oBuilder As New OleDbConnectionStringBuilder With {.ConnectionString = sConnectionString}
            mPath = CStr(oBuilder("Data Source"))
        End Sub

        Public Sub Open()
            ' Jet opens only an existing file; SQLite would create an empty one.
            If Not IO.File.Exists(mPath) Then Throw New IO.FileNotFoundException("Could not find file '" & mPath & "'.", mPath)
            mConnection = New SqliteConnection("Data Source=" & mPath)
            mConnection.Open()
            Try
                ' SQLite reads the file only when asked; a file that is no database fails here.
                Dim oCheck = CreateCommand()
                oCheck.CommandText = "Select count(*) From sqlite_master"
                oCheck.ExecuteScalar()
            Catch
                Close()
                Throw
            End Try
        End Sub

        Public Sub Close()
            If mConnection IsNot Nothing Then mConnection.Close()
            mConnection = Nothing
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(mConnection)
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly mConnection As SqliteConnection
        Public Property CommandText As String

        Friend Sub New(oConnection As SqliteConnection)
            mConnection = oConnection
        End Sub

        ' The SQLite command for CommandText; Jet's "Select Top N ..." becomes "... Limit N".
        Private Function Command() As SqliteCommand
            Dim oCommand = mConnection.CreateCommand()
            oCommand.CommandText = Text.RegularExpressions.Regex.Replace(CommandText,
                "^\s*Select\s+Top\s+(\d+)\s+(.*)$", "Select $2 Limit $1",
                Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
            Return oCommand
        End Function

        ' Each SQLite command is disposed when done with, so that Close releases the file as Jet does.
        Public Function ExecuteScalar() As Object
            Using oCommand = Command()
                Return oCommand.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using oCommand = Command()
                Return oCommand.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly mCommand As SqliteCommand
        Private ReadOnly mReader As SqliteDataReader

        Friend Sub New(oCommand As SqliteCommand)
            mCommand = oCommand
            mReader = oCommand.ExecuteReader()
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Function GetOrdinal(sName As String) As Integer
            Return mReader.GetOrdinal(sName)
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Dim oValue = mReader.GetValue(i)
                If TypeOf oValue Is Byte() Then
                    ' Jet keeps text put into a binary column as its UTF-16LE bytes; SQLite keeps
                    ' the text, whose UTF-8 bytes come back here.
                    Dim sText = mReader.GetString(i)
                    If Text.Encoding.UTF8.GetBytes(sText).SequenceEqual(DirectCast(oValue, Byte())) Then Return Text.Encoding.Unicode.GetBytes(sText)
                End If
                Return oValue
            End Get
        End Property

        Public Function GetBytes(i As Integer, iFieldOffset As Long, btBuffer As Byte(), iBufferOffset As Integer, iLength As Integer) As Long
            Dim btValue = DirectCast(Item(i), Byte())
            Dim iCount = Math.Max(0, Math.Min(iLength, btValue.Length - iFieldOffset))
            Array.Copy(btValue, iFieldOffset, btBuffer, iBufferOffset, iCount)
            Return iCount
        End Function

        Public Sub Close()
            mReader.Close()
            mCommand.Dispose()
        End Sub
    End Class

End Namespace
