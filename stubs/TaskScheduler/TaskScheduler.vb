' Stand-in for the Windows Task Scheduler wrapper, for running here where the Windows Task
' Scheduler is not to be had. It schedules nothing. A saved task is kept as a key=value text file
' "<task name>.job" in the folder LocalApplicationData\TaskScheduler (under Mono on Linux
' $XDG_DATA_HOME/TaskScheduler, by default ~/.local/share/TaskScheduler), so that OpenTask finds
' it again, also from another process. DisplayForEdit writes the task to the console instead of
' opening an edit dialog.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Public Class ScheduledTasks
    Implements IDisposable

    Friend Shared Function taskFile(ByVal name As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler", name & ".job")
    End Function

    ' Like the Windows Task Scheduler, a name that is already saved cannot be created again.
    Public Function CreateTask(ByVal name As String) As Task
        If File.Exists(taskFile(name)) Then
            Throw New ArgumentException("The task '" & name & "' already exists.")
        End If
        Return New Task(name)
    End Function

    ' Returns Nothing when no task of that name was saved.
    Public Function OpenTask(ByVal name As String) As Task
        If Not File.Exists(taskFile(name)) Then
            Return Nothing
        End If
        Dim t As New Task(name)
        t.load()
        Return t
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class DailyTrigger
    Private hour As Short
    Private minutes As Short

    Public Sub New(ByVal hour As Short, ByVal minutes As Short)
        Me.hour = hour
        Me.minutes = minutes
    End Sub

    ' The form kept in the task file, e.g. "Daily 16:00".
    Public Overrides Function ToString() As String
        Return "Daily " & hour.ToString("00") & ":" & minutes.ToString("00")
    End Function
End Class

Public Class Task
    Private name As String
    Private account As String = ""

    Public Property ApplicationName As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property Parameters As String = ""
    Public Property Comment As String = ""
    Public Property IdleWaitMinutes As Short
    Public Property MaxRunTime As TimeSpan
    Public Property Priority As ProcessPriorityClass = ProcessPriorityClass.Normal
    Public ReadOnly Property Triggers As New List(Of DailyTrigger)

    Friend Sub New(ByVal name As String)
        Me.name = name
    End Sub

    ' The password is not kept.
    Public Sub SetAccountInformation(ByVal accountName As String, ByVal password As String)
        account = accountName
    End Sub

    Private Function lines() As List(Of String)
        Dim l As New List(Of String)
        l.Add("Name=" & name)
        l.Add("Application=" & ApplicationName)
        l.Add("WorkingDirectory=" & WorkingDirectory)
        l.Add("Parameters=" & Parameters)
        l.Add("Comment=" & Comment)
        l.Add("Account=" & account)
        l.Add("IdleWaitMinutes=" & IdleWaitMinutes)
        l.Add("MaxRunTime=" & MaxRunTime.ToString())
        l.Add("Priority=" & Priority.ToString())
        For Each tr As DailyTrigger In Triggers
            l.Add("Trigger=" & tr.ToString())
        Next
        Return l
    End Function

    Public Sub Save()
        Dim f As String = ScheduledTasks.taskFile(name)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllLines(f, lines(), New UTF8Encoding(False))
    End Sub

    Friend Sub load()
        Dim parts() As String
        Dim v As String
        For Each line As String In File.ReadAllLines(ScheduledTasks.taskFile(name), Encoding.UTF8)
            If line.Contains("=") Then
                v = line.Substring(line.IndexOf("=") + 1)
                Select Case line.Remove(line.IndexOf("="))
                    Case "Application" : ApplicationName = v
                    Case "WorkingDirectory" : WorkingDirectory = v
                    Case "Parameters" : Parameters = v
                    Case "Comment" : Comment = v
                    Case "Account" : account = v
                    Case "IdleWaitMinutes" : IdleWaitMinutes = CShort(v)
                    Case "MaxRunTime" : MaxRunTime = TimeSpan.Parse(v)
                    Case "Priority" : Priority = [Enum].Parse(GetType(ProcessPriorityClass), v)
                    Case "Trigger"
                        ' "Daily HH:MM"
                        parts = v.Substring(v.IndexOf(" ") + 1).Split(":"c)
                        Triggers.Add(New DailyTrigger(CShort(parts(0)), CShort(parts(1))))
                End Select
            End If
        Next
    End Sub

    Public Sub Close()
    End Sub

    ' On Windows this opens the task's edit dialog; here it writes what the task holds.
    Public Sub DisplayForEdit()
        For Each line As String In lines()
            Console.WriteLine(line)
        Next
    End Sub
End Class
