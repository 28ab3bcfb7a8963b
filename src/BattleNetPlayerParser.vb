' Scrapes numbered ladder pages from the site in My.Settings.LadderSite and writes comma-separated
' rows into per-league text files under My.Settings.OutputDir. Main runs three scrapers one after
' another. Each scraper opens its own writers, reads every page line by line, and cuts values out
' of the HTML at fixed character offsets. It collects Player or Team objects in memory, then sends
' each one to a league file chosen by its League text. The 1v1 scraper also requests every
' player's profile page to get league, name, bonus pool and division. Every scraper's Finally
' block writes its whole collection to a LastDitch file, so data gathered before a failure still
' reaches disk.
Imports System.Net
Imports System.IO
''' <summary>
''' Every parser compares the leading characters of a line with Mid rather than parsing the HTML, so
''' a row tag is only recognised when it starts at the first character of its line, with no leading
''' whitespace.
''' </summary>
Module BattleNetPlayerParser

    ''' <summary>
    ''' Runs each scraper once, in this order, on one thread. Each call blocks until all of its
    ''' pages are done, and for 1v1 until all profile fetches are done too. Output names include the
    ''' region and the team type, so these runs write to different files.
    ''' </summary>
    Sub Main()
        Dim Region As String
        Dim PageCount As Integer
        Dim TeamType As String


        'Run the 4v4 Random Ranked Parser for all 3 regions
        Region = "eu"
        ' PageCount is the last page number requested; pages 1 through PageCount inclusive are
        ' fetched.
        PageCount = 390
        TeamType = "4v4r"
        Team_Random_Ranked(Region, PageCount, TeamType)

        Region = "kr"
        PageCount = 46
        TeamType = "4v4r"
        Team_Random_Ranked(Region, PageCount, TeamType)

        Region = "sea"
        PageCount = 3
        TeamType = "4v4r"
        Team_Random_Ranked(Region, PageCount, TeamType)

        Console.WriteLine("4v4r complete")

        'Run the 4v4 Arranged Team parser for EU
        Region = "eu"
        PageCount = 50
        TeamType = "4v4"
        ' Arranged teams use a separate parser because one ladder row holds several members and a
        ' league digit instead of league text.
        Team_Ranked_Ladder(Region, PageCount, TeamType)
        Console.WriteLine("4v4 Team complete")

        'Run the 1v1 World Ranked parser for EU and all pages
        Region = "eu"
        PageCount = 1210 'All EU Pages
        ' This run makes one extra web request for every player collected, after the page pass has
        ' finished.
        One_vs_One_Ranked_Ladder(Region, PageCount)
        Console.WriteLine("1v1 complete")

        Return
    End Sub
    ''' <summary>
    ''' Holds one ladder entry, filled in by the parsers. FullMetadata turns it into one output row.
    ''' The properties other than ID and FullMetadata simply wrap their backing fields.
    ''' </summary>
    Public Class Player
        Private URL_output As String
        ''' <summary>
        ''' Only the URL setter assigns this field; the ID property ignores assignments.
        ''' </summary>
        Private ID_output As String
        Private LastGame_output As String
        Private Name_output As String
        Private Race_output As String
        Private League_output As String
        Private Division_output As String
        Private Wins_output As Integer
        Private Losses_output As Integer
        Private Score_output As Integer
        Private BonusPool_output As Integer
        Private JoinDate_output As String
        Private LastUpdate_output As String

        Public Property URL As String
            Set(value As String)
                ' Stored first because the ID expression below reads through the URL getter and
                ' must see the new value.
                URL_output = value
                ' The ID starts eight characters after "profile" (skipping "profile/") and runs to
                ' the next "/". For "/profile/123/1/X/", "profile" is found at 2, so the ID starts
                ' at 10, the next "/" is at 13, and the length is 13-2-8 = 3, giving "123".
                ID_output = Mid(URL, InStr(1, URL, "profile", CompareMethod.Binary) + 8, InStr(InStr(1, URL, "profile", CompareMethod.Binary) + 8, URL, "/", CompareMethod.Binary) - InStr(1, URL, "profile", CompareMethod.Binary) - 8)
            End Set
            Get
                Return URL_output
            End Get
        End Property

        ''' <summary>
        ''' Read-only in effect: assigned values are discarded, and the value changes only when URL
        ''' is set.
        ''' </summary>
        Public Property ID As String
            Set(value As String)
                'Do nothing as its generated from URL
            End Set
            Get
                Return ID_output
            End Get
        End Property

        ''' <summary>
        ''' The parsers assign Mid substrings to the Integer properties. The implicit conversion
        ''' throws on empty or non-numeric text, and the calling page or player handler catches
        ''' that.
        ''' </summary>
        Public Property Wins As Integer
            Set(value As Integer)
                Wins_output = value

            End Set
            Get
                Return Wins_output
            End Get
        End Property

        Public Property Losses As Integer
            Set(value As Integer)
                Losses_output = value

            End Set
            Get
                Return Losses_output
            End Get
        End Property

        Public Property Score As Integer
            Set(value As Integer)
                Score_output = value
            End Set
            Get
                Return Score_output
            End Get
        End Property

        Public Property JoinDate As String
            Set(value As String)
                JoinDate_output = value
            End Set
            Get
                Return JoinDate_output
            End Get
        End Property

        Public Property Race As String
            Set(value As String)
                Race_output = value
            End Set
            Get
                Return Race_output
            End Get
        End Property

        Public Property League As String
            Set(value As String)
                League_output = value
            End Set
            Get
                Return League_output
            End Get
        End Property

        Public Property PlayerName As String
            Set(value As String)
                Name_output = value
            End Set
            Get
                Return Name_output
            End Get
        End Property

        Public Property BonusPool As Integer
            Set(value As Integer)
                BonusPool_output = value
            End Set
            Get
                Return BonusPool_output
            End Get
        End Property

        Public Property DivisionName As String
            Set(value As String)
                Division_output = value
            End Set
            Get
                Return Division_output
            End Get
        End Property

        Public Property LastGame As String
            Set(value As String)
                LastGame_output = value
            End Set
            Get
                Return LastGame_output
            End Get
        End Property

        ''' <summary>
        ''' The parsers assign Now here, so the stored text is the date-time as the default string
        ''' conversion formats it in the current culture.
        ''' </summary>
        Public Property LastUpdate As String
            Set(value As String)
                LastUpdate_output = value
            End Set
            Get
                Return LastUpdate_output
            End Get
        End Property

        ''' <summary>
        ''' Returns twelve comma-separated fields in fixed order: ID, name, race, league, division,
        ''' wins, losses, score, bonus pool, join date, last game and last update. Unset strings
        ''' concatenate as empty fields and unset integers print as 0. The setter discards its
        ''' value.
        ''' </summary>
        Public Property FullMetadata As String
            Set(value As String)

            End Set
            Get
                Return (ID & "," & PlayerName & "," & Race & "," & League & "," & DivisionName & "," & Wins & "," & Losses & "," & Score & "," & BonusPool & "," & JoinDate & "," & LastGame_output & "," & LastUpdate_output)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One row from an arranged-team ladder: team-level stats plus the member Player list. The
    ''' members carry only race, URL and the derived ID, because no profile pages are fetched for
    ''' teams.
    ''' </summary>
    Public Class Team
        Private Players_output As List(Of Player)
        Private League_output As String
        Private LastGame_output As String
        Private Wins_output As Integer
        Private Losses_output As Integer
        Private Score_output As Integer
        Private JoinDate_output As String
        Private LastUpdate_output As String


        ''' <summary>
        ''' Holds the list reference given by the parser. The parser drops its own reference right
        ''' after handing the list over, so each team keeps a distinct list.
        ''' </summary>
        Public Property Players As List(Of Player)
            Set(value As List(Of Player))
                Players_output = value
            End Set
            Get
                Return Players_output
            End Get
        End Property

        Public Property League As String
            Set(value As String)
                League_output = value
            End Set
            Get
                Return League_output
            End Get
        End Property

        Public Property LastGame As String
            Set(value As String)
                LastGame_output = value
            End Set
            Get
                Return LastGame_output
            End Get
        End Property

        ''' <summary>
        ''' Receives a Mid substring from the team parser; the conversion throws on non-numeric text
        ''' before anything is stored.
        ''' </summary>
        Public Property Wins As Integer
            Set(value As Integer)
                Wins_output = value
            End Set
            Get
                Return Wins_output
            End Get
        End Property

        Public Property Losses As Integer
            Set(value As Integer)
                Losses_output = value
            End Set
            Get
                Return Losses_output
            End Get
        End Property

        Public Property Score As Integer
            Set(value As Integer)
                Score_output = value
            End Set
            Get
                Return Score_output
            End Get
        End Property

        Public Property JoinDate As String
            Set(value As String)
                JoinDate_output = value
            End Set
            Get
                Return JoinDate_output
            End Get
        End Property

        Public Property LastUpdate As String
            Set(value As String)
                LastUpdate_output = value
            End Set
            Get
                Return LastUpdate_output
            End Get
        End Property

        ''' <summary>
        ''' Each member's ID and race is prepended, so members come out in reverse list order: for
        ''' members A then B the prefix is "B-id,B-race,A-id,A-race,". League, wins, losses, score,
        ''' join date, last game and last update follow. Every team the parser adds has Players set
        ''' at its joinDate row, so the loop always has a list to walk.
        ''' </summary>
        Public Property FullMetadata As String
            Set(value As String)
            End Set
            Get
                Dim TeamString As String = ""
                For Each member As Player In Players
                    TeamString = member.ID & "," & member.Race & "," & TeamString
                Next
                Return (TeamString & League & "," & Wins & "," & Losses & "," & Score & "," & JoinDate & "," & LastGame_output & "," & LastUpdate_output)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Works in two passes. First it reads ladder pages 1 to PageCount and builds one Player per
    ''' row with race, URL, ID and stats. Then it requests each player's profile page to fill in
    ''' league, name, bonus pool and division, and writes the row to that league's file. Failures on
    ''' one page or one player are logged to the ErrorLog file and the loop moves on.
    ''' </summary>
    Public Sub One_vs_One_Ranked_Ladder(ByRef Region As String, ByRef PageCount As Integer)
        Dim line As String = ""
        Dim PlayerList As New List(Of Player)

        ' Each StreamWriter creates or truncates its file at once, so this region's earlier output
        ' is replaced even if no page loads.
        Dim sOutput_Bronze As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-BronzePlayerData.txt")
        Dim sOutput_Silver As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-SilverPlayerData.txt")
        Dim sOutput_Gold As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-GoldPlayerData.txt")
        Dim sOutput_Platinum As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-PlatinumPlayerData.txt")
        Dim sOutput_Diamond As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-DiamondPlayerData.txt")
        Dim sOutput_Masters As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-MastersPlayerData.txt")
        Dim sOutput_Grandmaster As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-GrandmasterPlayerData.txt")
        Dim sOutput_Error As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-ErrorLog.txt")
        Dim sOutput_Info As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-InfoLog.txt")
        Dim sWebData As StreamReader
        Dim sWebRequest As WebRequest
        Dim sServerResult As WebResponse
        Dim LoadTimer As DateTime

        ' For region eu, page 3 is requested as LadderSite followed by "/sc2/eu/1v1/hots/3".
        Dim URL_Prefix As String = "/sc2/" & Region & "/1v1/hots/"

        ' Shared across lines: every cell after a name cell writes into whichever Player the most
        ' recent name cell created.
        Dim player As New Player
        Try
            For loop1 = 1 To PageCount
                Try
                    ' The timer measures only the time until GetResponse returns, not the download
                    ' of the body.
                    LoadTimer = Now
                    sWebRequest = WebRequest.Create(My.Settings.LadderSite & URL_Prefix & loop1)
                    ' The timeout is in milliseconds, so 600000 allows ten minutes per page
                    ' request.
                    sWebRequest.Timeout = 600000
                    ' Setting Proxy to Nothing sends the request directly instead of through the
                    ' system default proxy.
                    sWebRequest.Proxy = Nothing
                    sServerResult = sWebRequest.GetResponse
                    Console.WriteLine("Page load time: " & Now.Subtract(LoadTimer).TotalSeconds.ToString("0.00"))
                    sWebData = New StreamReader(sServerResult.GetResponseStream)

                    'loops through every line in the page
                    Do While sWebData.EndOfStream = False
                        line = sWebData.ReadLine

                        ' A name cell opens a new Player. The next line is discarded, the one
                        ' after has the race character at position 32, and the one after that has
                        ' the profile link starting at position 10.
                        If Mid(line, 1, 17) = "<td class=""name"">" Then
                            player = New Player
                            sWebData.ReadLine()
                            line = sWebData.ReadLine
                            player.Race = Mid(line, 32, 1)
                            line = sWebData.ReadLine
                            ' The link runs from position 10 to the next double quote. The fixed
                            ' suffix is appended, and assigning URL also derives the ID.
                            player.URL = Mid(line, 10, InStr(10, line, """", CompareMethod.Binary) - 10) & "ladder/leagues#current-rank"

                        ElseIf Mid(line, 1, 21) = "<td class=""updateDate" Then
                            ' The value starts at position 37 and stops before the "<" that
                            ' precedes the first "/" from there, so its length is the slash
                            ' position minus 38.
                            player.LastGame = Mid(line, 37, (InStr(37, line, "/") - 38))
                        ElseIf Mid(line, 1, 17) = "<td class=""wins"">" Then
                            ' For `<td class="wins">12</td>`, the first "/" is at 21, so Mid takes
                            ' 21-19 = 2 characters from position 18, giving "12", which then
                            ' converts to Integer.
                            player.Wins = Mid(line, 18, (InStr(1, line, "/") - 19))
                        ElseIf Mid(line, 1, 18) = "<td class=""loses"">" Then
                            player.Losses = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 18) = "<td class=""score"">" Then
                            player.Score = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 19) = "<td class=""joinDate" Then
                            ' The joinDate cell is the last cell used in a row, so the Player is
                            ' added here. A row without this cell is lost when the next name cell
                            ' replaces the Player.
                            player.JoinDate = Mid(line, 44, (InStr(1, line, "/") - 45))
                            PlayerList.Add(player)
                        ElseIf line = "<div class=""pagination pagination-centered"">" Then
                            ' The pagination block comes after the ladder table, so reading stops
                            ' here and the rest of the page is ignored.
                            Exit Do
                        End If
                    Loop
                    sWebData.Close()
                    ' The count is cumulative across all pages read so far.
                    Console.WriteLine("Page: " & loop1 & "|PlayerList size: " & PlayerList.Count)

                Catch ex As Exception
                    ' line still holds the last line read when the failure happened, which points
                    ' to the markup that failed. Players already added from this page are kept,
                    ' and the next page number is tried.
                    sOutput_Error.WriteLine("Error on page: " & loop1 & " for line: " & line & " ||| " & ex.Message)
                    If sWebData IsNot Nothing Then sWebData.Close()
                End Try
            Next

            ' Second pass: one profile request per collected player, in ladder order.
            For Each ladderPlayer As Player In PlayerList
                Try
                    LoadTimer = Now
                    ' No Timeout is set here, so profile requests use the WebRequest default
                    ' instead of the ten minutes used for pages.
                    sWebRequest = WebRequest.Create(ladderPlayer.URL)
                    sWebRequest.Proxy = Nothing
                    sServerResult = sWebRequest.GetResponse
                    ' Timing for each player goes to the InfoLog file, not to the console.
                    sOutput_Info.WriteLine("Time to get player data from Battle.net: " & Now.Subtract(LoadTimer).TotalSeconds.ToString("0.00"))
                Catch ex As Exception
                    sOutput_Error.WriteLine("Error for Player: " & ladderPlayer.URL & "|||" & ex.Message)
                    Console.WriteLine("Error for Player: " & ladderPlayer.URL)
                    ' Without a response there is nothing to read. The player keeps only its
                    ' ladder data, reaches the LastDitch file, and goes to no league file.
                    Continue For
                End Try
                Try
                    sWebData = New StreamReader(sServerResult.GetResponseStream)


                    Do While sWebData.EndOfStream = False
                        line = sWebData.ReadLine
                        ' League runs from position 12 to the first " - ", and PlayerName lies
                        ' between the first and second " - ". If the text from position 12 reads
                        ' "Gold - Name - Rest", League is "Gold" and PlayerName is "Name".
                        If Mid(line, 1, 7) = "<title>" Then
                            ladderPlayer.League = Mid(line, 12, ((InStr(12, line, " - ")) - 12))

                            ladderPlayer.PlayerName = Mid(line, InStr(1, line, " - ") + 3, InStr(InStr(1, line, " - ") + 3, line, " - ") - InStr(1, line, " - ") - 3)

                        ElseIf Trim(line).Contains("bonus-pool") Then
                            ' On kr pages the bonus value starts at position 44 instead of 46;
                            ' either way it runs to the next "<". The lowercase comparison matches
                            ' the region text that Main passes.
                            If Region = "kr" Then
                                ladderPlayer.BonusPool = Mid(line, 44, InStr(44, line, "<") - 44)
                            Else
                                ladderPlayer.BonusPool = Mid(line, 46, InStr(46, line, "<") - 46)
                            End If

                            ' Grandmaster is checked in both English and Korean because the title
                            ' text can be in either. It is given a fixed division name; every
                            ' other league reads its division from markup further down.
                            If ladderPlayer.League = "그랜드마스터" Or ladderPlayer.League = "Grandmaster" Then
                                ladderPlayer.DivisionName = "Grandmaster"
                            Else
                                ' Six lines are discarded so that the seventh line after the
                                ' bonus-pool line is read. The division name is the text between
                                ' "<span>" and "</span>".
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                line = sWebData.ReadLine
                                ladderPlayer.DivisionName = Mid(line, InStr(1, line, "<span>") + 6, InStr(1, line, "</span>") - InStr(1, line, "<span>") - 6)
                            End If
                            ' Whichever of the two marker lines comes first ends the profile scan,
                            ' so nothing after it on the page is read. League must already be set
                            ' from the title for the Grandmaster check to match.
                            ladderPlayer.LastUpdate = Now
                            Exit Do

                        ElseIf Trim(line).Contains("<div class=""data-label"">") Then
                            ' A profile that reaches a data-label line before any bonus-pool line
                            ' is stored with a bonus pool of 0. Its division sits on the fifth
                            ' following line instead of the seventh.
                            ladderPlayer.BonusPool = 0

                            If ladderPlayer.League = "그랜드마스터" Or ladderPlayer.League = "Grandmaster" Then
                                ladderPlayer.DivisionName = "Grandmaster"
                            Else
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                sWebData.ReadLine()
                                line = sWebData.ReadLine
                                ladderPlayer.DivisionName = Mid(line, InStr(1, line, "<span>") + 6, InStr(1, line, "</span>") - InStr(1, line, "<span>") - 6)
                            End If
                            ladderPlayer.LastUpdate = Now
                            Exit Do
                        End If
                    Loop

                    ' The title's league text picks the file, and the English and Korean names
                    ' share one file. Any other text, including Nothing when no title was seen,
                    ' writes no league row.
                    Select Case ladderPlayer.League
                        Case "Bronze", "브론즈"
                            sOutput_Bronze.WriteLine(ladderPlayer.FullMetadata)
                        Case "Silver", "실버"
                            sOutput_Silver.WriteLine(ladderPlayer.FullMetadata)
                        Case "Gold", "골드"
                            sOutput_Gold.WriteLine(ladderPlayer.FullMetadata)
                        Case "Platinum", "플래티넘"
                            sOutput_Platinum.WriteLine(ladderPlayer.FullMetadata)
                        Case "Diamond", "다이아몬드"
                            sOutput_Diamond.WriteLine(ladderPlayer.FullMetadata)
                        Case "Master", "마스터"
                            sOutput_Masters.WriteLine(ladderPlayer.FullMetadata)
                        Case "Grandmaster", "그랜드마스터"
                            sOutput_Grandmaster.WriteLine(ladderPlayer.FullMetadata)
                    End Select

                    sWebData.Close()
                Catch ex As Exception
                    ' The player stays partly filled, but it is still written to the LastDitch
                    ' file in Finally.
                    sOutput_Error.WriteLine("Error on page: " & ladderPlayer.URL & " for line: " & line & " ||| " & ex.Message)
                    If sWebData IsNot Nothing Then sWebData.Close()
                End Try

            Next

        Catch ex As Exception
            ' Only failures outside the per-page and per-player handlers get here, and MsgBox
            ' blocks until the dialog is dismissed.
            MsgBox("GENERAL ERROR: " & ex.Message)
        Finally
            sOutput_Bronze.Close()
            sOutput_Silver.Close()
            sOutput_Gold.Close()
            sOutput_Platinum.Close()
            sOutput_Diamond.Close()
            sOutput_Masters.Close()
            sOutput_Grandmaster.Close()
            sOutput_Error.Close()
            sOutput_Info.Close()
            ' Runs even after a general error and writes every player gathered so far, whatever
            ' its league, as FullMetadata rows.
            Dim sLastDitchData As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-LastDitch.txt")
            For Each lastPlayer As Player In PlayerList
                sLastDitchData.WriteLine(lastPlayer.FullMetadata)
            Next
            sLastDitchData.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Makes one pass over ladder pages 1 to PageCount. A grade cell starts a Team, each name cell
    ''' after it adds a member Player, the stat cells fill the team, and the joinDate cell closes
    ''' the team into teamList. Teams are then written to league files using the league decoded from
    ''' a single digit on the grade line. No profile pages are requested.
    ''' </summary>
    Sub Team_Ranked_Ladder(ByRef Region As String, ByRef PageCount As Integer, ByRef TeamType As String)
        Dim line As String = ""
        Dim sWebData As StreamReader 'Reads HTML for league pages

        'File for each Teams League
        Dim sOutput_Bronze As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-BronzePlayerData.txt")
        Dim sOutput_Silver As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-SilverPlayerData.txt")
        Dim sOutput_Gold As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-GoldPlayerData.txt")
        Dim sOutput_Platinum As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-PlatinumPlayerData.txt")
        Dim sOutput_Diamond As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-DiamondPlayerData.txt")
        Dim sOutput_Masters As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-MastersPlayerData.txt")
        Dim sOutput_Grandmaster As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-GrandmasterPlayerData.txt")
        Dim sOutput_Error As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-ErrorLog.txt")
        Dim sOutput_Info As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "Team-InfoLog.txt")

        ' For region eu and TeamType 4v4, the prefix is "/sc2/eu/4v4/hots/" and the page number
        ' follows it.
        Dim URL_Prefix As String = "/sc2/" & Region & "/" & TeamType & "/hots/"
        Dim sWebRequest As WebRequest
        Dim sServerResult As WebResponse
        Dim tempPlayer As New Player 'Used to hold Player data when it is created
        Dim tempPlayerList As New List(Of Player) 'Used to hold the list of Players(s) for a team
        Dim tempTeam As Team 'Used to hold the team before we add to TeamList 
        Dim teamList As New List(Of Team) 'Master Team container


        ' A single character read from the grade line and compared with integer cases below.
        Dim tempLeague As String

        Try
            'loops through every page in the league ladder
            For loop1 = 1 To PageCount
                Try
                    'gets the page data
                    'Creates a Stream reader so we can read the html line by line
                    sWebRequest = WebRequest.Create(My.Settings.LadderSite & URL_Prefix & loop1)
                    sWebRequest.Timeout = 600000
                    sWebRequest.Proxy = Nothing
                    sServerResult = sWebRequest.GetResponse

                    sWebData = New StreamReader(sServerResult.GetResponseStream)


                    'loops through every line in the page
                    Do While sWebData.EndOfStream = False
                        line = sWebData.ReadLine

                        'Resets Team vars if we found a beginning of a Team
                        'Looks for league name which is prefixed to the start of the team data
                        If line = "<td class=""grade hidden-phone"">" Then

                            'Resets Team because we just found the start of a new one
                            tempTeam = New Team
                            're-creates the Player List for the team
                            tempPlayerList = New List(Of Player)

                            'Reads into the team and gets the League. Line is prefixed by League=#
                            line = sWebData.ReadLine
                            ' The league digit is the one character at position 28 of the line
                            ' after the grade cell.
                            tempLeague = Mid(line, 28, 1)

                            ' The string is compared numerically. A digit from 1 to 7 picks the
                            ' league, and any other digit leaves League unset, so the team is
                            ' written to no league file. A non-numeric character throws and
                            ' abandons the rest of the page.
                            Select Case tempLeague
                                Case 1
                                    tempTeam.League = "Grandmaster"
                                Case 2
                                    tempTeam.League = "Master"
                                Case 3
                                    tempTeam.League = "Diamond"
                                Case 4
                                    tempTeam.League = "Platinum"
                                Case 5
                                    tempTeam.League = "Gold"
                                Case 6
                                    tempTeam.League = "Silver"
                                Case 7
                                    tempTeam.League = "Bronze"
                            End Select
                        ElseIf Mid(line, 1, 17) = "<td class=""name"">" Then

                            'Creates a new Player for the team in memory
                            tempPlayer = New Player

                            ' Unlike the player parsers, no line is discarded here: the race is on
                            ' the line right after the name cell, and the link is on the line
                            ' after that.
                            line = sWebData.ReadLine
                            tempPlayer.Race = Mid(line, 32, 1)
                            line = sWebData.ReadLine
                            ' Setting URL also derives the member ID that the team's output row
                            ' uses.
                            tempPlayer.URL = Mid(line, 10, InStr(10, line, """", CompareMethod.Binary) - 10) & "ladder/leagues#current-rank"

                            'Adds Player to Player List for the team
                            tempPlayerList.Add(tempPlayer)

                        ElseIf Mid(line, 1, 21) = "<td class=""updateDate" Then
                            ' Uses the same offsets as the player rows, but stores the values on
                            ' the team.
                            tempTeam.LastGame = Mid(line, 37, (InStr(37, line, "/") - 38))
                        ElseIf Mid(line, 1, 17) = "<td class=""wins"">" Then
                            tempTeam.Wins = Mid(line, 18, (InStr(1, line, "/") - 19))
                        ElseIf Mid(line, 1, 18) = "<td class=""loses"">" Then
                            tempTeam.Losses = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 18) = "<td class=""score"">" Then
                            tempTeam.Score = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 19) = "<td class=""joinDate" Then
                            ' The joinDate cell is the last cell of a team row. Here the member
                            ' list is handed to the team, the time is stamped, and the team is
                            ' added.
                            tempTeam.JoinDate = Mid(line, 44, (InStr(1, line, "/") - 45))
                            tempTeam.Players = tempPlayerList
                            tempTeam.LastUpdate = Now 'Sets time of last update to now
                            ' The parser drops its reference so the finished team's list is not
                            ' added to again. The next grade cell creates a new list before any
                            ' name cell adds to it.
                            tempPlayerList = Nothing
                            teamList.Add(tempTeam)
                        ElseIf line = "<div class=""pagination pagination-centered"">" Then
                            Exit Do
                        End If
                    Loop
                    sWebData.Close()
                Catch ex As Exception
                    ' Logged both to the console and to the error file. Teams from this page
                    ' completed before the failure are already in teamList and are kept.
                    Console.WriteLine("Error on page: " & loop1 & " for line: " & line & " ||| " & ex.Message)
                    sOutput_Error.WriteLine("Error on page: " & loop1 & " for line: " & line & " ||| " & ex.Message)
                    If sWebData IsNot Nothing Then sWebData.Close()

                End Try
                ' Cleared so that each page starts with new request and response objects.
                sWebRequest = Nothing
                sServerResult = Nothing
            Next

            'Writes all found teams to their League specific file
            For Each tempTeam In teamList

                Try
                    'Writes the team to its leagues file
                    Select Case tempTeam.League
                        Case "Bronze", "브론즈"
                            sOutput_Bronze.WriteLine(tempTeam.FullMetadata)
                        Case "Silver", "실버"
                            sOutput_Silver.WriteLine(tempTeam.FullMetadata)
                        Case "Gold", "골드"
                            sOutput_Gold.WriteLine(tempTeam.FullMetadata)
                        Case "Platinum", "플래티넘"
                            sOutput_Platinum.WriteLine(tempTeam.FullMetadata)
                        Case "Diamond", "다이아몬드"
                            sOutput_Diamond.WriteLine(tempTeam.FullMetadata)
                        Case "Master", "마스터"
                            sOutput_Masters.WriteLine(tempTeam.FullMetadata)
                        Case "Grandmaster", "그랜드마스터"
                            sOutput_Grandmaster.WriteLine(tempTeam.FullMetadata)
                    End Select

                    sWebData.Close()
                Catch ex As Exception
                    sOutput_Error.WriteLine("Error for line: " & line & " ||| " & ex.Message)
                End Try


            Next
        Catch ex As Exception
            MsgBox("GENERAL ERROR: " & ex.Message)
        Finally
            sOutput_Bronze.Close()
            sOutput_Silver.Close()
            sOutput_Gold.Close()
            sOutput_Platinum.Close()
            sOutput_Diamond.Close()
            sOutput_Masters.Close()
            sOutput_Grandmaster.Close()
            sOutput_Error.Close()
            sOutput_Info.Close()

            ' Named by region and team type, so it does not collide with the 1v1 run's LastDitch
            ' file for the same region.
            Dim sLastDitchData As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & TeamType & "-LastDitch.txt")
            For Each lastTeam As Team In teamList
                sLastDitchData.WriteLine(lastTeam.FullMetadata)
            Next
            sLastDitchData.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Makes one pass over random-team ladder pages. Each row is one player, and the row itself
    ''' carries the league, so no profile pages are requested. Each row becomes a Player with name,
    ''' league, stats and update time, and each is then written to the file for its league. The
    ''' whole list also goes to the LastDitch file in Finally.
    ''' </summary>
    Public Sub Team_Random_Ranked(ByRef Region As String, ByRef PageCount As Integer, ByRef RandomTeamType As String)
        Dim line As String = ""
        Dim PlayerList As New List(Of Player)

        ' These names put " - " between the team type and the league, which keeps them apart from
        ' the arranged-team files for the same region.
        Dim sOutput_Bronze As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - BronzePlayerData.txt")
        Dim sOutput_Silver As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - SilverPlayerData.txt")
        Dim sOutput_Gold As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - GoldPlayerData.txt")
        Dim sOutput_Platinum As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - PlatinumPlayerData.txt")
        Dim sOutput_Diamond As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - DiamondPlayerData.txt")
        Dim sOutput_Masters As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - MastersPlayerData.txt")
        Dim sOutput_Grandmaster As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - GrandmasterPlayerData.txt")
        Dim sOutput_Error As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - ErrorLog.txt")
        Dim sOutput_Info As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & " - InfoLog.txt")
        Dim sWebData As StreamReader
        Dim sWebRequest As WebRequest
        Dim sServerResult As WebResponse
        Dim LoadTimer As DateTime
        Dim URL_Prefix As String = "/sc2/" & Region & "/" & RandomTeamType & "/hots/"

        ' Shared across rows as in the 1v1 parser: the cells after a name cell fill the Player
        ' that the name cell created.
        Dim player As New Player
        Try
            For loop1 = 1 To PageCount
                Try


                    'gets the page data
                    'Creates a Stream reader so we can read the html line by line
                    LoadTimer = Now
                    sWebRequest = WebRequest.Create(My.Settings.LadderSite & URL_Prefix & loop1)
                    sWebRequest.Timeout = 600000
                    sWebRequest.Proxy = Nothing
                    sServerResult = sWebRequest.GetResponse
                    Console.WriteLine("Page load time: " & Now.Subtract(LoadTimer).TotalSeconds.ToString("0.00"))
                    sWebData = New StreamReader(sServerResult.GetResponseStream)
                    'loops through every line in the page
                    Do While sWebData.EndOfStream = False
                        line = sWebData.ReadLine

                        If Mid(line, 1, 17) = "<td class=""name"">" Then
                            player = New Player
                            sWebData.ReadLine()
                            line = sWebData.ReadLine
                            player.Race = Mid(line, 32, 1)
                            line = sWebData.ReadLine
                            player.URL = Mid(line, 10, InStr(10, line, """", CompareMethod.Binary) - 10) & "ladder/leagues#current-rank"
                            ' The name starts eight characters after the start of "_blank" and
                            ' runs to the next "<" after it.
                            player.PlayerName = Mid(line, InStr(1, line, "_blank") + 8, InStr(InStr(1, line, "_blank"), line, "<") - InStr(1, line, "_blank") - 8)
                        ElseIf Mid(line, 1, 31) = "<td class=""grade hidden-phone"">" Then
                            ' League text starts after the 31-character grade tag and stops before
                            ' the "<" that precedes the first "/". For a row ending "Gold</td>",
                            ' "/" is at 37, so the length is 37-33 = 4, giving "Gold".
                            player.League = Mid(line, 32, InStr(1, line, "/") - 33)
                        ElseIf Mid(line, 1, 21) = "<td class=""updateDate" Then
                            player.LastGame = Mid(line, 37, (InStr(37, line, "/") - 38))
                        ElseIf Mid(line, 1, 17) = "<td class=""wins"">" Then
                            player.Wins = Mid(line, 18, (InStr(1, line, "/") - 19))
                        ElseIf Mid(line, 1, 18) = "<td class=""loses"">" Then
                            player.Losses = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 18) = "<td class=""score"">" Then
                            player.Score = Mid(line, 19, (InStr(1, line, "/") - 20))
                        ElseIf Mid(line, 1, 19) = "<td class=""joinDate" Then
                            player.JoinDate = Mid(line, 44, (InStr(1, line, "/") - 45))
                            ' LastUpdate is stamped when the row completes, not when the file is
                            ' written.
                            player.LastUpdate = Now
                            PlayerList.Add(player)
                        ElseIf line = "<div class=""pagination pagination-centered"">" Then
                            Exit Do
                        End If
                    Loop
                    sWebData.Close()
                    Console.WriteLine("Page: " & loop1 & "|PlayerList size: " & PlayerList.Count)
                Catch ex As Exception
                    sOutput_Error.WriteLine("Error on page: " & loop1 & " for line: " & line & " ||| " & ex.Message)
                    If sWebData IsNot Nothing Then sWebData.Close()
                End Try
            Next

            ' Routing has its own handler, so a failure stops routing for the remaining players
            ' but still reaches Finally and the LastDitch dump.
            Try
                For Each rankedPlayer As Player In PlayerList
                    ' League text comes straight from the ladder row; text that matches none of
                    ' the cases writes no league row.
                    Select Case rankedPlayer.League
                        Case "Bronze", "브론즈"
                            sOutput_Bronze.WriteLine(rankedPlayer.FullMetadata)
                        Case "Silver", "실버"
                            sOutput_Silver.WriteLine(rankedPlayer.FullMetadata)
                        Case "Gold", "골드"
                            sOutput_Gold.WriteLine(rankedPlayer.FullMetadata)
                        Case "Platinum", "플래티넘"
                            sOutput_Platinum.WriteLine(rankedPlayer.FullMetadata)
                        Case "Diamond", "다이아몬드"
                            sOutput_Diamond.WriteLine(rankedPlayer.FullMetadata)
                        Case "Master", "마스터"
                            sOutput_Masters.WriteLine(rankedPlayer.FullMetadata)
                        Case "Grandmaster", "그랜드마스터"
                            sOutput_Grandmaster.WriteLine(rankedPlayer.FullMetadata)
                    End Select

                Next
            Catch ex As Exception
                sOutput_Error.WriteLine("Error: " & ex.Message)
            End Try

        Catch ex As Exception
            MsgBox("GENERAL ERROR: " & ex.Message)
        Finally
            sOutput_Bronze.Close()
            sOutput_Silver.Close()
            sOutput_Gold.Close()
            sOutput_Platinum.Close()
            sOutput_Diamond.Close()
            sOutput_Masters.Close()
            sOutput_Grandmaster.Close()
            sOutput_Error.Close()
            sOutput_Info.Close()
            ' Runs after routing or after a general error, and writes every collected player
            ' regardless of league.
            Dim sLastDitchData As New StreamWriter(My.Settings.OutputDir & UCase(Region) & "-" & RandomTeamType & "-LastDitch.txt")
            For Each lastPlayer As Player In PlayerList
                sLastDitchData.WriteLine(lastPlayer.FullMetadata)
            Next
            sLastDitchData.Close()
        End Try


    End Sub

End Module
