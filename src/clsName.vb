' Splits a full name on whitespace into first, middle and last parts and joins them as
' "First|Middle|Last" in ParsedName; any exception goes to clsError.ShowError.
Option Strict On
Option Explicit On
Option Infer Off

Public Class clsName

    Public Sub New(Fullname As String)
        Try

            Dim nameParts() As String = Fullname.Split
            Select Case nameParts.Count
                Case 1
                    FirstName = Fullname
                Case 2
                    FirstName = nameParts(0)
                    LastName = nameParts(1)
                Case 0
                Case Else
                    FirstName = nameParts(0)
                    LastName = nameParts(nameParts.Count - 1)
                    ' Blanking the first and last words and trimming the join leaves only the
                    ' inner words, so "Ann Marie Jo Lee" gives MiddleName "Marie Jo" and
                    ' ParsedName "Ann|Marie Jo|Lee".
                    nameParts(0) = String.Empty
                    nameParts(nameParts.Count - 1) = String.Empty
                    MiddleName = String.Join(" ", nameParts).Trim
            End Select
            ParsedName = String.Format("{0}|{1}|{2}", FirstName, MiddleName, LastName)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public FirstName As String = String.Empty
    Public MiddleName As String = String.Empty
    Public LastName As String = String.Empty
    Public ParsedName As String = String.Empty
End Class
