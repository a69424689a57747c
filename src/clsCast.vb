''' <summary>
''' Holds one cast credit: the name and role passed in, plus flags and credit text that other code
''' sets later, with ParsedName derived once from Name through clsName.
''' </summary>
Public Class clsCast
    Public Property Name As String
    Public Property Role As String
    Public Property ParsedName As String
    Public Property BirthYear As Integer
    Public Property CreditedAs As String
    Public Property IsChecked As Boolean
    Public Property IsEpisodeDivider As Boolean
    Public Property Voice As Boolean
    Public Property Uncredited As Boolean
    Public Property Puppeteer As Boolean
    Public Property HasCreditedAs As Boolean
    Public Property CreditedTooltip As String

    Public Sub New(Name As String, Role As String)
        Me.Name = Name
        Me.Role = Role
        ' ParsedName is set only here, so assigning Name afterwards does not update it.
        Me.ParsedName = (New clsName(Name)).ParsedName
        Me.IsChecked = False
    End Sub
End Class
