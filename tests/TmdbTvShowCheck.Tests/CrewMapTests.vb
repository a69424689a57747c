Imports System.Reflection
Imports Xunit

Public Class CrewMapTests

    ''' <summary>
    ''' Loads both files beside the program with clsCommon's own loaders, as ListCastCrew does.
    ''' </summary>
    <Fact>
    Public Sub JobMapAndDepartmentsLoadIntoKnownSectionsAndRoles()
        ' The loaders are private and Shared, so they are invoked by reflection with no target and
        ' no arguments, and they must run before JobList or m_Department are read.
        For Each loader As String In {"LoadJobList", "LoadDepartmentList"}
            GetType(clsCommon).GetMethod(loader, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        Next
        ' CType throws if the private field is not a SortedList(Of String, String).
        Dim departments = CType(GetType(clsCommon).GetField("m_Department", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), SortedList(Of String, String))
        Dim folder As String = My.Application.Info.DirectoryPath
        ' Blank lines are not counted, so each remaining line of a file must yield exactly one
        ' distinct entry for the counts to match.
        Assert.Equal(IO.File.ReadAllLines(IO.Path.Combine(folder, "JobMap.dat")).Count(Function(l) l.Trim <> ""), clsCommon.JobList.Count)
        Assert.Equal(IO.File.ReadAllLines(IO.Path.Combine(folder, "Departments.dat")).Count(Function(l) l.Trim <> ""), departments.Count)

        Assert.Equal("Direction", clsCommon.JobList("director").Department)
        ' Each job's Job must appear among its own department's roles in CrewRoleList, tying
        ' JobMap.dat to the built-in role lists.
        For Each job As clsCrewJob In clsCommon.JobList.Values
            Assert.Contains(job.Job, clsCommon.CrewRoleList(job.Department))
        Next
        Assert.Equal("Cinematography", departments("Camera"))
        ' Every section that Departments.dat maps to must be one of CrewSectionList.
        For Each section As String In departments.Values
            Assert.Contains(section, clsCommon.CrewSectionList)
        Next
    End Sub

End Class
