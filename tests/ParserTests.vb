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

        ' The error log holds one line per failed page, in page order.
        Dim errors() As String = File.ReadAllLines(SC2RanksParser.My.Settings.OutputDir & "EU-4v4r - ErrorLog.txt")
        Assert.Equal(3, errors.Length)
        For page = 1 To 3
            ' The trailing space after the page number keeps page 1 from also matching a line for
            ' page 10 or above.
            Assert.StartsWith("Error on page: " & page & " ", errors(page - 1))
        Next
        ' Every league file is still created when nothing is filed, since Rows reads each of them,
        ' and each is empty here.
        For Each league As String In LeagueNames
            Assert.Empty(Rows("EU-4v4r - " & league & "PlayerData.txt"))
        Next
        Assert.Empty(Rows("EU-4v4r-LastDitch.txt"))
    End Sub

    <Fact>
    Sub Team_Random_Ranked_files_each_row_by_its_league()
        ' With no team numbers, each data row is its own ladder row, three to a page: 41, 42 and
        ' 43 on page 1, 44 on page 2, and page 3 starts at row 6 of 4, so it answers 404. The
        ' league is shown as text here, in Korean for two rows.
        RunOnLadderSite(Sub() BattleNetPlayerParser.Team_Random_Ranked("kr", 3, "4v4r"),
            "kr,4v4r,,41,도윤,P,그랜드마스터,180,101,2300,2013-03-09,2013-06-02,,",
            "kr,4v4r,,42,Hana,T,Gold,33,35,520,2013-03-30,2013-05-30,,",
            "kr,4v4r,,43,Kiet,Z,Champion,9,22,110,2013-04-22,2013-05-18,,",
            "kr,4v4r,,44,예준,R,브론즈,12,20,150,2013-04-20,2013-05-16,,")

        ' A Korean league name still files under the English league file name, and the written row
        ' keeps the name as the page showed it, with an empty fifth field and a bonus of 0.
        Assert.Equal({"41,도윤,P,그랜드마스터,,180,101,2300,0,2013-03-09,2013-06-02"}, Rows("KR-4v4r - GrandmasterPlayerData.txt"))
        Assert.Equal({"42,Hana,T,Gold,,33,35,520,0,2013-03-30,2013-05-30"}, Rows("KR-4v4r - GoldPlayerData.txt"))
        Assert.Equal({"44,예준,R,브론즈,,12,20,150,0,2013-04-20,2013-05-16"}, Rows("KR-4v4r - BronzePlayerData.txt"))
        Dim filed As Integer = 0
        For Each league As String In LeagueNames
            filed += Rows("KR-4v4r - " & league & "PlayerData.txt").Length
        Next
        ' Three of four rows are filed; "Champion" matches no league, so that row is in no league
        ' file.
        Assert.Equal(3, filed)
        ' LastDitch holds every row read, filed or not.
        Assert.Equal(4, Rows("KR-4v4r-LastDitch.txt").Length)
        Assert.Contains("43,Kiet,Z,Champion,,9,22,110,0,2013-04-22,2013-05-18", Rows("KR-4v4r-LastDitch.txt"))
        ' Four rows fill two pages, so only the third page is an error.
        Dim errors() As String = File.ReadAllLines(SC2RanksParser.My.Settings.OutputDir & "KR-4v4r - ErrorLog.txt")
        Assert.Single(errors)
        Assert.StartsWith("Error on page: 3 ", errors(0))
    End Sub

    <Fact>
    Sub One_vs_One_Ranked_Ladder_reads_league_name_division_and_bonus_pool_from_the_profile()
        ' Four players fill page 1 with three and page 2 with one. The 1v1 ladder page has no
        ' league column, so league, division and bonus pool come from each player's profile page.
        RunOnLadderSite(Sub() BattleNetPlayerParser.One_vs_One_Ranked_Ladder("eu", 2),
            "eu,1v1,,1,Alma,P,Grandmaster,210,150,2450,2013-03-12,2013-06-02,500,",
            "eu,1v1,,2,Bruno,T,Master,120,98,1320,2013-03-14,2013-06-01,240,Lambda Tango",
            "eu,1v1,,3,Carla,Z,Diamond,88,80,980,2013-03-20,2013-05-30,,Ardent Delta",
            "eu,1v1,,4,Dario,R,,40,45,610,2013-04-02,2013-05-28,120,Ember Kilo")

        ' Alma's profile shows no division, and the expected fifth field repeats the league name.
        Assert.Equal({"1,Alma,P,Grandmaster,Grandmaster,210,150,2450,500,2013-03-12,2013-06-02"}, Rows("EU-GrandmasterPlayerData.txt"))
        ' A profile league of "Master" goes to the file spelled "Masters", as in LeagueNames.
        Assert.Equal({"2,Bruno,T,Master,Lambda Tango,120,98,1320,240,2013-03-14,2013-06-01"}, Rows("EU-MastersPlayerData.txt"))
        ' With no bonus-pool block on the profile, the bonus field is 0.
        Assert.Equal({"3,Carla,Z,Diamond,Ardent Delta,88,80,980,0,2013-03-20,2013-05-30"}, Rows("EU-DiamondPlayerData.txt"))
        ' Dario's profile answers 404: logged, and kept in LastDitch with what the ladder row gave.
        Assert.Contains(File.ReadAllLines(SC2RanksParser.My.Settings.OutputDir & "EU-ErrorLog.txt"), Function(errorLine) errorLine.StartsWith("Error for Player: " & SC2RanksParser.My.Settings.LadderSite & "/profile/4/"))
        Assert.Equal(4, Rows("EU-LastDitch.txt").Length)
        ' Dario's fourth row keeps id, race, wins, losses, score and dates; the name, league and
        ' division fields are empty, and the bonus is 0 even though his data line has 120.
        Assert.Equal("4,,R,,,40,45,610,0,2013-04-02,2013-05-28", Rows("EU-LastDitch.txt")(3))
    End Sub

    <Fact>
    Sub One_vs_One_Ranked_Ladder_reads_the_bonus_pool_at_its_kr_column()
        RunOnLadderSite(Sub() BattleNetPlayerParser.One_vs_One_Ranked_Ladder("kr", 1),
            "kr,1v1,,7,서연,Z,마스터,150,120,1450,2013-03-15,2013-06-01,310,Nova Sierra")

        ' The Korean "마스터" files under Masters.
        Assert.Equal({"7,서연,Z,마스터,Nova Sierra,150,120,1450,310,2013-03-15,2013-06-01"}, Rows("KR-MastersPlayerData.txt"))
    End Sub

    <Fact>
    Sub Team_Ranked_Ladder_files_each_team_by_its_league_code()
        ' Rows that share a team number become one ladder row with one league code: Grandmaster is
        ' code 1, Bronze code 7, and "Champion" is in neither league list, so it gets code 0.
        RunOnLadderSite(Sub() BattleNetPlayerParser.Team_Ranked_Ladder("eu", 1, "2v2"),
            "eu,2v2,1,61,Lotte,P,Grandmaster,95,40,2050,2013-03-13,2013-06-02,,",
            "eu,2v2,1,62,Mats,T,Grandmaster,95,40,2050,2013-03-13,2013-06-02,,",
            "eu,2v2,2,63,Pia,Z,Bronze,7,19,90,2013-04-25,2013-05-16,,",
            "eu,2v2,2,64,Quinn,R,Bronze,7,19,90,2013-04-25,2013-05-16,,",
            "eu,2v2,3,65,Rune,Z,Champion,5,5,50,2013-04-26,2013-05-17,,",
            "eu,2v2,3,66,Saga,P,Champion,5,5,50,2013-04-26,2013-05-17,,")

        ' Members are written last member first.
        Assert.Equal({"62,T,61,P,Grandmaster,95,40,2050,2013-03-13,2013-06-02"}, Rows("EU-2v2Team-GrandmasterPlayerData.txt"))
        ' A team row has no names and no bonus field; wins, losses, score and dates come from the
        ' team's first member.
        Assert.Equal({"64,R,63,Z,Bronze,7,19,90,2013-04-25,2013-05-16"}, Rows("EU-2v2Team-BronzePlayerData.txt"))
        ' A team whose league code is none of 1 to 7 is in no league file, but LastDitch holds it.
        Assert.Equal({"62,T,61,P,Grandmaster,95,40,2050,2013-03-13,2013-06-02",
                      "64,R,63,Z,Bronze,7,19,90,2013-04-25,2013-05-16",
                      "66,P,65,Z,,5,5,50,2013-04-26,2013-05-17"}, Rows("EU-2v2-LastDitch.txt"))
    End Sub

    <Fact>
    Sub Every_ladder_closes_a_page_that_fails_to_parse()
        ' Words for wins in a page's first row fail the page before it has been read to its end.
        Dim openAfterEachJob As New List(Of Integer)
        RunOnLadderSite(Sub()
                            BattleNetPlayerParser.Team_Random_Ranked("eu", 1, "4v4r")
                            openAfterEachJob.Add(OpenConnections())
                        End Sub,
            "eu,4v4r,,31,Fenna,T,Master,seventy,52,1100,2013-03-18,2013-06-01,,",
            "eu,4v4r,,32,Gustav,Z,Platinum,45,40,760,2013-03-25,2013-05-29,,",
            "eu,4v4r,,33,Hanne,P,Silver,20,26,300,2013-04-08,2013-05-27,,")
        RunOnLadderSite(Sub()
                            BattleNetPlayerParser.One_vs_One_Ranked_Ladder("eu", 1)
                            openAfterEachJob.Add(OpenConnections())
                        End Sub,
            "eu,1v1,,11,Bruno,T,Master,one hundred,98,1320,2013-03-14,2013-06-01,240,Lambda Tango",
            "eu,1v1,,12,Carla,Z,Diamond,88,80,980,2013-03-20,2013-05-30,,Ardent Delta",
            "eu,1v1,,13,Dario,R,Gold,40,45,610,2013-04-02,2013-05-28,120,Ember Kilo")
        RunOnLadderSite(Sub()
                            BattleNetPlayerParser.Team_Ranked_Ladder("eu", 1, "2v2")
                            openAfterEachJob.Add(OpenConnections())
                        End Sub,
            "eu,2v2,1,61,Lotte,P,Silver,eighteen,25,290,2013-04-06,2013-05-26,,",
            "eu,2v2,1,62,Mats,T,Silver,eighteen,25,290,2013-04-06,2013-05-26,,",
            "eu,2v2,2,63,Pia,Z,Bronze,7,19,90,2013-04-25,2013-05-16,,",
            "eu,2v2,2,64,Quinn,R,Bronze,7,19,90,2013-04-25,2013-05-16,,",
            "eu,2v2,3,65,Tove,P,Gold,30,28,500,2013-04-01,2013-05-30,,",
            "eu,2v2,3,66,Ulf,Z,Gold,30,28,500,2013-04-01,2013-05-30,,")

        ' One zero for each job, in run order: 4v4r, 1v1, then 2v2.
        Assert.Equal({0, 0, 0}, openAfterEachJob)
    End Sub

    <Fact>
    Sub Main_runs_every_ladder()
        RunOnLadderSite(Sub() BattleNetPlayerParser.Main(),
            "eu,4v4r,,31,Fenna,T,Master,70,52,1100,2013-03-18,2013-06-01,,",
            "kr,4v4r,,41,도윤,P,다이아몬드,66,60,940,2013-03-16,2013-06-01,,",
            "sea,4v4r,,51,Jaya,Z,Gold,30,28,500,2013-04-01,2013-05-30,,",
            "eu,4v4,1,61,Lotte,P,Silver,18,25,290,2013-04-06,2013-05-26,,",
            "eu,4v4,1,62,Mats,T,Silver,18,25,290,2013-04-06,2013-05-26,,",
            "eu,1v1,,11,Bruno,T,Platinum,120,98,1320,2013-03-14,2013-06-01,240,Lambda Tango")

        Assert.Equal({"31,Fenna,T,Master,,70,52,1100,0,2013-03-18,2013-06-01"}, Rows("EU-4v4r - MastersPlayerData.txt"))
        ' The Korean "다이아몬드" files under Diamond.
        Assert.Equal({"41,도윤,P,다이아몬드,,66,60,940,0,2013-03-16,2013-06-01"}, Rows("KR-4v4r - DiamondPlayerData.txt"))
        Assert.Equal({"51,Jaya,Z,Gold,,30,28,500,0,2013-04-01,2013-05-30"}, Rows("SEA-4v4r - GoldPlayerData.txt"))
        ' Silver is team league code 6, and the written row names Silver.
        Assert.Equal({"62,T,61,P,Silver,18,25,290,2013-04-06,2013-05-26"}, Rows("EU-4v4Team-SilverPlayerData.txt"))
        ' 1v1 files carry only the region and the league in their names.
        Assert.Equal({"11,Bruno,T,Platinum,Lambda Tango,120,98,1320,240,2013-03-14,2013-06-01"}, Rows("EU-PlatinumPlayerData.txt"))
    End Sub

End Class
