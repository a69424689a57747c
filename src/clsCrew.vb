''' <summary>
''' Represents one crew credit with its department, job and name, plus check, selection, edit and
''' credit fields that callers set; the constructor derives a parsed name and a department rank from
''' the department's position in clsCommon.CrewSectionList via GetOrder.
''' </summary>
Public Class clsCrew
    Public Property Department As String
    Public Property Job As String
    Public Property Name As String
    Public Property IsChecked As Boolean
    Public Property IsSelectable As Boolean
    Public Property ParsedName As String
    Public Property BirthYear As Integer
    Public Property CreditedAs As String
    Public Property IsEdited As Boolean
    Public Property DepartmentNumber As Integer
    Public Property HasCreditedAs As Boolean
    Public Property CreditedTooltip As String
    Public Property IsEpisodeDivider As Boolean

    Public Sub New(Name As String, Department As String, Job As String)
        Me.Department = Department
        Me.Job = Job
        Me.Name = Name
        ' Like DepartmentNumber, this is fixed at construction from the given name.
        Me.ParsedName = (New clsName(Name)).ParsedName
        Me.IsChecked = False
        Me.IsSelectable = False
        ' Computed once here, so changing Department later does not update it.
        Me.DepartmentNumber = GetOrder(Department)
    End Sub

    Private Function GetOrder(Department As String) As Integer
        Dim Order As Integer
        Try
            Order = clsCommon.CrewSectionList.IndexOf(Department)
            ' Unknown sections sort after "Other", which has index 8.
            If Order = -1 Then Order = 9
            Return Order
        Catch ex As Exception
            ' Any lookup failure is reported and ranked 9, the same as an unknown department, so
            ' construction still completes.
            clsError.ShowError(ex)
            Return 9
        End Try

    End Function
End Class
