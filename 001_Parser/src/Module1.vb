''' <summary>
''' Rewrites an SQL where-clause string and prints it before and after. ParseWhere chains the passes
''' in order: Fix_Spacing normalises case and spacing, Fix_Language_Codes converts quoted codes in
''' SPRAS and LANGU conditions, Fix_MANDT turns each MANDT condition into an empty pair "()", and
''' Fix_EmptyBrackets removes empty pairs along with an adjoining operator. FindString and
''' FindLogicalOperator skip text between single quotes. The three rewriting passes cut the clause
''' into segments that begin at each " OR " or " AND " found by FindLogicalOperator.
''' </summary>
Module Module1

    ''' <summary>
    ''' Parses five fixed samples, then each console line. The loop ends after an empty line is
    ''' parsed, and also at end of input, because ReadLine then returns Nothing and VB compares
    ''' Nothing equal to "".
    ''' </summary>
    Sub Main()

        Parse("SPRAS = 'xx' or Not Spras = '()'")
        Parse("(MANDT = '800' or NOT MANDT  = '801') And Crap = '()'")
        Parse("( ( ( MANDT = '800') and (Spras = 'de')  OR MANDT = '801'))")
        Parse("SPRAS IN ('EN', 'FR', 'PT' ,   'DE', 'SPRAS', 'SH') AND not ( )")
        Parse("Total Crap")

        Dim s As String = "loop"

        While s <> ""
            s = Console.ReadLine()
            Parse(s)
        End While

    End Sub

    Sub Wait()
        Console.WriteLine("(press ESC to Exit) .......................")

        Do Until Console.ReadKey(True).Key = ConsoleKey.Escape
            While Not Console.KeyAvailable
                System.Threading.Thread.Sleep(100)
            End While
        Loop
    End Sub

    Function Parse(ByVal s As String) As String

        Console.WriteLine("BEFORE:" & s)

        s = ParseWhere(s)

        Console.WriteLine("PARSED:" & s)
        Console.WriteLine("")

        Return s

    End Function

    '
    '   s is an sql where clause
    '
    Function ParseWhere(ByVal s As String) As String

        ' Fix_Spacing must run first, because the later passes search for uppercase, single-spaced
        ' tokens such as " MANDT ", " IN ", " OR " and " AND ", and they expect brackets to be set
        ' apart by spaces.
        If Len(s) > 0 Then
            s = Fix_Spacing(s)
            s = Fix_Language_Codes(s, "SPRAS")
            s = Fix_Language_Codes(s, "LANGU")
            s = Fix_MANDT(s)
            s = Fix_EmptyBrackets(s)
        End If

        Return s

    End Function

    ''' <summary>
    ''' Takes one literal including its quotes. Only a four-character literal such as 'de' is looked
    ''' up, case-insensitively. Any other length, such as 'SPRAS', comes back unchanged.
    ''' </summary>
    Function ConvertLanguageCode(ByVal s As String) As String
        '
        ' Convert language code to literal value
        '   e.g. 'DE' + 'EN' -> 'D' 'E'
        '
        Dim sLang, sCode As String

        If Len(s) <> 4 Then
            Return s
        End If

        sCode = s.ToUpper()

        If sCode = "'AR'" Then
            sLang = "'A'"
        ElseIf sCode = "'HE'" Then
            sLang = "'B'"
        ElseIf sCode = "'CS'" Then
            sLang = "'C'"
        ElseIf sCode = "'DE'" Then
            sLang = "'D'"
        ElseIf sCode = "'EN'" Then
            sLang = "'E'"
        ElseIf sCode = "'FR'" Then
            sLang = "'F'"
        ElseIf sCode = "'EL'" Then
            sLang = "'G'"
        ElseIf sCode = "'HU'" Then
            sLang = "'H'"
        ElseIf sCode = "'IT'" Then
            sLang = "'I'"
        ElseIf sCode = "'JA'" Then
            sLang = "'J'"
        ElseIf sCode = "'DA'" Then
            sLang = "'K'"
        ElseIf sCode = "'PL'" Then
            sLang = "'L'"
        ElseIf sCode = "'ZF'" Then
            sLang = "'M'"
        ElseIf sCode = "'NL'" Then
            sLang = "'N'"
        ElseIf sCode = "'NO'" Then
            sLang = "'O'"
        ElseIf sCode = "'PT'" Then
            sLang = "'P'"
        ElseIf sCode = "'SK'" Then
            sLang = "'Q'"
        ElseIf sCode = "'RU'" Then
            sLang = "'R'"
        ElseIf sCode = "'ES'" Then
            sLang = "'S'"
        ElseIf sCode = "'TR'" Then
            sLang = "'T'"
        ElseIf sCode = "'FI'" Then
            sLang = "'U'"
        ElseIf sCode = "'SV'" Then
            sLang = "'V'"
        ElseIf sCode = "'BG'" Then
            sLang = "'W'"
        ElseIf sCode = "'LT'" Then
            sLang = "'X'"
        ElseIf sCode = "'LV'" Then
            sLang = "'Y'"
        ElseIf sCode = "'Z1'" Then
            sLang = "'Z'"
        ElseIf sCode = "'SR'" Then
            sLang = "'0'"
        ElseIf sCode = "'ZH'" Then
            sLang = "'1'"
        ElseIf sCode = "'TH'" Then
            sLang = "'2'"
        ElseIf sCode = "'KO'" Then
            sLang = "'3'"
        ElseIf sCode = "'RO'" Then
            sLang = "'4'"
        ElseIf sCode = "'SL'" Then
            sLang = "'5'"
        ElseIf sCode = "'HR'" Then
            sLang = "'6'"
        ElseIf sCode = "'MS'" Then
            sLang = "'7'"
        ElseIf sCode = "'UK'" Then
            sLang = "'8'"
        ElseIf sCode = "'ET'" Then
            sLang = "'9'"
        ElseIf sCode = "'AF'" Then
            sLang = "'a'"
        ElseIf sCode = "'IS'" Then
            sLang = "'b'"
        ElseIf sCode = "'CA'" Then
            sLang = "'c'"
        ElseIf sCode = "'SH'" Then
            sLang = "'d'"
        ElseIf sCode = "'ID'" Then
            sLang = "'i'"
        ElseIf sCode = "'Z3'" Then
            sLang = "'y'"
        ElseIf sCode = "'Z2'" Then
            sLang = "'z'"
        Else
            sLang = "'E'"
        End If

        Return sLang

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first sFind starting outside quotes at or after iStart,
    ''' or 0 (Nothing as Integer) if there is none. When sFind is a single quote, the first quote at
    ''' or after iStart is returned, whether it opens or closes a literal.
    ''' </summary>
    Function FindString(ByVal iStart As Integer, ByVal s As String, ByVal sFind As String) As Integer

        Dim outsideQuotes As Boolean
        Dim i As Integer

        ' Quotes before iStart are still counted, so the state is right from iStart on.
        outsideQuotes = True

        For i = 1 To Len(s) - Len(sFind) + 1

            If Mid(s, i, 1) = "'" Then
                outsideQuotes = Not outsideQuotes

                If sFind = "'" And i >= iStart Then
                    Return i
                End If

            ElseIf outsideQuotes And i >= iStart Then
                If Mid(s, i, Len(sFind)) = sFind Then
                    Return i
                End If
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the position of the leading space of the first " OR " or " AND " outside quotes at
    ''' or after iStart, or 0. Callers treat that space as the last character of the current
    ''' segment. The last five positions are never tested.
    ''' </summary>
    Function FindLogicalOperator(ByVal iStart As Integer, ByVal s As String) As Integer

        Dim outsideQuotes As Boolean
        Dim i As Integer

        outsideQuotes = True

        For i = 1 To Len(s) - 5
            If Mid(s, i, 1) = "'" Then
                outsideQuotes = Not outsideQuotes

            ElseIf outsideQuotes And i >= iStart Then
                If Mid(s, i, 4) = " OR " Then
                    Return i
                ElseIf Mid(s, i, 5) = " AND " Then
                    Return i
                End If
            End If

        Next

        Return Nothing


    End Function

    ''' <summary>
    ''' Uppercases text outside quotes and collapses runs of spaces. It adds a space after "(" and
    ''' before ")" where one is missing, and copies quoted text unchanged. For example, "(MANDT =
    ''' '800' or NOT MANDT  = '801')" becomes "( MANDT = '800' OR NOT MANDT = '801' )".
    ''' </summary>
    Function Fix_Spacing(ByVal s As String) As String

        Dim workstr As String
        Dim i As Integer
        Dim outsideQuotes As Boolean

        ' The padding keeps the i - 1 and i + 1 lookups in range. The loop visits only the
        ' original characters, and Trim removes any leftover padding.
        s = " " & s & " "

        workstr = ""
        outsideQuotes = True

        For i = 2 To Len(s) - 1
            If Mid(s, i, 1) = "'" Then
                outsideQuotes = Not outsideQuotes

                workstr = workstr & "'"
            ElseIf outsideQuotes And Mid(s, i, 1) = "(" And
                Mid(s, i + 1, 1) <> " " Then
                workstr = workstr & "( "

            ElseIf outsideQuotes And Mid(s, i, 1) = ")" And
                Mid(s, i - 1, 1) <> " " Then
                workstr = workstr & " )"

            ElseIf outsideQuotes And Mid(s, i, 1) = " " And
                Mid(s, i + 1, 1) = " " Then
                ' ignore

            ElseIf outsideQuotes Then
                workstr = workstr & Mid(s, i, 1).ToUpper()

            Else
                workstr = workstr & Mid(s, i, 1)
            End If
        Next

        Return workstr.Trim

    End Function

    ''' <summary>
    ''' Takes each segment in turn and, if it contains sField as a whole word outside quotes, passes
    ''' every quoted literal through ConvertLanguageCode. For example, "SPRAS IN ( 'EN', 'SPRAS',
    ''' 'SH' )" becomes "SPRAS IN ( 'E', 'SPRAS', 'd' )". The padding spaces stay in the result
    ''' until Fix_EmptyBrackets trims them.
    ''' </summary>
    Function Fix_Language_Codes(ByVal s As String, ByVal sField As String) As String

        Dim workstr As String
        Dim i As Integer
        Dim Found As Boolean
        Dim ilast, pstart, iPos As Integer
        Dim ss As String

        Found = True

        s = " " & s & " "

        workstr = ""

        iPos = 1

        While Found
            ilast = FindLogicalOperator(iPos, s)
            If ilast = Nothing Then
                ilast = Len(s)
            End If
            ' ss runs up to and including the operator's leading space, so the next segment starts
            ' at the operator word itself. Once the text is used up, ss is empty and the loop
            ' stops.
            ss = Mid(s, iPos, ilast - iPos + 1)

            If Len(ss) > 0 Then
                If FindString(1, " " & ss & " ", " " & sField & " ") > 0 Then
                    pstart = Nothing

                    ' While pstart holds an opening quote, characters are held back. At the
                    ' closing quote the whole literal is appended in converted form.
                    For i = 1 To Len(ss)
                        If pstart = Nothing And Mid(ss, i, 1) = "'" Then
                            pstart = i

                        ElseIf pstart > 0 And Mid(ss, i, 1) = "'" Then

                            workstr = workstr & ConvertLanguageCode(Mid(ss, pstart, i - pstart + 1))
                            pstart = Nothing

                        ElseIf pstart = Nothing Then
                            workstr = workstr & Mid(ss, i, 1)

                        End If

                    Next

                Else
                    workstr = workstr & ss
                End If
            Else
                Found = False
            End If

            iPos = iPos + Len(ss)
        End While
        Return workstr

    End Function

    ''' <summary>
    ''' Uses the same segmenting as Fix_Language_Codes. In a segment naming MANDT outside quotes,
    ''' the text from the M through the end of its value becomes "()", so " ( MANDT = '800' " turns
    ''' into " ( () ".
    ''' </summary>
    Function Fix_MANDT(ByVal s As String) As String

        Dim workstr As String
        Dim i As Integer
        Dim Found As Boolean
        Dim ilast, pstart, pquote, pbracket, iPos As Integer
        Dim ss As String

        Found = True

        workstr = ""

        iPos = 1

        While Found
            ilast = FindLogicalOperator(iPos, s)
            If ilast = Nothing Then
                ilast = Len(s)
            End If
            ss = Mid(s, iPos, ilast - iPos + 1)

            If Len(ss) > 0 Then

                ' The search string has one extra leading space, so the returned position of the
                ' space before MANDT equals the position of the M within ss.
                pstart = FindString(1, " " & ss & " ", " MANDT ")
                If pstart > 0 Then

                    pquote = FindString(pstart, ss, "'")
                    ' For an IN list, the value ends at the first ")" after the first quote;
                    ' otherwise it ends at the quote closing the first literal. With no quote and
                    ' no IN, pbracket is 0 and the segment is copied unchanged.
                    If FindString(pstart, ss, " IN ") > 0 Then
                        pbracket = FindString(pquote + 1, ss, ")")
                    Else
                        pbracket = FindString(pquote + 1, ss, "'")
                    End If

                    For i = 1 To Len(ss)
                        If i < pstart Then
                            workstr = workstr & Mid(ss, i, 1)
                        ElseIf i > pbracket Then
                            workstr = workstr & Mid(ss, i, 1)
                        ElseIf i = pstart Then
                            workstr = workstr & "("
                        ElseIf i = pbracket Then
                            workstr = workstr & ")"
                        End If
                    Next

                Else
                    workstr = workstr & ss
                End If
            Else
                Found = False
            End If

            iPos = iPos + Len(ss)
        End While

        Return workstr

    End Function

    ''' <summary>
    ''' Finds a "(" followed outside quotes only by spaces and then ")", deletes it, and rescans
    ''' from the start, because a deletion can leave a new empty pair. For example, " ( () OR NOT ()
    ''' ) AND CRAP = '()' " ends as "CRAP = '()'", since the quoted pair is kept.
    ''' </summary>
    Function Fix_EmptyBrackets(ByVal s As String) As String

        Dim outsideQuotes, hasclose, hasoperator, Found As Boolean
        Dim prev, popen, pclose, pstart, ilast, ipos, i As Integer
        ' The six spaces bring the real text within FindLogicalOperator's range and give the " AND
        ' " look-ahead room. Trim removes them at the end.
        s = s & "      "

        Found = True
        ipos = 1

        While Found
            ilast = FindLogicalOperator(ipos, s)
            If ilast = Nothing Then
                ilast = Len(s)
            End If

            outsideQuotes = True
            hasclose = False
            hasoperator = False
            pstart = ipos

            ' hasclose means a "(" was seen with only spaces since; hasoperator marks a complete
            ' empty pair. A quote or any other character clears both flags. prev holds the
            ' previous "(" position, or ipos for the segment's first "(".
            For i = ipos To ilast
                If Mid(s, i, 1) = "'" Then
                    outsideQuotes = Not outsideQuotes
                    hasclose = False
                    hasoperator = False

                ElseIf outsideQuotes And Mid(s, i, 1) = "(" Then
                    prev = pstart
                    pstart = i
                    hasclose = True

                ElseIf outsideQuotes And hasclose And Mid(s, i, 1) = ")" Then
                    pclose = i
                    hasoperator = True

                    Exit For

                ElseIf outsideQuotes And hasclose And Mid(s, i, 1) <> " " Then
                    hasclose = False
                    hasoperator = False
                End If
            Next

            If hasoperator Then

                ' If the pair is the segment's first "(", deletion starts at ipos and takes the
                ' preceding operator word with it, so "AND NOT ( )" disappears. Otherwise deletion
                ' starts just after the enclosing "(".
                If prev = ipos Then
                    pstart = prev
                Else
                    pstart = prev + 1
                End If

                ' When nothing precedes the deleted text, a following " OR " or " AND " is dropped
                ' instead. For example, " ( ) AND CRAP" leaves "CRAP".
                If prev > ipos Or prev = 1 Then
                    If Mid(s, pclose + 1, 4) = " OR " Then
                        pclose = pclose + 4
                    ElseIf Mid(s, pclose + 1, 5) = " AND " Then
                        pclose = pclose + 5
                    End If
                End If

                s = Left(s, pstart - 1) & Right(s, Len(s) - pclose)
                ipos = 1
            Else
                ipos = ilast + 1
            End If
            If ipos >= Len(s) Then
                Found = False
            End If
        End While

        Return s.Trim

    End Function


End Module
