' Builds two help listings of the command set returned by GetAllCommands (a column-aligned
' plain-text version and an HTML page) and works out which station a stationId parameter refers
' to. Both listing methods group commands by Area and order the groups by the area's text. Within
' each group, commands keep the order GetAllCommands gives them, so the two outputs list the same
' areas in the same sequence. The HTML method fills fixed templates by replacing angle-bracket
' placeholders. GetActiveStation passes its parameter through GetStationId and then looks the
' result up in My.Application.ActiveStations, which both station methods only read.
Imports System.Text
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Produces one block per area: a header line, then one row per command with three columns
    ''' (usage, description, notes) separated by " | ". A fixed notes and examples footer follows
    ''' the last block.
    ''' </summary>
    Public Shared Function GetAvailableCommandsText() As String
        ' Note: I NEED TO UPDATE BOTH GetAvailableCommandsText AND GetAvailableCommandsHtml !!

        Dim allCommands As List(Of CommandDetailsStructure) = GetAllCommands()

        ' Work out the longest command and description (so we can space them out)
        Dim longestCommand As Integer = (From cmd In allCommands
                                         Select String.Format("{0}.{1}{2}", cmd.Area, cmd.Verb, cmd.Parameters).Length).OrderByDescending(Function(l) l).FirstOrDefault + 2
        ' Descriptions are padded to the longest one plus two spaces. With no commands,
        ' FirstOrDefault yields 0 for both maxima, so both widths become 2 and only the
        ' header-less footer is written.
        Dim longestDescription As Integer = (From cmd In allCommands
                                             Select cmd.Description.Length).OrderByDescending(Function(l) l).FirstOrDefault + 2

        ' Grouping with Group By never produces an empty group, so each group's First always has
        ' an Area to print.
        Dim groupedCommands = From cmd In allCommands
                              Group cmd By cmdArea = cmd.Area Into Group
                              Order By cmdArea.ToString
                              Select Group

        Dim builder As New StringBuilder()

        For Each grp In groupedCommands
            builder.AppendLine($"'{grp.First.Area}' Commands:")
            For Each cmd In grp
                ' A string comparison with "" is false for both an empty string and Nothing, so
                ' commands without parameters are written without parentheses.
                If cmd.Parameters > "" Then
                    ' The width was measured without the parentheses, so the +2 exactly fits them.
                    ' For example, Area "Players", Verb "PlayItem" and Parameters
                    ' "stationId,player,itemId" measure 39, giving a width of 41.
                    ' "Players.PlayItem(stationId,player,itemId)" is also 41 characters, so the
                    ' longest entry gets no extra spaces before the separator.
                    builder.Append($"{String.Format("{0}.{1}({2})", cmd.Area, cmd.Verb, cmd.Parameters).PadRight(longestCommand)} | ")
                Else
                    builder.Append($"{String.Format("{0}.{1}", cmd.Area, cmd.Verb).PadRight(longestCommand)} | ")
                End If

                builder.Append($"{String.Format("{0}", cmd.Description).PadRight(longestDescription)} | ")
                ' Notes form the last column, so they are not padded.
                builder.Append($"{String.Format("{0}", cmd.Notes)}")
                builder.AppendLine()
            Next

            ' A blank line separates each area block from the next.
            builder.AppendLine()
        Next


        ' ADD SOME STANDARD NOTES ONTO THE END
        builder.AppendLine()
        ' The footer text is fixed and does not depend on the command list.
        builder.AppendLine($"Notes:")
        builder.AppendLine($"---------")
        builder.AppendLine($"Unless otherwise specified, stationId is usually set to -1 (which means currently open station) unless you want to work with a specific station when using MultiStation mode.")
        builder.AppendLine()
        builder.AppendLine($"Examples:")
        builder.AppendLine($"---------")
        builder.AppendLine($"  Players.PlayItem(-1,2,3001)")
        builder.AppendLine($"    - Plays Media Item 3001 in the second player")
        builder.AppendLine()
        builder.AppendLine($"  Qae.Go(0)")
        builder.AppendLine($"    - Starts the next item in the log Playing")
        builder.AppendLine()
        builder.AppendLine($"  Hardware.WriteLine(-1,1,SET)")
        builder.AppendLine($"    - Turns on the first line on the first Device in the Hardware Manager")
        builder.AppendLine()

        Return builder.ToString()

    End Function

    ''' <summary>
    ''' Builds a complete page from templateHtml. The page has a linked summary list per area,
    ''' followed by a detail section for every command. The area blocks are filled in the same order
    ''' in both parts, and then substituted into the page last.
    ''' </summary>
    Public Shared Function GetAvailableCommandsHtml() As String

        Dim templateHtml = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">
