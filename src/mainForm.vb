' Serves a tab-delimited movie database to TCP clients and logs activity in a status list on the
' form. On load it reads settings from the registry, reads the database into memory, watches the
' file for writes, and starts a listener thread. The listener gives each accepted connection its
' own handler thread, which answers text commands from the shared in-memory movie list. A file
' write triggers a reload, which swaps in a new list. Closing the form clears the connected flag,
' closes client streams and stops the listener so that blocked threads end.
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO

Public Class mainForm

    ''' <summary>
    ''' Full path of the database file. It is read from the registry on load and used again by every
    ''' reload the file watcher starts.
    ''' </summary>
    Friend dataFileName As String
    Private Const cr As Char = ControlChars.Cr
    Private Const ff As Char = ControlChars.FormFeed
    Private Const tab As Char = ControlChars.Tab
    Private theForm As mainForm
    Private RegistryRoot As RegistryKey
    ''' <summary>
    ''' Each reload assigns a new list here instead of changing the old one, so a reader that copies
    ''' this reference works on a list that stays the same.
    ''' </summary>
    Private movies As New List(Of movieData)

    ''' <summary>
    ''' A duration string that TimeSpan.TryParse rejects is stored as TimeSpan.MinValue.
    ''' </summary>
    Private Structure movieListItem
        Public ID As Integer
        Public title As String
        Public duration As TimeSpan
        Public Sub New(ByVal i As Integer, ByVal t As String, ByVal d As String)
            Me.ID = i
            Me.title = t
            If Not TimeSpan.TryParse(d, Me.duration) Then Me.duration = [TimeSpan].MinValue
        End Sub
    End Structure

    ''' <summary>
    ''' Values below zero are search-only filters. Values 0 to 7 are positions in movieData.flags,
    ''' and Max (8) is the number of flags.
    ''' </summary>
    Private Enum flagEnum
        All = -3
        None = -2
        Unwatched = -1
        Watched = 0
        NeverWatch = 1
        WatchSoon = 2
        NewMovie = 3
        Dan = 4
        Backup = 5
        NewToWatch = 6
        Archive = 7
        Max = 8
    End Enum

    Partial Private Structure movieData
        Dim ID As Integer
        Dim title, actors, desc, genre As String
        Dim releaseDate As Date
        Dim duration As TimeSpan
        ''' <summary>
        ''' Eight booleans, built by GetFlag from fields 6 to 13 of a database line and indexed by
        ''' the non-negative flagEnum values.
        ''' </summary>
        Dim flags() As Boolean
    End Structure

    ''' <summary>
    ''' Count of active handlers, shared by the listener and handler threads. It is only changed
    ''' through Interlocked.
    ''' </summary>
    Private numClients As Integer

    '-- Network variables --
    Dim tServer As Thread
    Dim serverSocket As TcpListener
    ''' <summary>
    ''' Loop condition for the listener and every handler. It is set True once the listener has
    ''' started and False when the form closes.
    ''' </summary>
    Dim connected As Boolean
    ''' <summary>
    ''' TCP port to listen on. It is read once at load, and a missing or non-numeric setting gives
    ''' 202.
    ''' </summary>
    Friend remotePort As Integer

    '-- ML variables --
    Friend labels() As String = {"Opt 1", "Opt 2", "Opt 3", "Opt 4"}
    ''' <summary>
    ''' Sent to clients in the LOGIN reply. It is Nothing when the other program's registry key is
    ''' absent.
    ''' </summary>
    Friend MLDBPath As String

    ''' <summary>
    ''' One slot per client connection. The handler thread receives a copy of its slot.
    ''' </summary>
    Friend Structure clientThread
        Friend handlerThread As Thread
        Friend clientSocket As TcpClient
        Friend networkStream As NetworkStream
    End Structure
    ''' <summary>
    ''' Slots are reused once their handler thread has ended. The array only grows, one slot at a
    ''' time.
    ''' </summary>
    Private clientThreads() As clientThread
    ''' <summary>
    ''' Sent by GetGenres in this order, after "Any".
    ''' </summary>
    Friend standardGenres() As String = {"Action", "Action & Adventure", "Adventure", "Animation", _
                             "Children's", "Classics", "Comedy", "Crime", "Documentary", _
                             "Drama", "Family", "Historical", "Horror", "Independent", _
                             "Kids & Family", "Military & War", "Music", _
                             "Musicals", "Mystery", "Reality TV", "Romance", "Science Fiction", _
                             "Science Fiction & Fantasy", "Short Films", "Sports", "Thriller", _
                             "War", "Western"}


    '-- Start of Form methods --
    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim s As String
        Dim i As Integer
        ' Must be set first, because LogMessage reaches the list box through theForm.
        theForm = Me

        ' -- Get global info from the registry --
        Me.dataFileName = GetSetting("Preferences", "DBFilename")
        ' Without a database name the load stops here, so no database is read and no listener
        ' thread starts.
        If Me.dataFileName = "" Then
            MsgBox("Please enter a filename for the MLViewer database, then exit and restart MLViewer")
            Exit Sub
        End If
        s = GetSetting("Preferences", "Port")
        If s IsNot Nothing AndAlso IsNumeric(s) Then
            Me.remotePort = s
        Else
            Me.remotePort = 202
        End If

        ' -- Get ML specific info from the registry --
        Me.MLDBPath = GetMLSetting("Preferences", "DBPath")
        ' In VB a string compared with Nothing is compared as "", so labels stay at their defaults
        ' when the path is either missing or empty.
        If Me.MLDBPath <> Nothing Then
            For i = 0 To 3
                labels(i) = GetMLSetting("Preferences", "Label" & i + 1)
            Next
        End If

        ' -- Read the database --
        If Not ReadDatabase(Me.dataFileName, False) Then Exit Sub
        ' Watches only the database file, and only for last-write changes, which raise
        ' fswDB_Changed.
        fswDB.Path = System.IO.Path.GetDirectoryName(Me.dataFileName)
        fswDB.Filter = System.IO.Path.GetFileName(Me.dataFileName)
        fswDB.NotifyFilter = IO.NotifyFilters.LastWrite
        fswDB.EnableRaisingEvents = True

        '--- Start connection to the client ---
        tServer = New Thread(AddressOf Me.ServerThread)
        tServer.SetApartmentState(ApartmentState.STA)
        ' The listener runs on its own thread because AcceptTcpClient blocks.
        tServer.Start()
        LogMessage("Waiting for client ...")

    End Sub

    ''' <summary>
    ''' A Windows shutdown skips the confirmation prompt. Any other close can be cancelled by
    ''' answering No.
    ''' </summary>
    Private Sub mainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If e.CloseReason <> CloseReason.WindowsShutDown Then
            If MsgBox("Do you wish to close MLViewer", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' Cleared before the threads are disturbed, so exceptions raised by the shutdown see
        ' connected = False.
        connected = False
        If clientThreads IsNot Nothing Then
            For i As Integer = 0 To clientThreads.Length - 1
                If clientThreads(i).handlerThread IsNot Nothing AndAlso clientThreads(i).handlerThread.IsAlive Then
                    ' Closing the stream makes a handler's blocked Read return or throw, so its
                    ' loop can end.
                    If clientThreads(i).networkStream IsNot Nothing Then clientThreads(i).networkStream.Close()
                    clientThreads(i).handlerThread.Interrupt()
                    clientThreads(i).handlerThread.Abort()
                End If
            Next
        End If
        ' Stopping the listener makes the blocked AcceptTcpClient throw a SocketException, which
        ' ServerThread ignores because connected is now False.
        If serverSocket IsNot Nothing Then serverSocket.Stop()

    End Sub

    Private Sub btnPrefs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrefs.Click

        '--- Display Preferences form, handle updates --
        Dim Prefs As New Preferences

        ' Only the fields and the registry change here. The running listener and the file watcher
        ' keep the values read at load.
        If Prefs.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.dataFileName = Prefs.tbFilename.Text
            Me.remotePort = Prefs.tbPort.Text
            SaveSetting("Preferences", "DBFilename", Me.dataFileName)
            SaveSetting("Preferences", "Port", Prefs.tbPort.Text)
        End If

    End Sub

    '-- Start of Form data methods  --
    Private Function ReadDatabase(ByVal fn As String, ByVal retry As Boolean) As Boolean

        '-- Database is a tab delimited file with one movie per line.  Each line holds
        '      the title and the other movie details in the first 6 fields (the runtime last),
        '      followed by 8 flags (each a boolean value of true or false), 14 fields in all.
        Dim data() As String
        Dim line As String
        Dim sr As StreamReader
        Dim mli As movieListItem

        ' Running line count, used as each movie's ID, so an ID equals the movie's index in
        ' movies.
        Dim i As Integer
        Dim tries As Integer
        Dim ex As Exception

        '-- Handle the case where the file cannot be opened --
        Do  ' Retry loop
            ' When retry is True, a sharing violation is retried once a second, up to 20 times.
            ' The load at startup passes False, so it fails on the first error.
            Try
                sr = New StreamReader(fn)
            Catch ex
                ' Only a file held by another process is retried. Any other open error ends the
                ' read at once.
                If ex.Message.Contains("being used by another process") Then
                    ' Retry a couple times if database updates coincide with reads
                    If retry And tries < 20 Then
                        tries += 1
                        Thread.Sleep(1000)
                        Continue Do
                    Else
                        LogMessage(fn & " was in use longer than " & 20 & " seconds.  Giving up.")
                        Return False
                    End If
                Else
                    LogMessage("Could not open " & fn & ".  Error = " & ex.Message)
                    Return False
                End If
            End Try
            ' Leaves the retry loop once the reader is open.
            Exit Do
        Loop

        '-- Read in the database --
        Try
            ' The movies are read into a new list, which replaces the previous one only when the
            ' whole file has been read. A reload never adds to the previous contents, and clients
            ' never see a list that is still being filled.
            Dim newMovies As New List(Of movieData)
            Do While Not sr.EndOfStream
                line = sr.ReadLine
                data = line.Split(tab)

                '  -- Check to see if it has the correct number of fields --
                If data.Length <> 14 Then
                    ' One bad line fails the whole load. The earlier list stays in use because
                    ' movies has not been assigned yet.
                    LogMessage("Wrong number of exported fields, expected 14 found " & data.Length)
                    Return False
                End If

                '  -- Add this movie to our database --
                newMovies.Add(New movieData(i, data(0), data(1), data(2), data(3), data(4), data(5), GetFlag(data)))
                mli = New movieListItem(i, data(0), data(5))
                i += 1

            Loop
            ' Published only after every line has been read.
            movies = newMovies

        Catch ex
            LogMessage("Error reading " & fn & ".  Error = " & ex.Message & ex.StackTrace)
            Return False

        Finally
            ' Runs on the early Return paths as well, so the file is always closed.
            sr.Close()
        End Try

        LogMessage("Database load complete.  " & movies.Count & " movies found.")
        Return True
    End Function

    ''' <summary>
    ''' Parses fields 6 to 13 as booleans into positions 0 to 7. Text that does not parse, such as
    ''' "yes", is logged and read as False.
    ''' </summary>
    Private Function GetFlag(ByVal fields() As String) As Boolean()

        ' flagEnum.Max - 1 = 7 is the upper bound, so the array has 8 elements.
        Dim flags() As Boolean = New Boolean(flagEnum.Max - 1) {}

        For i As Integer = 6 To 13
            If Not Boolean.TryParse(fields(i), flags(i - 6)) Then
                LogMessage("Invalid value for flag = " & fields(i))
                flags(i - 6) = False
            End If
        Next
        Return flags
    End Function

    ''' <summary>
    ''' Fills serverResponse with the movies that pass every filter given in srchString, and always
    ''' returns True.
    ''' </summary>
    Private Function FindMovie(ByRef serverResponse As StringBuilder, _
                                     ByVal srchString As String)

        Dim parms() As String
        Dim parm As String
        Dim oneParm() As String
        Dim mvTitle As String = ""
        Dim mvActor As String = ""
        Dim mvGenre As String = ""
        ' Left at its default of 0 (Watched) when no valid Flag parameter is given, so only
        ' watched movies match in that case.
        Dim mvFlag As flagEnum
        Dim totalMovies As Integer
        Dim i As Integer

        ' For example, "FindMovie\fTitle\tstar\fFlag\t-2" splits into "FindMovie", "Title\tstar"
        ' and "Flag\t-2", where \f is a form feed and \t is a tab.
        parms = srchString.Split(ff)
        ' Starts at 1 to skip the command name.
        For i = 1 To parms.Length - 1

            parm = parms(i)
            oneParm = parm.Split(tab)
            If oneParm.Length <> 2 Then
                LogMessage("Invalid parm for Find Movie: " & parm)
            Else
                Select Case oneParm(0)
                    Case "Title"
                        mvTitle = oneParm(1)
                    Case "Actor"
                        mvActor = oneParm(1)
                    Case "Genre"
                        mvGenre = oneParm(1)
                    Case "Flag"
                        ' Accepts -3 through 7. Max is rejected because it is not a flag position.
                        Dim flagValue As Integer
                        If Not Integer.TryParse(oneParm(1), flagValue) OrElse _
                           flagValue < flagEnum.All OrElse flagValue >= flagEnum.Max Then
                            LogMessage("Invalid value for Flag in FindMovie: " & oneParm(1))
                        Else
                            mvFlag = CType(flagValue, flagEnum)
                        End If
                    Case Else
                        LogMessage("Invalid parm for Find Movie: " & parm)
                End Select
            End If

        Next

        ' For Each reads movies once, so a reload during the search does not affect the list being
        ' searched.
        For Each movie As movieData In movies

            ' Each text filter is a case-insensitive substring match, and an empty filter lets
            ' every movie through.
            If mvTitle <> "" AndAlso movie.title.IndexOf(mvTitle, StringComparison.CurrentCultureIgnoreCase) = -1 Then Continue For
            If mvActor <> "" AndAlso movie.actors.IndexOf(mvActor, StringComparison.CurrentCultureIgnoreCase) = -1 Then Continue For
            ' "Any" is the first entry GetGenres sends, and it means no genre filter.
            If mvGenre <> "" AndAlso mvGenre <> "Any" AndAlso movie.genre.IndexOf(mvGenre, StringComparison.CurrentCultureIgnoreCase) = -1 Then Continue For

            Select Case mvFlag

                Case Is = flagEnum.All

                ' Keeps only movies with no flag set.
                Case Is = flagEnum.None
                    For i = 0 To movie.flags.Length - 1
                        If movie.flags(i) Then Exit For
                    Next
                    ' If the loop finished without meeting a True flag, i equals the length. A
                    ' smaller i means a flag was set.
                    If i <> movie.flags.Length Then Continue For

                ' Unwatched excludes movies flagged either Watched or NeverWatch.
                Case Is = flagEnum.Unwatched
                    If movie.flags(flagEnum.Watched) Then
                        Continue For
                    ElseIf movie.flags(flagEnum.NeverWatch) Then
                        Continue For
                    End If

                Case Else
                    ' The remaining values 0 to 7 are used directly as a position in flags.
                    If Not movie.flags(mvFlag) Then Continue For

            End Select

            '-- If we make it here, we found a movie that meets the criteria --
            totalMovies += 1
            ' Each match becomes ID, title, duration and release date (MM/dd/yyyy), separated by
            ' tabs and ended by a form feed.
            serverResponse.Append(movie.ID & tab & movie.title & tab & movie.duration.ToString & tab & movie.releaseDate.ToString("MM/dd/yyyy") & ff)
        Next

        LogMessage(totalMovies & " movies matched.")
        Return True

    End Function

    ''' <summary>
    ''' Every genre, "Any" included, is followed by a tab, so the list ends with a tab before the
    ''' CrLf.
    ''' </summary>
    Private Sub GetGenres(ByVal serverResponse As StringBuilder)

        Dim genre As String

        '-- Process GetGenres --
        LogMessage("Processing GetGenres")
        serverResponse.Append("Any" & tab)

        For Each genre In standardGenres
            serverResponse.Append(genre & tab)
        Next

    End Sub

    '-- Start of Form UI methods --
    Delegate Sub SetStateCallback(ByRef statusText As String)
    ''' <summary>
    ''' Safe to call from any thread. Calls from a worker thread are sent to the UI thread.
    ''' </summary>
    Friend Sub LogMessage(ByRef statusText As String)

        '  -- Code adapted from "How to make thread-safe calls to Windows Forms controls" help topic --
        If Me.theForm.InvokeRequired Then
            ' The delegate points back to this method, so the invoked call runs the Else branch on
            ' the UI thread.
            Dim d As New SetStateCallback(AddressOf LogMessage)
            Try
                ' Errors from Invoke, for example after the form's handle is gone during closing,
                ' are dropped without logging.
                Me.theForm.Invoke(d, New Object() {statusText})
            Catch ex As Exception
            End Try
        Else
            Me.theForm.lbStatus.Items.Add(statusText)
        End If

    End Sub
    ''' <summary>
    ''' Writes the current client count as a status line, with the singular and zero cases worded
    ''' separately.
    ''' </summary>
    Private Sub SetClientStatus()

        If numClients = 1 Then
            LogMessage("1 Client")
        ElseIf numClients = 0 Then
            LogMessage("No clients connected")
        Else
            LogMessage(numClients & " Clients")
        End If

    End Sub
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click

        lbStatus.Items.Clear()

    End Sub

    '-- Start of Form Network methods  --
    Private Sub HandleClient(ByVal ct As clientThread)

        ' Every reply ends with Cr and Lf.
        Const crlf As String = vbCrLf
        Dim response As StringBuilder
        ' The array bound is 8192, so the buffer holds 8193 bytes. Each Read is taken as one
        ' complete command.
        Dim bytes(8192) As Byte
        Dim data() As Byte = Nothing
        Dim command As String
        Dim cmdData() As String
        Dim errIndex As Integer
        Dim clientName As String = ""
        Dim bytesRead As Integer
        Dim reply() As Byte

        '-- Log the client name --
        Try
            ' Getting the endpoint can throw once the socket is no longer usable, and the name
            ' then becomes "Not Available".
            Dim ep As System.Net.EndPoint = ct.clientSocket.Client.RemoteEndPoint
            If Not ep Is Nothing Then clientName = ep.ToString
        Catch ex As Exception
            clientName = "Not Available"
        End Try

        ' Each pass reads one command, builds a reply in response, and writes it back. The loop
        ' stops on a closed peer, a bad GetDetails, or when connected is cleared.
        Try
            Do While connected

                '--- Process a client message - wait for the client to send a message        --
                '        and read it, handle it and response with the requested information --
                bytesRead = ct.networkStream.Read(bytes, 0, bytes.Length)
                ' A read of 0 bytes means the peer closed the connection.
                If bytesRead = 0 Then
                    ' Falls through to Finally and the decrement below.
                    Exit Do
                End If

                '-- Convert the response --
                response = New StringBuilder
                ' The last byte received is not part of the command. For example, a 6-byte read of
                ' LOGIN yields the 5-character command "LOGIN".
                bytesRead = bytesRead - 1
                Array.Resize(data, bytesRead)
                Array.Copy(bytes, data, bytesRead)
                ' The command is decoded as ASCII, so any byte above 127 becomes '?'.
                command = System.Text.ASCIIEncoding.ASCII.GetString(data)

                '-- Process the client request --
                Select Case command

                    Case Is = "LOGIN"
                        LogMessage(clientName & " connected.")
                        ' Reply: "ACK", the ML database path and the four labels, separated by
                        ' form feeds.
                        response.Append("ACK" & ff & MLDBPath & ff & labels(0) & ff & labels(1) & ff & labels(2) & ff & labels(3))

                    Case "LOGOFF"
                        ' Exit Sub skips the decrement at the end of this method, but Finally
                        ' still closes the stream and socket, so the count drops only once.
                        Interlocked.Decrement(numClients)
                        SetClientStatus()
                        LogMessage(clientName & " disconnected.")
                        Exit Sub

                    Case Else
                        If command.StartsWith("GetDetails") Then
                            ' Expects exactly "GetDetails", a form feed, and the ID.
                            cmdData = command.Split(ff)
                            If cmdData.Length <> 2 Then
                                LogMessage("Invalid GetDetails message: " & command)
                                Exit Do
                            End If
                            ' IsNumeric is tested first so that CInt cannot throw. The range test
                            ' works because a movie's ID equals its index in movies. A reload
                            ' replaces movies, so the test and the read use the same list.
                            Dim db As List(Of movieData) = movies
                            If Not IsNumeric(cmdData(1)) OrElse CInt(cmdData(1)) < 0 OrElse CInt(cmdData(1)) >= db.Count Then
                                LogMessage("Invalid ID in GetDetails message: " & command)
                                Exit Do
                            End If
                            ' The ID string is converted to an integer index, for example "12"
                            ' selects db(12).
                            With db(cmdData(1))
                                ' Reply fields are separated by form feeds. Here releaseDate uses
                                ' the default culture format, not the MM/dd/yyyy that FindMovie
                                ' uses.
                                response.Append(.ID & ff & .title & ff & .actors & ff & .duration.ToString & ff & .releaseDate & ff & .desc)
                            End With

                        ElseIf command.StartsWith("FindMovie") Then
                            FindMovie(response, command)

                        ElseIf command.StartsWith("GetGenres") Then
                            GetGenres(response)

                        Else
                            '-- Ignore any probes from port scanners --
                            If command.StartsWith("GET ") Then
                                ' For example, "GET /index.html HTTP/1.1" becomes "/index.html".
                                command = command.Substring(4)
                                errIndex = command.IndexOf(" ")
                                If errIndex <> -1 Then command = command.Substring(0, errIndex)
                                LogMessage("Probed by " & command)
                                ' These early exits decrement here and skip the decrement at the
                                ' end, but Finally still closes the connection.
                                Interlocked.Decrement(numClients)
                                Exit Sub

                            Else
                                LogMessage("Invalid message from client: " & clientName & " with " & command)
                                Interlocked.Decrement(numClients)
                                Exit Sub

                            End If
                        End If

                End Select

                '-- Send the response back to the client --
                response.Append(crlf)
                ' The CrLf was appended just before, so every reply sent ends with it.
                reply = System.Text.ASCIIEncoding.ASCII.GetBytes(response.ToString)
                ct.networkStream.Write(reply, 0, reply.Length)
                ct.networkStream.Flush()
            Loop

        Catch ex As IO.IOException
            ' Read errors whose message contains this text are not logged.
            If Not ex.Message.Contains("WSACancelBlockingCall") Then
                LogMessage("Client " & clientName & " unexpectedly ended, waiting for new client...")
            End If
        Catch ex As Exception
            LogMessage("Server failed with " & ex.Message & ex.StackTrace)

        Finally
            ' Runs on every exit from the Try, including the Exit Sub paths.
            ct.networkStream.Close()
            ct.clientSocket.Close()

        End Try

        '-- If we make it here, the client has shut down or its connection was ended --
        Interlocked.Decrement(numClients)
        ' Reached after the loop ends or after a caught exception, but not after an Exit Sub.
        SetClientStatus()

    End Sub
    ''' <summary>
    ''' Listener loop. It accepts connections, assigns each one a slot and a handler thread, and
    ''' ends when the listener is stopped.
    ''' </summary>
    Private Sub ServerThread()

        Dim i As Integer  'clientThreads index

        Try
            ' This constructor takes only a port and listens on all local addresses.
            serverSocket = New TcpListener(remotePort)
            serverSocket.Start()
        Catch ex As Exception
            ' The message checked here is the one for a port already in use, which usually means a
            ' second copy is running.
            If ex.Message.Contains("Only one usage") Then
                LogMessage("Could not open socket.  Is another copy of MLViewer running?")
            Else
                LogMessage("Error opening server socket: " & ex.Message)
            End If
            Exit Sub
        End Try

        Dim clientSocket As System.Net.Sockets.TcpClient
        ' Handlers loop only while this is True, so it must be set before any of them starts.
        connected = True

        Try
            Do While connected

                ' Blocks until a client connects, or throws once serverSocket.Stop is called.
                clientSocket = serverSocket.AcceptTcpClient()
                If clientThreads IsNot Nothing Then
                    ' Reuses the first slot whose handler has ended. If none has ended, i ends
                    ' equal to the length.
                    For i = 0 To clientThreads.Length - 1
                        If clientThreads(i).handlerThread.IsAlive = False Then Exit For
                    Next
                Else
                    ReDim clientThreads(0)
                    i = 0
                End If

                ' For example, with 3 slots all alive, i = 3 and ReDim Preserve makes 4 slots,
                ' keeping the first three.
                If i = clientThreads.Length Then
                    ReDim Preserve clientThreads(i)
                End If

                clientThreads(i).clientSocket = clientSocket
                clientThreads(i).networkStream = clientSocket.GetStream()
                ' The handler gets a copy of its slot, taken now, because i and the array change
                ' with the next client.
                Dim ct As clientThread = clientThreads(i)
                clientThreads(i).handlerThread = New Thread(Sub() Me.HandleClient(ct))
                clientThreads(i).handlerThread.Start()

                ' Counted after the handler starts. Each handler decrements once when it finishes.
                Interlocked.Increment(numClients)
                SetClientStatus()
            Loop

        Catch ex As SocketException
            ' During closing, connected is already False and the exception comes from Stop, so it
            ' is not logged.
            If Not connected Then
                Exit Sub
            Else
                '- Do not know why we get 1 other exception when
                '     either forceably shutting down or when last client disconnects
                '     Error = 10004 with "A blocking operation was interrupted by a call to WSACancelBlockingCall"
                LogMessage("Error accepting client = " & ex.Message)
            End If

        Catch ex As Exception
            LogMessage("Error accepting client = " & ex.Message & ex.StackTrace)

        End Try

    End Sub

    '-- Start of Form FSW methods --
    Private Sub fswDB_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles fswDB.Changed

        ' Reloads with retry True, because the process writing the file may still have it open.
        If e.ChangeType = IO.WatcherChangeTypes.Changed Then
            LogMessage("Database changed, reloading ...")
            ReadDatabase(Me.dataFileName, True)
        End If

    End Sub

    '-- Start of Form Registry methods --
    Friend Function CheckRegistryRoot(ByVal keyname As String, Optional ByVal needWrite As Boolean = True) As RegistryKey

        Dim RegKey As RegistryKey

        ' The first key opened is cached and returned by every later call, whatever keyname is
        ' passed.
        If Me.RegistryRoot Is Nothing Then
            RegKey = Registry.CurrentUser
            RegKey = RegKey.OpenSubKey("Software\Example Vendor\MLViewer\" & keyname, needWrite)
            If RegKey Is Nothing Then
                ' Creates the key when it is missing, so callers never receive Nothing.
                RegKey = Registry.CurrentUser.CreateSubKey("Software\Example Vendor\MLViewer\" & keyname)
            End If
            Me.RegistryRoot = RegKey
            Return RegKey
        Else
            Return Me.RegistryRoot
        End If
    End Function
    Friend Function GetSetting(ByVal keyname As String, ByVal valuename As String) As String

        Dim value As String
        Dim RegKey As RegistryKey

        RegKey = CheckRegistryRoot(keyname, True)
        ' A missing value is returned as "".
        value = RegKey.GetValue(valuename, "")
        Return value

    End Function
    Friend Sub SaveSetting(ByVal keyname As String, ByVal valuename As String, ByVal value As String)

        Dim RegKey As RegistryKey
        RegKey = CheckRegistryRoot(keyname, True)
        ' Writes to the cached key returned by CheckRegistryRoot.
        RegKey.SetValue(valuename, value)
    End Sub
    Friend Function GetMLSetting(ByVal keyname As String, ByVal valuename As String) As String

        Dim value As String
        Dim RegKey As RegistryKey

        RegKey = Registry.CurrentUser
        ' Opened read-only. A missing key returns Nothing, while a missing value returns "".
        RegKey = RegKey.OpenSubKey("Software\Example Vendor\Movie Library\" & keyname, False)
        If RegKey Is Nothing Then Return Nothing
        value = RegKey.GetValue(valuename, "")
        ' The key is closed here because it is not cached, unlike the key from CheckRegistryRoot.
        RegKey.Close()
        Return value

    End Function

End Class
