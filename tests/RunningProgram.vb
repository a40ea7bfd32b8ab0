''' <summary>
''' The built MLViewer.exe running under mono on a free port, with a database file of its own and
''' its settings in the registry. Dispose ends the process and puts back the values it found.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Private Const viewerKey As String = "Software\Example Vendor\MLViewer\Preferences"
    Private Const libraryKey As String = "Software\Example Vendor\Movie Library\Preferences"
    ''' <summary>
    ''' GetTempFileName creates an empty file. The constructor overwrites it with four tab-separated
    ''' rows, and Dispose deletes it.
    ''' </summary>
    Public ReadOnly DbFile As String = Path.GetTempFileName()
    Private ReadOnly port As Integer
    ''' <summary>
    ''' Each entry is {key name, value name, earlier value}. The earlier value is Nothing when the
    ''' value did not exist, and Dispose then deletes the value instead of restoring it.
    ''' </summary>
    Private ReadOnly saved As New List(Of Object())
    Private ReadOnly process As Process

    Public Sub New()
        ' Each row holds 14 fields: title, actors, description, genre, release date, duration and
        ' eight flags. The rows are written with pipes, which are then replaced by tabs. Heat's
        ' last flag is "yes" rather than True or False.
        File.WriteAllLines(DbFile, {
            "Star Wars|Mark Hamill, Harrison Ford|Space opera|Science Fiction|05/25/1977|02:01:00|True|False|False|False|False|False|False|False",
            "Alien|Sigourney Weaver|Horror in space|Horror|05/25/1979|01:57:00|False|False|True|False|False|False|False|False",
            "Heat|Al Pacino, Robert De Niro|Heist film|Crime|12/15/1995|02:50:00|False|True|False|False|False|False|False|yes",
            "Witness|Harrison Ford|Amish country|Drama|02/08/1985|01:52:00|False|False|False|False|False|False|False|False"
        }.Select(Function(line) line.Replace("|", ControlChars.Tab)))
        ' Listening on port 0 makes the system choose a free port. The listener is stopped at once
        ' so that MLViewer can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Try
            SetValue(viewerKey, "Port", port.ToString)
            SetValue(viewerKey, "DBFilename", DbFile)
            SetValue(libraryKey, "DBPath", "/ml/movies.db")
            For i As Integer = 1 To 4
                SetValue(libraryKey, "Label" & i, "Label " & i)
            Next
            process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MLViewer.exe") & """") With {.UseShellExecute = False})
            ' The loop polls every 200 ms, up to 150 times, which is about 30 seconds before the
            ' timeout.
            For attempt As Integer = 1 To 150
                Try
                    Connect().Close()
                    Return
                Catch ex As SocketException
                    Thread.Sleep(200)
                End Try
            Next
            Throw New TimeoutException("MLViewer did not answer on port " & port)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Function Connect() As TcpClient
        Dim client As New TcpClient("127.0.0.1", port)
        client.ReceiveTimeout = 10000
        Return client
    End Function

    Private Sub SetValue(ByVal keyName As String, ByVal name As String, ByVal value As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keyName)
            saved.Add({keyName, name, key.GetValue(name)})
            key.SetValue(name, value)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' process is Nothing when the constructor failed before Process.Start.
        If process IsNot Nothing AndAlso Not process.HasExited Then
            process.Kill()
            process.WaitForExit()
        End If
        For Each value As Object() In saved
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(value(0))
                If value(2) Is Nothing Then key.DeleteValue(value(1)) Else key.SetValue(value(1), value(2))
            End Using
        Next
        File.Delete(DbFile)
    End Sub
End Class