<html xmlns=""http://www.w3.org/1999/xhtml"">

<head>
<meta content=""en-gb"" http-equiv=""Content-Language"" />
<meta content=""text/html; charset=utf-8"" http-equiv=""Content-Type"" />
<title>Myriad Playout v5 Commands</title>
    <style type=""text/css"">
        h5 {
	        margin-bottom: 0;
        }

        body {
            font-family: Tahoma;
        }

        .codeStyle {
            font-family: ""Courier New"";
        }

        ul li {
            margin-bottom: 5px;
        }

        .smallSize {
	        font-size: small;
        }
         .indentStyle {
	        margin-left: 40px;
            margin-top: 4px;
            margin-bottom: 0;
        }
         .indentCodeStyle {
            font-family: ""Courier New"";
	        margin-left: 40px;
            margin-top: 4px;
            margin-bottom: 0;
        }
    </style>
</head>

<body>

<h1>Myriad Playout v5 Commands</h1>
<p>Created by Myriad Playout v5 <span class=""smallSize"">(<VERSION>)</span></p>
<h4>Conditional Processing (""IF"" statements)</h4>
<p >#IF statements allow you to only execute a subset of commands IF a certain condition is met - for example, only if running on a specified computer.</p>
<p >The available comparison operators are </p>
<ul>
	<li><span class=""codeStyle"">=&nbsp;</span>&nbsp;(Equal)</li>
	<li><span class=""codeStyle"">&lt;&gt;</span>&nbsp;(Not Equal)</li>
	<li><span class=""codeStyle"">&lt;&nbsp;</span>&nbsp;(Less than)</li>
	<li><span class=""codeStyle"">&lt;=</span>&nbsp;(Less than or Equal)</li>
	<li><span class=""codeStyle"">&gt;&nbsp;</span>&nbsp;(Greater than)</li>
	<li><span class=""codeStyle"">&gt;=</span>&nbsp;(Greater than or Equal)</li>
</ul>
<p >For example, to check to see if there are more than 5 players and if so play Media Item 2 in player 5. If there are not more than 5 (e.g. the ELSE section) then the item will be played in player 1 instead:<br/><br/>
<span class=""codeStyle"">&nbsp;&nbsp;#IF {Players.GetCount(0)&gt;=5}<br/>
&nbsp;&nbsp;&nbsp;Players.PlayItemToExtro(-1,5,2)<br>
&nbsp; #ELSE<br>
&nbsp;&nbsp;&nbsp;Players.PlayItemToExtro(-1,1,2)<br>
&nbsp; #END<br>
</span><br>
Another example which would only allow Studio 1 to take on air control - this also demonstrates the REM statement to include human comments that the Command Processor would 
ignore.<br><br><span class=""codeStyle"">&nbsp;REM Check the ComputerName, and if it's 
NOT Studio1 then return<br>&nbsp;#IF {System.GetComputerName()!=""STUDIO1-PC""}<br>&nbsp;&nbsp;&nbsp; 
Commands.Return<br>&nbsp;#END<br>&nbsp;REM Ok, to have got this far, we MUST be on STUDIO1<br>
&nbsp;OnAir.RequestControl(-1)</span></p>

