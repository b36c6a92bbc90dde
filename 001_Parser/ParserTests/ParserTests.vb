Imports System.IO

Public Class ParserTests

    <Fact>
    Public Sub MainRewritesTypedLinesUntilAnEmptyLine()
        Dim output As New StringWriter()
        Dim oldIn As TextReader = Console.In
        Dim oldOut As TextWriter = Console.Out
        ' Main should stop at the empty second line, so the third line is there only to show that
        ' it is never consumed.
        Console.SetIn(New StringReader("spras = 'de' and mandt = '100'" & vbLf & vbLf & "never read" & vbLf))
        Console.SetOut(output)
        ' Restoring the console in Finally stops a failing Main from leaving the redirected reader
        ' and writer in place for later tests.
        Try
            Parser.Module1.Main()
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
        Dim text As String = output.ToString()
        ' The MANDT condition is gone, and the two-letter 'de' comes out as 'D'.
        Assert.Contains("PARSED:SPRAS = 'D'" & Environment.NewLine, text)
        Assert.Contains("BEFORE:Total Crap", text)
        Assert.DoesNotContain("never read", text)
    End Sub

    ''' <summary>
    ''' In the IN case, both 'EN' and 'xx' become 'E' while 'SPRAS' stays as it is, and text inside
    ''' quotes, such as 'spras and mandt', is never rewritten.
    ''' </summary>
    <Theory>
    <InlineData("mandt = '800' and spras = 'en'", "SPRAS = 'E'")>
    <InlineData("spras = 'en' or mandt in ('800', '801') ", "SPRAS = 'E'")>
    <InlineData("SPRAS IN ('EN', 'SPRAS', 'xx')", "SPRAS IN ( 'E', 'SPRAS', 'E' )")>
    <InlineData("name = 'spras and mandt'", "NAME = 'spras and mandt'")>
    <InlineData("", "")>
    Public Sub ParseWhereDropsClientConditionsAndShortensLanguageCodes(ByVal clause As String, ByVal expected As String)
        Assert.Equal(expected, Parser.Module1.ParseWhere(clause))
    End Sub

    <Fact>
    Public Sub FindStringSkipsQuotedText()
        ' FindString counts from 1, so the unquoted " OR " starts at character 11. The quoted one
        ' at character 6 is skipped.
        Assert.Equal(11, Parser.Module1.FindString(1, "X = ' OR ' OR Y", " OR "))
        Assert.Equal(0, Parser.Module1.FindString(1, "X = ' OR '", " OR "))
    End Sub

End Class
