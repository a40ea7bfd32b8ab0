''' <summary>
''' Each test talks to the built MLViewer.exe, started under mono by RunningProgram, as a remote
''' client does: a command followed by one extra byte, a reply ended by CR LF.
''' </summary>
Public Class ServerTests
    Implements IClassFixture(Of RunningProgram)

    Private Const ff As Char = ControlChars.FormFeed
    Private Const tab As Char = ControlChars.Tab
    ''' <summary>
    ''' xUnit shares one RunningProgram among all tests in this class. Tests that need a fresh
    ''' database or may break the server start their own instance.
    ''' </summary>
    Private ReadOnly program As RunningProgram

    Public Sub New(ByVal program As RunningProgram)
        Me.program = program
    End Sub

    <Fact>
    Public Sub LoginSendsTheDatabasePathAndTheFourLabels()
        Using client = program.Connect()
            ' The reply fields are separated by form feeds and come from the registry values that
            ' RunningProgram wrote.
            Assert.Equal("ACK" & ff & "/ml/movies.db" & ff & "Label 1" & ff & "Label 2" & ff & "Label 3" & ff & "Label 4" & vbCrLf, Ask(client, "LOGIN"))
        End Using
    End Sub

    <Fact>
    Public Sub GetGenresSendsAnyFirstThenTheStandardGenresEachFollowedByATab()
        Using client = program.Connect()
            ' The reply ends with a tab and then CR LF. Splitting on tabs therefore gives 29 names
            ' plus a last element of just CR LF, which makes 30.
            Dim genres() As String = Ask(client, "GetGenres").Split(tab)
            Assert.Equal(30, genres.Length)
            Assert.Equal({"Any", "Action", "Western", vbCrLf}, {genres(0), genres(1), genres(28), genres(29)})
        End Using
    End Sub

    <Fact>
    Public Sub FindMovieFiltersByTitleActorGenreAndFlag()
        Using client = program.Connect()
            ' Each parameter is "name<tab>value", and parameters are separated by form feeds. The
            ' title "STAR" matches "Star Wars" regardless of case. Each record holds the ID,
            ' title, duration and date, and ends with a form feed.
            Assert.Equal("0" & tab & "Star Wars" & tab & "02:01:00" & tab & "05/25/1977" & ff & vbCrLf, _
                         Ask(client, "FindMovie" & ff & "Title" & tab & "STAR" & ff & "Flag" & tab & "-3"))
            ' IDs are zero-based row positions in DbFile. Harrison Ford appears in rows 0 and 3.
            Assert.Equal("0 3", Found(client, "Actor", "harrison ford", "Flag", "-3"))
            Assert.Equal("1", Found(client, "Genre", "Horror", "Flag", "-3"))
            Assert.Equal("0 1 2 3", Found(client, "Genre", "Any", "Flag", "-3"))
            Assert.Equal("3", Found(client, "Flag", "-2"))
            Assert.Equal("1 3", Found(client, "Flag", "-1"))
            ' Flag 2 selects rows whose third flag is True, and only Alien has that.
            Assert.Equal("1", Found(client, "Flag", "2"))
            ' Out of range, so the default, Watched, stays.
            Assert.Equal("0", Found(client, "Flag", "8"))
        End Using
    End Sub

    <Fact>
    Public Sub GetDetailsSendsOneMovieAndClosesOnAnIdOutOfRange()
        Using client = program.Connect()
            ' The GetDetails fields are ID, title, actors, duration, release date and description.
            ' CStr formats the date with the current culture, so the expected string follows the
            ' same culture.
            Assert.Equal(String.Join(ff, "1", "Alien", "Sigourney Weaver", "01:57:00", CStr(#5/25/1979#), "Horror in space") & vbCrLf, _
                         Ask(client, "GetDetails" & ff & "1"))
            ' Only IDs 0 to 3 exist, so 4 makes the server close without a reply.
            Assert.Null(Ask(client, "GetDetails" & ff & "4"))
        End Using
    End Sub

    <Theory>
    <InlineData("LOGOFF")>
    <InlineData("GET /x HTTP/1.1")>
    <InlineData("Bogus")>
    Public Sub LogoffProbeAndUnknownCommandsCloseTheConnection(ByVal command As String)
        Using client = program.Connect()
            ' The connection closes before any byte arrives, so Ask returns Nothing.
            Assert.Null(Ask(client, command))
        End Using
    End Sub

    <Fact>
    Public Sub ClientsLeavingWithoutLogoffOrAfterABadGetDetailsLeaveTheServerAcceptingOthers()
        ' A private instance keeps a server left broken by these clients from affecting the shared
        ' fixture.
        Using other As New RunningProgram
            Using client = other.Connect()
                ' Two IDs where one is expected is the bad request that closes this connection.
                Assert.Null(Ask(client, "GetDetails" & ff & "1" & ff & "2"))
            End Using
            Using client = other.Connect()
                ' The reply is ignored, and the client disconnects without LOGOFF.
                Ask(client, "LOGIN")
            End Using
            ' This pause gives the server time to notice both disconnects before new clients
            ' arrive.
            Thread.Sleep(500)
            Dim clients As New List(Of TcpClient)
            Try
                ' Five clients stay open together, and each must still be logged in.
                For n As Integer = 1 To 5
                    clients.Add(other.Connect())
                    Assert.StartsWith("ACK", Ask(clients.Last, "LOGIN"))
                Next
            Finally
                clients.ForEach(Sub(c) c.Close())
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseStoresABadFlagAsFalseAndReloadsWhenRewritten()
        Using other As New RunningProgram, client = other.Connect()
            ' Heat's Archive flag is "yes".
            Assert.Equal("", Found(client, "Flag", "7"))

            File.WriteAllText(other.DbFile, "Brazil|Jonathan Pryce|Dystopia|Comedy|02/20/1985|02:22:00|True|False|False|False|False|False|False|False".Replace("|", tab))
            Dim reply As String = Nothing
            ' The loop waits up to 50 × 200 ms for the server to pick up the rewritten file.
            For attempt As Integer = 1 To 50
                reply = Ask(client, "FindMovie" & ff & "Flag" & tab & "-3")
                If reply.Contains("Brazil") Then Exit For
                Thread.Sleep(200)
            Next
            Assert.Equal("0" & tab & "Brazil" & tab & "02:22:00" & tab & "02/20/1985" & ff & vbCrLf, reply)

            ' A client is answered while a larger database is written and reloaded.
            Dim text As String = String.Join(vbLf, Enumerable.Range(0, 20000).Select(Function(n) "Movie " & n & "|Actor|Plot|Drama|01/01/2000|01:30:00|True|False|False|False|False|False|False|False".Replace("|", tab)))
            For attempt As Integer = 1 To 10
                ' Each query follows a rewrite, so the reply must arrive even while the file is
                ' being reloaded.
                File.WriteAllBytes(other.DbFile, Encoding.ASCII.GetBytes(text))
                Assert.NotNull(Ask(client, "FindMovie" & ff & "Flag" & tab & "-3"))
            Next
        End Using
    End Sub

    ''' <summary>Sends a command and returns the reply, or Nothing when the server closes the connection instead.</summary>
    Private Shared Function Ask(ByVal client As TcpClient, ByVal command As String) As String
        Dim stream As NetworkStream = client.GetStream()
        ' The trailing LF is the one extra byte after the command.
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(command & vbLf)
        ' The 64 KiB buffer is refilled as often as needed until the reply ends with CR LF.
        Dim buffer(65535) As Byte
        Dim reply As New StringBuilder
        stream.Write(bytes, 0, bytes.Length)
        Do
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            ' A read of zero bytes means the server closed the connection. Ask then returns
            ' Nothing if nothing was received, or else the partial reply.
            If count = 0 Then Return If(reply.Length = 0, Nothing, reply.ToString)
            reply.Append(Encoding.ASCII.GetString(buffer, 0, count))
        Loop Until reply.ToString.EndsWith(vbCrLf)
        Return reply.ToString
    End Function

    ''' <summary>The IDs, separated by spaces, of the movies that FindMovie finds with these parameter names and values.</summary>
    Private Shared Function Found(ByVal client As TcpClient, ByVal ParamArray namesAndValues() As String) As String
        Dim command As String = "FindMovie"
        ' The arguments are read in pairs, name at i and value at i + 1.
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            command &= ff & namesAndValues(i) & tab & namesAndValues(i + 1)
        Next
        ' For example, "0<tab>Star Wars…<ff>3<tab>Witness…<ff><CR><LF>" is trimmed and split into
        ' two records, and their first fields give "0 3".
        Dim records() As String = Ask(client, command).TrimEnd(ControlChars.Cr, ControlChars.Lf, ff).Split(ff)
        Return String.Join(" ", records.Select(Function(r) r.Split(tab)(0)))
    End Function
End Class
