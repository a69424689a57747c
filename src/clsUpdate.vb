' Checks a remote version list for a newer release of a program and returns that version string,
' or an empty string. The parameterless and Assembly overloads reduce the program to a name and a
' major.minor.build version. They then call the main overload, which downloads the list into the
' shared dict with BuildDictionary and compares versions with NewExists. dict is rebuilt on every
' check. Errors are shown through clsError.ShowError.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation

Public Class clsUpdate
    ''' <summary>
    ''' BuildDictionary reads each line of this file as a program name and a version, separated by
    ''' whitespace.
    ''' </summary>
    Private Const VersionFile As String = "http://updates.contoso.example/Versions.txt"

    Private Shared dict As Dictionary(Of String, String)

    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If NetworkInterface.GetIsNetworkAvailable = False Then Return String.Empty
            If BuildDictionary() = False Then Return String.Empty
            If dict.ContainsKey(ProgName) = False Then Return String.Empty
            ' Identical strings mean no update; otherwise NewExists decides, so a listed version
            ' older than the current one also returns empty.
            If dict(ProgName) = CurrentVersion Then Return String.Empty
            Dim NewVersion As String = dict(ProgName)
            If NewExists(ProgName, CurrentVersion) = False Then Return String.Empty
            Return NewVersion
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As Assembly) As String
        Dim Items As String() = assembly.FullName.Split(","c)
        Dim progName As String = Items(0)
        Dim VersionItems As String() = Items(1).Split("="c)(1).Split("."c)
        Dim CurrentVersion As String = String.Join(".", New String() {VersionItems(0), VersionItems(1), VersionItems(2)})
        Return CheckUpdate(progName, CurrentVersion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim Version As Version = My.Application.Info.Version
        ' The revision number is dropped to match the three-part versions the list uses.
        Dim CurrentVersion As String = String.Format("{0}.{1}.{2}", Version.Major, Version.Minor, Version.Build)
        Return CheckUpdate(My.Application.Info.ProductName, CurrentVersion)
    End Function

    Private Shared Function BuildDictionary() As Boolean
        Dim Success As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Using client As New WebClient
                Dim dataStream As Stream
                Try
                    client.Headers.Add("User-Agent: Other")
                    dataStream = client.OpenRead(VersionFile)
                Catch ex As Exception
                    ' If the list cannot be opened, the check returns False without showing an
                    ' error.
                    Return False
                End Try
                ' Closing the reader closes the response stream too.
                Using reader As New StreamReader(dataStream)

                    While reader.Peek >= 0
                        Dim items As String() = reader.ReadLine.Split()
                        If items.Count = 2 Then
                            ' A repeated name makes Add throw, which the outer Catch reports;
                            ' lines read before it remain, and Success stays True if any line was
                            ' valid.
                            dict.Add(items(0), items(1))
                            Success = True
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Success
    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim currentContent As String() = CurrentVersion.Split("."c)
            Dim newContent As String() = dict(ProgName).Split("."c)
            ' Parts are compared as integers in order. For example, current 1.10.0 against listed
            ' 1.9.5 has equal majors and 10 > 9, so the result is False.
            If CInt(currentContent(0)) > CInt(newContent(0)) Then Return False
            If CInt(currentContent(0)) < CInt(newContent(0)) Then Return True
            If CInt(currentContent(1)) > CInt(newContent(1)) Then Return False
            If CInt(currentContent(1)) < CInt(newContent(1)) Then Return True
            If CInt(currentContent(2)) > CInt(newContent(2)) Then Return False
            If CInt(currentContent(2)) < CInt(newContent(2)) Then Return True
        Catch ex As Exception
            clsError.ShowError(ex)
            ' Nothing converts to False for a Boolean return.
            Return Nothing
        End Try
        Return False
    End Function

End Class
