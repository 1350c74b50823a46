' Measures and limits network traffic for one process through a single shared instance. The
' counting encoder reports each read and written message, and the counts are kept for the whole
' agent, for each job, for each task within a job, for each remote machine and for each
' job-to-machine pair. For each write, ThrottleWrite proposes a delay at job, endpoint and agent
' level against a static limit and a dynamic one, and the calling thread sleeps for the longest
' delay. A large write starts a timed sample, which a later read's reliable-messaging
' acknowledgement completes with an observed throughput. A one-second, one-shot timer turns those
' samples into current and peak rates, recomputes the dynamic limits and clears the per-interval
' byte counts. CreateThrottleClass must run first, and the dictionaries and their statistics
' change only under the one shared lock.
Imports MELRADEXFileIOShared
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports MELRADEXStdBaseWLib

Public Class MELRADEXThrottle
   ''' <summary>
   ''' The single instance; it is Nothing until CreateThrottleClass has run.
   ''' </summary>
   Public Shared ReadOnly Property cMELRADEXThrottle() As MELRADEXThrottle
      Get
         Return _cMELRADEXThrottle
      End Get
   End Property

   ''' <summary>
   ''' Trace level that the timer passes to MELRADEXEnter. It stays 0 until InitForClient or
   ''' InitializePerformanceCounters raise it to 1 in debug mode.
   ''' </summary>
   Public Shared ReadOnly Property RoutineTraceLevel() As MELRADEXBase.EnterExitTraceLevels
      Get
         Return _RoutineTraceLevel
      End Get
   End Property

   Private Class PerfCounters
      Public Property AdapterName() As String
      Public Property BytesPerSecond() As System.Diagnostics.PerformanceCounter
   End Class

   ''' <summary>
   ''' One set of counters and limits, used for the agent total, for each job and for each remote
   ''' machine. Rates are in bytes per millisecond, and the trace text multiplies them by 8 to show
   ''' Kbps.
   ''' </summary>
   Private Class TransmissionStats
      ''' <summary>
      ''' Static limit. ThrottleWrite skips a level whose static and dynamic limits are both zero or
      ''' below.
      ''' </summary>
      Public Property LimitBytesPerMS() As Double
      ''' <summary>
      ''' A value below 1 lets the timer compute a dynamic limit and lets large writes start timed
      ''' samples. SaveJobInfo and SaveConnectionInfo store a 0 as 1.
      ''' </summary>
      Public Property LimitPercentOfNet() As Double = 1.0
      ''' <summary>
      ''' The timer recomputes this each second for agent and endpoint entries. For job entries the
      ''' timer sets it to 0, and the per-machine values in JobEndpointDict carry the job's dynamic
      ''' limit instead.
      ''' </summary>
      Public Property LimitDynBytesPerMS() As Double
      Public Property LimitSource() As String
      ''' <summary>
      ''' Encoded bytes read and written since the last timer tick. The timer divides this by the
      ''' tick length to get a rate and then clears it.
      ''' </summary>
      Public Property BytesInInterval() As Double
      ''' <summary>
      ''' Mean of the timed samples completed during the last tick, or 0 when none completed.
      ''' </summary>
      Public Property CurrentBytesPerMS() As Double
      ''' <summary>
      ''' Highest rate seen from a single sample or from a tick average. The code only ever raises
      ''' it and never lowers it.
      ''' </summary>
      Public Property MaxBytesPerMS() As Double

      ''' <summary>
      ''' Running totals of counts and bytes since the entry was created.
      ''' </summary>
      Public Property TransStats() As New TransmissionStatistics
      ''' <summary>
      ''' Set only on job entries, keyed by machine name without regard to case. Agent and endpoint
      ''' entries leave it Nothing.
      ''' </summary>
      Public Property JobEndpointDict() As Dictionary(Of String, EndpointStatsForJob)
      ''' <summary>
      ''' Per-task totals of a job. Writes key them by the TaskId header and reads by the TaskIdR
      ''' header.
      ''' </summary>
      Public Property TransStatsByTask() As New Dictionary(Of Guid, TransmissionStatistics)

      ''' <summary>
      ''' Baseline for the per-write delay: the time the previous throttled write started. It is 0
      ''' before the first such write, so that write is not delayed.
      ''' </summary>
      Public Property LastWriteStartTime() As Double
      ''' <summary>
      ''' Bytes of the previous write at this level. On agent and endpoint entries, reads made since
      ''' then are added as well. ThrottleWrite divides this by the limit to space out the next
      ''' write.
      ''' </summary>
      Public Property LastWriteReadBytes() As Long

      ''' <summary>
      ''' Reliable-messaging number of the large write being timed for this endpoint. A value of 0
      ''' means no sample is pending.
      ''' </summary>
      Public Property TimedMsgNumber As Long
      Public Property TimedMsgSessionId As String
      Public Property TimedMsgStart As Double
      Public Property TimedMsgBytes As Long
      Public Property TimedMsgReadBytes As Long
      Public Property TimedMsgWriteBytes As Long
      ''' <summary>
      ''' Sum and count of the sample rates finished in the current tick. The timer averages them
      ''' into CurrentBytesPerMS and then zeroes both.
      ''' </summary>
      Public Property TimedMsgBytesMSAccum As Double
      Public Property TimedMsgBytesCount As Integer


      Public Overrides Function ToString() As String
         ' Rates are multiplied by 8 so the text reads in Kbps, and the percentage is scaled to a
         ' whole number: 0.25 shows as 25%.
         Dim msg As String = $"TransmissionStats LimitKbps={LimitBytesPerMS * 8:n0}, LimitPercentOfNet={LimitPercentOfNet * 100:n0}%, LimitDynKbps={LimitDynBytesPerMS * 8:n0}" & vbCrLf &
                             $"BytesInInterval={BytesInInterval:n0}, CurrentKbps={CurrentBytesPerMS * 8:n0}, MaxKbps={MaxBytesPerMS * 8:n0}" & vbCrLf &
                             TransStats.ToString

         Return msg
      End Function
   End Class

   ''' <summary>
   ''' Per job and per machine: holds that pair's dynamic limit and throttle baselines. EndpointData
   ''' is the same object stored for the machine in the endpoint dictionary, so the timer reads the
   ''' machine's current and peak rates through it.
   ''' </summary>
   Private Class EndpointStatsForJob
      Public Property LimitDynBytesPerMS() As Double
      Public Property LastWriteStartTime() As Double
      Public Property LastWriteReadBytes() As Long
      Public Property BytesInInterval() As Double
      Public Property EndpointData() As TransmissionStats
   End Class

   ''' <summary>
   ''' Log task id captured when the instance is created. Each timer tick logs under it and then
   ''' restores the thread's previous id.
   ''' </summary>
   Friend Shared BaseLogTaskId As String

   ''' <summary>
   ''' In debug mode, adds Detail7 to the log level. When Detail9 is also set, it raises the routine
   ''' trace level to 1.
   ''' </summary>
   Friend Sub InitForClient()
      If cMELRADEX.DebugMode Then
         cMELRADEX.cMELRADEXLog.DetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel Or MELRADEXEnums.LogDetailLevels.Detail7
      End If

      If cMELRADEX.DebugMode AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail9) <> 0 Then
         _RoutineTraceLevel = 1
      End If
   End Sub

   ''' <summary>
   ''' Despite its name, this only adjusts debug logging and then starts the one-second timer that
   ''' drives the rate and limit updates.
   ''' </summary>
   Public Sub InitializePerformanceCounters()
      Dim fnReturn As Integer

      Try
         fnReturn = cMELRADEX.MELRADEXEnter("MELRADEXThrottle.InitializePerformanceCounters", 1)

         If cMELRADEX.DebugMode Then
            cMELRADEX.cMELRADEXLog.DetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel Or MELRADEXEnums.LogDetailLevels.Detail7
            _RoutineTraceLevel = 1
         End If

         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"DebugMode={cMELRADEX.DebugMode}, DetailLevel={CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels).ToString}", True, True)
         End If
      Catch ex As Exception
         ' The Finally below starts the timer whether or not the logging above failed.
         MELRADEX_AssertErrAttach(ex, "Performance Counters are probably corrupted. ", "")

      Finally
         ' The timer is created once and then reused. Calling this again restarts the interval and
         ' resets m_LastTimerStart, which ThrottleWrite also treats as the start of the current
         ' window.
         SyncLock m_LockObj
            If m_Timer Is Nothing Then
               ' AutoReset is off, so a tick cannot overlap the next one; m_Timer_Elapsed restarts
               ' the timer after its work.
               m_Timer = New Timers.Timer With {
                  .Interval = 1000,
                  .AutoReset = False
               }
            End If

            m_LastTimerStart = MELRADEXBaseW.HighResTimer()
            m_Timer.Start()
         End SyncLock

         cMELRADEX.MELRADEXExit(fnReturn)
      End Try
   End Sub

   ''' <summary>
   ''' Records a job's display id and limits, or the agent limits when JobId is Guid.Empty. It can
   ''' run before or after traffic for the job has been seen, since either one creates the entry.
   ''' </summary>
   Public Sub SaveJobInfo(JobId As Guid, JobDisplayId As String, LimitBytesPerMS As Double, LimitPercentOfNet As Double)
      Try
         Dim stats As TransmissionStats = Nothing

         SyncLock m_LockObj
            If JobId = Guid.Empty Then
               stats = m_TransStatsForSystem
            Else
               ' A new job entry also takes the display id as its journal log task id. Later calls
               ' change only the display id.
               If Not m_TransStatsByJob.TryGetValue(JobId, stats) Then
                  stats = New TransmissionStats
                  stats.TransStats.JobId = JobId
                  stats.TransStats.JobJournalLogTaskId = If(JobDisplayId, "")
                  stats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, StringComparer.OrdinalIgnoreCase)
                  m_TransStatsByJob.Add(JobId, stats)
               End If
            End If

            With stats
               .TransStats.JobDisplayId = If(JobDisplayId, "")
               .LimitBytesPerMS = LimitBytesPerMS
               .LimitPercentOfNet = LimitPercentOfNet

               ' 0 is stored as 1, meaning no percentage limit, because any value below 1 turns on
               ' dynamic limiting.
               If .LimitPercentOfNet = 0.0 Then
                  .LimitPercentOfNet = 1.0
               End If
            End With
         End SyncLock

         ' The message is logged after the lock is released, so other threads can update counters
         ' while it is written.
         If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SaveJobInfo: " & stats.ToString & vbCrLf &
                                                                $"LogDetailLevels={CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)}", True, True)
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' Prepares a job entry in the journal process. The current log task id becomes its journal log
   ''' task id, and also its display id if the entry is new. The static limit is set to 0 and the
   ''' percentage to 1.
   ''' </summary>
   Public Sub SaveJournalJobInfo(JobId As Guid)
      Dim fnReturn As Integer

      Try
         fnReturn = cMELRADEX.MELRADEXEnter("MELRADEXThrottle." & System.Reflection.MethodBase.GetCurrentMethod().Name, 1)

         ' Exit Sub still runs the Finally, so MELRADEXExit is paired with the MELRADEXEnter
         ' above.
         If JobId = Guid.Empty Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("JobId was not supplied.", True, True)
            Exit Sub
         End If

         Dim stats As TransmissionStats = Nothing
         SyncLock m_LockObj
            If Not m_TransStatsByJob.TryGetValue(JobId, stats) Then
               stats = New TransmissionStats
               stats.TransStats.JobId = JobId
               stats.TransStats.JobDisplayId = cMELRADEX.LogTaskId
               stats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, StringComparer.OrdinalIgnoreCase)
               m_TransStatsByJob.Add(JobId, stats)
            End If

            With stats
               .TransStats.JobJournalLogTaskId = cMELRADEX.LogTaskId
               .LimitBytesPerMS = 0
               .LimitPercentOfNet = 1

               If .LimitPercentOfNet = 0.0 Then
                  .LimitPercentOfNet = 1.0
               End If
            End With
         End SyncLock

         If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SaveJobInfo: " & stats.ToString & vbCrLf &
                                                                $"LogDetailLevels={CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)}", True, True)

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw

      Finally
         cMELRADEX.MELRADEXExit(fnReturn)
      End Try
   End Sub

   ''' <summary>
   ''' Default property, so callers index the instance by job id; Guid.Empty returns the agent
   ''' totals. The result is a new object filled from the stored counters, so it does not change as
   ''' the counters grow.
   ''' </summary>
   Default Public ReadOnly Property StatisticsForJob(JobId As System.Guid) As TransmissionStatistics
      Get
         Dim fnReturnStats As New TransmissionStatistics With {
            .JobId = JobId,
            .JobDisplayId = "",
            .JobJournalLogTaskId = ""
         }

         Try
            SyncLock m_LockObj
               Dim stats As TransmissionStats = Nothing

               If JobId = Guid.Empty Then
                  stats = m_TransStatsForSystem
               Else
                  ' Exit Try leaves the SyncLock block, which releases the lock, and goes to the
                  ' Finally. An unknown job returns the object as first built, with only JobId and
                  ' the empty ids set.
                  If Not m_TransStatsByJob.TryGetValue(JobId, stats) Then Exit Try
               End If

               With fnReturnStats
                  .JobDisplayId = stats.TransStats.JobDisplayId
                  .JobJournalLogTaskId = stats.TransStats.JobJournalLogTaskId
                  .ReadCount = stats.TransStats.ReadCount
                  .ReadDataBytes = stats.TransStats.ReadDataBytes
                  .ReadEncodedBytes = stats.TransStats.ReadEncodedBytes
                  .URIPath = ""
                  .WriteCount = stats.TransStats.WriteCount
                  .WriteDataBytes = stats.TransStats.WriteDataBytes
                  .WriteEncodedBytes = stats.TransStats.WriteEncodedBytes
               End With
            End SyncLock
         Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            Throw
         Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               If JobId = Guid.Empty Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForSystem: " & fnReturnStats.ToString, True, True)
               Else
                  cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForJob: " & fnReturnStats.ToString, True, True)
               End If
            End If
         End Try

         Return fnReturnStats
      End Get
   End Property

   ''' <summary>
   ''' Returns a machine's totals and, through the ByRef arguments, its last tick average and peak
   ''' rate. An unknown machine gives zero rates and a result carrying only the name.
   ''' </summary>
   Public Function StatisticsForEndpoint(MachineName As String,
                                         ByRef CurrentBytesPerMS As Double,
                                         ByRef MaxBytesPerMS As Double) As TransmissionStatistics
      Dim fnReturnStats As TransmissionStatistics
      Dim fnReturn As Integer

      Try
         fnReturn = cMELRADEX.MELRADEXEnter("MELRADEXThrottle.StatisticsForEndpoint", 1)

         ' The endpoint dictionary already ignores case, so upper-casing only affects the URIPath
         ' in the result. A Nothing name fails here, and the error is logged and rethrown.
         MachineName = MachineName.ToUpperInvariant()
         fnReturnStats = New TransmissionStatistics
         CurrentBytesPerMS = 0
         MaxBytesPerMS = 0.0

         With fnReturnStats
            .URIPath = MachineName
            .JobDisplayId = ""
            .JobJournalLogTaskId = ""
         End With

         SyncLock m_LockObj
            Dim stats As TransmissionStats = Nothing

            ' Rates and totals are copied while the lock is held, so they all come from the same
            ' moment, before the timer or a writer changes them.
            If m_TransStatsByEndpoint.TryGetValue(MachineName, stats) Then
               CurrentBytesPerMS = stats.CurrentBytesPerMS
               MaxBytesPerMS = stats.MaxBytesPerMS

               With fnReturnStats
                  .ReadCount = stats.TransStats.ReadCount
                  .ReadDataBytes = stats.TransStats.ReadDataBytes
                  .ReadEncodedBytes = stats.TransStats.ReadEncodedBytes
                  .WriteCount = stats.TransStats.WriteCount
                  .WriteDataBytes = stats.TransStats.WriteDataBytes
                  .WriteEncodedBytes = stats.TransStats.WriteEncodedBytes
               End With
            End If
         End SyncLock

         If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
            cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForEndpoint: " & fnReturnStats.ToString, True, True)
         End If
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      Finally
         cMELRADEX.MELRADEXExit(fnReturn)
      End Try

      Return fnReturnStats
   End Function

   ''' <summary>
   ''' Looks up the job first and then the task. With a known job but an unknown task, the result
   ''' carries only the job's ids; with an unknown job it carries only empty ids.
   ''' </summary>
   Public ReadOnly Property StatisticsForTask(TaskId As System.Guid, JobId As Guid) As TransmissionStatistics
      Get
         Dim fnReturnStats As New TransmissionStatistics With {
           .JobDisplayId = "",
           .JobJournalLogTaskId = ""
         }

         Try
            SyncLock m_LockObj
               Dim stats As TransmissionStats = Nothing

               If m_TransStatsByJob.TryGetValue(JobId, stats) Then
                  fnReturnStats.JobDisplayId = stats.TransStats.JobDisplayId
                  fnReturnStats.JobJournalLogTaskId = stats.TransStats.JobJournalLogTaskId

                  Dim TaskStats As TransmissionStatistics = Nothing

                  If stats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                     With fnReturnStats
                        .JobDisplayId = TaskStats.JobDisplayId
                        .JobJournalLogTaskId = TaskStats.JobJournalLogTaskId
                        .JobId = TaskStats.JobId
                        .ReadCount = TaskStats.ReadCount
                        .ReadDataBytes = TaskStats.ReadDataBytes
                        .ReadEncodedBytes = TaskStats.ReadEncodedBytes
                        .URIPath = ""
                        .WriteCount = TaskStats.WriteCount
                        .WriteDataBytes = TaskStats.WriteDataBytes
                        .WriteEncodedBytes = TaskStats.WriteEncodedBytes
                     End With
                  End If
               End If
            End SyncLock
         Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            Throw
         Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
               cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForTask: " & fnReturnStats.ToString, True, True)
            End If
         End Try

         Return fnReturnStats
      End Get
   End Property

   ''' <summary>
   ''' Sets a remote machine's static and percentage limits, creating its entry if no traffic has
   ''' been seen yet.
   ''' </summary>
   Public Sub SaveConnectionInfo(MachineName As String, LimitBytesPerMS As Double, LimitPercentOfNet As Double)
      Try
         MachineName = MachineName.ToUpperInvariant()

         ' Connection information only exists for the endpoint.
         Dim stats As TransmissionStats = Nothing
         SyncLock m_LockObj
            If Not m_TransStatsByEndpoint.TryGetValue(MachineName, stats) Then
               stats = New TransmissionStats
               stats.TransStats.URIPath = MachineName
               stats.TransStats.JobDisplayId = ""
               stats.TransStats.JobJournalLogTaskId = ""
               m_TransStatsByEndpoint.Add(MachineName, stats)
            End If

            With stats
               .LimitBytesPerMS = LimitBytesPerMS
               .LimitPercentOfNet = LimitPercentOfNet

               If .LimitPercentOfNet = 0.0 Then
                  .LimitPercentOfNet = 1.0
               End If
            End With
         End SyncLock

         If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SaveConnectionInfo: " & stats.ToString, True, True)
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' Counts one received message against the agent, its job and task (from the JobId and TaskIdR
   ''' headers) and its source machine, then completes any timed sample pending for that machine.
   ''' TraceMsg and LogDetailLevel are ByRef so the trace text and level go back to the caller.
   ''' </summary>
   Friend Sub SaveReadStatistics(EncodedBytesRead As Integer, Message As ServiceModel.Channels.Message,
                                 ByRef TraceMsg As Text.StringBuilder, ByRef LogDetailLevel As MELRADEXEnums.LogDetailLevels,
                                 ByRef ServiceType As CountingEncoderBindingElement.ServiceTypes)
      Try
         Dim ByteLoad As Integer
         Dim IsComplete As Boolean

         ' The load includes TCP/IP overhead, so the totals and interval bytes reflect wire load.
         ' The same figure also goes into ReadDataBytes.
         ByteLoad = TCPTransmissionLoad(EncodedBytesRead)

         Dim JobId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "JobId")
         Dim TaskId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "TaskIdR")
         Dim Machine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "SourceMachine")
         ' Empty and fault messages reach only the agent and job counters and the pending-sample
         ' byte counts, not the endpoint totals.
         Dim IsAppMessage As Boolean = (Not Message.IsEmpty AndAlso Not Message.IsFault)
         Dim JobStats As TransmissionStats = Nothing
         Dim TaskStats As TransmissionStatistics = Nothing
         Dim MachineStats As TransmissionStats = Nothing

         ' Starts as the thread's current log task id and may switch to the job's id below, so the
         ' trace lines land in that job's log.
         Dim ContextLogTaskId As String = cMELRADEX.LogTaskId

         SyncLock m_LockObj
            If JobId <> Guid.Empty Then
               If Not m_TransStatsByJob.TryGetValue(JobId, JobStats) Then
                  JobStats = New TransmissionStats
                  JobStats.TransStats.JobId = JobId
                  JobStats.TransStats.JobDisplayId = ""
                  JobStats.TransStats.JobJournalLogTaskId = ""
                  JobStats.LimitPercentOfNet = 1.0
                  JobStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, StringComparer.OrdinalIgnoreCase)
                  m_TransStatsByJob.Add(JobId, JobStats)
               End If

               With JobStats.TransStats
                  .ReadCount += 1
                  .ReadEncodedBytes += ByteLoad
                  ' Only in these two programs: a JobProcService message uses the job's display id
                  ' and a JournalService message uses its journal log task id, each only when it
                  ' is set.
                  If cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.BackupProcAgent OrElse cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.JournalAgent Then
                     ' Allow trace for a restore block from the journal to cache in the actual job task process that makes the call.
                     If ServiceType = JalviLia.CountingEncoderBindingElement.ServiceTypes.JobProcService AndAlso Len(.JobDisplayId) > 0 Then
                        ContextLogTaskId = .JobDisplayId
                     ElseIf ServiceType = JalviLia.CountingEncoderBindingElement.ServiceTypes.JournalService AndAlso Len(.JobJournalLogTaskId) > 0 Then
                        ContextLogTaskId = .JobJournalLogTaskId
                     End If
                  End If

                  .ReadDataBytes += ByteLoad
               End With

               With JobStats
                  .BytesInInterval += ByteLoad
               End With

               ' A new task entry copies the job's ids as they are at that moment. Later changes
               ' to the job's ids do not reach it.
               If TaskId <> Guid.Empty Then
                  If Not JobStats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                     TaskStats = New TransmissionStatistics
                     TaskStats.JobId = JobId
                     TaskStats.JobDisplayId = JobStats.TransStats.JobDisplayId
                     TaskStats.JobJournalLogTaskId = JobStats.TransStats.JobJournalLogTaskId

                     JobStats.TransStatsByTask.Add(TaskId, TaskStats)
                  End If

                  With TaskStats
                     .ReadCount += 1
                     .ReadEncodedBytes += ByteLoad
                     .ReadDataBytes += ByteLoad
                  End With
               End If
            End If

            With m_TransStatsForSystem
               With .TransStats
                  .ReadCount += 1
                  .ReadEncodedBytes += ByteLoad
                  .ReadDataBytes += ByteLoad
               End With

               .BytesInInterval += ByteLoad
               ' Reads add to the agent's write baseline, so the next throttled write also waits
               ' for bytes that arrived since the last write.
               .LastWriteReadBytes += ByteLoad
            End With

            ' Adds the read to every endpoint that has a timed sample pending, then returns. Exit
            ' Sub inside SyncLock releases the lock, and the Finally still traces the headers.
            If Not IsAppMessage Then
               ' In SPM client - Only client side task port increase total for the endpoint to prevent overage credit.
               ' App level - Always log the throttle read.
               For Each item In m_TransStatsByEndpoint.Values
                  If item.TimedMsgNumber > 0 Then
                     With item
                        .LastWriteReadBytes += ByteLoad
                     End With
                     IsComplete = True
                  End If
               Next

               Exit Sub
            End If

            ' Len of Nothing is 0, so a message without a SourceMachine header skips endpoint
            ' counting and sample completion.
            If Len(Machine) > 0 Then
               If Not m_TransStatsByEndpoint.TryGetValue(Machine, MachineStats) Then
                  MachineStats = New TransmissionStats
                  MachineStats.TransStats.URIPath = Machine
                  MachineStats.TransStats.JobDisplayId = ""
                  MachineStats.TransStats.JobJournalLogTaskId = ""
                  MachineStats.LimitPercentOfNet = 1.0
                  m_TransStatsByEndpoint.Add(Machine, MachineStats)
               End If

               With MachineStats
                  With .TransStats
                     .ReadCount += 1
                     .ReadEncodedBytes += ByteLoad
                     .ReadDataBytes += ByteLoad
                  End With

                  .BytesInInterval += ByteLoad
                  .LastWriteReadBytes += ByteLoad

                  ' The job-to-machine entry is created on first traffic and points at the
                  ' machine's own entry; the timer reads that entry when it computes the job's
                  ' dynamic limit.
                  If JobStats IsNot Nothing Then
                     Dim JobToEndpointStats As EndpointStatsForJob = Nothing

                     If Not JobStats.JobEndpointDict.TryGetValue(Machine, JobToEndpointStats) Then
                        JobToEndpointStats = New EndpointStatsForJob
                        JobToEndpointStats.EndpointData = MachineStats

                        JobStats.JobEndpointDict.Add(Machine, JobToEndpointStats)
                     End If

                     With JobToEndpointStats
                        .BytesInInterval += ByteLoad
                        .LastWriteReadBytes += ByteLoad
                     End With
                  End If

                  ' In SPM client - Only client side task port increase total for the endpoint to prevent overage credit.
                  ' out of process only - Always log the throttle read.

                  If .TimedMsgNumber > 0 Then
                     ' This only marks the sample. It is completed after the lock is released and
                     ' the trace buffer exists, so ProcessTimedBlock can append to that buffer.
                     IsComplete = True
                  End If
               End With
            End If
         End SyncLock

         '===============================================================================================
         If Len(ContextLogTaskId) > 0 Then
            ' Sets the thread's log task id for the rest of the call, including the header trace
            ' in the Finally. When the log is active, any TraceMsg passed in is replaced by a new
            ' buffer.
            cMELRADEX.LogTaskId = ContextLogTaskId

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               TraceMsg = New Text.StringBuilder(2048)
               LogDetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel
            End If
         ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
            TraceMsg = New Text.StringBuilder(2048)
            LogDetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel
         End If

         ' A line break is added only when text is already present, so the trace does not begin
         ' with an empty line.
         If TraceMsg IsNot Nothing Then
            If JobStats IsNot Nothing Then
               If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics JobId={0}, EncodedBytesRead={1:n0}, Total Job Reads={2:n0}, Total Job Read Bytes={3}",
                               JobId.ToString, EncodedBytesRead, JobStats.TransStats.ReadCount,
                               cMELRADEX.MELRADEX_FormatByteCount(JobStats.TransStats.ReadEncodedBytes, False, False, False))
            End If


            If TaskStats IsNot Nothing Then
               If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics TaskId={0}, EncodedBytesRead={1:n0}, Total Task Reads={2:n0}, Total Task Read Bytes={3}",
                               TaskId.ToString, EncodedBytesRead, TaskStats.ReadCount,
                               cMELRADEX.MELRADEX_FormatByteCount(TaskStats.ReadEncodedBytes, False, False, False))
            End If

            If MachineStats IsNot Nothing Then
               If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics Machine={0}, EncodedBytesRead={1:n0}, Total Endpoint Reads={2:n0}, Total Endpoint Read Bytes={3}",
                               Machine, EncodedBytesRead, MachineStats.TransStats.ReadCount,
                               cMELRADEX.MELRADEX_FormatByteCount(MachineStats.TransStats.ReadEncodedBytes, False, False, False))
            End If

            If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
            TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics EncodedBytesRead={0:n0}, Total System Reads={1:n0}, Total System Read Bytes={2}, TransStatsByJob.Count={3:n0}",
                            EncodedBytesRead, m_TransStatsForSystem.TransStats.ReadCount,
                            cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.ReadEncodedBytes, False, False, False),
                            m_TransStatsByJob.Count)
         End If

         If IsComplete Then
            ' Runs under the lock again, as the timer and the writers change the same samples, and
            ' only for a source endpoint that had a timed message pending.
            SyncLock m_LockObj
               ProcessTimedBlock(MachineStats, Message, TraceMsg, LogDetailLevel, EncodedBytesRead)
            End SyncLock
         End If
      Catch ex As Exception
         ' A failure turns on debug mode and starts the log before the error is recorded and
         ' rethrown, so it is captured even when logging was off.
         cMELRADEX.DebugMode = True
         cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      Finally
         If TraceMsg IsNot Nothing Then
            ' The r: prefix matches the element names of the reliable-messaging headers on
            ' received messages; writes pass an empty prefix.
            TraceMessageHeaders(Message, TraceMsg, LogDetailLevel, "r:")
         End If
      End Try
   End Sub

   ''' <summary>
   ''' Completes the throughput sample for the timed message sent to this endpoint, using the
   ''' acknowledgement carried by a read message. The Finally clears TimedMsgNumber on every path
   ''' but one: an acknowledgement of earlier messages of the same session leaves the sample
   ''' pending. Each timed message therefore yields at most one sample, and the next large write
   ''' may start a new one. Errors are logged and not rethrown.
   ''' </summary>
   Private Sub ProcessTimedBlock(EndpointStats As TransmissionStats, Message As ServiceModel.Channels.Message,
                                 TraceMsg As Text.StringBuilder, LogDetailLevel As MELRADEXEnums.LogDetailLevels,
                                 EncodedBytesRead As Integer)
      Dim AckLow As Long
      ' Declared outside the Try so the Finally can read it. It is True only when the
      ' acknowledgement is for the timed session but has not yet reached the timed message.
      Dim KeepPending As Boolean

      With EndpointStats
         Try
            Dim AckSession As String
            Dim AckHigh As Long
            Dim StartTimerElapsedMS As Double
            Dim BytesPerMS As Double

            ' Every byte read while the sample is pending, this message included, is added to the
            ' numerator of the rate below.
            .TimedMsgReadBytes += EncodedBytesRead

            AckSession = Nothing
            ' Returns the upper bound of the acknowledged range; AckLow and AckSession come back
            ' ByRef.
            AckHigh = GetSeqAck(Message, AckLow, AckSession, "r:")

            ' Example: a sample on message 10 of session S is kept pending by an acknowledgement
            ' of S up to 8. An acknowledgement for any other session ends the sample without a
            ' result.
            If AckHigh < .TimedMsgNumber OrElse AckSession <> .TimedMsgSessionId Then
               ' Session ending and would be followed by a retry with higher timed message number
               ' Wrong session or transmission collision
               KeepPending = (AckSession = .TimedMsgSessionId)
               Exit Sub
            End If

            ' Measured from the start of the timed write, which was taken before any throttle
            ' sleep.
            StartTimerElapsedMS = MELRADEXBaseW.HighResTimer() - .TimedMsgStart
            ' A range that starts after the timed message, or a sample older than one second, is
            ' dropped without a rate.
            If AckLow > .TimedMsgNumber OrElse StartTimerElapsedMS > 1000 Then
               .TimedMsgNumber = 0
               Exit Sub
            End If

            ' Counts the timed message and each later message the acknowledgement covers at the
            ' timed size, plus the bytes read. Example: a 60,000-byte message 10, acknowledged up
            ' to 12, with 2,000 bytes read in 400 ms: (60,000 × 3 + 2,000) / 400 = 455 bytes/ms,
            ' logged as 3,640 Kbps.
            BytesPerMS = ((.TimedMsgBytes * (AckHigh - .TimedMsgNumber + 1)) + .TimedMsgReadBytes) / StartTimerElapsedMS

            ' Summed here for the timer's average, while the peak is raised at once.
            .TimedMsgBytesMSAccum += BytesPerMS
            .TimedMsgBytesCount += 1

            If BytesPerMS > .MaxBytesPerMS Then
               .MaxBytesPerMS = BytesPerMS

               If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
                  TraceMsg.Append(vbCrLf)
                  TraceMsg.AppendFormat("TimedBlock New MaxKbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, " &
                                        "TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}",
                                        .MaxBytesPerMS * 8, .TimedMsgNumber, AckHigh, .TransStats.URIPath,
                                        .TimedMsgBytesCount, StartTimerElapsedMS, .TimedMsgBytes, .TimedMsgReadBytes, .TimedMsgWriteBytes)
               End If
            ElseIf TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
               TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("TimedBlock Kbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, " &
                                     "TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}",
                                     BytesPerMS * 8, .TimedMsgNumber, AckHigh, .TransStats.URIPath,
                                     .TimedMsgBytesCount, StartTimerElapsedMS, .TimedMsgBytes, .TimedMsgReadBytes, .TimedMsgWriteBytes)
            End If

            ' The same sample also feeds the agent-wide average and peak.
            With m_TransStatsForSystem
               .TimedMsgBytesMSAccum += BytesPerMS
               .TimedMsgBytesCount += 1

               If BytesPerMS > .MaxBytesPerMS Then
                  .MaxBytesPerMS = BytesPerMS
                  If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
                     TraceMsg.Append(vbCrLf)
                     TraceMsg.AppendFormat("TimedBlock New System MaxKbps={0:n0}",
                                           .MaxBytesPerMS * 8)
                  End If
               End If
            End With
         Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "Unexpected error in MELRADEXThrottle.ProcessTimedBlock", False, -1, False, 0, 0, ex, "")
         Finally
            If Not KeepPending Then .TimedMsgNumber = 0
         End Try
      End With
   End Sub

   ''' <summary>
   ''' Counts one outgoing message in the same way reads are counted, may start a timed sample for
   ''' the destination, then works out the throttle delay and sleeps it on the calling thread. The
   ''' DestMachine header names the endpoint and the TaskId header names the task.
   ''' </summary>
   Friend Sub SaveWriteStatistics(EncodedBytesWritten As Integer, Message As ServiceModel.Channels.Message,
                                  UnencodedLength As Integer,
                                  ByRef TraceMsg As Text.StringBuilder, ByRef LogDetailLevel As MELRADEXEnums.LogDetailLevels,
                                  ByRef ServiceType As CountingEncoderBindingElement.ServiceTypes, MaxMessageSize As Integer)
      Dim SleepInterval As Double

      Try
         ' From here on, EncodedBytesWritten includes TCP/IP overhead, while WriteDataBytes
         ' receives the unencoded length.
         EncodedBytesWritten = TCPTransmissionLoad(EncodedBytesWritten)
         Dim JobId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "JobId")
         Dim TaskId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "TaskId")
         Dim DestMachine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "DestMachine")
         Dim SessionId As String = Nothing
         ' Message number and session come from the reliable-messaging Sequence header. The number
         ' is 0 when the header is absent, and a 0 keeps a sample from starting.
         Dim MessageNumber As Long = GetMessageNumber(Message, SessionId, "")
         Dim IsAppMessage As Boolean = (Not Message.IsEmpty AndAlso Not Message.IsFault)

         Dim JobStats As TransmissionStats = Nothing, NewJobTask As Boolean
         Dim TaskStats As TransmissionStatistics = Nothing
         Dim MachineStats As TransmissionStats = Nothing
         Dim JobToEndpointStats As EndpointStatsForJob
         Dim NoDelayStart As Double

         ' One timestamp, taken before waiting for the lock, serves as the sample start and as the
         ' current time in every ThrottleWrite call below.
         NoDelayStart = MELRADEXBaseW.HighResTimer()
         Dim ContextLogTaskId As String = cMELRADEX.LogTaskId

         SyncLock m_LockObj
            If JobId <> Guid.Empty Then
               If Not m_TransStatsByJob.TryGetValue(JobId, JobStats) Then
                  JobStats = New TransmissionStats
                  JobStats.TransStats.JobId = JobId
                  JobStats.TransStats.JobDisplayId = ""
                  JobStats.TransStats.JobJournalLogTaskId = ""
                  JobStats.LimitPercentOfNet = 1.0
                  JobStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, StringComparer.OrdinalIgnoreCase)
                  m_TransStatsByJob.Add(JobId, JobStats)
               End If

               With JobStats.TransStats
                  .WriteCount += 1
                  .WriteEncodedBytes += EncodedBytesWritten
                  .WriteDataBytes += UnencodedLength

                  If cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.BackupProcAgent OrElse cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.JournalAgent Then
                     ' Allow trace for a restore block from the journal to cache in the actual job task process that makes the call.
                     If ServiceType = JalviLia.CountingEncoderBindingElement.ServiceTypes.JobProcService AndAlso Len(.JobDisplayId) > 0 Then
                        ContextLogTaskId = .JobDisplayId
                     ElseIf ServiceType = JalviLia.CountingEncoderBindingElement.ServiceTypes.JournalService AndAlso Len(.JobJournalLogTaskId) > 0 Then
                        ContextLogTaskId = .JobJournalLogTaskId
                     End If
                  End If
               End With

               With JobStats
                  .BytesInInterval += EncodedBytesWritten
               End With

               If TaskId <> Guid.Empty Then
                  If Not JobStats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                     TaskStats = New TransmissionStatistics
                     TaskStats.JobId = JobId
                     TaskStats.JobDisplayId = JobStats.TransStats.JobDisplayId
                     TaskStats.JobJournalLogTaskId = JobStats.TransStats.JobJournalLogTaskId

                     JobStats.TransStatsByTask.Add(TaskId, TaskStats)
                     ' Lets the trace note that a new task entry was added.
                     NewJobTask = True
                  End If

                  With TaskStats
                     .WriteCount += 1
                     .WriteEncodedBytes += EncodedBytesWritten
                     .WriteDataBytes += UnencodedLength
                  End With
               End If
            End If

            With m_TransStatsForSystem
               With .TransStats
                  .WriteCount += 1
                  .WriteEncodedBytes += EncodedBytesWritten
                  .WriteDataBytes += UnencodedLength
               End With

               .BytesInInterval += EncodedBytesWritten
            End With

            ' In SPM client no JobId and only client side task port will increase total for the endpoint to prevent overage credit.
            ' App level - Always log the throttle write.
            If Not IsAppMessage Then Exit Sub

            '#################################################################################################
            ' write task or agent on dest machine
            ' Throttle here because the statistics are driven by write-able TransmissionStats and based on the machine
            If Len(DestMachine) > 0 Then
               ' A destination seen for the first time gets an entry with no static limit and a
               ' percentage of 1.
               If Not m_TransStatsByEndpoint.TryGetValue(DestMachine, MachineStats) Then
                  MachineStats = New TransmissionStats
                  MachineStats.TransStats.URIPath = DestMachine
                  MachineStats.TransStats.JobDisplayId = ""
                  MachineStats.TransStats.JobJournalLogTaskId = ""
                  MachineStats.LimitPercentOfNet = 1.0
                  m_TransStatsByEndpoint.Add(DestMachine, MachineStats)
               End If

               With MachineStats
                  With .TransStats
                     .WriteCount += 1
                     .WriteEncodedBytes += EncodedBytesWritten
                     .WriteDataBytes += UnencodedLength
                  End With

                  .BytesInInterval += EncodedBytesWritten

                  If JobStats IsNot Nothing Then
                     JobToEndpointStats = Nothing

                     If Not JobStats.JobEndpointDict.TryGetValue(DestMachine, JobToEndpointStats) Then
                        JobToEndpointStats = New EndpointStatsForJob
                        JobToEndpointStats.EndpointData = MachineStats

                        JobStats.JobEndpointDict.Add(DestMachine, JobToEndpointStats)
                     End If

                     With JobToEndpointStats
                        .BytesInInterval += EncodedBytesWritten
                     End With
                  End If

                  If .TimedMsgNumber > 0 Then
                     ' Timed message to be read - delay until the remote side flow control is determined
                     .TimedMsgWriteBytes += EncodedBytesWritten
                  ' A sample starts only while none is pending for this machine and some
                  ' percentage limit (endpoint, job or agent) is below 1. While a sample is
                  ' pending, writes only add to its write bytes.
                  ElseIf .LimitPercentOfNet < 1 OrElse (JobStats IsNot Nothing AndAlso JobStats.LimitPercentOfNet < 1) OrElse m_TransStatsForSystem.LimitPercentOfNet < 1 Then
                     ' Start timer and calc observed bytes per millisecond
                     ' Next read message will verify received throughput from the remote system on a point to point basis
                     If EncodedBytesWritten >= 40000 Then
                        ' Writes under 40,000 encoded bytes, overhead included, do not start a
                        ' sample, and a message number of 0 leaves the sample off.
                        .TimedMsgNumber = MessageNumber
                        .TimedMsgSessionId = SessionId
                        If .TimedMsgNumber > 0 Then
                           ' Starts the sample afresh: read bytes go back to 0, and the timed size
                           ' and write bytes become this message's load.
                           .TimedMsgStart = NoDelayStart
                           .TimedMsgBytes = EncodedBytesWritten
                           .TimedMsgWriteBytes = EncodedBytesWritten
                           .TimedMsgReadBytes = 0
                        End If
                     End If
                  End If
               End With ' MachineStats
            End If ' DestMachine
         End SyncLock

         '===============================================================================================
         If Len(ContextLogTaskId) > 0 Then
            ' Same switch of log task id and trace buffer as for reads.
            cMELRADEX.LogTaskId = ContextLogTaskId

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
               TraceMsg = New Text.StringBuilder(2048)
               LogDetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel
            End If
         ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
            TraceMsg = New Text.StringBuilder(2048)
            LogDetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel
         End If

         ' An oversized message adds Detail9 to the log level, which stays set, starts the log if
         ' it was off, adds a warning and dumps the wrapped trace.
         If EncodedBytesWritten > MaxMessageSize Then
            If TraceMsg Is Nothing Then TraceMsg = New Text.StringBuilder(2048)

            cMELRADEX.cMELRADEXLog.DetailLevel = cMELRADEX.cMELRADEXLog.DetailLevel Or MELRADEXEnums.LogDetailLevels.Detail9

            If Not cMELRADEX.cMELRADEXLog.LogIsActive Then
               cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
            End If

            TraceMsg.Append(Environment.NewLine)
            TraceMsg.AppendFormat("*** _Warning: MaxMessageSize={0:n0} Exceeded", MaxMessageSize)

            cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
         End If

         ' The baselines below are read and written back under the lock, as reads add to them
         ' and other writers throttle against them.
         SyncLock m_LockObj
            ' Each level proposes its own delay, and SleepInterval keeps the largest, so the
            ' strictest of the job, endpoint and agent limits decides the wait.
            If JobStats IsNot Nothing Then
               With JobStats
                  JobToEndpointStats = Nothing

                  If MachineStats IsNot Nothing Then
                     ' Only a write with a destination machine has a job-to-machine entry; the
                     ' job's other writes use the job's own baselines.
                     .JobEndpointDict.TryGetValue(DestMachine, JobToEndpointStats)
                  End If

                  ' Pairs the job's static limit with the per-machine dynamic limit. VB copies
                  ' ByRef property arguments back after the call, so the baselines are updated.
                  If JobToEndpointStats IsNot Nothing Then
                     ' Throttle the job to endpoint
                     ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, JobToEndpointStats.LimitDynBytesPerMS,
                                   JobToEndpointStats.LastWriteStartTime, JobToEndpointStats.LastWriteReadBytes,
                                   JobToEndpointStats.BytesInInterval,
                                   JobStats.TransStats.JobId, DestMachine,
                                   TraceMsg, LogDetailLevel,
                                   NoDelayStart, SleepInterval)

                     ' Reset the Job global level timers since the task level is more granular
                     .LastWriteStartTime = 0
                     ' With the job baselines cleared, a later write of this job without a machine
                     ' starts with no delay at job level.
                     .LastWriteReadBytes = 0
                  Else
                     '###################################################################
                     ' Throttle the job to the LOCAL Agent
                     ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS,
                                   .LastWriteStartTime, .LastWriteReadBytes, JobStats.BytesInInterval,
                                   .TransStats.JobId, .TransStats.URIPath,
                                   TraceMsg, LogDetailLevel,
                                   NoDelayStart, SleepInterval)
                  End If
               End With
            End If

            ' The endpoint has no JobId, so the trace for this level names the machine.
            If MachineStats IsNot Nothing Then
               With MachineStats
                  '###################################################################
                  ' Throttle the job to the DEST Agent
                  ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS,
                                .LastWriteStartTime, .LastWriteReadBytes, MachineStats.BytesInInterval,
                                .TransStats.JobId, .TransStats.URIPath,
                                TraceMsg, LogDetailLevel,
                                NoDelayStart, SleepInterval)
               End With
            End If

            ' The agent baseline also holds every read since its last write, so traffic in both
            ' directions slows the agent.
            With m_TransStatsForSystem
               '###################################################################
               ' Throttle the agent
               ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS,
                             .LastWriteStartTime, .LastWriteReadBytes, m_TransStatsForSystem.BytesInInterval,
                             .TransStats.JobId, .TransStats.URIPath,
                             TraceMsg, LogDetailLevel,
                             NoDelayStart, SleepInterval)
            End With
         End SyncLock

         If TraceMsg IsNot Nothing Then
            If JobStats IsNot Nothing Then
               TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics JobId={0}, EncodedBytesWritten={1:n0}, Total Job Writes={2:n0}, Total Job Write Bytes={3}, TransStatsByTask.Count={4:n0}",
                               JobId.ToString, EncodedBytesWritten, JobStats.TransStats.WriteCount,
                               cMELRADEX.MELRADEX_FormatByteCount(JobStats.TransStats.WriteEncodedBytes, False, False, False),
                               JobStats.TransStatsByTask.Count)
            End If

            If TaskStats IsNot Nothing Then
               TraceMsg.Append(vbCrLf)
               If NewJobTask Then
                  TraceMsg.Append("New Task Statistics added for job.")
                  TraceMsg.Append(vbCrLf)
               End If
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics TaskId={0}, EncodedBytesWritten={1:n0}, Total Task Writes={2:n0}, Total Task Write Bytes={3}",
                               TaskId.ToString, EncodedBytesWritten, TaskStats.WriteCount,
                               cMELRADEX.MELRADEX_FormatByteCount(TaskStats.WriteEncodedBytes, False, False, False))
            End If

            If MachineStats IsNot Nothing Then
               TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics Machine={0}, EncodedBytesWritten={1:n0}, Total Endpoint Writes={2:n0}, Total Endpoint Write Bytes={3}, MessageNumber={4:n0}",
                               DestMachine, EncodedBytesWritten, MachineStats.TransStats.WriteCount,
                               cMELRADEX.MELRADEX_FormatByteCount(MachineStats.TransStats.WriteEncodedBytes, False, False, False), MessageNumber)
            End If

            TraceMsg.Append(vbCrLf)
            TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics AgentTotals EncodedBytesWritten={0:n0}, Total System Writes={1:n0}, Total System Write Bytes={2}, TransStatsByJob.Count={3:n0}",
                            EncodedBytesWritten, m_TransStatsForSystem.TransStats.WriteCount,
                            cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.WriteEncodedBytes, False, False, False),
                            m_TransStatsByJob.Count)
         End If

         ' Sleeps after the lock is released, so other threads keep counting while this one waits.
         ' Each candidate is capped at 1500 ms, so the wait cannot exceed that.
         MELRADEXBaseW.SleepHighRes(SleepInterval, False)
      Catch ex As Exception
         cMELRADEX.DebugMode = True
         cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      Finally
         ' Headers are traced on every exit, including the early return for empty and fault
         ' messages; nothing is added when TraceMsg is Nothing.
         TraceMessageHeaders(Message, TraceMsg, LogDetailLevel, "")
      End Try
   End Sub

   ''' <summary>
   ''' Adds one chunk of a streamed write, as CountingStream.Write hands it in, to the agent, job,
   ''' task and endpoint totals. SaveWriteStatistics counts the message itself once, so WriteCount
   ''' is not raised here, and nothing sleeps here.
   ''' </summary>
   Friend Sub IncrementWriteStreamCounters(JobId As Guid, TaskId As Guid, DestMachine As String, EncodedBytesWritten As Integer, LogDetailLevel As MELRADEXEnums.LogDetailLevels, TraceMsg As Text.StringBuilder)
      Dim JobStats As TransmissionStats = Nothing
      Dim TaskStats As TransmissionStatistics = Nothing
      Dim MachineStats As TransmissionStats = Nothing

      ' Only encoded byte totals and interval bytes change. No TCP overhead is added, no data
      ' bytes are counted and the throttle baselines are left alone, so stream chunks affect the
      ' window part of ThrottleWrite's delay but not the per-write part.
      SyncLock m_LockObj
         With m_TransStatsForSystem
            .TransStats.WriteEncodedBytes += EncodedBytesWritten
            .BytesInInterval += EncodedBytesWritten
         End With

         If JobId <> Guid.Empty Then
            If Not m_TransStatsByJob.TryGetValue(JobId, JobStats) Then
               JobStats = New TransmissionStats
               JobStats.TransStats.JobId = JobId
               JobStats.TransStats.JobDisplayId = ""
               JobStats.TransStats.JobJournalLogTaskId = ""
               JobStats.LimitPercentOfNet = 1.0
               JobStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, StringComparer.OrdinalIgnoreCase)
               m_TransStatsByJob.Add(JobId, JobStats)
            End If

            With JobStats
               .TransStats.WriteEncodedBytes += EncodedBytesWritten
               .BytesInInterval += EncodedBytesWritten
            End With

            If TaskId <> Guid.Empty Then
               If Not JobStats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                  TaskStats = New TransmissionStatistics
                  TaskStats.JobId = JobId
                  TaskStats.JobDisplayId = JobStats.TransStats.JobDisplayId
                  TaskStats.JobJournalLogTaskId = JobStats.TransStats.JobJournalLogTaskId

                  JobStats.TransStatsByTask.Add(TaskId, TaskStats)
               End If

               TaskStats.WriteEncodedBytes += EncodedBytesWritten
            End If
         End If

         ' Len of Nothing is 0, so a missing machine name skips endpoint counting.
         If Len(DestMachine) > 0 Then
            If Not m_TransStatsByEndpoint.TryGetValue(DestMachine, MachineStats) Then
               MachineStats = New TransmissionStats
               MachineStats.TransStats.URIPath = DestMachine
               MachineStats.TransStats.JobDisplayId = ""
               MachineStats.TransStats.JobJournalLogTaskId = ""
               MachineStats.LimitPercentOfNet = 1.0
               m_TransStatsByEndpoint.Add(DestMachine, MachineStats)
            End If

            With MachineStats
               .TransStats.WriteEncodedBytes += EncodedBytesWritten
               .BytesInInterval += EncodedBytesWritten
            End With

            If JobStats IsNot Nothing Then
               Dim JobToEndpointStats As EndpointStatsForJob = Nothing

               If Not JobStats.JobEndpointDict.TryGetValue(DestMachine, JobToEndpointStats) Then
                  JobToEndpointStats = New EndpointStatsForJob
                  JobToEndpointStats.EndpointData = MachineStats

                  JobStats.JobEndpointDict.Add(DestMachine, JobToEndpointStats)
               End If

               JobToEndpointStats.BytesInInterval += EncodedBytesWritten
            End If
         End If
      End SyncLock

      ' Under the WcfEncoderTrace flag, the chunk line is written to the log here rather than
      ' handed back to the caller.
      If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.WcfEncoderTrace) <> 0 Then
         TraceMsg.AppendFormat("WriteMessage Stream Bytes={0:n0}, JobId={1}, TaskId={2}, Machine={3}, Total System Write Bytes={4}",
                               EncodedBytesWritten, JobId.ToString, TaskId.ToString, DestMachine,
                               cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.WriteEncodedBytes, False, False, False))
         cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString, True, True)
      End If
   End Sub

   ''' <summary>
   ''' Creates the single instance on the first call only; later calls keep the first MELRADEXBase
   ''' and base log task id.
   ''' </summary>
   Public Shared Sub CreateThrottleClass(clsMELRADEX As MELRADEXBase)
      ' The shared lock guards creation, so concurrent first calls still produce a single
      ' instance.
      SyncLock m_LockObj
         If _cMELRADEXThrottle Is Nothing Then
            _cMELRADEXThrottle = New MELRADEXThrottle
            ' Labels the agent entry so that traces and ToString show it as System.
            _cMELRADEXThrottle.m_TransStatsForSystem.TransStats.URIPath = "System"

            cMELRADEX = clsMELRADEX
            MELRADEXThrottle.BaseLogTaskId = cMELRADEX.LogTaskId
            cMELRADEX.TraceDLLVersion()
         End If
      End SyncLock
   End Sub

   Private Shared _cMELRADEXThrottle As MELRADEXThrottle = Nothing

   ''' <summary>
   ''' The one lock for the whole class. It guards creation, the three stores and every statistic in
   ''' them, including the timer's recalculation.
   ''' </summary>
   Private Shared m_LockObj As New Object
   Private Shared _RoutineTraceLevel As MELRADEXBase.EnterExitTraceLevels = 0

   ''' <summary>
   ''' Two roles: a peak below this value turns the dynamic limit off for the agent and endpoints,
   ''' and any computed dynamic limit is raised to at least this value. 62.5 bytes/ms shows as 500
   ''' Kbps under the ×8 convention.
   ''' </summary>
   Private m_SystemMinLimitBytesMS As Double = 62.5

   Private Const ModuleName As String = "MELRADEXThrottle"

   ''' <summary>
   ''' Start of the current timer window. ThrottleWrite spreads BytesInInterval over the time since
   ''' then, and the timer uses it for the tick length.
   ''' </summary>
   Private m_LastTimerStart As Double

   ''' <summary>
   ''' Declared WithEvents so m_Timer_Elapsed can handle its Elapsed event.
   ''' </summary>
   Private WithEvents m_Timer As Timers.Timer

   ''' <summary>
   ''' Job entries keyed by JobId. A released job is recreated with default limits when traffic for
   ''' it appears again.
   ''' </summary>
   Private m_TransStatsByJob As New Dictionary(Of Guid, TransmissionStats)
   ''' <summary>
   ''' Endpoint entries keyed by machine name without regard to case, so callers' different casings
   ''' share one entry.
   ''' </summary>
   Private m_TransStatsByEndpoint As New Dictionary(Of String, TransmissionStats)(256, StringComparer.OrdinalIgnoreCase)
   ''' <summary>
   ''' Agent-wide entry that every read and write adds to; its URIPath is set to System when the
   ''' instance is created.
   ''' </summary>
   Private m_TransStatsForSystem As New TransmissionStats

   ''' <summary>
   ''' Adds 114 bytes of overhead for every started 1460-byte segment. Example: 3000 bytes is 3
   ''' segments, so 3000 + 342 = 3342; 1460 gives 1574 and 1461 gives 1689. VB's \ truncates toward
   ''' zero, so a length of 0 still counts as one segment and returns 114.
   ''' </summary>
   Private Function TCPTransmissionLoad(DataLength As Integer) As Integer
      ' TCP/IP overhead is accounted for here
      ' MTU=1500

      Return ((DataLength - 1) \ 1460 + 1) * 114 + DataLength
   End Function

   ''' <summary>
   ''' Protected, so instances come only from CreateThrottleClass or from a subclass.
   ''' </summary>
   Protected Sub New()
   End Sub

#Region "REQUIRED CLASS INITIALIZERS TO TRACK END POINTS AND JOBS/TASKS."
   ''' <summary>
   ''' Drops a job's entry along with its task and job-to-machine entries, while machine entries
   ''' stay. An unknown id is ignored.
   ''' </summary>
   Public Sub ReleaseJob(JobId As Guid)
      Try
         SyncLock m_LockObj
            Dim stats As TransmissionStats = Nothing

            If m_TransStatsByJob.TryGetValue(JobId, stats) Then
               stats.TransStatsByTask.Clear()
               stats.JobEndpointDict.Clear()

               m_TransStatsByJob.Remove(JobId)
            End If
         End SyncLock

         If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEXThrottle.ReleaseJob complete for JobId={JobId}", True, True)
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' Removes one task's totals; an unknown job or task is ignored.
   ''' </summary>
   Public Sub ReleaseTask(TaskId As Guid, JobId As Guid)
      Try
         SyncLock m_LockObj
            Dim JobStats As TransmissionStats = Nothing

            If m_TransStatsByJob.TryGetValue(JobId, JobStats) Then
               If JobStats.TransStatsByTask.ContainsKey(TaskId) Then
                  JobStats.TransStatsByTask.Remove(TaskId)
               End If
            End If
         End SyncLock

         If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEXThrottle.ReleaseTask complete for JobId={JobId}, TaskId={TaskId}", True, True)
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
         Throw
      End Try
   End Sub