<h4>Using the result of one command as a parameter for another (""Inline Commands"")</h4>
<p >You can use the result of one command 'in-line' as a parameter for another command by including it in the Command line surrounded with squared brackets i.e. [ and ].</p>
<p >For example, To show a message box containing the name of the current computer:<br/><br/>
<span class=""codeStyle"">&nbsp;&nbsp;System.ShowMessage([System.GetComputerName()])<br/>
</span><br>
<p >This example would play a different Media Item for each hour:<br/><br/>
<span class=""codeStyle"">&nbsp;&nbsp;Players.PlayItem(-1,0,[System.GetCurrentHour])<br/>
</span><br>


<h4>REMARKS and comments</h4>
<p>Myriad will ignore any line that starts with the keyword <span class=""codeStyle"">REM</span> or <span class=""codeStyle"">REMARK</span> keywords. This is ideal for adding comments to command scripts, or to temporarily prevent a command line from being executed.</p>
<h4>Notes:</h4>
<p>Unless otherwise specified, stationId is usually set to -1 (which means currently open station) unless you want to work with a specific station when using MultiStation mode. For example <span class=""codeStyle"">Qae.Go(-1)</span></p>
<COMMAND_SUMMARY_SECTION>
<COMMANDDETAILS>
<p>&nbsp;</p>

</body>

</html>"

        ' The version placeholder sits in the page's subtitle and is filled from the running
        ' application's assembly version.
        templateHtml = templateHtml.Replace("<VERSION>", My.Application.Info.Version.ToString())

        Dim allCommands As List(Of CommandDetailsStructure) = GetAllCommands()

        Dim groupedCommands = From cmd In allCommands
                              Group cmd By cmdArea = cmd.Area Into Group
                              Order By cmdArea.ToString
                              Select Group

        Dim commandSummaryBuilder As New StringBuilder()
        Dim commandDetailsBuilder As New StringBuilder()

        For Each grp In groupedCommands

            ' Each group holds at least one command, so its first entry supplies the area name
            ' used in both the summary heading and the detail heading.
            Dim firstCommand = grp.FirstOrDefault
            Dim areaName As String = firstCommand.Area.ToString()
            Dim commandAreaSummaryTemplate As String = "<h3><em>'<AREANAME>'</em> Commands:</h3>
<ul>
<SUMMARY_COMMAND_AREA_LIST>
</ul>"
            commandAreaSummaryTemplate = commandAreaSummaryTemplate.Replace("<AREANAME>", areaName)

            ' Each area's details start with a horizontal rule and a heading. The command entries
            ' for that area are appended under it inside the inner loop.
            commandDetailsBuilder.AppendLine("<hr/>")
            commandDetailsBuilder.AppendLine(String.Format("<h3><em>'{0}'</em> Commands:</h3>", areaName))

            Dim summaryBuilder As New StringBuilder()

            For Each cmd In grp

                Dim fullCommandName As String = String.Format("{0}.{1}", cmd.Area, cmd.Verb)
                Dim commandName As String = cmd.Verb

                ' The link target "#Area.Verb" matches the <a name> written in the detail part
                ' below, so each summary entry jumps to its command's details.
                Dim templateHtmlSummaryPart As String = "<li><a href=""#<FULLCOMMANDNAME>""><FULLCOMMANDNAME></a></li>"
                templateHtmlSummaryPart = templateHtmlSummaryPart.Replace("<FULLCOMMANDNAME>", fullCommandName)
                templateHtmlSummaryPart = templateHtmlSummaryPart.Replace("<COMMANDNAME>", commandName)

                summaryBuilder.AppendLine(templateHtmlSummaryPart)

                Dim templateHtmlDetailPart As String = "<h4><a name=""<FULLCOMMANDNAME>""><FULLCOMMANDNAME></a></h4>
<p><COMMANDDESCRIPTION></p>
<div class=""indentStyle"">
            <h5>Usage:</h5>
            <p class=""indentCodeStyle""><FULLCOMMANDWITHPARAMS></p>
            <h5>Notes:</h5>
            <p class=""indentStyle""><COMMANDNOTES></p>
