Imports Xunit

Public Class FeedTableTests
    Private Shared Function Feed(ParamArray columns As String()) As DataTable
        Dim tab As New DataTable
        For Each c In columns
            tab.Columns.Add(c, GetType(String))
        Next
        Return tab
    End Function

    <Fact>
    Public Sub ItemTableColumnsAreRenamedOrAdded()
        Dim data As New ClsData()
        Dim rss = data.doItemTab(Feed("title", "date", "source", "link"))
        Assert.Equal({"title", "pubdate", "author", "link", "description"}, rss.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim atom = data.doItemTab(Feed("pubdate", "creator", "link"))
        Assert.Equal({"pubdate", "author", "link", "description"}, atom.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim bare = data.doItemTab(Feed("link"))
        Assert.Equal({"link", "pubdate", "description", "author"}, bare.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub ItemDatesAreNormalisedAndLinksTrimmed()
        Dim ahead = Now.AddDays(30)
        Dim tab = Feed("pubdate", "link")
        tab.Rows.Add("2024-03-05 10:20:30 CST", "  http://a.example/1 ")
        tab.Rows.Add(ahead.ToString("yyyy-MM-dd HH:mm:ss") & " EST", "http://a.example/2")
        tab.Rows.Add("not a date", "http://a.example/3")
        tab = New ClsData().doItemTab(tab)
        Assert.Equal("2024-03-05 10:20:30", tab.Rows(0)("pubdate"))
        Assert.Equal("http://a.example/1", tab.Rows(0)("link"))
        Assert.Equal(Format(ahead.AddYears(-1), "yyyy-MM-dd H:mm:ss"), tab.Rows(1)("pubdate"))
        Assert.InRange(CDate(tab.Rows(2)("pubdate")), Now.AddMinutes(-1), Now)
    End Sub
End Class
