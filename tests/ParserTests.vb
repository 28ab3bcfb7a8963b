''' <summary>
''' Runs each ladder scrape of BattleNetPlayerParser and reads the files that it writes. All tests
''' share My.Settings, so they stay in this one class and run one after another.
''' </summary>
Public Class ParserTests

    Private Shared LeagueNames() As String = {"Bronze", "Silver", "Gold", "Platinum", "Diamond", "Masters", "Grandmaster"}

    <Fact>
    Sub Team_Random_Ranked_logs_every_page_that_it_cannot_load()
        UseSite("http://127.0.0.1:" & FreePort())

        BattleNetPlayerParser.Team_Random_Ranked("eu", 3, "4v4r")

        Dim errors() As String = File.ReadAllLines(SC2RanksParser.My.Settings.OutputDir & "EU-4v4r - ErrorLog.txt")
        Assert.Equal(3, errors.Length)
        For page = 1 To 3
            Assert.StartsWith("Error on page: " & page & " ", errors(page - 1))
        Next
        For Each league As String In LeagueNames
            Assert.Empty(Rows("EU-4v4r - " & league & "PlayerData.txt"))
        Next
        Assert.Empty(Rows("EU-4v4r-LastDitch.txt"))
    End Sub

End Class
