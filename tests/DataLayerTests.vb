' The data layer every page stands on (opendb, OpenAppDb, SessionOK, ReloadSession).
Imports System.IO

Public Class DataLayerTests

    Private Shared Function CopyTemplate() As String
        Return Site.CopyTemplate("dl")
    End Function

    <Fact>
    Public Sub AboutAnswersThroughARebuiltSession()
        Dim sProject = CopyTemplate()
        Dim s = New Site().Post("_engine/Tools_About.aspx", "projectname", sProject)
        Assert.Contains(">ObbeLia<", s)
        Assert.Matches("spanAbout_Version"">\d+\.\d+\.\d+", s)
        ' No such project: the page writes nothing.
        Assert.DoesNotContain(">ObbeLia<", New Site().Post("_engine/Tools_About.aspx", "projectname", "nosuchproject"))
    End Sub

    <Fact>
    Public Sub RestrictedProjectIsNotOpenToThePublic()
        Dim sProject = CopyTemplate()
        Site.Sql(sProject, "UPDATE [_Properties] SET [value] = 'true' WHERE [property] = 'restricted'")
        Assert.DoesNotContain(">ObbeLia<", New Site().Post("_engine/Tools_About.aspx", "projectname", sProject))
    End Sub

    <Fact>
    Public Sub OpendbPicksTheDatabaseByTheMarkerFile()
        Dim sProject = CopyTemplate()
        Dim sRoot = Site.Root & Path.DirectorySeparatorChar
        Dim cn As Object = Nothing
        ObbeLia._Misc.opendb(cn, sRoot, sProject)
        Assert.IsType(Of System.Data.SQLite.SQLiteConnection)(cn)
        Assert.True(ObbeLia._Misc.TableExists("_Employees", cn))
        cn.Close()
        ' With data\sqlserver.txt the project is on SQL Server; none listens here, so opening fails.
        ' It is taken away again: the scheduler's tick would wait on it for every other project.
        Dim sMarker = Path.Combine(Site.Root, sProject, "data", "sqlserver.txt")
        File.WriteAllLines(sMarker, {"127.0.0.1,1", "obbelia", "false", "sa", ""})
        Try
            Assert.Throws(Of System.Data.SqlClient.SqlException)(Sub() ObbeLia._Misc.opendb(cn, sRoot, sProject))
            Assert.IsType(Of System.Data.SqlClient.SqlConnection)(cn)
        Finally
            File.Delete(sMarker)
        End Try
    End Sub

End Class