</div>"

                templateHtmlDetailPart = templateHtmlDetailPart.Replace("<FULLCOMMANDNAME>", fullCommandName)
                templateHtmlDetailPart = templateHtmlDetailPart.Replace("<COMMANDNAME>", commandName)

                templateHtmlDetailPart = templateHtmlDetailPart.Replace("<COMMANDDESCRIPTION>", cmd.Description)
                ' Unlike the text listing, usage always includes parentheses, so a command without
                ' parameters shows as "Area.Verb()".
                templateHtmlDetailPart = templateHtmlDetailPart.Replace("<FULLCOMMANDWITHPARAMS>", String.Format("{0}.{1}({2})", cmd.Area, cmd.Verb, cmd.Parameters))
                ' Null or empty notes are shown as "None." so the Notes heading is never left
                ' blank.
                templateHtmlDetailPart = templateHtmlDetailPart.Replace("<COMMANDNOTES>", If(String.IsNullOrEmpty(cmd.Notes), "None.", cmd.Notes))

                commandDetailsBuilder.AppendLine(templateHtmlDetailPart)

            Next

            ' The area's list items are only known after its inner loop, so they are placed into
            ' the area's summary block here, and that block is then added to the page-wide
            ' summary.
            commandAreaSummaryTemplate = commandAreaSummaryTemplate.Replace("<SUMMARY_COMMAND_AREA_LIST>", summaryBuilder.ToString)
            commandSummaryBuilder.AppendLine(commandAreaSummaryTemplate)

        Next

        ' The summary and details are inserted in place of their placeholders after every area has
        ' been processed.
        templateHtml = templateHtml.Replace("<COMMAND_SUMMARY_SECTION>", commandSummaryBuilder.ToString)
        templateHtml = templateHtml.Replace("<COMMANDDETAILS>", commandDetailsBuilder.ToString)

        Return templateHtml

    End Function


    ''' <summary>
    ''' Returns the station number from the parameter. When that is -1 or 0, it returns the first open
    ''' station instead.
    ''' </summary>
    Public Function GetStationId(parameterValue As String) As Integer
        ' <summary>
        ' Gets a station Id from the Parameter (or defaults to -1)
        ' </summary>
        ' <param name="parameterValue">Value to get the StationId from</param>
        ' <returns>StationId</returns>
        Dim stationId As Integer = -1
        ' IsNumeric can accept text that CInt cannot hold, such as "99999999999". CInt then
        ' throws, the exception is swallowed, and stationId stays -1, which takes the fallback
        ' below. Non-numeric or empty input also leaves -1.
        Try
            If parameterValue > "" AndAlso IsNumeric(parameterValue) Then stationId = CInt(Val(parameterValue))
        Catch ex As Exception

        End Try

        ' An explicit -1 or 0 (as in the help's "Qae.Go(0)") also takes this fallback. Any other
        ' number is returned without checking that such a station is open. With no stations open,
        ' the result stays as given.
        If stationId = -1 OrElse stationId = 0 Then
            If My.Application.ActiveStations.Count > 0 Then
                ' The fallback key is whichever entry ActiveStations enumerates first, taken by
                ' its Key.
                stationId = My.Application.ActiveStations.FirstOrDefault.Key
            End If
        End If

        Return stationId
    End Function

    ''' <summary>
    ''' Returns Nothing when the resolved id is not an active station. For example, "7" when station
    ''' 7 is not open gives Nothing. So does any input when no stations are open, because the id
    ''' then stays -1 or 0.
    ''' </summary>
    Public Function GetActiveStation(parameterValue As String) As ActiveStationInfo
        Dim stationId As Integer = GetStationId(parameterValue)
        Dim si As ActiveStationInfo = Nothing
        ' TryGetValue avoids an exception for an unknown key, so callers must check the result for
        ' Nothing rather than catch an error.
        If Not My.Application.ActiveStations.TryGetValue(stationId, si) Then
            Return Nothing
        Else
            Return si
        End If
    End Function

End Class
End Namespace
