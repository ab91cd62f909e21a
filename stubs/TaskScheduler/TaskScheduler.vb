Public Class ScheduledTasks
    Implements IDisposable
    Public Function CreateTask(name As String) As Task
        Return New Task()
    End Function
    Public Function OpenTask(name As String) As Task
        Return Nothing
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
Public Class DailyTrigger
    Public Sub New(h As Short, m As Short)
    End Sub
End Class
Public Class Task
    Public Property ApplicationName As String
    Public Property WorkingDirectory As String
    Public Property Parameters As String
    Public Property Comment As String
    Public Property IdleWaitMinutes As Integer
    Public Property MaxRunTime As TimeSpan
    Public Property Priority As System.Diagnostics.ProcessPriorityClass
    Public ReadOnly Property Triggers As New List(Of DailyTrigger)
    Public Sub SetAccountInformation(a As String, p As String)
    End Sub
    Public Sub Save()
    End Sub
    Public Sub Close()
    End Sub
    Public Sub DisplayForEdit()
    End Sub
End Class
