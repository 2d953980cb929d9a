Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic

Module ModGeneral

    ''' <summary>
    ''' Obsolete with True turns any use into a compile error. Without it, use only warns.
    ''' </summary>
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY As String = "XCEED-LICENSE-KEY-36"
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY37 As String = "XCEED-LICENSE-KEY-37"
    <Obsolete("Use XCEED_KEY47", True)>
    Friend Const XCEED_KEY38 As String = "XCEED-LICENSE-KEY-38"
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY40 As String = "XCEED-LICENSE-KEY-40"
    <Obsolete("Use XCEED_KEY47")>
    Friend Const XCEED_KEY43 As String = "XCEED-LICENSE-KEY-43"
    <Obsolete("Faulty, use XCEED_KEY47 or rollback to XCEED_KEY43")>
    Friend Const XCEED_KEY44 As String = "XCEED-LICENSE-KEY-44"
    <Obsolete("Use XCEED_KEY47")>
    Friend Const XCEED_KEY45 As String = "XCEED-LICENSE-KEY-45"
    <Obsolete("Use XCEED_KEY47")>
    Friend Const XCEED_KEY46 As String = "XCEED-LICENSE-KEY-46"
    Friend Const XCEED_KEY47 As String = "XCEED-LICENSE-KEY-47"
    <Obsolete("Use XCEED_KEY50", True)>
    Friend Const XCEED_KEY50 As String = "XCEED-LICENSE-KEY-50"
    Friend Const XCEED_KEY51 As String = "XCEED-LICENSE-KEY-51"

    Public Const WM_HSCROLL As Int32 = &H114
    Public Const WM_USER As Int32 = &H400
    Public Const SB_LEFT As Int32 = &H6

    Public Const PATH_LEGACY_PRINOVIK_SHARED As String = "P Squared Shared"

    Public Const PATH_LEGACY_PRINOVIK_SHARED_EMAIL As String = PATH_LEGACY_PRINOVIK_SHARED & "\Email Stub"

    Public Const PATH_LEGACY_PRINOVIK_SHARED_AUDIOCOPIER As String = PATH_LEGACY_PRINOVIK_SHARED & "\Audio Copier"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_SUPPORTCREATOR As String = PATH_LEGACY_PRINOVIK_SHARED & "\Support File\Creator"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_FACEBOOK As String = PATH_LEGACY_PRINOVIK_SHARED & "\Facebook Poster"
    Public Const FILENAME_LEGACY_PRINOVIK_FACEBOOKPOSTER_EXE As String = "PrinoVikPoster.exe"

    Public Const PATH_GALDELIO_SHARED As String = "GaldeLio Shared"
    Public Const PATH_GALDELIO_SHARED_EMAIL As String = PATH_GALDELIO_SHARED & "\Email Stub"
    Public Const PATH_GALDELIO_SHARED_AUDIOCOPIER As String = PATH_GALDELIO_SHARED & "\Audio Copier"
    Public Const PATH_GALDELIO_SHARED_SUPPORTCREATOR As String = PATH_GALDELIO_SHARED & "\Support File\Creator"
    Public Const PATH_GALDELIO_SHARED_FACEBOOK As String = PATH_GALDELIO_SHARED & "\Facebook Poster"
    Public Const FILENAME_GALDELIO_FACEBOOKPOSTER_EXE As String = "GaldeLioPoster.exe"

    Public Const APP_REG_BASE_KEY As String = "SOFTWARE\GaldeLio"                                                             'to allow multiple standalone (co-installable) applications to run from this machine
    Public Const APP_REG_SMOOTHSTREAM5_KEY As String = APP_REG_BASE_KEY & "\SmoothStream5"
    Public Const APP_REG_SMOOTHSTREAM6_KEY As String = APP_REG_BASE_KEY & "\SmoothStream6"

    Public Const APP_REG_LEGACY_BASE_KEY As String = "SOFTWARE\PrinoVik"                                                            'to allow multiple standalone (co-installable) applications to run from this machine
    Public Const APP_REG_PS_KEY As String = APP_REG_LEGACY_BASE_KEY

    Public Const APP_REG_PS_SUPPORT_KEY As String = APP_REG_PS_KEY & "\Support"
    Public Const APP_REG_PS_UTILS_KEY As String = APP_REG_PS_KEY & "\Utils"
    Public Const APP_REG_PS_DIRECTORY_KEY As String = APP_REG_PS_KEY & "\Directory"

    Public Const APP_REG_PS_LICENSE_BASEKEY As String = APP_REG_PS_KEY & "\Licenses"
    Public Const APP_REG_PS_SUPPORTBLOCK As String = "SupportBlockKey"                                                              'Set this value at non-zero IF locking out support functions (TCP, Support file and email creation)
    Public Const APP_REG_PS_SUPPORTBLOCK_VALUE As Int32 = &H242785

    ''' <summary>
    ''' Only appends "s". Both 0 and -1 give the plural, as in "0 mins".
    ''' </summary>
    <Extension()>
    Public Function Pluralise(word As String, count As Integer) As String
        Return If(count = 1, word, word & "s")
    End Function

    ''' <summary>
    ''' A count beyond the length returns the whole string. A negative count throws.
    ''' </summary>
    <Extension()>
    Public Function StringLeft(this As String, count As Integer) As String
        If this.Length <= count Then Return this

        Return this.Substring(0, count)
    End Function

    ''' <summary>
    ''' startFrom is zero-based, unlike Mid$. A start at or past the end gives "".
    ''' </summary>
    <Extension()>
    Public Function StringMiddle(this As String, startFrom As Integer) As String
        If startFrom >= this.Length Then Return ""

        Return this.Substring(startFrom)
    End Function

    <Extension()>
    Public Function StringMiddle(this As String, startFrom As Integer, length As Integer) As String
        If startFrom >= this.Length Then Return ""

        Return this.Substring(startFrom).StringLeft(length)
    End Function

    ''' <summary>
    ''' Characters outside ASCII become "?" on the round trip, so the strings differ: café fails and
    ''' cafe passes.
    ''' </summary>
    <Extension()>
    Public Function StringWillConvertToASCII(sourceString As String) As Boolean
        Dim sSource As String = Encoding.UTF8.GetString(Encoding.ASCII.GetBytes(sourceString))
        Return (String.Compare(sourceString, sSource) = 0)
    End Function

    ''' <summary>
    ''' ByRef lets a Nothing builder be replaced with a new one that the caller sees.
    ''' replaceTypographs is not applied in this overload. The String overload encodes the value
    ''' before calling here.
    ''' </summary>
    <Extension()>
    Public Function AddStringSection2(ByRef sourceStringBuilder As StringBuilder, sectionName As String, value As String, Optional separator As String = "=", Optional replaceTypographs As Boolean = False, Optional sectionSeparator As String = " ") As Boolean
        ' this routine is used to place a text formatted string into a constant length string
        'values are entered in the form "name1" = "value1","name2" = "value2" etc

        'here we are simply adding a section to the total string

        If sourceStringBuilder Is Nothing Then
            sourceStringBuilder = New StringBuilder
        End If
        With sourceStringBuilder
            ' The section separator goes only between sections, never before the first: a="1" then
            ' a="1" b="2".
            If .Length > 0 Then .Append(sectionSeparator)
            .Append(sectionName)
            .Append(separator)
            .Append("""")
            .Append(value)
            .Append("""")
        End With

        Return True
    End Function
    ''' <summary>
    ''' A null source or value counts as "".
    ''' </summary>
    Public Function AddStringSection2(sourceString As String, sectionName As String, value As String, Optional separator As String = "=", Optional replaceTypographs As Boolean = False, Optional sectionSeparator As String = " ") As String
        ' this routine is used to place a text formatted string into a constant length string
        'values are entered in the form "name1" = "value1","name2" = "value2" etc

        If sourceString Is Nothing Then sourceString = ""
        If value Is Nothing Then value = ""

        If replaceTypographs Then
            value = ReplaceTypographics2(value)
        End If

        'here we are simply adding a section to the total string
        Dim sTemp As New StringBuilder(sourceString)
        If AddStringSection2(sTemp, sectionName, value, separator, replaceTypographs, sectionSeparator) Then
            Return sTemp.ToString
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Looks up a section written by AddStringSection2 and returns its value, or "" when the name
    ''' is absent. Names match case-insensitively (CompareMethod.Text). With the default " "
    ''' separator and source a="x y" b=2, name a gives x y and name b gives 2.
    ''' </summary>
    Public Function GetStringSection2(source As String, sectionName As String,
                                      Optional valueSeparator As String = "=",
                                      Optional replaceTypographs As Boolean = False,
                                      Optional sectionSeparator As String = " ",
                                      Optional UseAutoSepHandling As Boolean = True) As String
        ' this routine is used to get the value entered into the section requested.

        Dim iFirstPos As Integer = 0, sValue As String = ""

        ' The section separator is put in front of both the source and the name. This lets the
        ' first section match and stops a name matching the tail of a longer one: " b=" is not
        ' found in " ab=1". This is skipped when the separator is empty or starts with "</".
        If UseAutoSepHandling And (sectionSeparator > "" And Left$(sectionSeparator, 2) <> "</") Then
            If Left$(source, Len(sectionSeparator)).ToLower = sectionSeparator.ToLower = True Then
                'that's ok...
            Else
                source = (sectionSeparator & source)
            End If

            If Left$(sectionName, Len(sectionSeparator)).ToLower = sectionSeparator.ToLower = True Then
                'that's ok...
            Else
                sectionName = (sectionSeparator & sectionName)
            End If

        End If

        iFirstPos = InStr(1, source, (sectionName & valueSeparator), CompareMethod.Text)
        If iFirstPos > 0 Then
            'here we have found the section at least, now find its value
            'this puts the POSITION of the next '=' sign into iFirstPos.
            sValue = ParseLine(source, iFirstPos, valueSeparator, iFirstPos, True, True)
            If iFirstPos > 0 Then
                ' iFirstPos now points at the value separator. A quote straight after it starts a
                ' quoted value, read up to the next quote with its spaces kept. Otherwise the
                ' value runs to the next section separator and is trimmed. A quote inside a value
                ' ends it early, which is why ReplaceTypographics2 encodes quotes as {22}.
                If Mid$(source, iFirstPos + 1, 1) = """" Then
                    sValue = ParseLine(source, iFirstPos + 2, """", iFirstPos, False, False) 'isValue should now include everything after <Q> upto but not inc <Q>
                Else
                    sValue = ParseLine(source, (iFirstPos + 1), sectionSeparator, iFirstPos, True, True) 'isValue should now include everything (and spaces) until the next space...
                End If
            End If
        End If

        If replaceTypographs Then
            sValue = RestoreTypographics2(sValue)
        End If

        Return sValue

    End Function

    ''' <summary>
    ''' Positions are 1-based, as with InStr and Mid$. returnFinishPosition gets the position of
    ''' endText, or 0 when endText is not found. It is left unchanged when the line is blank or only
    ''' whitespace follows startPos.
    ''' </summary>
    Public Function ParseLine(textLine As String, startPos As Integer, endText As String,
                              ByRef returnFinishPosition As Integer,
                              Optional trimResult As Boolean = True, Optional bRemoveLeadingSpaces As Boolean = True) As String
        'removes everything before startPos up TO but not including endText , positions that entry at startPos in the findPos parameter.
        'if startPos is <=0 then it will return up to the endtext anyway
        'tolerant to errors.
        'Parses forward from the startPos value from the start of the string
        'to the first occurence of the endText string. The required content is this minus
        'the intervening startPos string (if there is any). the portion preceeding startPos
        'is removed as is all REMAINING trailing spaces and rear of the endText remnant.

        Dim iSpacePos As Integer = 0, sResult As String

        If String.IsNullOrWhiteSpace(textLine) Then Return ""

        If startPos <= 0 Then startPos = 1
        ' Remove all spaces (not TABS) preceding the value we want...

        If bRemoveLeadingSpaces Then
            Dim i As Integer = startPos
            While i <= textLine.Length And iSpacePos = 0
                ' Trim on a single character also strips tabs, so leading tabs are skipped as well
                ' as spaces.
                If textLine.Substring(i - 1, 1).Trim.Length > 0 Then iSpacePos = i
                i += 1
            End While
        Else
            iSpacePos = startPos
        End If

        If iSpacePos = 0 Then Return "" 'There is nothing else in the line.

        returnFinishPosition = InStr(iSpacePos, textLine, endText)
        If returnFinishPosition > 0 Then
            ' The length is counted from the first non-blank character, so endText itself is not
            ' included.
            sResult = Mid$(textLine, iSpacePos, (returnFinishPosition - iSpacePos))
        Else
            sResult = Mid$(textLine, iSpacePos)
        End If

        If trimResult Then sResult = sResult.Trim
        Return sResult

    End Function

    Public Function ReplaceTypographics2(strSource As String) As String

        If strSource Is Nothing Then Return ""
        ' Braces are swapped to Chr(1) and Chr(4) before anything else, because every later
        ' replacement writes braces of its own and encoding "{" or "}" after that would break
        ' those codes. Input that already holds Chr(1) or Chr(4) comes out as {7D} or {7B}.
        ' Example: a,{b} becomes a{2C}{7B}b{7D}.
        Return strSource. _
            Replace("}", Chr(1)). _
            Replace("{", Chr(4)). _
            Replace(Chr(1), "{7D}"). _
            Replace(Chr(4), "{7B}"). _
            Replace(",", "{2C}"). _
            Replace(vbCr, "{0D}"). _
            Replace(vbLf, "{0A}"). _
            Replace("""", "{22}"). _
            Replace(vbTab, "{09}"). _
            Replace("|", "{7C}"). _
            Replace("&", "{26}"). _
            Replace(vbNullChar, "{00}")

    End Function

    Public Function RestoreTypographics2(strSource As String) As String
        'restores Typogaphy so that the file is not spoiled.
        If strSource Is Nothing Then Return ""
        ' Decoding runs in reverse. {7D} and {7B} pass through Chr(1) and Chr(4) and become braces
        ' only at the very end, so a restored brace cannot join nearby text into a code that would
        ' then be decoded again. Both {0} and {00} give a null char.
        Return strSource. _
            Replace("{0D}", vbCr). _
            Replace("{0A}", vbLf). _
            Replace("{22}", """"). _
            Replace("{09}", vbTab). _
            Replace("{7C}", "|"). _
            Replace("{26}", "&"). _
            Replace("{0}", vbNullChar). _
            Replace("{00}", vbNullChar). _
            Replace("{2C}", ",").Replace("{7D}", Chr(1)). _
            Replace("{7B}", Chr(4)). _
            Replace(Chr(1), "}"). _
            Replace(Chr(4), "{")

    End Function

    ''' <summary>
    ''' inString must not be Nothing. Single quotes are doubled for use inside a '...' literal, and
    ''' brackets in the input come out unchanged, but for an opening bracket in a SQL Server LIKE,
    ''' which becomes [[]. Example for a SQL Server LIKE: 50%_o'k becomes 50[%][_]o''k.
    ''' </summary>
    Public Function EscapeSqlText(inString As String, isSqlServer As Boolean, Optional IsLIKEquery As Boolean = False) As String
        inString = inString. _
            Replace("'", "''")

        inString = inString. _
            Replace("[", Chr(1)). _
            Replace("]", Chr(2))
        ' For SQL Server, % and _ are bracketed only for LIKE queries. Otherwise % is always
        ' bracketed and _ never is.
        If isSqlServer Then
            If IsLIKEquery Then
                inString = inString. _
                    Replace("%", "[%]"). _
                    Replace("_", "[_]"). _
                    Replace(Chr(1), "[[]")
            End If
        Else
            inString = inString. _
                Replace("%", "[%]")
        End If

        Return inString. _
            Replace(Chr(1), "["). _
            Replace(Chr(2), "]")

    End Function

    ''' <summary>
    ''' Returns the key code when it is allowed and 0 when it is rejected. Codes 8, 9, 13, 27 and 46
    ''' pass whatever LimitTo says.
    ''' </summary>
    Public Function LimitKeys(keyAscii As Integer, LimitTo As CheckStringTypeEnum) As Integer

        Select Case keyAscii
            Case 8, 9, 13, 27, 46 'allow these generally
                Return keyAscii
            Case Else
                If CheckString(Chr(keyAscii), LimitTo) Then
                    Return keyAscii
                End If
        End Select
        Return 0

    End Function

    ''' <summary>
    ''' Every character must pass the chosen test. An empty string, or an OP not listed, gives True.
    ''' And binds tighter than Or, so each range test groups as written.
    ''' </summary>
    Public Function CheckString(check As String, OP As CheckStringTypeEnum) As Boolean

        Dim iChar As Integer, iAsc As Integer 'indexes the input string, indexes the ASC code

        Select Case OP
            Case CheckStringTypeEnum.Numbers
                'validate for NUMBERS
                For iChar = 1 To Len(check)
                    iAsc = Asc(Mid(check, iChar, 1))
                    If iAsc < 48 Or iAsc > 57 Then Return False 'Means the string is not numeric
                Next

            ' Accepts 0-9, A-Z and a-z only.
            Case CheckStringTypeEnum.AlphaNumeric
                For iChar = 1 To Len(check)
                    iAsc = Asc(Mid(check, iChar, 1))
                    If iAsc <= 47 Or iAsc >= 58 And iAsc <= 64 Or iAsc >= 91 And iAsc <= 96 Or iAsc >= 123 Then Return False
                Next


            ' Accepts a-z as well as A-Z.
            Case CheckStringTypeEnum.UCaseAlphabet

                For iChar = 1 To Len(check)
                    iAsc = Asc(Mid(check, iChar, 1))
                    If iAsc <= 64 Or iAsc >= 91 And iAsc <= 96 Or iAsc >= 123 Then Return False
                Next

            ' Accepts digits as well as letters and space.
            Case CheckStringTypeEnum.AlphabetAndSpace

                For iChar = 1 To Len(check)
                    iAsc = Asc(Mid(check, iChar, 1))
                    If iAsc <= 47 And iAsc <> 32 Or iAsc >= 58 And iAsc <= 64 Or iAsc >= 91 And iAsc <= 96 Or iAsc >= 123 Then Return False
                Next

            Case CheckStringTypeEnum.NumbersAndSpace

                For iChar = 1 To Len(check)
                    iAsc = Asc(Mid(check, iChar, 1))
                    If (iAsc < 48 Or iAsc > 57) And iAsc <> 32 Then Return False
                Next
        End Select

        Return True

    End Function

    ''' <summary>
    ''' \p{C} removes control, format, private-use, unassigned and surrogate code units. Tabs, line
    ''' breaks and characters outside the BMP such as emoji go too.
    ''' </summary>
    <Extension()>
    Public Function SanitiseString(s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(s, "\p{C}+", String.Empty)
    End Function

    <Extension()>
    Public Function SanitiseString(s As String, alphaNumericOnly As Boolean) As String
        If alphaNumericOnly Then
            ' Keeps only ASCII letters and digits. Spaces, punctuation and accented letters are
            ' removed.
            Return System.Text.RegularExpressions.Regex.Replace(s, "[^a-zA-Z0-9]", String.Empty)
        Else
            Return System.Text.RegularExpressions.Regex.Replace(s, "\p{C}+", String.Empty)
        End If
    End Function

    ''' <summary>
    ''' Only spaces and line breaks separate words. Tabs do not, so a&lt;tab&gt;b counts as one
    ''' word.
    ''' </summary>
    <Extension()>
    Public Function GetWordCount(str As String) As Integer
        If String.IsNullOrWhiteSpace(str) Then Return 0

        str = str.Replace(vbCrLf, vbCr)
        str = str.Replace(vbCr, vbLf)
        str = str.Replace(vbLf, " ")

        Return str.Split(" "c).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Count()

    End Function

    ''' <summary>
    ''' Returns the value of the first argument of the form prefix=value, matched
    ''' case-insensitively, or "" when there is none. Example: {"/x=1", "Mode=Live"} with mode gives
    ''' Live. A Nothing element makes StartsWith throw.
    ''' </summary>
    <Extension()>
    Public Function GetArgStringSection(args As String(), argumentPrefix As String) As String
        If args Is Nothing OrElse args.Length = 0 Then Return ""

        Dim argument As String = args.FirstOrDefault(Function(s) s.StartsWith(argumentPrefix & "=", StringComparison.InvariantCultureIgnoreCase))
        If String.IsNullOrWhiteSpace(argument) Then Return ""

        Dim equalsIndex As Integer = (argumentPrefix & "=").Length
        If equalsIndex >= argument.Length Then
            Return ""
        End If

        Dim argValue As String = argument.Substring(equalsIndex)

        ' One pair of surrounding quotes is removed. A closing quote is stripped only when there
        ' was an opening one.
        If argValue.StartsWith(Chr(34)) Then
            argValue = argValue.Substring(1)
            If argValue.EndsWith(Chr(34)) Then argValue = argValue.Substring(0, (argValue.Length - 1))
        End If

        Return argValue

    End Function

    ''' <summary>
    ''' Returns 32 uppercase hex digits of the MD5 of the UTF-8 bytes.
    ''' </summary>
    Friend Function GetMD5CheckSum(text As String) As String

        Using hasher As MD5 = System.Security.Cryptography.MD5.Create
            Dim hashBytes() As Byte = hasher.ComputeHash(Encoding.UTF8.GetBytes(text))
            Return String.Concat(hashBytes.Select(Function(x) x.ToString("X2")))
        End Using

    End Function

    Friend Function GetGuidForString(text As String) As Guid
        If String.IsNullOrWhiteSpace(text) Then Return Guid.Empty

        Try
            Using hasher As MD5 = System.Security.Cryptography.MD5.Create
                ' Encoding.Default is the machine's ANSI code page, not UTF-8. For non-ASCII text
                ' this hash differs from GetMD5CheckSum and can differ between machines.
                Dim hashBytes() As Byte = hasher.ComputeHash(Encoding.Default.GetBytes(text))
                ' The 16 hash bytes fill the Guid directly. Guid stores its first three fields
                ' little-endian, so its string is not the hex checksum in order.
                Return New Guid(hashBytes)
            End Using
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    <Obsolete("QuickOpen is no longer available, code is commented out for copy into local application", True)>
    Friend Sub QuickOpen(conn As Object) 'AdoConnection or OleDbConnection, not declared as this causes loading errors when type not used by calling project
    End Sub

    ''' <summary>
    ''' Builds a SQL Server script that runs alterSql only when the column is missing, and returns
    ''' "" if any argument is blank. The names are quote-doubled for their N'...' literals. alterSql
    ''' is placed alone between BEGIN and END, so it must be a complete statement.
    ''' </summary>
    Friend Function CreateSqlTableColumnCheckAddition(tableName As String, columnName As String, alterSql As String) As String
        'eg tableName = MindateDueAction; columntName = MinDate; alterSql = ADD MinDate DateTime not null default 0
        If String.IsNullOrWhiteSpace(tableName) OrElse String.IsNullOrWhiteSpace(columnName) OrElse String.IsNullOrWhiteSpace(alterSql) Then Return ""

        If Not tableName.StartsWith("dbo.", StringComparison.InvariantCultureIgnoreCase) Then
            tableName = "dbo." & tableName
        End If

        Return String.Format("IF NOT EXISTS (" & vbCrLf _
                      & "SELECT 1 FROM sys.columns WHERE Name = N'{0}' AND Object_ID = Object_ID(N'{1}')" & vbCrLf _
                      & ")" & vbCrLf _
                      & "BEGIN" & vbCrLf _
                      & "    {2}" & vbCrLf _
                      & "END", columnName.Replace("'", "''"), tableName.Replace("'", "''"), alterSql)

    End Function

    ''' <summary>
    ''' Joins the arguments with single spaces and no quoting, so an argument that contains a space
    ''' cannot be told apart afterwards. An empty collection gives "".
    ''' </summary>
    Public Function CombineCommandLineArgs(args As ReadOnlyCollection(Of String)) As String
        Dim sb As New StringBuilder("")
        With sb
            For i = 0 To (args.Count - 1)
                .Append(args(i)).Append(" ")
            Next i
        End With

        If sb.Length = 0 Then Return ""
        Return Left(sb.ToString, sb.Length - 1)
    End Function

    ''' <summary>
    ''' The task completes when the process exits and is cancelled when the token is cancelled.
    ''' </summary>
    <Extension()>
    Public Function WaitForExitAsync(process As Process,
                                 Optional cancellationToken As CancellationToken = Nothing) As Task
        If process.HasExited Then Return Task.CompletedTask

        Dim tcs As New TaskCompletionSource(Of Object)()
        process.EnableRaisingEvents = True
        AddHandler process.Exited, Function(sender, args) tcs.TrySetResult(Nothing)
        If cancellationToken.CanBeCanceled Then
            cancellationToken.Register(Sub() tcs.TrySetCanceled())
        End If

        ' HasExited is checked again after the handler is attached, to cover an exit between the
        ' first check and the attach.
        Return If(process.HasExited, Task.CompletedTask, tcs.Task)
    End Function

    ''' <summary>
    ''' Builds a TimeSpan custom format. "%h" marks a one-character format, and "\:" and "\." escape
    ''' the separators. Example: 75 s with Mins Or Secs gives %m\:ss, shown as 1:15. 3725 s with
    ''' Secs gives %h\:mm\:ss, shown as 1:02:05.
    ''' </summary>
    <Extension()>
    Public Function TrimmedTime(currentValue As TimeSpan, Optional requiredParts As TrimTimeParts = TrimTimeParts.LMinsSecs) As String
        'NOTE different overloads of TimeSpan severely compromise this, Format may be ok IF using mismatched overloads

        'new routine to take a timespan value and return the DSP value
        Dim sFormat As String = ""
        Dim isLeadingParams As Boolean = (requiredParts And TrimTimeParts.LeadingZeroes) = TrimTimeParts.LeadingZeroes
        Dim sTime As String 'returns the lMinsSecs part only
        Dim trimmedAbs As Double = Math.Abs(currentValue.TotalSeconds)

        ' Leading zeroes also force two-digit seconds.
        Dim isTruncSecs As Boolean = isLeadingParams
        Select Case trimmedAbs
            ' At an hour or more, hours and minutes are always shown whatever requiredParts asks.
            ' "h" is the hours component (0-23), so whole days are not shown: 25 hours prints with
            ' 1 as the hour.
            Case >= 3600
                sFormat = If(isLeadingParams, "hh", "%h") & "\:mm" 'placeholder as we still need secs in all cases
                isTruncSecs = True
            Case >= 60
                If (requiredParts And TrimTimeParts.Hours) <> 0 Then
                    sFormat = If(isLeadingParams, "hh", "%h") & "\:mm"
                Else
                    sFormat = If(isLeadingParams, "mm", "%m")
                End If
                ' Once minutes are shown, seconds are always two digits.
                isTruncSecs = True
            Case Else
                'secs only
                If (requiredParts And TrimTimeParts.Hours) <> 0 Then
                    sFormat = If(isLeadingParams, "hh", "%h")
                    isLeadingParams = True
                    isTruncSecs = True
                End If

                If (requiredParts And TrimTimeParts.Mins) <> 0 Then
                    sFormat = If(sFormat > "", sFormat & "\:", "") & If(isLeadingParams, "mm", "%m")
                    isLeadingParams = True
                    isTruncSecs = True
                End If


        End Select

        If (requiredParts And TrimTimeParts.Secs) <> 0 Then sFormat &= If(isTruncSecs, "\:ss", "\:%s")

        If (requiredParts And TrimTimeParts.Hundredths) <> 0 Then sFormat &= "\.ff"
        If (requiredParts And TrimTimeParts.Milliseconds) <> 0 Then sFormat &= "\.fff"

        sTime = currentValue.ToString(sFormat, CultureInfo.CurrentUICulture)
        ' Custom TimeSpan formats leave out the sign, so "-" is added here: -75 s gives -1:15.
        Return If(currentValue.TotalSeconds < 0, "-", "") & sTime

    End Function

    <Extension()>
    Public Function RoundDownToHour(value As DateTime) As DateTime
        Return New DateTime(value.Year, value.Month, value.Day, value.Hour, 0, 0, value.Kind)
    End Function

    <Extension()>
    Public Function RoundUpToHour(value As DateTime) As DateTime
        ' Always moves on by an hour, even from an exact hour: 10:00 gives 11:00. Kind is kept.
        Return (New DateTime(value.Year, value.Month, value.Day, value.Hour, 0, 0, value.Kind)).AddHours(1)
    End Function

    <Extension()>
    Public Function RoundDownToDay(value As DateTime) As DateTime
        Return New DateTime(value.Year, value.Month, value.Day, 0, 0, 0, value.Kind)
    End Function

    <Extension()>
    Public Function RoundUpToSecond(value As DateTime) As DateTime
        ' 23:59:59.5 rounds up to 00:00:00 on the next day.
        Return value.Date + value.TimeOfDay.RoundUpToSecond
    End Function

    <Extension()>
    Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Ceiling(value.TotalSeconds))
    End Function

    <Extension()>
    Public Function RoundUpToMillisecond(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromMilliseconds(Math.Ceiling(value.TotalMilliseconds))
    End Function

    <Extension()>
    Public Function RoundDownToMinute(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromMinutes(Math.Floor(value.TotalMinutes))
    End Function

    <Extension()>
    Public Function RoundUpToMinute(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromMinutes(Math.Ceiling(value.TotalMinutes))
    End Function

    <Extension()>
    Public Function RoundDownToSecond(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Floor(value.TotalSeconds))
    End Function

    <Extension()>
    Public Function ToRange(value As TimeSpan, minValue As TimeSpan, maxValue As TimeSpan) As TimeSpan
        ' TimeSpan.FromSeconds rounds to the nearest millisecond, so sub-millisecond ticks are
        ' lost.
        Return TimeSpan.FromSeconds(Math.Min(Math.Max(value.TotalSeconds, minValue.TotalSeconds), maxValue.TotalSeconds))
    End Function

    <Extension()>
    Public Function Max(value1 As TimeSpan, value2 As TimeSpan) As TimeSpan
        If value1 > value2 Then Return value1
        Return value2
    End Function

    <Extension()>
    Public Function Min(value1 As TimeSpan, value2 As TimeSpan) As TimeSpan
        If value1 < value2 Then Return value1
        Return value2
    End Function

    ''' <summary>
    ''' Both bounds are inclusive and a negative nearness never matches. secondDate plus or minus
    ''' nearness outside the Date range throws.
    ''' </summary>
    <Extension()>
    Public Function IsDateNear(firstDate As Date, secondDate As Date, nearnessSeconds As Single) As Boolean
        Dim nearnesstime As TimeSpan = TimeSpan.FromSeconds(nearnessSeconds)

        ' if first is after second date + near
        If firstDate > (secondDate + nearnesstime) Then Return False
        If firstDate < (secondDate - nearnesstime) Then Return False
        Return True

    End Function

    <Extension()>
    Public Function IsTimeNear(firstNumber As TimeSpan, secondNumber As TimeSpan, nearnessSeconds As Double) As Boolean
        Dim nearnesstime As TimeSpan = TimeSpan.FromSeconds(nearnessSeconds)

        ' if first is after second date + near
        If firstNumber > (secondNumber + nearnesstime) Then Return False
        If firstNumber < (secondNumber - nearnesstime) Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Drops the tick remainder: 10:47:30 with 15 minutes gives 10:45:00. Ticks count from midnight
    ''' of DateTime.MinValue, so spans that divide a day line up with midnight. A zero span returns
    ''' the value unchanged, which avoids Mod by zero.
    ''' </summary>
    <Extension()>
    Function Truncate(dateTime As DateTime, timeSpan As TimeSpan) As DateTime
        If (timeSpan = System.TimeSpan.Zero) Then Return dateTime
        If (dateTime = Date.MinValue OrElse dateTime = Date.MaxValue) Then Return dateTime  ' do not modify "guard" values
        Return dateTime.AddTicks(-(dateTime.Ticks Mod timeSpan.Ticks))
    End Function

    ''' <summary>
    ''' Compares calendar date and hour only. Kind is ignored, and UTC and local values are not
    ''' converted.
    ''' </summary>
    <Extension()>
    Public Function IsSameHour(dt1 As DateTime, dt2 As DateTime) As Boolean
        If dt1.Date <> dt2.Date Then Return False

        Return dt1.Hour = dt2.Hour
    End Function

    ''' <summary>
    ''' In custom formats, "/" and ":" are replaced by the current culture's date and time
    ''' separators, so the output varies with culture.
    ''' </summary>
    <Extension()>
    Public Function ToFixedFormat(dt As DateTime, format As DateFormatEnum) As String
        Select Case format
            Case DateFormatEnum.dfDDMMYYYYHHMMSS
                Return dt.ToString("dd/MM/yyyy HH:mm:ss")
            Case DateFormatEnum.dfYYYYMMDD
                Return dt.ToString("yyyy-MM-dd")
            Case DateFormatEnum.dfYYYYMMDDHHMMSS
                Return dt.ToString("yyyy-MM-dd HH:mm:ss")
            Case DateFormatEnum.dfYYYYMMDDHHMMSSFFF
                Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff")
            Case DateFormatEnum.dfHHMMSS
                Return dt.ToString("HH:mm:ss")
            Case DateFormatEnum.dfYYYYMMDDHHMM
                Return dt.ToString("yyyy-MM-dd HH:mm")
            Case DateFormatEnum.dfHHMM
                Return dt.ToString("HH:mm")
            Case Else
                Return dt.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Example: Tuesday 13:20 gives 1 * 24 + 13 = 37.
    ''' </summary>
    <Extension()>
    Public Function GetHourInWeek(currentDate As DateTime) As Integer
        'Load the hour code to an integer between 0 - 167 (24 * 7) based on Monday midnight being 0

        Return (Weekday(currentDate, (FirstDayOfWeek.Monday)) - 1) * 24 + currentDate.Hour
    End Function

    ''' <summary>
    ''' returns the WeekNumber according to OLE automation: Sunday to Saturday and day 1 of the week is the week containing the 1st Saturday of the year
    ''' </summary>
    ''' <param name="currentDate"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function GetWeekNumber(currentDate As DateTime) As Integer

        ' An Unspecified value is marked Local first, because ToLocalTime would otherwise treat it
        ' as UTC and shift it.
        Dim tempDate As DateTime = If(currentDate.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(currentDate, DateTimeKind.Local), currentDate)
        Dim adjustedDate As DateTime = tempDate.ToLocalTime
        adjustedDate = adjustedDate.Date

        ' OA day 0 is a Saturday, so (days + 5) \ 7 rises by one on each Monday: day 8 (a Sunday)
        ' gives 0 and day 9 (a Monday) gives 1. The count runs on from the OA epoch and does not
        ' restart each year.
        Return CInt((CLng(adjustedDate.ToOADate + 5) \ 7) - 1)

    End Function

    ''' <summary>
    ''' Gets the week of the year according to the ISO8601 definition: Monday to Sunday and the week containing the 1st Thursday is the first week of the year
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function GetIso8601WeekOfYear(time As DateTime) As Integer
        'see Remarks in http://msdn.microsoft.com/en-us/library/system.globalization.calendarweekrule.aspx
        'e.g. first Monday of January 2014 is 6th. First Thursday of January 2008 is 3rd

        '1997-12-29 is a Monday which belongs to the first week of 1998

        Dim dayOfTheWeek As DayOfWeek = CultureInfo.InvariantCulture.Calendar.GetDayOfWeek(time)
        ' GetWeekOfYear with FirstFourDayWeek can put some year-end days in a different week from
        ' ISO 8601, for example a late-December Monday to Wednesday as week 53. An ISO week
        ' belongs to the year of its Thursday, so these days are moved forward into the Thursday
        ' half of the same week.
        If dayOfTheWeek >= DayOfWeek.Monday AndAlso dayOfTheWeek <= DayOfWeek.Wednesday Then
            time = time.AddDays(3)
        End If

        Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(time, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Uses the system's first-day-of-week setting.
    ''' </summary>
    <Extension()>
    Public Function StartOfWeek(dt As Date) As Date
        Return StartOfWeek(dt, FirstDayOfWeek.System)
    End Function

    ''' <summary>
    ''' Returns first Monday of the week of the supplied date.
    ''' (Unless you pass FirstDayOfWeek as a parameter and specify differently!)
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="startDayOfWeek"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function StartOfWeek(dt As Date, startDayOfWeek As FirstDayOfWeek) As Date
        ' Weekday is 1 on startDayOfWeek, so n - 1 days are subtracted. The time is dropped.
        Dim daysAfterStartOfWeek As Integer = Weekday(dt, startDayOfWeek)
        Return dt.AddDays(-1 * (daysAfterStartOfWeek - 1)).Date
    End Function

    <Extension()>
    Public Function ToQuarter(dt As Date) As Integer
        If dt.Month <= 3 Then Return 1
        If dt.Month <= 6 Then Return 2
        If dt.Month <= 9 Then Return 3
        Return 4
    End Function

    ''' <summary>
    ''' Gets a date in the format:
    '''     Today
    '''     Yesterday
    ''' If within the last week:
    '''     Wednesday
    ''' If tomorrow:
    '''     Tomorrow
    ''' If another date:
    '''     dd MMM YYYY
    ''' </summary>
    ''' <param name="dateUtc"></param>
    ''' <param name="includeToday"></param>
    ''' <returns></returns>
    Friend Function GetFriendlyLocalTimeText(dateUtc As DateTime, includeToday As Boolean) As String

        Dim dfi = CultureInfo.CurrentCulture.DateTimeFormat

        ' ToLocalTime treats an Unspecified dateUtc as UTC and leaves a Local one as it is. Days
        ' are counted between calendar dates, not 24-hour spans, so 23:59 yesterday is -1 at 00:01
        ' today. Anything after tomorrow, or 7 or more days back, shows the full date.
        Dim dateLocal As DateTime = dateUtc.ToLocalTime
        Dim dbDays As Integer = (dateLocal.Date - Now.Date).Days

        Select Case dbDays
            Case 0
                'If Today, show hh:mm:ss
                If includeToday Then
                    Return $"Today, {dateLocal.ToString(dfi.LongTimePattern)}"
                Else
                    Return $"{dateLocal.ToString(dfi.LongTimePattern)}"
                End If

            Case -1
                'If Yesterday, show hh:mm:ss
                Return $"Yesterday, {dateLocal.ToString(dfi.LongTimePattern)}"

            Case -6 To -2
                'If less than one week ago, show name of day dddd and hh:mm:ss
                Return $"{dateLocal.ToString("dddd")}, {dateLocal.ToString(dfi.LongTimePattern)}"

            Case 1
                'If Tomorrow, show hh:mm:ss
                Return $"Tomorrow, {dateLocal.ToString(dfi.LongTimePattern)}"

            Case Else
                'show dd MMM YYYY hh:mm:ss
                Return $"{dateLocal.ToString(dfi.ShortDatePattern)} {dateLocal.ToString(dfi.LongTimePattern)}"

        End Select
    End Function

    ''' <summary>
    ''' Returns the duration as a string in the format: "x day(s), x hour(s), x min(s)"
    ''' E.g.: 1 day, 0 hours, 7 mins or 3 days, 2 hours
    ''' </summary>
    ''' <param name="totalDuration"></param>
    ''' <returns></returns>
    Public Function GetNiceDurationString(totalDuration As TimeSpan) As String
        ' The thresholds are strictly above one day and one hour. Zero hours or minutes are left
        ' out and seconds are dropped, not rounded: 1 day 0 h 7 min 40 s gives "1 day, 7 mins".
        If totalDuration.TotalDays > 1 Then
            Dim durationString As String = String.Format("{0} {1}",
                                                         totalDuration.Days,
                                                         Pluralise("day", totalDuration.Days))
            If totalDuration.Hours > 0 Then durationString &= String.Format(", {0:0} {1}",
                                                            totalDuration.Hours,
                                                            Pluralise("hour", totalDuration.Hours))
            If totalDuration.Minutes > 0 Then durationString &= String.Format(", {0:0} {1}",
                                                            totalDuration.Minutes,
                                                            Pluralise("min", totalDuration.Minutes))

            Return durationString
        End If
        If totalDuration.TotalHours > 1 Then
            Dim durationString As String = String.Format("{0} {1}",
                                                         totalDuration.Hours,
                                                         Pluralise("hour", totalDuration.Hours))
            If totalDuration.Minutes > 0 Then durationString &= String.Format(", {0:0} {1}",
                                                            totalDuration.Minutes,
                                                            Pluralise("min", totalDuration.Minutes))

            Return durationString
        End If

        Return String.Format("{0:0} {1}",
                             totalDuration.Minutes,
                             Pluralise("min", totalDuration.Minutes))
    End Function

    ''' <summary>
    ''' Both bounds are inclusive. If minValue is greater than maxValue the result is always False.
    ''' </summary>
    <Extension()>
    Public Function IsInRange(currentValue As Int32,
                              minValue As Int32,
                              maxValue As Int32) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As Int16,
                              minValue As Int16,
                              maxValue As Int16) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As Int64,
                              minValue As Int64,
                              maxValue As Int64) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As Single,
                              minValue As Single,
                              maxValue As Single) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As Double,
                              minValue As Double,
                              maxValue As Double) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As Timespan,
                              minValue As Timespan,
                              maxValue As Timespan) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsInRange(currentValue As DateTime,
                              minValue As DateTime,
                              maxValue As DateTime) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsNumberNear(firstNumber As Integer, secondNumber As Integer, nearness As Integer) As Boolean
        ' if first is after second date + near
        If firstNumber > (secondNumber + nearness) Then Return False
        If firstNumber < (secondNumber - nearness) Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsNumberNear(firstNumber As Double, secondNumber As Double, nearness As Double) As Boolean
        ' if first is after second date + near
        If firstNumber > (secondNumber + nearness) Then Return False
        If firstNumber < (secondNumber - nearness) Then Return False
        Return True
    End Function

    <Extension()>
    Public Function IsNumberNear(firstNumber As Single, secondNumber As Single, nearness As Single) As Boolean
        If firstNumber > (secondNumber + nearness) Then Return False
        If firstNumber < (secondNumber - nearness) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' If minValue is greater than maxValue the result is maxValue: ToRange(5, 10, 3) gives 3.
    ''' </summary>
    <Extension()>
    Public Function ToRange(currentValue As Double,
                            minValue As Double,
                            maxValue As Double) As Double
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function Min(currentValue As Double,
                        minValue As Double) As Double
        Return Math.Min(currentValue, minValue)
    End Function

    <Extension()>
    Public Function Max(currentValue As Double,
                        maxValue As Double) As Double
        Return Math.Max(currentValue, maxValue)
    End Function

    <Extension()>
    Public Function Min(currentValue As Int64,
                        minValue As Int64) As Int64
        Return Math.Min(currentValue, minValue)
    End Function

    <Extension()>
    Public Function Max(currentValue As Int64,
                        maxValue As Int64) As Int64
        Return Math.Max(currentValue, maxValue)
    End Function


    <Extension()>
    Public Function ToRange(currentValue As Int32,
                            minValue As Int32,
                            maxValue As Int32) As Int32
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function ToRange(currentValue As UInt16,
                            minValue As UInt16,
                            maxValue As UInt16) As UInt16
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function Min(currentValue As Int32,
                        minValue As Int32) As Int32
        Return Math.Min(currentValue, minValue)
    End Function

    <Extension()>
    Public Function Max(currentValue As Int32,
                        maxValue As Int32) As Int32
        Return Math.Max(currentValue, maxValue)
    End Function

    <Extension()>
    Public Function Min(currentValue As Int16,
                        minValue As Int16) As Int16
        Return Math.Min(currentValue, minValue)
    End Function

    <Extension()>
    Public Function Max(currentValue As Int16,
                        maxValue As Int16) As Int16
        Return Math.Max(currentValue, maxValue)
    End Function

    <Extension()>
    Public Function ToRange(currentValue As Decimal,
                            minValue As Decimal,
                            maxValue As Decimal) As Decimal
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function ToRange(currentValue As Int16,
                            minValue As Int16,
                            maxValue As Int16) As Int16
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function ToRange(currentValue As Single,
                            minValue As Single,
                            maxValue As Single) As Single
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function ToRange(currentValue As Int64,
                            minValue As Int64,
                            maxValue As Int64) As Int64
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function

    <Extension()>
    Public Function GetFiftyFifty(random As Random) As Boolean
        Return (random.Next(0, 2) = 1)
    End Function

    ''' <summary>
    ''' Next(0, 3) returns 0, 1 or 2. Only 1 counts, so it is True about one call in three.
    ''' </summary>
    <Extension()>
    Public Function GetOneInThree(random As Random) As Boolean
        Return (random.Next(0, 3) = 1)
    End Function


    ''' <summary>
    ''' Creates a list of sub-lists, where each sub-list has at most new
    ''' <see cref="itemsPerChunk"/> items
    ''' </summary>
    ''' <typeparam name="T">The type of the elements stored in the <see cref="items"/></typeparam>
    ''' <param name="items">The items to split into chunks</param>
    ''' <param name="itemsPerChunk"></param>
    ''' <returns>List of lists of items, split into chunks</returns>
    <Extension()>
    Public Function ChunkList(Of T)(items As List(Of T), itemsPerChunk As UInteger) As List(Of List(Of T))
        ' GroupBy keeps first-seen order, so chunks and their items keep the input order: 5 items
        ' in chunks of 2 give 2, 2 and 1. An itemsPerChunk of 0 divides by zero.
        Return items.Select(Function(item, index) New With {
            .Item = item,
            .Index = index
        }).GroupBy(Function(x) x.Index \ itemsPerChunk).Select(Function(g)
                                                                   Return (From _g In g
                                                                           Select _g.Item).ToList()
                                                               End Function).ToList()
    End Function

    ''' <summary>
    ''' Splits list of integers into their contiguous ranges. Copes with duplicates by placing them in the correct ranges below or after.
    ''' </summary>
    ''' <typeparam name="T">The type of the elements stored in the <see cref="items"/></typeparam>
    ''' <param name="items">The items to split into contiguous ranges</param>
    ''' <returns>List of lists of items, split into ranges</returns>
    <Extension()>
    Public Function ToContiguousRanges(items As List(Of Int32)) As List(Of List(Of Int32))
        ' Returns Nothing, not an empty list, for null or empty input. With two or more items the
        ' caller's list is sorted in place.
        If (items Is Nothing) OrElse (Not items.Any) Then Return Nothing
        If (items.Count = 1) Then Return New List(Of List(Of Int32)) From {New List(Of Int32) From {items.First}}

        items.Sort()

        Dim result As New List(Of List(Of Int32))
        Dim selectedList As List(Of Int32)

        'now just group items in the same contiguous range together, this deals with duplicates too
        For i As Int32 = 0 To (items.Count - 1)

            Dim currentNumber = items(i)
            ' A range takes the number when it lies from Min - 1 to Max + 1. Because the input is
            ' sorted, a number is either appended or placed before an equal one. Example: {5, 1,
            ' 2, 2, 7, 6} gives [1, 2, 2] and [5, 6, 7].
            selectedList = result.FirstOrDefault(Function(r) (currentNumber >= (r.Min - 1)) AndAlso Not (currentNumber > (r.Max + 1)))
            If selectedList Is Nothing Then
                selectedList = New List(Of Int32)
                result.Add(selectedList)
                selectedList.Add(currentNumber)
            Else
                If currentNumber <= selectedList.First Then
                    selectedList.Insert(0, currentNumber)
                Else
                    Dim indexOf = selectedList.IndexOf(currentNumber)
                    If indexOf > -1 Then
                        selectedList.Insert(indexOf, currentNumber)
                    Else
                        selectedList.Add(currentNumber)
                    End If
                End If
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' General extension method that shuffles an IList in place. Implementation of Knuth shuffle algorithm.
    ''' </summary>
    ''' <typeparam name="T">Generic type</typeparam>
    ''' <param name="list">Generic list to shuffle</param>
    ''' <returns>Generic list (original, not copy)</returns>
    ''' <remarks>IList is implemented by all arrays (System.Array defines indexer) and generic lists, 
    ''' so you can use this extension method for both arrays and lists.</remarks>
    <Extension()>
    Public Function RandomizeList(Of T)(list As IList(Of T)) As IList(Of T)
        ' A Fisher-Yates shuffle in place. j may equal n, so an item can stay where it is. Each
        ' call seeds a new Random from the clock, so calls made very close together can give the
        ' same order. An empty list is returned untouched.
        Dim r As New Random
        Dim tmp As T
        Dim j As Integer
        Dim lessOne As Integer = list.Count - 1

        For n As Integer = 0 To lessOne
            j = r.Next(n, lessOne + 1)  ' Original item Is In most cases swapped With another one.
            tmp = list(j)
            list(j) = list(n)
            list(n) = tmp
        Next

        Return list
    End Function

    ''' <summary>
    ''' The sequence is enumerated twice (Sum and the loop), so it must yield the same items both
    ''' times. Example: with weights 1 and 3 (total 4), a draw of 2.4 passes 1 and then reaches 4,
    ''' so the second item is picked. All-zero weights pick the first item, and an empty sequence
    ''' gives Nothing.
    ''' </summary>
    <Extension()>
    Public Function RandomElementByWeight(Of TItem)(sequence As IEnumerable(Of TItem), weightSelector As Func(Of TItem, Single)) As TItem
        'from MyriadPlayoutCore

        Dim totalWeight As Single = sequence.Sum(weightSelector)
        ' The weight we are after...
        Dim itemWeightIndex As Single = CSng(New Random().NextDouble()) * totalWeight
        Dim currentWeightIndex As Single = CSng(0)

        For Each item In sequence.[Select](Function(weightedItem) New With {.Value = weightedItem, .Weight = weightSelector(weightedItem)})
            currentWeightIndex += item.Weight
            ' If we've hit or passed the weight we are after for this item then it's the one we want....
            If currentWeightIndex >= itemWeightIndex Then
                Return item.Value
            End If
        Next

        Return Nothing
    End Function

    'probably use hashsets for a very large number of comparisons
    <Extension()>
    Public Function Contains(source As List(Of String), toCheck As String, comp As StringComparison) As Boolean
        ' A Nothing or empty toCheck always gives False, even when the list holds "".
        Return source IsNot Nothing _
                   AndAlso Not String.IsNullOrEmpty(toCheck) _
                   AndAlso source.Any(Function(x) String.Compare(x, toCheck, comp) = 0)
    End Function

    '''<summary> 
    ''' This function breaks the list of strings in batches of designated size. 
    ''' This would be extremely useful for bulk inserts or any operations that cannot have large input. 
    ''' It appears the bulk insert limit in SQL-Server 2008 is 1000. For Firebird it is higher (15000 yet to be confirmed). 
    ''' Syntax: List<List<string>> stringBatches = StringList.ToBatches(<SETBATCHSIZE>); 
    ''' </summary>   
    <Extension()>
    Function ToBatches(Of T)(ByVal items As IEnumerable(Of T), ByVal batchSize As Integer) As List(Of List(Of T))
        ' items is enumerated up to twice (Count, then ToList). A batchSize not below the count
        ' gives one batch, which is empty for empty input. Example: 2500 items at 1000 give 1000,
        ' 1000 and 500.
        If batchSize <= 0 Then Throw New ArgumentException(String.Format("{0} must be greater than zero.", "batchSize"))
        Dim BatchList As New List(Of List(Of T))()
        If batchSize >= items.Count Then
            BatchList.Add(items.ToList())
        Else
            Dim ItemList As List(Of T) = items.ToList()
            Dim NoFullBatch As Double = Math.Ceiling(ItemList.Count / CDbl(batchSize))
            For inner As Double = 1 To NoFullBatch
                BatchList.Add(ItemList.Take(batchSize).ToList())
                ItemList = ItemList.Skip(batchSize).ToList()
            Next
        End If
        Return BatchList
    End Function


    ''' <summary>
    ''' Extension method which when called with a list, will provide a boolean result on whether the list is populated? TRUE if populated, FALSE if not
    ''' </summary>
    ''' <typeparam name="T">Declares Generic Data Type</typeparam>
    ''' <param name="enumerable">Custom List</param>
    ''' <returns> Boolean</returns>
    ''' <remarks>Works well for List(Of T) as well</remarks>
    <Extension()>
    Public Function HasItems(Of T)(enumerable As IEnumerable(Of T)) As Boolean
        Return (enumerable IsNot Nothing AndAlso enumerable.Any())
    End Function

    ''' <summary>
    ''' Nothing on either side gives False. Addresses are compared only when both are set, and the
    ''' ports must always match.
    ''' </summary>
    <Extension()>
    Public Function CompareTo(ByRef ip1 As IPEndPoint, ByRef ip2 As IPEndPoint) As Boolean
        If ip1 Is Nothing Or ip2 Is Nothing Then Return False

        ' not very accurate at the moment as matching-port, not-IP can be considered equal!
        ' so for now, we'll require BOTH matching IP address AND port
        If Not ip1.Address Is Nothing Then
            If Not ip2.Address Is Nothing Then
                If Not ip1.Address.Equals(ip2.Address) Then Return False
            End If
        End If

        If ip1.Port <> ip2.Port Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Sets the host bits to 1 with address Or (mask Xor 255) per byte: byte 10 with mask byte 240
    ''' gives 10 Or 15 = 15. IPv4 and IPv6 byte lengths differ, so mixing them throws.
    ''' </summary>
    <Extension()>
    Public Function GetBroadcastAddress(address As IPAddress, subnetMask As IPAddress) As IPAddress
        Dim ipAdressBytes As Byte() = address.GetAddressBytes()
        Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address And subnet mask do Not match.")
        End If
        Dim broadcastAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To broadcastAddress.Length - 1
            broadcastAddress(i) = CType((ipAdressBytes(i) Or (subnetMaskBytes(i) Xor 255)),
               Byte)
        Next

        Return New IPAddress(broadcastAddress)
    End Function

    ''' ''' <summary>
    ''' ''' Gets the network address of the ip address and subnet mask combination.
    ''' ''' </summary>
    ''' ''' <param name="address">The address to get the network address for</param>
    ''' ''' <param name="subnetMask">The subnet mask to combine with the address</param>
    ''' ''' <returns>The network address for the given address with the subnet mask</returns>
    <Extension()>
    Public Function GetNetworkAddress(address As IPAddress, subnetMask As IPAddress) As IPAddress
        ' Clears the host bits per byte: byte 10 And 240 gives 0.
        Dim ipAdressBytes As Byte() = address.GetAddressBytes()
        Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address And subnet mask do Not match.")
        End If
        Dim networkAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To networkAddress.Length - 1
            networkAddress(i) = ipAdressBytes(i) And subnetMaskBytes(i)
        Next

        Return New IPAddress(networkAddress)
    End Function

    ''' <summary>
    ''' Both addresses are masked with the same mask, and equal results mean the same subnet.
    ''' </summary>
    <Extension()>
    Public Function IsInSameSubnet(address2 As IPAddress, address As IPAddress, subnetMask As IPAddress) As Boolean
        Dim network1 As IPAddress = address.GetNetworkAddress(subnetMask)
        Dim network2 As IPAddress = address2.GetNetworkAddress(subnetMask)

        Return network1.Equals(network2)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Integer) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Long) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Single) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Int16) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Double) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToInvariantString(value As Decimal) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Gives the numeric value, not the name. Convert.ToInt32 throws OverflowException for
    ''' underlying values outside Int32.
    ''' </summary>
    <Extension()>
    Public Function ToInvariantString(enumValue As [Enum]) As String 'should write protected routines too to force quickly if used elsewhere
        Return Convert.ToInt32(enumValue).ToString(CultureInfo.InvariantCulture)
    End Function

    <Extension()>
    Public Function ToLongDateTimeString(dt As DateTime) As String
        Return String.Format("{0} {1}", dt.ToLongDateString, dt.ToLongTimeString)
    End Function

    <Extension()>
    Public Function ToShortDateTimeString(dt As DateTime) As String
        Return String.Format("{0} {1}", dt.ToShortDateString, dt.ToShortTimeString)
    End Function

    ''' <summary>
    ''' Counts Monday to Friday from startDate to endDate inclusive, in whole-day steps from
    ''' startDate's time. Holidays are not excluded. An end before the start gives 0.
    ''' </summary>
    <Extension()>
    Public Function GetWorkingDays(startDate As DateTime, endDate As DateTime) As Integer
        Dim count As Integer = 0

        Dim currentDate As DateTime = startDate
        ' The comparison includes the time, so a start at 10:00 and an end at 09:00 on the same
        ' day gives 0.
        While (currentDate <= endDate)
            If ((currentDate.DayOfWeek = DayOfWeek.Saturday) Or (currentDate.DayOfWeek = DayOfWeek.Sunday)) Then
            Else
                count += 1
            End If

            currentDate = currentDate.AddDays(1)
        End While

        Return count
    End Function

    ''' <summary>
    ''' Returns Nothing (DateTime.MinValue) for "". Parts that are not recognised leave the result
    ''' unchanged, and the result starts from Now. Example: nowday-1T08:30Z gives yesterday at 08:30
    ''' UTC, converted to local time.
    ''' </summary>
    <Extension()>
    Public Function ParseDate(strDate As String) As DateTime
        'avoid accidental overwrite of date params
        If strDate = "" Then Return Nothing
        Dim dResult As DateTime = Date.Now
        Dim bIsUTC As Boolean
        ' The split runs before lower-casing, so only a capital T separates the parts.
        Dim sDate() As String = Split(strDate, "T")
        For i As Integer = LBound(sDate) To UBound(sDate)
            sDate(i) = LCase$(Trim$(sDate(i)))
            ' Only a trailing z on the second part marks UTC.
            If i = 1 And Right$(sDate(i), 1) = "z" Then
                'this indicates utc
                bIsUTC = True
                sDate(i) = Left$(sDate(i), Len(sDate(i)) - 1)
            End If
            If Left$(sDate(i), 6) = "nowday" Then
                ' Val reads the leading number and stops at the first other character, so no
                ' number means 0. The time of day comes from Now.
                dResult = Now.AddDays(Val(Mid$(sDate(i), 7)))
            ElseIf Left$(sDate(i), 7) = "nowhour" Then
                ' Minutes and seconds are zeroed, and hours past 23 roll into the next day.
                Dim iHours As Integer = Now.Hour + CInt(Val(Mid$(sDate(i), 8)))
                dResult = dResult.Date.AddHours(iHours)
            ElseIf sDate(i) Like "####-##-##" Then
                ' Keeps the time set so far, which is Now's unless an earlier part set it. A month
                ' or day out of range throws.
                Dim newDate As New DateTime(CInt(Mid(sDate(i), 1, 4)), CInt(Mid(sDate(i), 6, 2)), CInt(Mid(sDate(i), 9, 2)))
                dResult = newDate.Add(dResult.TimeOfDay)
            ElseIf sDate(i) Like "##:##:##" Or sDate(i) Like "##:##" Then
                If sDate(i) Like "##:##" Then sDate(i) &= ":00"
                Dim newTime As New TimeSpan(CInt(Mid(sDate(i), 1, 2)), CInt(Mid(sDate(i), 4, 2)), CInt(Mid(sDate(i), 7, 2)))
                dResult = dResult.Date.Add(newTime)
            ElseIf i > 0 AndAlso (sDate(i) Like "##-##-##" Or sDate(i) Like "##-##") Then
                If sDate(i) Like "##-##" Then sDate(i) &= ":00"
                Dim newTime As New TimeSpan(CInt(Mid(sDate(i), 1, 2)), CInt(Mid(sDate(i), 4, 2)), CInt(Mid(sDate(i), 7, 2)))
                dResult = dResult.Date.Add(newTime)
            End If
        Next

        If bIsUTC Then
            dResult = DateTime.SpecifyKind(dResult, DateTimeKind.Utc).ToLocalTime
        End If
        Return dResult

    End Function

    ''' <summary>
    ''' Gets the company of the currently running assembly.
    ''' </summary>
    ''' <returns>The company name of the currently running assembly.</returns>
    Public Function AssemblyCompany() As String
        ' GetExecutingAssembly is the assembly that holds this module. The result is Nothing when
        ' the attribute is absent.
        Return (Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyCompanyAttribute)?.Company)
    End Function

    ''' <summary>
    ''' Gets the copyright of the currently running assembly.
    ''' </summary>
    ''' <returns>The copyright text of the currently running assembly.</returns>
    Public Function AssemblyCopyright() As String
        Return (Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyCopyrightAttribute)?.Copyright)
    End Function

    ''' <summary>
    ''' Gets the description of the currently running assembly.
    ''' </summary>
    ''' <returns>The description of the currently running assembly.</returns>
    Public Function AssemblyDescription() As String
        Return (Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyDescriptionAttribute)?.Description)
    End Function

    ''' <summary>
    ''' Gets the version of the currently running assembly.
    ''' </summary>
    ''' <returns>A <see cref="Version"/> object representing the version 
    ''' of the currently running assembly.</returns>
    Public Function AssemblyVersion() As Version
        Return (Assembly.GetExecutingAssembly().GetName()?.Version)
    End Function


    ''' <summary>
    ''' The 8-digit hex literals exceed Int32.MaxValue, so VB stores them as negative Integers, the
    ''' same form as Exception.HResult.
    ''' </summary>
    Public Class NativeConstants

        Public Const TVM_SETEXTENDEDSTYLE As Integer = &H1100 + 44
        Public Const TVM_GETEXTENDEDSTYLE As Integer = &H1100 + 45
        Public Const TVS_EX_DOUBLEBUFFER As Integer = &H4

        Public Const WS_MAXIMIZEBOX As Integer = &H10000
        Public Const WS_MINIMIZEBOX As Integer = &H20000


        ''' <summary>
        ''' The requested resource requires more disk space.
        ''' </summary>
        ''' <remarks>Related to Windows error 112 (0x80070070)</remarks>
        Public Const ERROR_DISK_FULL As Integer = &H80070070

        ''' <summary>
        ''' The disk is full.
        ''' </summary>
        ''' <remarks>Related to Windows error 39 (0x80070027)</remarks>
        Public Const ERROR_HANDLE_DISK_FULL As Integer = &H80070027

    End Class


    Public Class NativeMethods

        Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (hwnd As Integer, nIndex As GetWindowLongFlagsEnum) As Integer

        Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (hWnd As Integer, wMsg As Integer, wParam As Integer, lParam As Integer) As Integer

    End Class

    ''' <summary>
    ''' These are separate nIndex values for GetWindowLong and are not combined, despite Flags.
    ''' </summary>
    <Flags>
    Public Enum GetWindowLongFlagsEnum As Integer
        GWL_EXSTYLE = (-20)
        GWL_HINSTANCE = (-6)
        GWL_HWNDPARENT = (-8)
        GWL_ID = (-12)
        GWL_STYLE = (-16)
        GWL_USERDATA = (-21)
        GWL_WNDPROC = (-4)
    End Enum

End Module
