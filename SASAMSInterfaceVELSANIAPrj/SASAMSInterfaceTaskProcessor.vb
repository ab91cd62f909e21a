Imports TaskScheduler

''' <summary>
''' Creates and edits a Windows scheduled task named "SASAMS Interface Processor" through the
''' TaskScheduler library. scheduleTask sets it to run SASAMSInterfaceCMD.exe under the current
''' user's account, and updateTask opens the same name in the task's edit dialog, so both rely on
''' that exact name.
''' </summary>
Public Class SASAMSInterfaceTaskProcessor

    Public Sub scheduleTask()
        Dim st As ScheduledTasks = Nothing
        Dim t As Global.TaskScheduler.Task = Nothing
        Try
            st = New ScheduledTasks()
            t = st.CreateTask("SASAMS Interface Processor")
            t.ApplicationName = "SASAMSInterfaceCMD.exe"
            t.WorkingDirectory = "C:\Program Files\Department of Education\SASAMS Interface"
            t.Parameters = ""
            t.Comment = "Scheduled batch processing for the SASAMS interface"
            Dim usersDomain As String = Environment.UserDomainName.Trim()
            Dim user As String = Environment.UserName.Trim()
            Dim pw As String = ""
            t.SetAccountInformation(usersDomain & "\" & user, pw)
            t.IdleWaitMinutes = 10
            t.MaxRunTime = New TimeSpan(2, 30, 0)
            t.Priority = ProcessPriorityClass.Idle
            ' DailyTrigger(16, 0) fires once a day at 16:00.
            t.Triggers.Add(New DailyTrigger(16, 0))
            t.Save()
            t.Close()
            st.Dispose()
        Catch e As Exception
            ' Whatever was opened is released before Throw rethrows the original exception with
            ' its stack trace.
            If Not t Is Nothing Then t.Close()
            If Not st Is Nothing Then st.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" after editing, "Task does not exist" when no task opens, or the exception
    ''' message.
    ''' </summary>
    Public Function updateTask() As String
        Try
            Dim st As ScheduledTasks = New ScheduledTasks()
            Dim t As Global.TaskScheduler.Task = st.OpenTask("SASAMS Interface Processor")
            If Not t Is Nothing Then
                t.DisplayForEdit()
                t.Close()
                st.Dispose()
                Return ""
            End If
            st.Dispose()

            Return "Task does not exist"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
