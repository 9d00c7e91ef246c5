' Sets up a Quartz scheduler that runs two jobs: a catalog update every day at the time held in
' My.Settings.Schedule, and a software-update check that fires once and then reschedules itself 24
' to 35 hours later. Start installs an event-log adapter for Quartz logging, starts the scheduler
' and then calls AddCatalogUpdateSchedule. The methods share the sched and schedFact fields, so
' Start must run before the other methods. DeleteJobs clears both jobs before they are added
' again. GetRunningJobs and GetScheduledJobs write the scheduler's state to the event log.
Imports Quartz
Imports Quartz.Impl

Public Class clsScheduler

    Public Sub New()
        WriteToEventLog("Initializing Scheduler", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
    End Sub

    Public Sub AddCatalogUpdateSchedule()
        WriteToEventLog("Adding Scheduled Jobs", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        ' ScheduleJob rejects a job key that already exists, so any earlier Job1 and Job2 are
        ' removed, and the removal waited for, before they are added again below.
        DeleteJobs().Wait()

        Dim catalogJob As IJobDetail
        catalogJob = JobBuilder.Create(Of CatalogUpdateJob)() _
        .WithIdentity("Job1", "Group") _
        .UsingJobData("ID", 1) _
        .WithDescription("CatalogUpdate") _
        .Build()

        ' The cron trigger fires every day at the settings' hour and minute, local time; for
        ' example, a setting of 02:30 gives a run at 02:30 each day.
        Dim CatalogUpdateTrigger As ITrigger
        CatalogUpdateTrigger = TriggerBuilder.Create() _
             .WithIdentity("Trigger1", "Triggers") _
             .WithSchedule(CronScheduleBuilder.DailyAtHourAndMinute(My.Settings.Schedule.Hour, My.Settings.Schedule.Minute)) _
             .Build()

        Dim softwareJob As IJobDetail
        softwareJob = JobBuilder.Create(Of SoftwareUpdateJob)() _
        .WithIdentity("Job2", "Group") _
        .UsingJobData("ID", 2) _
        .WithDescription("SoftwareUpdate") _
        .Build()

        ' Random.Next excludes its upper bound, so num is a whole number of hours from 24 to 35.
        ' For example, num = 30 starts the first software check 30 hours from now.
        Dim r As Random
        r = New Random
        Dim num As Integer
        num = r.Next(24, 36)

        Dim dt As DateTime
        dt = DateTime.Now.AddHours(num)

        ' With no schedule set, this trigger fires only once, at dt; SoftwareUpdateJob.Execute
        ' then makes the next occurrence.
        Dim softwareUpdateTrigger As ITrigger
        softwareUpdateTrigger = TriggerBuilder.Create() _
              .WithIdentity("Trigger2", "Triggers") _
              .StartAt(dt) _
              .Build()

        WriteToEventLog("Adding Scheduled Job for CatalogUpdate", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        sched.ScheduleJob(catalogJob, CatalogUpdateTrigger).Wait()
        WriteToEventLog("Added Scheduled Job for CatalogUpdate: " & CatalogUpdateTrigger.GetNextFireTimeUtc.Value.ToLocalTime.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        WriteToEventLog("Adding Scheduled Job for SoftwareUpdate", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        sched.ScheduleJob(softwareJob, softwareUpdateTrigger).Wait()
        WriteToEventLog("Added Scheduled Job for SoftwareUpdate: " & softwareUpdateTrigger.GetNextFireTimeUtc.Value.ToLocalTime.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        ' When the file ProgramFiles\LanleVel\tmp_ent_migration.txt exists, the catalog job is
        ' also fired at once rather than waiting for the daily time. Nothing here deletes the
        ' file, so every call made while it exists fires the job again.
        Dim fn As String
        fn = ""
        fn &= Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        fn &= "\LanleVel\tmp_ent_migration.txt"

        If IO.File.Exists(fn) Then
            sched.TriggerJob(catalogJob.Key)
        End If
    End Sub

    ''' <summary>
    ''' Sends Quartz's internal log messages to the Windows event log so they appear beside the
    ''' service's own entries.
    ''' </summary>
    Private Class ConsoleLogProvider
        Implements Quartz.Logging.ILogProvider

        Public Function GetLogger(name As String) As Logging.Logger Implements Logging.ILogProvider.GetLogger
            ' Messages below Info are dropped. The parameters are passed through String.Format
            ' only when some are given. A call with no message function writes nothing. The logger
            ' returns True in every case.
            Return Function(level, func, logException, parameters)
                       If level >= Quartz.Logging.LogLevel.Info Then
                           If func IsNot Nothing Then
                               WriteToEventLog("[" & level & "] " & If(parameters Is Nothing OrElse parameters.Length = 0, func(), String.Format(func(), parameters)), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                           End If

                       End If

                       Return True
                   End Function
        End Function

        ''' <summary>
        ''' Contexts are not supported, so no disposable scope is returned.
        ''' </summary>
        Public Function OpenNestedContext(message As String) As IDisposable Implements Logging.ILogProvider.OpenNestedContext
            Return Nothing
        End Function

        Public Function OpenMappedContext(key As String, value As Object, Optional destructure As Boolean = False) As IDisposable Implements Logging.ILogProvider.OpenMappedContext
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' DisallowConcurrentExecution stops a second run of Job1 from starting while one is still
    ''' running, so two Update calls never overlap.
    ''' </summary>
    <DisallowConcurrentExecution()>
    Public Class CatalogUpdateJob
        Implements IJob

        Public Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
            Dim Name As String
            Name = context.JobDetail.Description

            WriteToEventLog("Running Scheduled Job: " & Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            ' myUpdater is created on the first run and then reused by every later run.
            If myUpdater Is Nothing Then
                myUpdater = New clsUpdater
            End If

            ' Update runs to completion before Execute returns, so the Task returned below has
            ' already finished.
            myUpdater.Update()

            WriteToEventLog("Completed Scheduled Job: " & Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Return Task.FromResult(0)
        End Function
    End Class

    <DisallowConcurrentExecution()>
    Public Class SoftwareUpdateJob
        Implements IJob

        ''' <summary>
        ''' Checks for a server software update and then moves its own trigger to a new start time,
        ''' which keeps a chain of one-shot runs going.
        ''' </summary>
        Public Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
            Dim Name As String
            Name = context.JobDetail.Description

            WriteToEventLog("Running Scheduled Job: " & Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            CheckForServerSoftwareUpdate()

            Dim r As Random
            r = New Random
            Dim num As Integer
            num = r.Next(24, 36)

            Dim dt As DateTime
            dt = DateTime.Now.AddHours(num)

            Dim softwareUpdateTrigger As ITrigger
            Dim oldTrigger As ITrigger
            ' The stored trigger is read back so that its builder keeps the same key and job; only
            ' the start time changes.
            oldTrigger = context.Scheduler.GetTrigger(context.Trigger.Key).Result

            Dim rescheduleBuilder As TriggerBuilder
            rescheduleBuilder = oldTrigger.GetTriggerBuilder

            softwareUpdateTrigger = rescheduleBuilder _
              .StartAt(dt) _
              .Build()

            WriteToEventLog("Rescheduling Job: " & Name & " at " & dt, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

            ' RescheduleJob replaces the trigger that has this key with the new one, so Job2
            ' always has a single pending trigger.
            context.Scheduler.RescheduleJob(oldTrigger.Key, softwareUpdateTrigger)

            WriteToEventLog("Completed Scheduled Job: " & Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Return Task.FromResult(0)
        End Function
    End Class

    ''' <summary>
    ''' Holds one row of job details for logging. A time the scheduler does not report stays at
    ''' DateTime.MinValue.
    ''' </summary>
    Public Class ScheduledJobs
        Property Name As String
        Property nextFireTime As DateTime
        Property previousFireTime As DateTime
        Property ID As String
    End Class

    ''' <summary>
    ''' Async Sub returns to its caller at the first Await, so the jobs may not be added yet when
    ''' Start returns.
    ''' </summary>
    Async Sub Start()
        WriteToEventLog("Starting Scheduler", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")

        ' The log provider is set before the factory is created so that Quartz's start-up messages
        ' also go to the event log.
        Quartz.Logging.LogProvider.SetCurrentLogProvider(New ConsoleLogProvider())
        schedFact = New StdSchedulerFactory

        sched = Await schedFact.GetScheduler

        Await sched.Start()

        AddCatalogUpdateSchedule()
    End Sub

    ''' <summary>
    ''' Both jobs are looked up by the same keys that AddCatalogUpdateSchedule uses. Quartz's
    ''' DeleteJob also removes the job's triggers. Keys that are absent are skipped, so the method
    ''' can run on a new scheduler.
    ''' </summary>
    Async Function DeleteJobs() As Task
        sched = Await schedFact.GetScheduler

        Dim catalogJobKey As JobKey
        Dim softwareJobKey As JobKey

        catalogJobKey = New JobKey("Job1", "Group")
        softwareJobKey = New JobKey("Job2", "Group")

        If Await sched.CheckExists(catalogJobKey) = True Then
            WriteToEventLog("Deleting Scheduled Job: " & catalogJobKey.Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Await sched.DeleteJob(catalogJobKey)
        End If

        If Await sched.CheckExists(softwareJobKey) = True Then
            WriteToEventLog("Deleting Scheduled Job: " & softwareJobKey.Name, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Await sched.DeleteJob(softwareJobKey)
        End If
    End Function

    ''' <summary>
    ''' Lists only the jobs executing at this moment; when none are running it writes one entry and
    ''' stops.
    ''' </summary>
    Public Async Sub GetRunningJobs()
        sched = Await schedFact.GetScheduler
        Dim runningJobs As IReadOnlyCollection(Of Quartz.IJobExecutionContext)
        runningJobs = Await sched.GetCurrentlyExecutingJobs

        If runningJobs.Count = 0 Then
            WriteToEventLog("No Schedules Running", EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
            Exit Sub
        End If

        Dim mysj As ScheduledJobs
        Dim dt As DateTime
        Dim dt2 As DateTime

        For Each item In runningJobs
            mysj = New ScheduledJobs
            mysj.ID = item.JobDetail.JobDataMap.GetInt("ID").ToString
            mysj.Name = item.JobDetail.Description

            If item.NextFireTimeUtc.HasValue = True Then
                ' The offset of NextFireTimeUtc is zero, so its ticks are UTC clock ticks. For
                ' example, 14:00 UTC becomes a UTC Date of 14:00, which shows as 16:00 in a UTC+2
                ' local zone.
                dt = New Date(item.NextFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                mysj.nextFireTime = TimeZoneInfo.ConvertTimeFromUtc(dt, TimeZoneInfo.Local)
            End If

            If item.PreviousFireTimeUtc.HasValue = True Then
                dt2 = New Date(item.PreviousFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                mysj.previousFireTime = TimeZoneInfo.ConvertTimeFromUtc(dt2, TimeZoneInfo.Local)
            End If

            WriteToEventLog(String.Format("Running Job: {0} - {1} - {2} - {3}", mysj.ID, mysj.Name, mysj.nextFireTime.ToString, mysj.previousFireTime.ToString), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        Next
    End Sub

    ''' <summary>
    ''' Writes one entry for each trigger of each job in each job group, so a job with no triggers
    ''' gets no entry.
    ''' </summary>
    Public Async Sub GetScheduledJobs()
        Dim jobGroupNames As IReadOnlyCollection(Of String)
        Dim jobKeys As IReadOnlyCollection(Of JobKey)
        Dim jobDetail As IJobDetail
        Dim triggers As IReadOnlyCollection(Of Quartz.ITrigger)

        Try
            jobGroupNames = Await sched.GetJobGroupNames
            For Each item In jobGroupNames
                ' GroupContains matches every group whose name contains this group name, not only
                ' the group with that exact name.
                Dim matcher = Quartz.Impl.Matchers.GroupMatcher(Of Quartz.JobKey).GroupContains(item)
                jobKeys = Await sched.GetJobKeys(matcher)

                For Each currentKey In jobKeys
                    jobDetail = Await sched.GetJobDetail(currentKey)
                    triggers = Await sched.GetTriggersOfJob(currentKey)

                    Dim mysj As ScheduledJobs
                    Dim dt As DateTime
                    Dim dt2 As DateTime

                    For Each tr In triggers
                        mysj = New ScheduledJobs
                        mysj.ID = jobDetail.JobDataMap.GetInt("ID").ToString
                        mysj.Name = jobDetail.Description

                        If tr.GetNextFireTimeUtc.HasValue = True Then
                            dt = New Date(tr.GetNextFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                            mysj.nextFireTime = TimeZoneInfo.ConvertTimeFromUtc(dt, TimeZoneInfo.Local)
                        End If

                        If tr.GetPreviousFireTimeUtc.HasValue = True Then
                            dt2 = New Date(tr.GetPreviousFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                            mysj.previousFireTime = TimeZoneInfo.ConvertTimeFromUtc(dt2, TimeZoneInfo.Local)
                        End If

                        WriteToEventLog(String.Format("Scheduled Job: {0} - {1} - {2} - {3}", mysj.ID, mysj.Name, mysj.nextFireTime.ToString, mysj.previousFireTime.ToString), EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
                    Next
                Next
            Next
        Catch ex As Exception
            ' Any failure while reading the scheduler ends the listing, and the exception text is
            ' logged as an Information entry rather than being thrown.
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "LanleVel Data Sync Service", "LanleVel Service")
        End Try

    End Sub
End Class
