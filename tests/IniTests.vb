Imports System.IO
Imports Xunit

Public Class IniTests
    <Fact>
    Public Sub SaveUiniThenGetUiniReadsBackAndReplaces()
        Dim ini = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".ini")
        Assert.True(SaveUini("Parm", "Color", "blue", ini))
        Assert.Equal("blue", GetUini("Parm", "Color", "none", ini))
        Assert.Equal("none", GetUini("Parm", "Size", "none", ini))
        Assert.True(SaveUini("Parm", "Color", "green", ini))
        Assert.Equal("green", GetUini("Parm", "Color", "none", ini))
    End Sub

    <Fact>
    Public Sub IniSectionsStayApartAndLongValuesAreCut()
        Dim ini = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".ini")
        SaveUini("A", "Key", "1", ini)
        SaveUini("B", "Key", "2", ini)
        SaveUini("B", "Long", New String("x"c, 300), ini)
        Assert.Equal("1", GetUini("A", "Key", "-", ini))
        Assert.Equal("2", GetUini("B", "Key", "-", ini))
        Assert.Equal(254, GetUini("B", "Long", "-", ini).Length)
    End Sub

    <Fact>
    Public Sub OledbConnectionStringNamesTheMdbFromConfigIni()
        Dim ini = Path.Combine(My.Application.Info.DirectoryPath, "config.ini")
        File.WriteAllText(ini, "[Parm]" & vbLf & "MdbPathFile=/data/words.mdb" & vbLf)
        Try
            Dim cnn = ClsData_oledb.GetCnnString()
            Assert.StartsWith("Provider=Microsoft.Jet.OLEDB.4.0;", cnn)
            Assert.EndsWith(";Data Source=/data/words.mdb", cnn)
        Finally
            File.Delete(ini)
        End Try
    End Sub
End Class
