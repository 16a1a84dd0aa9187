''' <summary>
''' Maps per-job progress onto one overall percentage, because BeginJob adds the previous job's size
''' to the finished total. With jobs sized 10 then 90, ProgressJob(50) reports 5 during the first
''' job and 10 + 45 = 55 during the second.
''' </summary>
Friend Class ProgressUpdater
    Private ReadOnly _dashboard As Dashboard
    Private _currentJob As String
    Private _currentJobSize As Integer
    Private _finishedPercentage As Integer

    Public Sub New(ByVal dashboard As Dashboard)
        _dashboard = dashboard
    End Sub

    Public Sub BeginJob(ByVal description As String, ByVal size As Integer)
        _finishedPercentage += _currentJobSize
        _currentJobSize = size

        _currentJob = description
        UpdateProgress(0)
    End Sub

    Public Sub ProgressJob(ByVal jobPercentage As Double)
        UpdateProgress(jobPercentage)
    End Sub

    Private Sub UpdateProgress(ByVal jobPercentage As Double)
        Dim percentage = _currentJobSize * jobPercentage / 100
        percentage += _finishedPercentage

        _dashboard.Busy(_currentJob, percentage)
    End Sub
End Class
