''' <summary>
''' Reads and writes through the counting encoder and checks where each lands in the throttle's
''' statistics at job, task, endpoint and agent level. Tests share one throttle, so endpoint and
''' agent totals keep growing across them; each test therefore compares snapshots taken before and
''' after, while fresh Guids start job and task counters at zero. Encoded byte counts are checked
''' through Load, the per-segment overhead rule. In these tests reads carry TaskIdR and
''' SourceMachine headers, and writes carry TaskId and DestMachine. The last two tests cover saved
''' job names and released jobs and tasks.
''' </summary>
Public Class CountingTests

    ''' <summary>
    ''' The order job, task, endpoint, agent is fixed because the loops index the array 0 to 3;
    ''' Guid.Empty stands for the agent level.
    ''' </summary>
    Private Function Totals(JobId As Guid, TaskId As Guid, Machine As String) As MELRADEXFileIOShared.TransmissionStatistics()
        Return {Throttle(JobId), Throttle.StatisticsForTask(TaskId, JobId), Throttle.StatisticsForEndpoint(Machine, 0, 0), Throttle(Guid.Empty)}
    End Function

    <Fact>
    Public Sub BufferedReadCountsOnEveryLevel()
        Dim JobId As Guid = Guid.NewGuid(), TaskId As Guid = Guid.NewGuid()
        ' The machine is sent as "readhost" but looked up as "READHOST", so the test expects
        ' endpoint counters to be kept under the upper-case name.
        Dim Bytes() As Byte = Envelope(Header("JobId", JobId) & Header("TaskIdR", TaskId) & Header("SourceMachine", "readhost"))
        Dim Before = Totals(JobId, TaskId, "READHOST")

        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Encoder.ReadMessage(Segment(Bytes), Buffers, Encoder.ContentType)

        Dim After = Totals(JobId, TaskId, "READHOST")
        For i As Integer = 0 To 3
            Assert.Equal(Before(i).ReadCount + 1, After(i).ReadCount)
            ' Load adds 114 bytes for each started 1460-byte segment: a 500-byte envelope counts
            ' as (499 \ 1460 + 1) * 114 + 500 = 614.
            Assert.Equal(Before(i).ReadEncodedBytes + Load(Bytes.Length), After(i).ReadEncodedBytes)
        Next
    End Sub

    <Fact>
    Public Sub StreamedReadCountsTheBytesReadByTheInnerEncoder()
        Dim JobId As Guid = Guid.NewGuid()
        Dim Input As New IO.MemoryStream(Envelope(Header("JobId", JobId)))

        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Encoder.ReadMessage(Input, 65536, Encoder.ContentType)

        Assert.Equal(1, Throttle(JobId).ReadCount)
        ' Input.Position after the read shows how far the inner encoder consumed the stream, and
        ' the count is checked against that rather than the stream's length.
        Assert.Equal(Load(Input.Position), Throttle(JobId).ReadEncodedBytes)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("<s:Fault><s:Code><s:Value>s:Sender</s:Value></s:Code><s:Reason><s:Text xml:lang=""en"">bad</s:Text></s:Reason></s:Fault>")>
    Public Sub EmptyAndFaultMessagesCountForJobAndAgentOnly(BodyXml As String)
        Dim JobId As Guid = Guid.NewGuid(), Machine As String = Guid.NewGuid().ToString("N")
        Dim Agent As Long = Throttle(Guid.Empty).ReadCount

        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Encoder.ReadMessage(Segment(Envelope(Header("JobId", JobId) & Header("SourceMachine", Machine), BodyXml)), Buffers, Encoder.ContentType)

        Assert.Equal(1, Throttle(JobId).ReadCount)
        Assert.Equal(Agent + 1, Throttle(Guid.Empty).ReadCount)
        ' A random machine name gives endpoint counters that no other test touches, so 0 here
        ' means empty and fault bodies skip the endpoint level.
        Assert.Equal(0, Throttle.StatisticsForEndpoint(Machine, 0, 0).ReadCount)
    End Sub

    <Fact>
    Public Sub BufferedWriteCountsOnEveryLevel()
        Dim JobId As Guid = Guid.NewGuid(), TaskId As Guid = Guid.NewGuid()
        Dim Before = Totals(JobId, TaskId, "WRITEHOST")

        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Dim Bytes As ArraySegment(Of Byte) = Encoder.WriteMessage(NewMessage("hello", "JobId", JobId, "TaskId", TaskId, "DestMachine", "writehost"), 65536, Buffers, 0)

        Dim After = Totals(JobId, TaskId, "WRITEHOST")
        For i As Integer = 0 To 3
            Assert.Equal(Before(i).WriteCount + 1, After(i).WriteCount)
            Assert.Equal(Before(i).WriteEncodedBytes + Load(Bytes.Count), After(i).WriteEncodedBytes)
        Next
    End Sub

    <Fact>
    Public Sub SavedIdsShowInJobAndTaskStatistics()
        Dim JobId As Guid = Guid.NewGuid(), JournalJobId As Guid = Guid.NewGuid(), TaskId As Guid = Guid.NewGuid()
        Throttle.SaveJobInfo(JobId, "Job 7", 0, 0)
        Throttle.SaveJournalJobInfo(JournalJobId)

        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Encoder.WriteMessage(NewMessage("hello", "JobId", JobId, "TaskId", TaskId), 65536, Buffers, 0)

        Assert.Equal("Job 7", Throttle(JobId).JobDisplayId)
        ' The saved display name is expected both as the job's JobDisplayId and as the task's
        ' JobJournalLogTaskId.
        Assert.Equal("Job 7", Throttle.StatisticsForTask(TaskId, JobId).JobJournalLogTaskId)
        Assert.Equal(1, Throttle.StatisticsForTask(TaskId, JobId).WriteCount)
        ' A job saved only through SaveJournalJobInfo is expected to take the base's LogTaskId,
        ' "Tests".
        Assert.Equal(Base.LogTaskId, Throttle(JournalJobId).JobJournalLogTaskId)
    End Sub

    <Fact>
    Public Sub ReleasedTasksAndJobsAreGone()
        Dim JobId As Guid = Guid.NewGuid(), TaskId As Guid = Guid.NewGuid()
        Throttle.SaveJobInfo(JobId, "Job 8", 0, 0)
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Encoder.WriteMessage(NewMessage("hello", "JobId", JobId, "TaskId", TaskId), 65536, Buffers, 0)

        Throttle.ReleaseTask(TaskId, JobId)
        Assert.Equal(0, Throttle.StatisticsForTask(TaskId, JobId).WriteCount)
        Assert.Equal(1, Throttle(JobId).WriteCount)

        Throttle.ReleaseJob(JobId)
        ' After ReleaseJob the counters read as zero and the display name as an empty string, not
        ' Nothing.
        Assert.Equal(0, Throttle(JobId).WriteCount)
        Assert.Equal("", Throttle(JobId).JobDisplayId)
    End Sub

End Class
