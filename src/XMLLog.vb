' A single shared instance collects log messages in memory and writes them, on a five-second timer
' or when Flush is called, as XML-like <event> fragments appended to a per-day text file in the
' application base directory. Messages that carry a token are also kept in a short in-memory list
' of recent events, so ReadEventLogByToken can look them up there before parsing today's file.
' Creating a missing day file puts version lines ahead of the pending messages and trims older day
' files to the configured count. Both queues and the mIsOpen flag are shared between the timer
' thread and callers, and the message queue's SyncRoot is the main lock.
Imports System.Timers

Public Class XMLLog
    ''' <summary>
    ''' Created on first access to Instance and reused afterwards.
    ''' </summary>
    Private Shared mXMLLog As XMLLog
    Private mTimer As Timers.Timer
    ''' <summary>
    ''' Number of day files deleteOutOfDateLogFiles leaves in place. With 5, a sixth file causes the
    ''' oldest to be deleted.
    ''' </summary>
    Private _maxFilesToKeep As Integer
    Public Const defaultMaxFiles As Integer = 5
    Private _CWVersion As String
    Private _SQLVersion As String
    ''' <summary>
    ''' True while a token lookup is reading the file. WriteQueToLog writes nothing while it is set,
    ''' so messages stay queued for a later attempt.
    ''' </summary>
    Private mIsOpen As Boolean = False
    ''' <summary>
    ''' Holds one-entry dictionaries keyed by token, at most 20 of them.
    ''' </summary>
    Private mEventQueue As Queue
    ''' <summary>
    ''' EventMessage objects waiting to be written. Its SyncRoot is the lock used by writing,
    ''' reading and queuing.
    ''' </summary>
    Private mMessageQueue As Queue

    Private Sub New(ByVal maxFilesToKeep As Integer)
        mXMLLog = Nothing
        mMessageQueue = New Queue

        ' The interval is 5000 ms and the timer is enabled at once, so WriteQueToLog runs on a
        ' timer thread every five seconds from construction onward.
        Me.mTimer = New Timers.Timer(5000.0)
        AddHandler mTimer.Elapsed, AddressOf OnTimedEvent
        Me.mTimer.Enabled = True
        _maxFilesToKeep = maxFilesToKeep


        mEventQueue = New Queue
    End Sub

    ''' <summary>
    ''' maxFilesToKeep only matters on the first call that creates the instance. Later calls return
    ''' the existing object and ignore the argument.
    ''' </summary>
    Public Shared ReadOnly Property Instance(Optional ByVal maxFilesToKeep As Integer = defaultMaxFiles) As XMLLog
        Get
            If IsNothing(mXMLLog) Then
                mXMLLog = New XMLLog(maxFilesToKeep)
            End If

            Return mXMLLog

        End Get
    End Property

    Public ReadOnly Property EventQueue As Queue
        Get
            If IsNothing(mEventQueue) Then
                mEventQueue = New Queue
            End If
            Return mEventQueue
        End Get
    End Property


    ''' <summary>
    ''' Holds the four text fields read back from the log file while parsing.
    ''' </summary>
    Public Structure eventLogMessage
        Public eventType As String
        Public eventMessage As String
        Public eventTime As String
        Public eventToken As String
        Public Sub New(ByVal et As String, ByVal em As String, ByVal etm As String, etk As String)
            eventType = et
            eventMessage = em
            eventTime = etm
            eventToken = etk
        End Sub
    End Structure

    Private Class EventMessage
        Private mEventType As EventLogEntryType
        Private mMessage As String
        Private mTimeStamp As DateTime
        Private mToken As String

        Public Sub New(ByVal EventType As EventLogEntryType, ByVal Message As String, Optional ByVal pToken As String = "")
            mEventType = EventType
            mMessage = Message
            ' The time is taken when the message is queued, not when it is written.
            mTimeStamp = Now
            mToken = pToken
        End Sub

        Public ReadOnly Property EventType() As EventLogEntryType
            Get
                Return mEventType
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return mMessage
            End Get
        End Property

        Public ReadOnly Property TimeStamp() As DateTime
            Get
                Return mTimeStamp
            End Get
        End Property

        Public ReadOnly Property Token() As String
            Get
                Return mToken
            End Get
        End Property
    End Class

    Public Sub QueueMessage(ByVal Message As String, ByVal EventType As EventLogEntryType, Optional ByVal pToken As String = "")
        QueueMessage(New EventMessage(EventType, Message, pToken))
    End Sub

    ''' <summary>
    ''' Writes pending messages on the caller's thread instead of waiting for the timer.
    ''' </summary>
    Public Sub Flush()
        WriteQueToLog()
    End Sub

    Private Sub QueueMessage(ByVal EM As EventMessage)
        SyncLock mMessageQueue.SyncRoot
            mMessageQueue.Enqueue(EM) ' add event to queue 
        End SyncLock

        SyncLock mEventQueue.SyncRoot
            ' Once the list holds 20 entries, each queued message removes the oldest one, even a
            ' message with no token. A message without a token is only written to the file.
            If mEventQueue.Count = 20 Then
                mEventQueue.Dequeue()
            End If
            Dim newEvent As New Generic.Dictionary(Of String, String)
            If EM.Token <> "" Then
                ' Type, message, time and token on separate lines, the same shape the file search
                ' returns.
                newEvent(EM.Token) = EM.EventType.ToString & vbNewLine & EM.Message & vbNewLine & EM.TimeStamp & vbNewLine & EM.Token
                mEventQueue.Enqueue(newEvent)
            End If
        End SyncLock
    End Sub



    ''' <summary>
    ''' The in-memory recent events are searched first with an exact token match, then today's file
    ''' with a case-insensitive match. Returns "" when nothing is found. Lookups and writes hold the
    ''' message queue's lock, so they run one at a time.
    ''' </summary>
    Public Function ReadEventLogByToken(ByVal token As String) As String
        Try
            SyncLock mMessageQueue.SyncRoot
            If Not mIsOpen Then
                ' Flush runs before mIsOpen is set because WriteQueToLog skips writing while the
                ' flag is true. This puts pending messages into the file before it is searched.
                ' The lock is re-entered on the same thread.
                Flush()
                mIsOpen = True
                SyncLock mEventQueue.SyncRoot
                For Each item As Generic.Dictionary(Of String, String) In EventQueue
                    ' Dictionary lookup, so the in-memory match is exact and case-sensitive.
                    If item.ContainsKey(token) Then
                        Return item(token)
                    End If
                Next
                End SyncLock

                ' This also creates today's file if it is missing. Only today's file is searched.
                Dim fileName As String = PrepareDirectoryAndGetFileName()
                Dim sb As New Text.StringBuilder
                ' The file is a series of <event> fragments with no single root element, so
                ' wrapping them makes one parsable document.
                sb.Append("<root>")
                Dim reader As IO.TextReader = New IO.StreamReader(fileName)
                Dim text As String
                Try
                    text = reader.ReadToEnd
                Catch ex As Exception
                    Throw ex
                Finally
                    reader.Close()
                    mIsOpen = False
                End Try
                sb.Append(text)
                sb.Append("</root>")
                Dim EvtLogDict As New Generic.Dictionary(Of String, eventLogMessage)
                Dim XmlString As New IO.StringReader(sb.ToString)
                Dim XmlStream As New System.Xml.XmlTextReader(XmlString)
                XmlStream.XmlResolver = Nothing
                Try
                    XmlStream.ReadStartElement("root")

                    'NOTE do not use ReadElementString("event") It will consume the entire tree.
                    Do While XmlStream.IsStartElement("event")
                        Dim etyp, emsg, etime, etok As String

                        etyp = ""
                        emsg = ""
                        etime = ""
                        etok = ""

                        'NOTE do not use XmlStream.Read() here. It will ruin your stream and give an exception.
                        XmlStream.ReadStartElement("event")
                        ' These reads must follow the element order written by WriteQueToLog. Any
                        ' other order makes the reader throw.
                        etyp = XmlStream.ReadElementString("event_type")
                        emsg = XmlStream.ReadElementString("event_message")
                        etime = XmlStream.ReadElementString("event_time")
                        etok = XmlStream.ReadElementString("event_token")
                        XmlStream.ReadEndElement()
                        ' The first event for a token is kept and later ones are ignored. All
                        ' untokened events share the "" key.
                        If Not EvtLogDict.ContainsKey(etok) Then
                            EvtLogDict(etok) = New eventLogMessage(etyp, emsg, etime, etok)
                        End If
                    Loop
                Catch ex As Exception
                    Throw ex
                Finally
                    XmlString.Close()
                End Try
                For Each key As String In EvtLogDict.Keys
                    ' Case-insensitive comparison through ToUpper. The first matching key is
                    ' returned.
                    If key.ToUpper = token.ToUpper Then
                        Return EvtLogDict(key).eventType & vbNewLine & EvtLogDict(key).eventMessage & vbNewLine & EvtLogDict(key).eventTime & vbNewLine & EvtLogDict(key).eventToken
                    End If
                Next
            End If
            End SyncLock
            ' Reached when nothing matched, or when mIsOpen was already true on entry.
            Return ""
        Catch ex As Exception
            Throw ex
        Finally
            ' Clears the flag on every exit path, including the early returns inside the lock.
            mIsOpen = False
        End Try

    End Function

    Private Sub WriteQueToLog()
        Try
            SyncLock mMessageQueue.SyncRoot
                ' With an empty queue, no file is opened or created.
                If mMessageQueue.Count > 0 Then
                    If mIsOpen = False Then
                        Dim FileOut As String = PrepareDirectoryAndGetFileName()
                        ' PrepareDirectoryAndGetFileName already returns a rooted path, so Combine
                        ' gives that path back. True opens the file for appending.
                        Dim FileStream As New IO.StreamWriter(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileOut), True)
                        Try
                            ' Loop Until runs the body before testing, which is fine here because
                            ' Count > 0 was checked above.
                            Do
                                Dim EM As EventMessage = mMessageQueue.Dequeue ' get item from queue
                                FileStream.Write("<event>" & vbNewLine)
                                FileStream.Write("<event_type>" & EM.EventType.ToString & "</event_type>" & vbNewLine)
                                ' Escape turns markup characters into entities so message text
                                ' cannot break the tags, and the reader turns them back. The type
                                ' is an enum name and is not escaped.
                                FileStream.Write("<event_message>" & Security.SecurityElement.Escape(EM.Message) & "</event_message>" & vbNewLine)
                                FileStream.Write("<event_time>" & EM.TimeStamp.ToString & "</event_time>" & vbNewLine)
                                FileStream.Write("<event_token>" & Security.SecurityElement.Escape(EM.Token) & "</event_token>" & vbNewLine)
                                FileStream.Write("</event>" & vbNewLine)
                            Loop Until mMessageQueue.Count = 0

                            FileStream.Flush()
                        Catch ex As Exception
                            Throw ex
                        Finally
                            FileStream.Close()

                        End Try
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' A write failure is itself queued as an error message and is written on a later pass.
            QueueMessage(ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Property CWVersion As String
        Get
            Return _CWVersion
        End Get
        Set(value As String)
            _CWVersion = value
        End Set
    End Property

    Public Property SQLVersion() As String
        Get
            Return _SQLVersion
        End Get
        Set(value As String)
            _SQLVersion = value
        End Set
    End Property

    Private Function PrepareDirectoryAndGetFileName() As String
        Dim fileName As String
        ' The name uses month and day without padding or year. For example, month 3 and day 7 give
        ' "..._3_7.txt", and the same name comes round again a year later.
        Dim FileName_subPart As String = "PDIMdbToCsvConverter_events_" & Date.Today.Month & "_" & Date.Today.Day & ".txt"
        fileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName_subPart)
        ' This branch runs only when today's file is missing, normally once per day.
        If Not IO.File.Exists(fileName) Then
            Dim Stream As IO.Stream = IO.File.Create(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName_subPart))
            Stream.Close()
            Dim MessagesPendingWrite As New ArrayList
            Dim Message As EventMessage

            'First, spool the pending messages.
            Do While mMessageQueue.Count > 0
                Message = mMessageQueue.Dequeue
                MessagesPendingWrite.Add(Message)
            Loop

            QueueMessage("The framework version is: " & Environment.Version.ToString, EventLogEntryType.Information)
            QueueMessage("The CAREWare version is: " & _CWVersion, EventLogEntryType.Information)
            ' The value is queued as-is, with no label.
            QueueMessage(Me.SQLVersion, EventLogEntryType.Information)
            For Each Message In MessagesPendingWrite
                QueueMessage(Message)
            Next

            ' The new file is already on disk here, so it is counted among the files kept.
            deleteOutOfDateLogFiles()
        End If

        Return fileName
    End Function
    Public Sub deleteOutOfDateLogFiles()
        Try
            'don't let this method produce errors on it's own....

            Dim file As String
            Dim files() As String = System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)

            'need to get all the current event files
            Dim sl As New SortedList

            For Each file In files
                Dim filename As String = IO.Path.GetFileName(file)
                Try
                    ' 28 is the length of the name prefix compared below. Shorter names are
                    ' skipped.
                    If filename.Length > 28 Then
                        If IO.Path.GetFileName(file).Substring(0, 28) = "PDIMdbToCsvConverter_events_" Then
                            ' Files are keyed by creation time. If two files have the same time,
                            ' Add throws, the inner Catch skips that file, and it is never
                            ' deleted.
                            Dim dt As DateTime = IO.File.GetCreationTime(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file))
                            sl.Add(dt, filename)
                        End If
                    End If

                Catch ex As Exception
                    'we'll just let these errors go 
                End Try
            Next
            'now the sorted list should have a collection of files with creation time of directory as a key
            'and file name without path info as the value

            'while the sorted list is greater than the number of files we want to keep, delete the older file
            Do While sl.Values.Count > _maxFilesToKeep
                ' Index 0 holds the earliest creation time, so the oldest files go first until
                ' _maxFilesToKeep remain. A value of zero deletes every matching file.
                IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sl.GetValueList(0).ToString))
                sl.RemoveAt(0)
            Loop
        Catch ex As Exception
            QueueMessage(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the timer's thread. WriteQueToLog catches its own exceptions.
    ''' </summary>
    Private Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        WriteQueToLog()
    End Sub


End Class
