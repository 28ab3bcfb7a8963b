''' <summary>
''' Stand-in for the ladder site and the profile pages, not the real sites. It renders every page
''' from the rows of a data file, in the layout that src/BattleNetPlayerParser.vb reads by position.
''' A data line is: region, mode, team number (arranged teams), player id, name, race letter, league,
''' wins, losses, score, join date, last game, bonus pool (empty: none), division.
''' </summary>
Module LadderSite

    Sub Main(args As String())
        Dim prefix As String = "http://localhost:8080/"
        Dim dataFile As String = "stubs/LadderSite/ladder.csv"
        If args.Length > 0 Then prefix = args(0)
        If args.Length > 1 Then dataFile = args(1)

        Dim server As New LadderServer(prefix, dataFile)
        server.Start()
        Console.WriteLine("Serving " & dataFile & " at " & prefix & " until stopped")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

Public Class LadderServer
    ' Rows (teams on arranged-team ladders) on one ladder page.
    Private Const RowsPerPage As Integer = 3

    ' Team ladders show the league as a code, 1 Grandmaster down to 7 Bronze.
    Private Shared EnglishLeagues() As String = {"Grandmaster", "Master", "Diamond", "Platinum", "Gold", "Silver", "Bronze"}
    Private Shared KoreanLeagues() As String = {"그랜드마스터", "마스터", "다이아몬드", "플래티넘", "골드", "실버", "브론즈"}

    Private Listener As New HttpListener
    Private Rows As New List(Of String())

    Public Sub New(prefix As String, dataFile As String)
        For Each dataLine As String In File.ReadAllLines(dataFile)
            If Trim(dataLine) <> "" Then Rows.Add(Split(dataLine, ","))
        Next
        Listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    ' Answers one request at a time, as the program makes them, until the listener is closed.
    Private Sub Serve()
        Do While Listener.IsListening
            Try
                Dim context As HttpListenerContext = Listener.GetContext()
                Dim page As String = Render(context.Request.Url)
                If page Is Nothing Then
                    context.Response.StatusCode = 404
                Else
                    Dim pageBytes() As Byte = Text.Encoding.UTF8.GetBytes(page)
                    context.Response.ContentType = "text/html; charset=utf-8"
                    context.Response.ContentLength64 = pageBytes.Length
                    context.Response.OutputStream.Write(pageBytes, 0, pageBytes.Length)
                End If
                context.Response.Close()
            Catch ex As Exception
                ' The listener was closed, or the program hung up once it had read what it needs.
            End Try
        Loop
    End Sub

    ' Returns Nothing for anything that is not a ladder page or a known profile.
    Private Function Render(url As Uri) As String
        Dim parts() As String = Split(url.AbsolutePath, "/")
        Dim site As String = url.GetLeftPart(UriPartial.Authority)

        ' /sc2/REGION/MODE/hots/PAGE
        If parts.Length = 6 AndAlso parts(1) = "sc2" AndAlso parts(4) = "hots" AndAlso IsNumeric(parts(5)) Then
            Return LadderPage(site, parts(2), parts(3), CInt(parts(5)))
        End If

        ' /profile/ID/1/NAME/ladder/leagues
        If parts.Length = 7 AndAlso parts(1) = "profile" AndAlso parts(5) = "ladder" AndAlso parts(6) = "leagues" Then
            For Each row As String() In Rows
                ' A player with no league has no leagues page.
                If row(1) = "1v1" And row(3) = parts(2) And row(6) <> "" Then Return ProfilePage(row)
            Next
        End If
        Return Nothing
    End Function

    Private Function LadderPage(site As String, region As String, mode As String, pageNumber As Integer) As String
        ' Each entry is one row of the ladder: a player, or the players of one arranged team.
        Dim entries As New List(Of List(Of String()))
        For Each row As String() In Rows
            If row(0) = region And row(1) = mode Then
                Dim entry As List(Of String()) = Nothing
                If row(2) <> "" Then
                    For Each team As List(Of String()) In entries
                        If team(0)(2) = row(2) Then entry = team
                    Next
                End If
                If entry Is Nothing Then
                    entry = New List(Of String())
                    entries.Add(entry)
                End If
                entry.Add(row)
            End If
        Next

        Dim first As Integer = (pageNumber - 1) * RowsPerPage
        If pageNumber < 1 Or first >= entries.Count Then Return Nothing

        Dim page As New Text.StringBuilder
        page.AppendLine("<table class=""table"">")
        For index = first To Math.Min(first + RowsPerPage, entries.Count) - 1
            Dim entry As List(Of String()) = entries(index)
            Dim row As String() = entry(0)
            page.AppendLine("<tr>")
            If row(2) <> "" Then
                ' Arranged team: the league code, then each member with no line before the race.
                Dim code As Integer = Array.IndexOf(EnglishLeagues, row(6)) + 1
                If code = 0 Then code = Array.IndexOf(KoreanLeagues, row(6)) + 1
                page.AppendLine("<td class=""grade hidden-phone"">")
                page.AppendLine("<span class=""league league-" & code & """></span>")
                page.AppendLine("</td>")
                For Each member As String() In entry
                    page.AppendLine("<td class=""name"">")
                    AppendPlayer(page, site, member)
                Next
            Else
                page.AppendLine("<td class=""name"">")
                page.AppendLine("<div class=""player"">")
                AppendPlayer(page, site, row)
                If mode <> "1v1" Then page.AppendLine("<td class=""grade hidden-phone"">" & row(6) & "</td>")
            End If
            page.AppendLine("<td class=""updateDate hidden-phone"">" & row(11) & "</td>")
            page.AppendLine("<td class=""wins"">" & row(7) & "</td>")
            page.AppendLine("<td class=""loses"">" & row(8) & "</td>")
            page.AppendLine("<td class=""score"">" & row(9) & "</td>")
            page.AppendLine("<td class=""joinDate hidden-phone centered"">" & row(10) & "</td>")
            page.AppendLine("</tr>")
        Next
        page.AppendLine("</table>")
        page.AppendLine("<div class=""pagination pagination-centered"">")
        Return page.ToString()
    End Function

    ' The race letter at column 32, then the profile link from column 10 with the name after it.
    Private Sub AppendPlayer(page As Text.StringBuilder, site As String, row As String())
        page.AppendLine("<span class=""race-icon"" title=""" & row(5) & """></span>")
        page.AppendLine("<a href=""" & site & "/profile/" & row(3) & "/1/" & Uri.EscapeDataString(row(4)) & "/"" target=""_blank"">" & row(4) & "</a>")
        page.AppendLine("</td>")
    End Sub

    Private Function ProfilePage(row As String()) As String
        Dim page As New Text.StringBuilder
        page.AppendLine("<html>")
        page.AppendLine("<title>1v1 " & row(6) & " - " & row(4) & " - Ladder</title>")
        If row(12) <> "" Then
            ' The number starts at column 46, two columns earlier on kr pages.
            page.AppendLine("<div class=""bonus-pool"">".PadRight(If(row(0) = "kr", 43, 45)) & row(12) & "</div>")
            page.AppendLine("<hr>")
        End If
        page.AppendLine("<div class=""data-label"">")
        page.AppendLine("<h3>Current Rank</h3>")
        page.AppendLine("</div>")
        page.AppendLine("<div class=""data-value"">")
        page.AppendLine("<h2>" & row(6) & "</h2>")
        page.AppendLine("<span>" & row(13) & "</span>")
        page.AppendLine("</div>")
        page.AppendLine("</html>")
        Return page.ToString()
    End Function

End Class
