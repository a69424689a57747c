''' <summary>
''' Department and job that a JobMap.dat line maps a crew job to.
''' </summary>
Public Class clsCrewJob
    Public Department As String
    Public Job As String
    Public Sub New(Department As String, Job As String)
        Me.Department = Department
        Me.Job = Job
    End Sub
End Class