#End Region

   ''' <summary>
   ''' Proposes a delay for one level (job, job-to-machine, endpoint or agent), then moves that
   ''' level's baseline to this write; the caller sleeps for the largest proposal.
   ''' EndpointBytesInInterval already includes this write.
   ''' </summary>
   Private Sub ThrottleWrite(EncodedBytesWritten As Integer,
                             EndpointLimitBytesPerMS As Double, EndpointLimitDynBytesPerMS As Double,
                             ByRef EndpointLastWriteStartTime As Double, ByRef EndpointLastWriteReadBytes As Long,
                             EndpointBytesInInterval As Double,
                             JobId As Guid, EndpointName As String,
                             TraceMsg As Text.StringBuilder, LogDetailLevel As MELRADEXEnums.LogDetailLevels, CurrentTimer As Double,
                             ByRef SleepInterval As Double)
      ' With no limits the baseline is not updated, so after a limit is set, the first write at
      ' this level only sets the baseline.
      If EndpointLimitBytesPerMS <= 0 AndAlso EndpointLimitDynBytesPerMS <= 0 Then Exit Sub 'No Limits Defined

      ' 0 means no earlier throttled write at this level, so this write only sets the baseline.
      If EndpointLastWriteStartTime > 0 Then
         ' The dynamic limit is used when it is set and is either smaller than the static limit or
         ' the only limit.
         Dim EndpointLimit = EndpointLimitBytesPerMS
         If EndpointLimitDynBytesPerMS > 0 Then
            If EndpointLimitDynBytesPerMS < EndpointLimit OrElse EndpointLimit = 0 Then
               EndpointLimit = EndpointLimitDynBytesPerMS
            End If
         End If

         '******************************************************************************************
         Dim NewSleepInterval As Double
         ' Time elapsed since the last write start (incl SleepInterval if any)
         Dim ElapsedWriteDelayMS As Double = CurrentTimer - EndpointLastWriteStartTime
         ' Number of milliseconds to wait before next write
         Dim WriteMsDelay As Double = EndpointLastWriteReadBytes / EndpointLimit

         ' Spacing rule: bytes moved since the previous write, divided by the limit, minus the
         ' time already passed. Example: at 125 bytes/ms with 50,000 bytes moved 100 ms ago, the
         ' wait is 400 − 100 = 300 ms.
         If ElapsedWriteDelayMS < WriteMsDelay Then
            NewSleepInterval = WriteMsDelay - ElapsedWriteDelayMS
         End If

         Dim IntervalElapsedMS As Double = (CurrentTimer - m_LastTimerStart)
         ' Window rule, checked once at least 250 ms of the timer window have passed: the bytes
         ' moved earlier in the window, excluding this write, must take at least that many ms.
         ' Example: 150,000 bytes including a 40,000-byte write, at 125 bytes/ms after 500 ms,
         ' gives 880 − 500 = 380 ms, which replaces the 300 ms above.
         If IntervalElapsedMS >= 250 Then 'ignore smaller intervals...
            Dim IntervalWriteDelayMS As Double = (EndpointBytesInInterval - EncodedBytesWritten) / EndpointLimit      'number of ms to write EndpointBytesInInterval

            If IntervalElapsedMS < IntervalWriteDelayMS Then
               Dim IntervalSleepInterval As Double = IntervalWriteDelayMS - IntervalElapsedMS
               If IntervalSleepInterval > NewSleepInterval Then
                  If TraceMsg IsNot Nothing Then
                     TraceMsg.Append(vbCrLf)
                     TraceMsg.AppendFormat("ThrottleWrite Using Interval delay={0:n3}ms instead of block delay of {1:n3}ms, BytesInInterval={2:n0}, IntervalTimerDuration={3:n1}ms",
                                           IntervalSleepInterval,
                                           NewSleepInterval,
                                           (EndpointBytesInInterval - EncodedBytesWritten),
                                           IntervalElapsedMS)
                  End If

                  NewSleepInterval = IntervalSleepInterval
               End If
            End If
         End If

         ' The delay is clamped to the range 0 to 1500 ms, and the trace notes any clamping.
         If NewSleepInterval < 0 Then
            If TraceMsg IsNot Nothing Then
               TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("ThrottleWrite encountered invalid NewSleepInterval={0:n3}", NewSleepInterval)
            End If

            NewSleepInterval = 0
         ElseIf NewSleepInterval > 1500.0 Then
            If TraceMsg IsNot Nothing Then
               TraceMsg.Append(vbCrLf)
               TraceMsg.AppendFormat("ThrottleWrite NewSleepInterval={0:n3} reset to maximum of 1500. ", NewSleepInterval)
            End If

            NewSleepInterval = 1500.0
         End If

         If NewSleepInterval > 0 Then

            If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
               TraceMsg.Append(vbCrLf)

               If JobId = Guid.Empty Then
                  TraceMsg.AppendFormat("ThrottleWrite Delay={0:n3}ms, MachineName={1}", NewSleepInterval, EndpointName)
               Else
                  TraceMsg.AppendFormat("ThrottleWrite Delay={0:n3}ms, JobId={1}, LimitSource={2}", NewSleepInterval, JobId.ToString, EndpointName)
               End If

               TraceMsg.AppendFormat(", LimitKbps={0:n0}, LimitDynKbps={1:n0}, ClockedInterval={2:n3}, LastWriteReadBytes={3:n0}",
                                     EndpointLimitBytesPerMS * 8, EndpointLimitDynBytesPerMS * 8,
                                     ElapsedWriteDelayMS, EndpointLastWriteReadBytes)
            End If

            ' Only raises the caller's SleepInterval, so the level that needs the longest wait
            ' decides.
            If NewSleepInterval > SleepInterval Then SleepInterval = NewSleepInterval
         Else
            If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
               TraceMsg.Append(vbCrLf)

               If JobId = Guid.Empty Then
                  TraceMsg.AppendFormat("ThrottleWrite MachineName={0}", EndpointName)
               Else
                  TraceMsg.AppendFormat("ThrottleWrite JobId={0}", JobId.ToString)
               End If

               TraceMsg.AppendFormat(", LimitKbps={0:n0}, LimitDynKbps={1:n0}, ClockedInterval={2:n3}ms, LastWriteBytes={3:n0}",
                                     EndpointLimitBytesPerMS * 8, EndpointLimitDynBytesPerMS * 8,
                                     ElapsedWriteDelayMS, EndpointLastWriteReadBytes)
            End If
         End If
      End If

      ' The new baseline counts only this write; reads add to it until the next write at this
      ' level.
      EndpointLastWriteStartTime = CurrentTimer
      EndpointLastWriteReadBytes = EncodedBytesWritten
   End Sub

   ''' <summary>
   ''' Each tick turns the endpoint and agent samples into current and peak rates and recomputes
   ''' their dynamic limits. It then derives job-to-machine limits from those fresh endpoint figures
   ''' and clears every interval byte count.
   ''' </summary>
   Private Sub m_Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
      Dim LogTaskId As String = cMELRADEX.LogTaskId
      ' Ticks log under the base task id; the Finally restores the thread's previous id.
      cMELRADEX.LogTaskId = BaseLogTaskId

      Dim fnReturn As Integer

      Try
         fnReturn = cMELRADEX.MELRADEXEnter("MELRADEXThrottle.m_Timer_Elapsed", RoutineTraceLevel)
         m_Timer.Stop()

         Dim timer As Double = MELRADEXBaseW.HighResTimer()
         ' Actual length of the tick, used to turn interval bytes into a rate.
         Dim IntervalMS As Double = timer - m_LastTimerStart

         Dim TraceMsg As Text.StringBuilder = Nothing
         If cMELRADEX IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then TraceMsg = New Text.StringBuilder(4096)

         Dim stats As TransmissionStats
         Dim IntervalBytesPerMS As Double

         SyncLock m_LockObj
            For Each stats In m_TransStatsByEndpoint.Values
               With stats
                  ' The current rate is the mean of the samples finished this tick; samples of 300
                  ' and 500 bytes/ms give 400. A tick without samples gives 0.
                  If .TimedMsgBytesCount > 0 Then
                     .CurrentBytesPerMS = .TimedMsgBytesMSAccum / .TimedMsgBytesCount

                     If .CurrentBytesPerMS > .MaxBytesPerMS Then
                        .MaxBytesPerMS = .CurrentBytesPerMS
                     End If
                  Else
                     .CurrentBytesPerMS = 0
                  End If

                  .TimedMsgBytesMSAccum = 0
                  .TimedMsgBytesCount = 0

                  IntervalBytesPerMS = .BytesInInterval / IntervalMS

                  ' Adjust the Dynamic endpoint limit
                  If .LimitPercentOfNet < 1 Then
                     ' m_SystemMinLimitBytesMS is available to the system independent of any Job using up the SAN Pipe
                     ' IntervalBytesPerMS is the average band width adj for any data blocks of different size
                     ' Calc the dynamic limit based on what other bandwidth is available.
                     If .MaxBytesPerMS < m_SystemMinLimitBytesMS Then
                        ' While the peak is below the floor there is no dynamic limit, so
                        ' ThrottleWrite uses the static one alone.
                        .LimitDynBytesPerMS = 0
                     Else
                        ' Peak minus the part of the sampled rate that this entry's own interval
                        ' rate does not cover, scaled by the percentage. Example: peak 1000,
                        ' current 600, interval 200 and 0.5 give (1000 − 400) × 0.5 = 300
                        ' bytes/ms; any result under 62.5 is raised to 62.5.
                        .LimitDynBytesPerMS = (.MaxBytesPerMS - (.CurrentBytesPerMS - IntervalBytesPerMS)) _
                                              * .LimitPercentOfNet

                        If .LimitDynBytesPerMS < m_SystemMinLimitBytesMS Then .LimitDynBytesPerMS = m_SystemMinLimitBytesMS
                     End If
                  Else
                     ' A percentage of 1 or more means no dynamic limit.
                     .LimitDynBytesPerMS = 0.0
                  End If

                  If TraceMsg IsNot Nothing AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
                     If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                     TraceMsg.AppendFormat("m_Timer MachineName={0}, CurrentKbps={1:n0}, MaxKbps={2:n0}, LimitKbps={3:n0}, LimitDynKbps={4:n0}, SureSyncKbps={5:n0}",
                                           .TransStats.URIPath,
                                           .CurrentBytesPerMS * 8, .MaxBytesPerMS * 8, .LimitBytesPerMS * 8, .LimitDynBytesPerMS * 8, IntervalBytesPerMS * 8)
                  End If

                  ' Cleared only after its rate has been used above, so the next window starts
                  ' empty.
                  .BytesInInterval = 0.0
               End With
            Next

            ' Adjust the dynamic system limit
            With m_TransStatsForSystem
               ' The agent entry follows the same rules, using its own samples and interval bytes.
               If .TimedMsgBytesCount > 0 Then
                  .CurrentBytesPerMS = .TimedMsgBytesMSAccum / .TimedMsgBytesCount

                  If .CurrentBytesPerMS > .MaxBytesPerMS Then
                     .MaxBytesPerMS = .CurrentBytesPerMS
                  End If
               Else
                  .CurrentBytesPerMS = 0
               End If

               .TimedMsgBytesCount = 0
               .TimedMsgBytesMSAccum = 0

               IntervalBytesPerMS = .BytesInInterval / IntervalMS
               ' Adjust the Dynamic system limit
               If .LimitPercentOfNet < 1 Then
                  ' m_SystemMinLimitBytesMS is available to the system independent of any Job using up the SAN Pipe
                  ' IntervalBytesPerMS is the average band width adj for any data blocks of different size
                  ' Calc the dynamic limit based on what other bandwidth is available.
                  If .MaxBytesPerMS < m_SystemMinLimitBytesMS Then
                     .LimitDynBytesPerMS = 0
                  Else
                     .LimitDynBytesPerMS = (.MaxBytesPerMS - (.CurrentBytesPerMS - IntervalBytesPerMS)) _
                                           * .LimitPercentOfNet

                     If .LimitDynBytesPerMS < m_SystemMinLimitBytesMS Then .LimitDynBytesPerMS = m_SystemMinLimitBytesMS
                  End If
               Else
                  .LimitDynBytesPerMS = 0.0
               End If

               If TraceMsg IsNot Nothing AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
                  If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                  TraceMsg.AppendFormat("m_Timer System CurrentKbps={0:n0}, MaxKbps={1:n0}, LimitKbps={2:n0}, LimitDynKbps={3:n0}, SureSyncKbps={4:n0}",
                                        .CurrentBytesPerMS * 8, .MaxBytesPerMS * 8, .LimitBytesPerMS * 8, .LimitDynBytesPerMS * 8, IntervalBytesPerMS * 8)
               End If

               .BytesInInterval = 0.0
            End With
            '*******************************************************************************************************************************

            For Each stats In m_TransStatsByJob.Values
               With stats
                  Dim JobToEndpointStats As EndpointStatsForJob

                  ' The job's own dynamic limit stays 0. ThrottleWrite applies a job's dynamic
                  ' limit only through its per-machine entries.
                  .LimitDynBytesPerMS = 0.0

                  ' Adjust the Dynamic Job Limit to account for other max machine limits available in the system
                  If .LimitPercentOfNet < 1 Then
                     ' Runs after the endpoint loop, so EndpointData already holds this tick's
                     ' current and peak rates.
                     For Each JobToEndpointStats In .JobEndpointDict.Values
                        With JobToEndpointStats
                           ' IntervalBytesPerMS is the average band width adj for any data blocks of different size. 
                           ' Calc the dynamic limit based on what other bandwidth is available.
                           IntervalBytesPerMS = .BytesInInterval / IntervalMS

                           '.EndpointData.MaxBytesPerMS will most likely NEVER reach .EndpointData.LimitBytesPerMS due to other agent processes competing for transmission bandwidth
                           If .EndpointData.MaxBytesPerMS > m_SystemMinLimitBytesMS Then
                              ' Same formula as for endpoints, using the machine's peak and
                              ' current rates, this job's interval rate to that machine and the
                              ' job's percentage. When the machine's peak is 62.5 or lower, the
                              ' previous value is left in place.
                              .LimitDynBytesPerMS = (.EndpointData.MaxBytesPerMS - (.EndpointData.CurrentBytesPerMS - IntervalBytesPerMS)) _
                                                    * stats.LimitPercentOfNet

                              If .LimitDynBytesPerMS < m_SystemMinLimitBytesMS Then .LimitDynBytesPerMS = m_SystemMinLimitBytesMS
                           End If

                           If TraceMsg IsNot Nothing AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail7) <> 0 Then
                              Dim ToEndpointPercent As Double = 0
                              If .EndpointData.CurrentBytesPerMS > 0 Then
                                 ' Trace only: this job's share of the machine's current rate, and
                                 ' the machine's current rate as a share of its peak; both are 0
                                 ' when the divisor is 0.
                                 ToEndpointPercent = (IntervalBytesPerMS * 100) / .EndpointData.CurrentBytesPerMS
                              End If

                              Dim MaxPercent As Double = 0
                              If .EndpointData.MaxBytesPerMS > 0 Then
                                 MaxPercent = (.EndpointData.CurrentBytesPerMS * 100) / .EndpointData.MaxBytesPerMS
                              End If

                              If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)

                              TraceMsg.AppendFormat("m_Timer JobId={0}, LimitKbps={1:n0}, LimitDynKbps={2:n0}, LimitSource={3}, LimitSureSyncKbps={4:n0}" & vbCrLf &
                                                    "LimitCurKbps={5:n0}, SureSync/Cur={6:n1}%, MaxKbps={7:n0}, Cur/Max={8:n1}%",
                                                    stats.TransStats.JobId.ToString,
                                                    stats.LimitBytesPerMS * 8,
                                                    .LimitDynBytesPerMS * 8,
                                                    .EndpointData.TransStats.URIPath,
                                                    IntervalBytesPerMS * 8,
                                                    .EndpointData.CurrentBytesPerMS * 8,
                                                    ToEndpointPercent,
                                                    .EndpointData.MaxBytesPerMS * 8,
                                                    MaxPercent)
                           End If

                           .BytesInInterval = 0.0
                        End With
                     Next
                  Else
                     ' Without a job percentage below 1, the per-machine counts are only cleared.
                     For Each JobToEndpointStats In .JobEndpointDict.Values
                        JobToEndpointStats.BytesInInterval = 0.0
                     Next
                  End If

                  .BytesInInterval = 0.0
               End With
            Next 'stats
         End SyncLock     ' Release m_TransStatsByEndpoint and m_TransStatsByJob

         If TraceMsg IsNot Nothing AndAlso TraceMsg.Length > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString, True, True)
         ' The next window starts at this tick's timestamp, and the one-shot timer is armed again.
         m_LastTimerStart = timer
         m_Timer.Start()
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
      Finally
         cMELRADEX.MELRADEXExit(fnReturn)
         cMELRADEX.LogTaskId = LogTaskId
      End Try
   End Sub


   ''' <summary>
   ''' Reads MessageNumber and Identifier from the WS-ReliableMessaging Sequence header. Element
   ''' names are compared with their prefix, so Prefix must match the one on the wire. Returns 0 and
   ''' an empty session when the header is absent; a non-numeric number makes CLng throw.
   ''' </summary>
   Private Function GetMessageNumber(Message As ServiceModel.Channels.Message, ByRef SessionId As String, Prefix As String) As Long
      Dim ReturnValue As Long = 0
      SessionId = ""

      Dim headers = Message.Headers

      Dim HeaderIndex = headers.FindHeader("Sequence", "http://schemas.xmlsoap.org/ws/2005/02/rm")
      If HeaderIndex >= 0 Then
         Dim reader = headers.GetReaderAtHeader(HeaderIndex)
         While (Not reader.EOF)
            If reader.NodeType = Xml.XmlNodeType.Element Then
               If reader.Name = Prefix & "MessageNumber" Then
                  reader.Read()
                  ReturnValue = CLng(reader.Value)
               ElseIf reader.Name = Prefix & "Identifier" Then
                  reader.Read()
                  SessionId = reader.Value
               End If
            ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
               ' Stops at the closing Sequence element instead of reading on to the end of the
               ' header block.
               If reader.Name = Prefix & "Sequence" Then Exit While
            End If

            reader.Read()
         End While
      End If

      Return ReturnValue

   End Function

   ''' <summary>
   ''' Returns Upper from the acknowledgement range and sets LowMsgNum to Lower and AckSession to
   ''' Identifier. When there are several ranges, the last one read wins. A missing header gives 0,
   ''' 0 and an empty session.
   ''' </summary>
   Private Function GetSeqAck(Message As ServiceModel.Channels.Message, ByRef LowMsgNum As Long, ByRef AckSession As String, Prefix As String) As Long
      LowMsgNum = 0

      Dim ReturnValue As Long = 0
      AckSession = ""

      Dim headers = Message.Headers

      Dim HeaderIndex = headers.FindHeader("SequenceAcknowledgement", "http://schemas.xmlsoap.org/ws/2005/02/rm")
      If HeaderIndex >= 0 Then
         Dim reader = headers.GetReaderAtHeader(HeaderIndex)
         While (Not reader.EOF)
            If reader.NodeType = Xml.XmlNodeType.Element Then
               If reader.Name = Prefix & "AcknowledgementRange" Then
                  ' Lower and Upper are attributes, so they are found by walking the element's
                  ' attributes rather than its text.
                  While reader.MoveToNextAttribute()
                     If reader.Name = "Lower" Then
                        LowMsgNum = CLng(reader.Value)
                     ElseIf reader.Name = "Upper" Then
                        ReturnValue = CLng(reader.Value)
                     End If
                  End While
               ElseIf reader.Name = Prefix & "Identifier" Then
                  reader.Read()
                  AckSession = reader.Value
               End If
            ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
               If reader.Name = Prefix & "SequenceAcknowledgement" Then Exit While
            End If

            reader.Read()
         End While
      End If

      Return ReturnValue

   End Function

   ''' <summary>
   ''' Under Detail9, appends the MELRADEX headers. With Detail8 as well, it adds the
   ''' reliable-messaging numbers, the addressing and a full XML walk of all headers.
   ''' </summary>
   Private Sub TraceMessageHeaders(Message As ServiceModel.Channels.Message, TraceMsg As Text.StringBuilder, LogDetailLevel As MELRADEXEnums.LogDetailLevels, Prefix As String)
      If TraceMsg Is Nothing Then Exit Sub

      If (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail9) = 0 Then Exit Sub

      Try
         TraceMsg.Append(Environment.NewLine)
         TraceMsg.Append("MELRADEX Headers: ")
         Dim Action As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "Action")
         If Len(Action) > 0 Then TraceMsg.AppendFormat("Action={0}, ", Action)

         Dim RequestId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "RequestId")
         If RequestId <> Guid.Empty Then TraceMsg.AppendFormat("RequestId={0}, ", RequestId)

         Dim ClassSize As Integer = MELRADEXMsgHeader(Of Integer).ValueFromHeaders(Message.Headers, "ClassSize")
         If ClassSize > 0 Then TraceMsg.AppendFormat("ClassSize={0:n0}, ", ClassSize)

         Dim JobId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "JobId")
         If JobId <> Guid.Empty Then TraceMsg.AppendFormat("JobId={0}, ", JobId)

         Dim TaskId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "TaskId")
         If TaskId <> Guid.Empty Then TraceMsg.AppendFormat("TaskId={0}, ", TaskId)

         Dim TaskIdR As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "TaskIdR")
         If TaskIdR <> Guid.Empty Then TraceMsg.AppendFormat("TaskIdR={0}, ", TaskIdR)

         Dim SourceMachine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "SourceMachine")
         If Len(SourceMachine) > 0 Then TraceMsg.AppendFormat("SourceMachine={0}, ", SourceMachine)

         Dim DestMachine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "DestMachine")
         If Len(DestMachine) > 0 Then TraceMsg.AppendFormat("DestMachine={0}, ", DestMachine)

         Dim SourceId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, "SourceId")
         If SourceId <> Guid.Empty Then TraceMsg.AppendFormat("SourceId={0}, ", SourceId)

         ' Drops the trailing ", ". When no header matched, it drops the ": " after the label
         ' instead.
         TraceMsg.Length = TraceMsg.Length - 2

         If (LogDetailLevel And MELRADEXEnums.LogDetailLevels.Detail8) = 0 Then Exit Sub

         If Message.Headers Is Nothing Then
            TraceMsg.Append(vbCrLf)
            TraceMsg.Append("No Headers present.")
            Exit Sub
         End If

         Dim SessionId As String = Nothing
         Dim MsgNumber As Long = GetMessageNumber(Message, SessionId, Prefix)
         Dim AckSession As String = Nothing
         Dim AckLow As Long
         Dim AckHigh As Long = GetSeqAck(Message, AckLow, AckSession, Prefix)

         TraceMsg.Append(vbCrLf)
         TraceMsg.AppendFormat("Message.Headers MessageId={0}, RelatesTo={1}, Action={2}, Count={3:n0}",
                               UniqueMsgIdString(Message.Headers.MessageId), UniqueMsgIdString(Message.Headers.RelatesTo),
                               Message.Headers.Action, Message.Headers.Count)

         TraceMsg.Append(vbCrLf)
         TraceMsg.AppendFormat("MessageNumber={0:n0}, SessionId={1}, AckLow={2:n0}, AckHigh={3:n0}, AckSession={4}",
                               MsgNumber, SessionId, AckLow, AckHigh, AckSession)

         TraceMsg.Append(vbCrLf)
         If Message.Headers.To IsNot Nothing Then
            TraceMsg.AppendFormat("To={0}", Message.Headers.To.AbsoluteUri)
         End If
         If Message.Headers.From IsNot Nothing Then
            TraceMsg.AppendFormat(", Headers.From={0}", Message.Headers.From.Uri.AbsoluteUri)
         End If
         If Message.Headers.ReplyTo IsNot Nothing Then
            TraceMsg.AppendFormat(", ReplyTo={0}", Message.Headers.ReplyTo.Uri.AbsoluteUri)
         End If

         Dim reader As System.Xml.XmlDictionaryReader

         ' Walks from the first header onward. Each element indents the following lines by 4 more
         ' spaces, and each end element takes 4 away.
         reader = Message.Headers.GetReaderAtHeader(0)

         Dim indent As Integer = 0
         While Not reader.EOF
            TraceMsg.Append(vbCrLf)

            Select Case reader.NodeType
               Case System.Xml.XmlNodeType.Element
                  Dim ValueStr As String

                  If indent > 0 Then TraceMsg.Append("".PadRight(indent))

                  ' Values longer than 300 characters are cut to 300 and marked with "... ".
                  If Len(reader.Value) > 300 Then
                     ValueStr = Left$(reader.Value, 300) & "... "
                  Else
                     ValueStr = reader.Value
                  End If
                  TraceMsg.AppendFormat("Header Name={0}, Value={1}, NodeType={2}, AttributeCount={3:n0}",
                                        reader.Name, ValueStr, reader.NodeType.ToString, reader.AttributeCount)

                  ' Attributes of proto elements are not listed.
                  If reader.Name <> "proto" Then
                     While reader.MoveToNextAttribute()
                        TraceMsg.Append(vbCrLf)

                        If indent > 0 Then TraceMsg.Append("".PadRight(indent))

                        If Len(reader.Value) > 300 Then
                           ValueStr = Left$(reader.Value, 300) & "... "
                        Else
                           ValueStr = reader.Value
                        End If
                        TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}",
                                              reader.Name, ValueStr, reader.NodeType.ToString)
                     End While
                  End If

                  indent = indent + 4
               Case System.Xml.XmlNodeType.Text
                  If indent > 0 Then TraceMsg.Append("".PadRight(indent))
                  Dim ValueStr As String
                  If Len(reader.Value) > 300 Then
                     ValueStr = Left$(reader.Value, 300) & "... "
                  Else
                     ValueStr = reader.Value
                  End If
                  TraceMsg.AppendFormat("Value={0}, AttributeCount={1:n0}", ValueStr, reader.AttributeCount)
               Case System.Xml.XmlNodeType.EndElement
                  If indent > 0 Then indent = indent - 4
                  If indent > 0 Then TraceMsg.Append("".PadRight(indent))

                  TraceMsg.AppendFormat("EndElement Name={0}", reader.Name)
                  TraceMsg.Append(vbCrLf)
               Case Else
                  Dim ValueStr As String
                  If Len(reader.Value) > 300 Then
                     ValueStr = Left$(reader.Value, 300) & "... "
                  Else
                     ValueStr = reader.Value
                  End If

                  TraceMsg.AppendFormat("NodeType={0}, Name={1}, Value={2},  AttributeCount={3:n0}",
                                        reader.NodeType.ToString, reader.Name, ValueStr, reader.AttributeCount)
                  While reader.MoveToNextAttribute()
                     TraceMsg.Append(vbCrLf)

                     If indent > 0 Then TraceMsg.Append("".PadRight(indent))

                     If Len(reader.Value) > 300 Then
                        ValueStr = Left$(reader.Value, 300) & "... "
                     Else
                        ValueStr = reader.Value
                     End If
                     TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}",
                                           reader.Name, ValueStr, reader.NodeType.ToString)
                  End While
            End Select

            ' Read returns False at the end of the header block, which ends the walk.
            If Not reader.Read() Then
               Exit While
            End If
         End While
      Catch ex As Exception
         cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
      End Try

   End Sub

   ''' <summary>
   ''' Nothing becomes an empty string, so the trace line can still be formatted for messages that
   ''' lack these ids.
   ''' </summary>
   Private Function UniqueMsgIdString(MessageId As System.Xml.UniqueId) As String
      Dim fnReturn As String

      If MessageId Is Nothing Then
         fnReturn = ""
      Else
         fnReturn = MessageId.ToString
      End If

      Return fnReturn

   End Function

End Class
