''' <summary>
''' Splits a name on "|". One part fills FirstName; two parts fill FirstName and LastName; three or
''' more fill all three fields, and anything after the third part is ignored. For example, "Ann|Lee"
''' gives first name Ann and last name Lee, while the whole string stays in ParsedName.
''' </summary>
Public Class clsParsedName
    Public FirstName As String = String.Empty
    Public MiddleName As String = String.Empty
    Public LastName As String = String.Empty
    Public ParsedName As String = String.Empty
    Public Sub New(ParsedName As String)
        Try
            Me.ParsedName = ParsedName
            Dim Parts() As String = ParsedName.Split(New Char() {"|"c})
            If Parts.Length = 1 Then
                FirstName = Parts(0)
            ElseIf Parts.Length = 2 Then
                FirstName = Parts(0)
                LastName = Parts(1)
            Else
                FirstName = Parts(0)
                MiddleName = Parts(1)
                LastName = Parts(2)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
