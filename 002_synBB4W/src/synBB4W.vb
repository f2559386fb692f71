Option Explicit On 
Option Compare Binary

Public Class synBB4W
    Private Const m_Syntax As String = "BBC BASIC for Windows"
    Private Const m_Version As String = "1.31a"
    ''' <summary>
    ''' When False, GetSub and GetFunc cut output that begins with "REM" so that it starts at its
    ''' first "SYS".
    ''' </summary>
    Private m_Expl_Const As Boolean
    Private m_Insert_After_Option As Boolean
    ''' <summary>
    ''' When False, GetType_Renamed, GetSub and GetFunc flatten their multi-line output through
    ''' DoAutoFormat; when True the "\" continuation layout is kept, as Preview shows.
    ''' </summary>
    Private m_AutoFormat As Boolean
    Private m_ShowParams As Boolean
    Private m_Type As String
    ''' <summary>
    ''' GetSub and GetFunc only compare this with 1: a value of 1 switches a trailing "A" on the
    ''' entry-point name to "W", and any other value switches a trailing "W" to "A".
    ''' </summary>
    Public m_Charset As Integer
    ''' <summary>
    ''' When False, VarName prefixes every name with "_", and GetSub and GetFunc add "%" to the
    ''' variable that holds a resolved entry point; when True, only names that start with a digit or
    ''' a listed keyword get the prefix.
    ''' </summary>
    Private m_SmartPrefix As Boolean
    ''' <summary>
    ''' Chooses how GetSub and GetFunc resolve a procedure in a DLL outside IsDeclared's list: True
    ''' emits GetModuleHandle, LoadLibrary and GetProcAddress SYS lines, and False emits an
    ''' FN_LoadDLL assignment.
    ''' </summary>
    Private m_GetProcAddress As Boolean

    Public WriteOnly Property Charset()
        Set(ByVal Value)
            m_Charset = CInt(Value)
        End Set
    End Property
    Public ReadOnly Property VarRanges() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return m_Version
        End Get
    End Property

    Public ReadOnly Property Syntax() As String
        Get
            Return m_Syntax
        End Get
    End Property
    ''' <summary>
    ''' The getters from here to GetProcAddress return fixed values, while the setters store into
    ''' the m_ fields; the converters and Preview read those fields, not the getters.
    ''' </summary>
    Public Property ShowParams() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            m_ShowParams = Value
        End Set
    End Property
    Public Property AutoFormat() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            m_AutoFormat = Value
        End Set
    End Property
    Public Property ExplConst() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            m_Expl_Const = Value
        End Set
    End Property
    Public Property InsertAfterOption() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            m_Insert_After_Option = Value
        End Set
    End Property
    Public Property SmartPrefix() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            m_SmartPrefix = Value
        End Set
    End Property
    Public Property GetProcAddress() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            m_GetProcAddress = Value
        End Set
    End Property

    Public Sub mPublic()
        m_Type = ""
    End Sub

    Public Sub mNoRange()
        m_Type = ""
    End Sub
    Public Sub mPrivate()
        m_Type = ""
    End Sub

    Public Function InitPlugIn() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Builds a DIM statement for a structure named m_Name from the member lines of a VB Type body.
    ''' Each member ends up on its own "\"-continued line as "name&lt;suffix&gt;, \ &lt;type&gt;",
    ''' the last member loses its comma, and a closing "\    }" line is added; e.g. "x As Long"
    ''' becomes "x%, \ int32".
    ''' </summary>
    Public Function GetType_Renamed(ByVal m_Name As String, ByVal m_Data As String) As String
        On Error GoTo err_gettype
        Dim strCode As String
        ' All three are Short, so a position past 32767 overflows and ends in the error handler.
        Dim intReturn, intPos1, intPos2 As Short

        strCode = "DIM " & VarName(m_Name) & "{ \" & vbCrLf

        ' Byte is mapped before the per-line loop, which would otherwise treat any remaining " As
        ' X" as a user-defined type.
        m_Data = Replace(m_Data, " As Byte", "&, \ byte")
        ' Trims trailing characters below code 32, so the CRLF appended next is the only line end;
        ' an empty m_Data makes Asc raise, and the handler returns the error text.
        Do While Asc(Right(m_Data, 1)) < 32
            m_Data = Left(m_Data, Len(m_Data) - 1)
        Loop
        m_Data = m_Data & vbCrLf
        Dim strLine As String
        Do
            ' Each pass rewrites the first remaining " As String * N", and the loop repeats until
            ' none is left; 13 is the length of " As String * ". N runs to the line end or to a
            ' "'" comment, whichever comes first, and an N that does not start with a digit gets
            ' "_" in front; e.g. "Name As String * 32" becomes "Name&(32 - 1), \ str".
            intReturn = 0
            'Get fixed string dimensions from array
            intPos1 = InStr(1, m_Data, " As String * ")
            If intPos1 > 1 Then
                intReturn = 1
                intPos2 = InStr(intPos1 + 13, m_Data, vbCrLf)
                ' Searching in m_Data & "'" always finds a hit, so intPos moves intPos2 earlier
                ' only when a comment really follows on the line.
                Dim intPos As Short = InStr(intPos1 + 13, m_Data & "'", "'")
                If intPos < intPos2 Then intPos2 = intPos
                If intPos2 > intPos1 Then
                    If Mid(m_Data, intPos1 + 13, 1) < "0" Or Mid(m_Data, intPos1 + 13, 1) > "9" Then
                        intPos = 1
                    Else
                        intPos = 0
                    End If

                    m_Data = Left(m_Data, intPos1 - 1) & "&(" & New String("_"c, intPos) & Mid(m_Data, intPos1 + 13, intPos2 - intPos1 - 13) & " - 1), \ str" & Mid(m_Data, intPos2)
                End If
            End If
        Loop Until intReturn = 0
        ' Drops the LF of the CRLF appended above; the CR left behind is removed by the trimming
        ' loop further down.
        m_Data = Left(m_Data, Len(m_Data) - 1)

        ' Intrinsic types become suffixes plus a "\ " type note, and Integer becomes the two-byte
        ' inner structure {l&,h&}. These run after the fixed-string loop, which must see " As
        ' String * " before the plain " As String" rule consumes it.
        m_Data = Replace(m_Data, " As String", "%, \ pstr")
        m_Data = Replace(m_Data, " As Single", "%, \ single")
        m_Data = Replace(m_Data, " As Double", "#, \ double")
        m_Data = Replace(Replace(m_Data, " As Long", "%, \ int32"), " As Integer", "{l&,h&}, \ int16")
        m_Data = Replace(m_Data, vbTab, "    ")
        ' Zero lower bounds are simply dropped, so "(0 To 9)" becomes "(9)"; other lower bounds
        ' are handled by the " To " rewrite inside the per-line loop.
        m_Data = Replace(m_Data, "(0 To ", "(")
        ' Every line after the first gets a leading "\" so that the DIM continues; the first line
        ' gets its "\" when strCode is assembled. Comment lines ("\    '") and blank lines then
        ' get a second "\", so they stay inside the continuation.
        m_Data = Replace(m_Data, vbCrLf, vbCrLf & "\")
        m_Data = Replace(m_Data, "\    '", "\    \")
        m_Data = Replace(m_Data, "\    " & vbCrLf, "\    \" & vbCrLf)
        Do While Asc(Right(m_Data, 1)) < 32
            m_Data = Left(m_Data, Len(m_Data) - 1)
        Loop
        Dim strParts() As String = Split(m_Data, vbCrLf, , vbTextCompare)
        ' For each line, in order: a remaining " As T" (a user-defined type) is rewritten, text
        ' between ")" and "," is moved in front of "(" so that "a(10)%" becomes "a%(10)", arrays
        ' of user types are rebuilt, and lower bounds are handled.
        For intReturn = LBound(strParts) To UBound(strParts)
            intPos1 = InStr(1, strParts(intReturn), " As ")
            If intPos1 > 1 Then
                intPos2 = InStr(intPos1 + 4, strParts(intReturn), " ")
                If intPos2 = 0 Then intPos2 = InStr(intPos1 + 4, strParts(intReturn) & vbCrLf, vbCrLf)
                If intPos2 > intPos1 Then
                    ' With SmartPrefix on, "pt As POINT" becomes "pt{} = POINT{}, \ ". intPos2 is
                    ' the space after the type name, or the line end when there is none, so any
                    ' trailing text is kept after the "\ ".
                    strParts(intReturn) = Left(strParts(intReturn), intPos1 - 1) & "{} = " & VarName(Mid(strParts(intReturn), intPos1 + 4, intPos2 - intPos1 - 4)) & "{}, \ " & Mid(strParts(intReturn), intPos2)
                End If
            End If
            intPos1 = InStr(1, strParts(intReturn), ")")
            If intPos1 > 1 Then
                intPos2 = InStr(intPos1, strParts(intReturn), ",")
                If intPos2 - 1 > intPos1 Then
                    strLine = Mid(strParts(intReturn), intPos1 + 1, intPos2 - intPos1 - 1)
                    strParts(intReturn) = Left(strParts(intReturn), intPos1) & Mid(strParts(intReturn), intPos2)
                    intPos2 = InStr(1, strParts(intReturn), "(")
                    strParts(intReturn) = Left(strParts(intReturn), intPos2 - 1) & strLine & Mid(strParts(intReturn), intPos2)
                End If
            End If
            ' Runs after the move above, so the array bound now sits after the element type's
            ' "{}". The rewrite that follows depends on that layout.
            If InStr(1, strParts(intReturn), "{}(") > 1 Then
                intPos1 = InStr(1, strParts(intReturn), "(")
                intPos2 = InStr(intPos1, strParts(intReturn), ")")
                strLine = Mid(strParts(intReturn), intPos1 + 1, intPos2 - intPos1 - 1)
                ' Traced for "pts(4) As POINT": the move above gives "pts{} = POINT{}(4), \ ",
                ' this line gives "pts&(4,!!^POINT{}(4), \ ", and the next two lines give
                ' "pts&(4,!!^POINT{}-1), \ ".
                strParts(intReturn) = Replace(strParts(intReturn), "{} = ", "&(" & strLine & ",!!^")
                intPos1 = InStr(1, strParts(intReturn), "}(")
                intPos2 = InStr(intPos1, strParts(intReturn), ")")
                strParts(intReturn) = Left(strParts(intReturn), intPos1) & "-1)" & Mid(strParts(intReturn), intPos2 + 1)
            End If
            ' Non-zero lower bounds are rewritten in place. "a%(1 To 10)" becomes "a%(10 - 1)". An
            ' upper bound that starts with a letter gets "_" before it.
            intPos1 = InStr(1, strParts(intReturn), " To ")
            If intPos1 > 1 Then
                ' Uses the first "(", the first ")" and the first " To " on the line.
                intPos2 = InStr(1, strParts(intReturn), "(")
                Dim intPos3 As Short = InStr(1, strParts(intReturn), ")")
                Dim strPrefix As String
                If IsAlpha(Mid(strParts(intReturn), intPos1 + 4, 1)) Then
                    strPrefix = "_"
                Else
                    strPrefix = ""
                End If
                strParts(intReturn) = Left(strParts(intReturn), intPos2) & strPrefix & Mid(strParts(intReturn), intPos1 + 4, intPos3 - intPos1 - 4) & " - " & Mid(strParts(intReturn), intPos2 + 1, intPos1 - intPos2 - 1) & Mid(strParts(intReturn), intPos3)
            End If
        Next
        ' Walks back to the last line that holds ", \" (the last member) and deletes the comma two
        ' characters before its first "\" past column 1, so "\    b%, \ int32" becomes "\    b% \
        ' int32". If no line has ", \", the index drops below zero, the array access raises, and
        ' the handler answers.
        intReturn = UBound(strParts)
        Do Until InStr(1, strParts(intReturn), ", \", vbBinaryCompare) Or intReturn < 0
            intReturn -= 1S
        Loop
        intPos1 = InStr(2, strParts(intReturn), "\", vbBinaryCompare) - 2S
        strParts(intReturn) = Left(strParts(intReturn), intPos1 - 1) & Mid(strParts(intReturn), intPos1 + 1)
        m_Data = Join(strParts, vbCrLf)
        ' Spacing around "'" is normalised and every " ' " is then deleted, so a VB comment marker
        ' inside a member line vanishes; e.g. "int32 'width" ends as "int32 width".
        m_Data = Replace(m_Data, "' ", " ' ")
        m_Data = Replace(m_Data, " '", " ' ")

        Do While InStr(1, m_Data, "  '") <> 0
            m_Data = Replace(m_Data, "  '", " '")
        Loop
        Do While InStr(1, m_Data, "'  ") <> 0
            m_Data = Replace(m_Data, "'  ", "' ")
        Loop
        m_Data = Replace(m_Data, " ' ", " ")

        ' The leading "\" continues the "DIM name{ \" header onto the first member, and the
        ' closing brace sits on its own continued line.
        strCode = strCode & "\" & m_Data & vbCrLf & "\    }"

        If Not m_AutoFormat Then
            strCode = DoAutoFormat(strCode)
        End If
        Return strCode

err_gettype:
        Return "REM Sorry I could not convert " & m_Name

    End Function
    ''' <summary>
    ''' Turns an Enum body into a REM header line followed by one "name = value" assignment per
    ''' member. "&amp;H" becomes "&amp;", "'" comments become ":REM", and "=" gets a space on each
    ''' side, after which a single Replace pass shortens double spaces. Names go through VarName
    ''' twice: once for the whole line, then again for every word that follows "=", " " or "("
    ''' before the first ":", so references to other members get the same prefix. With SmartPrefix
    ''' on, "x = ONE" becomes "x = _ONE".
    ''' </summary>
    Public Function GetEnum(ByVal m_Name As String, ByVal m_Data As String) As String
        On Error GoTo err_getenum
        Dim intPos1 As Short
        Dim strFullCode As String
        Dim strParts() As String
        Dim a_Char As String
        Dim n_Char As String
        Dim intCharPos As Integer
        ' As in GetType_Renamed, an empty m_Data makes Asc raise, so the error text is returned.
        Do While Asc(Right(m_Data, 1)) < 32
            m_Data = Left(m_Data, Len(m_Data) - 1)
        Loop

        strFullCode = "REM " & m_Name & vbCrLf & m_Data & vbCrLf
        strFullCode = Replace(strFullCode, vbTab, "")
        strFullCode = Replace(strFullCode, "&H", "&")
        strFullCode = Replace(strFullCode, "'", ":REM")
        strFullCode = Replace(strFullCode, "=", " = ")
        strFullCode = Replace(strFullCode, "  ", " ")

        strParts = Split(strFullCode, vbCrLf, , vbTextCompare)
        ' Skips the first line (the REM header) and the last line, which is empty because of the
        ' CRLF added after m_Data above.
        For intPos1 = LBound(strParts) + 1 To UBound(strParts) - 1
            ' VarName reads the first character, so a blank member line raises and the whole enum
            ' falls back to the error text.
            strParts(intPos1) = VarName(strParts(intPos1))
            intCharPos = 1
            ' Len is read again on each pass because an inserted "_" lengthens the line; stopping
            ' at ":" leaves text after ":REM" untouched.
            Do While (intCharPos <= Len(strParts(intPos1)) And Mid(strParts(intPos1), intCharPos, 1) <> ":")
                a_Char = Mid(strParts(intPos1), intCharPos, 1)
                n_Char = Mid(strParts(intPos1), intCharPos + 1, 1)
                If (a_Char = "=" Or a_Char = " " Or a_Char = "(") And IsAlpha(n_Char) Then
                    strParts(intPos1) = Left(strParts(intPos1), intCharPos) & VarName(Mid(strParts(intPos1), intCharPos + 1))
                End If
                intCharPos += 1
            Loop
        Next
        strFullCode = Join(strParts, vbCrLf)
        GetEnum = strFullCode

        Exit Function
err_getenum:
        Return "REM Sorry I could not convert " & m_Name
    End Function

    ''' <summary>
    ''' Produces one "name = expression" line, adding "$" to the name when the value contains a
    ''' quote. For non-string values, operators are upper-cased and each word that starts after a
    ''' space or "(" gets the "_" that VarName would give it; e.g. "STEP_SIZE * 2" becomes
    ''' "_STEP_SIZE * 2". A result over 250 characters is split with a continuation at the last
    ''' space at or before column 250.
    ''' </summary>
    Public Function GetConst(ByRef m_Name As String, ByRef m_Data As String) As String
        On Error GoTo err_getconst
        Dim strConst As String
        Dim strTmp As String = m_Data
        Dim strRep As String
        Dim intPos As Integer
        Dim boolString As Boolean
        Dim strSuffix As String
        Dim strFullCode As String
        If InStr(strTmp, """") > 0 Then
            strSuffix = "$"
        Else
            strSuffix = ""
        End If
        boolString = (strSuffix = "$")
        ' Case-sensitive: only these exact forms, with a space on each side, are upper-cased,
        ' which is the form IsNotAON recognises.
        strTmp = Replace(strTmp, " Or ", " OR ")
        strTmp = Replace(strTmp, " Not ", " NOT ")
        strTmp = Replace(strTmp, " And ", " AND ")
        ' Hex literals keep only the "&", so "&HFF&" becomes "&FF&"; the trailing Long "&" is
        ' removed further down.
        strTmp = Replace(strTmp, "&H", "&")
        strFullCode = strTmp
        If Not boolString Then
            ' The leading space lets the word test look back one character even for the first
            ' word; the loop starts at 2, so that space is not copied.
            Dim strPadded As String = " " & strTmp
            strFullCode = ""
            For intPos = 2 To Len(strPadded)
                strRep = ""
                ' Only a letter that starts a word counts, and AND, NOT and OR are skipped; the
                ' rest of the text is passed to VarName just to see whether it would begin with
                ' "_".
                If IsAlpha(Mid(strPadded, intPos, 1)) And IsNotAON(Mid(strPadded, intPos, 4)) AndAlso (Mid(strPadded, intPos - 1, 1) = "(" Or Mid(strPadded, intPos - 1, 1) = " ") Then
                    If VarName(Mid(strPadded, intPos))(0) = "_"c Then
                        strRep = "_"
                    Else
                        strRep = ""
                    End If
                End If
                strFullCode = strFullCode & strRep & Mid(strPadded, intPos, 1)
            Next
        End If
        ' m_Name is ByRef, so removing " As Long" here also changes the caller's variable.
        m_Name = Replace(m_Name, " As Long", "")
        ' Undoes the "_" that the word scan puts before "Not" after "(" (this happens when
        ' SmartPrefix is off) and upper-cases the operator.
        strFullCode = Replace(strFullCode, "(_Not ", "(NOT ")
        If Right(strFullCode, 1) = "&" Then strFullCode = Left(strFullCode, Len(strFullCode) - 1)

        strConst = VarName(m_Name) & strSuffix & " = " & strFullCode
        ' The split point walks back from 250 to the nearest space; with no space there, Mid is
        ' given a start of 0, raises, and the error handler answers.
        If Len(strConst) > 250 Then
            intPos = 250
            Do While Mid(strConst, intPos, 1) <> " "
                intPos -= 1
            Loop
            GetConst = Left(strConst, intPos) & "\" & vbCrLf & "\ " & Mid(strConst, intPos + 1)
        Else
            GetConst = strConst
        End If
        Exit Function
err_getconst:
        Return "REM Sorry I could not convert " & m_Name
    End Function
    ''' <summary>
    ''' Converts a Declare Sub whose text starts with the quoted library name, optionally followed
    ''' by Alias, then the parenthesised parameter list. A library name without "." is lower-cased
    ''' and gets ".dll"; the entry name comes from the Alias when present, else from m_Name, with
    ''' its trailing A or W set by m_Charset. For IsDeclared's libraries the call names the function
    ''' directly, as in SYS "MessageBoxW", while for others, code that resolves the address into a
    ''' variable is emitted first.
    ''' </summary>
    Public Function GetSub(ByRef m_Name As String, ByRef m_Data As String) As String
        On Error GoTo err_getsub
        Dim strCode As String
        Dim strParam As String
        Dim strFunc As String
        Dim intPos, intPos2 As Integer
        Dim strTmp As String = m_Data
        ' Expects character 1 to be the opening quote: Mid starts at 2 and stops before the next
        ' quote, so a quoted user32 gives "user32", which then becomes "user32.dll".
        Dim strLib As String = Mid(strTmp, 2, InStr(2, strTmp, """", vbTextCompare) - 2)

        If InStr(strLib, ".") < 1 Then strLib = LCase(strLib) & ".dll"

        Dim wFunc As String = m_Name

        If InStr(strTmp, """ Alias ") Then
            ' intPos2 lands just past the quote that follows "Alias", on the first letter of a
            ' quoted alias; when the character before it is not a quote, the alias is unquoted and
            ' is read from one position earlier up to the next space.
            intPos2 = InStr(strTmp, "Alias") + 7
            If Mid(strTmp, intPos2 - 1, 1) = """" Then
                wFunc = Mid(strTmp, intPos2, InStr(intPos2 + 1, strTmp, """", vbTextCompare) - intPos2)
            Else
                wFunc = Mid(strTmp, intPos2 - 1, InStr(intPos2, strTmp, " ", vbTextCompare) - intPos2 + 1)
            End If
        End If
        ' With m_Charset = 1, an alias "MessageBoxA" becomes "MessageBoxW"; with any other value,
        ' a trailing "W" becomes "A".
        If (m_Charset = 1) Then
            'convert aliasA to aliasW
            If Right(wFunc, 1) = "A" Then
                wFunc = Left(wFunc, wFunc.Length - 1) & "W"
            End If
        Else
            If Right(wFunc, 1) = "W" Then
                wFunc = Left(wFunc, wFunc.Length - 1) & "A"
            End If
        End If

        ' Getting Parameter
        strParam = Mid(strTmp, InStr(1, strTmp, "("))
        ' String becomes "$", Byte becomes "&", and Variant, Any and Boolean become "%". Every "&"
        ' is turned into "%" before Byte is mapped, so only the "&" from Byte survives; "?" is
        ' dropped and "~" becomes "^".
        strParam = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(strParam, " As Variant", "%"), "&", "%"), "%", "%"), " As String", "$"), "?", ""), "~", "^"), " As Any", "%"), " As Byte", "&"), " As Boolean", "%")
        ' The list is passed with a leading space, unlike in GetFunc; FormatDec returns it with
        ' one parameter per "\" continuation line.
        strParam = FormatDec(m_Name, " " & strParam)
        ' Parameter Ende
        ' Declaration of the FN_LoadDLL with PlugIn

        If Not IsDeclared(strLib) Then
            strFunc = VarName(wFunc)
            If Not m_SmartPrefix Then strFunc = strFunc & "%"
            If m_GetProcAddress Then
                ' The handle variable is "`" plus the library name up to its first "." plus "%",
                ' so "mylib.dll" gives "`mylib%".
                Dim strHandle As String = "`" & Left(strLib & ".", InStr(strLib & ".", ".") - 1) & "%"
                strCode = "SYS ""GetModuleHandle"", """ & strLib & """ TO " & strHandle & vbCrLf & _
               "IF " & strHandle & "=0 SYS ""LoadLibrary"", """ & strLib & """ TO " & strHandle & vbCrLf & _
               "SYS ""GetProcAddress"", " & strHandle & ", """ & wFunc & """ TO " & strFunc & _
               vbCrLf
            Else
                strCode = strFunc & " = FN_LoadDLL(""" & strLib & """, " & _
                        """" & wFunc & """)" & vbCrLf
            End If
        Else
            strFunc = """" & wFunc & """"
        End If
        ' Removes "()" next to "{}" or "%", keeps only the text after the first "(" and before any
        ' CRLF + "LOCAL ret" marker (the whole rest when there is none), and then deletes every
        ' ")".
        strParam = Replace(strParam, "(){}", "{}")
        strParam = Replace(strParam, "({})", "{}")
        strParam = Replace(strParam, "()%", "%")
        intPos = InStr(1, strParam, "(")
        Dim intRet As Integer = InStr(intPos, strParam & vbCrLf & "LOCAL ret", vbCrLf & "LOCAL ret")
        strParam = Mid(strParam, intPos + 1, intRet - intPos - 1)
        strParam = Replace(strParam, ")", "")

        strCode = strCode & "SYS " & strFunc

        If strParam <> "" Then strCode = strCode & ", " & strParam
        ' Shortens the indent by one on a continuation line that starts with "^".
        strCode = Replace(strCode, "\    ^", "\   ^")

        If Not m_AutoFormat Then
            strCode = DoAutoFormat(strCode)
        End If

        If m_Expl_Const = False Then
            If Left(strCode, 3) = "REM" Then strCode = Mid(strCode, InStr(1, strCode, "SYS"))
        End If
        ' The CRLF ends the last SYS line, and Return leaves before the err_getsub label is
        ' reached.
        Return strCode & vbCrLf
err_getsub:
        Return "REM Sorry I could not convert " & m_Name
    End Function


    ''' <summary>
    ''' Does the same conversion as GetSub, but the call also ends in " TO ret", " TO ret%" or " TO
    ''' ret$". The suffix comes from a "$" or "%" at the end of the text, and a " returns " note
    ''' from FormatDec forces "ret%".
    ''' </summary>
    Public Function GetFunc(ByRef m_Name As String, ByRef m_Data As String) As String
        On Error GoTo err_getfunc
        Dim strCode As String
        Dim strParam As String
        Dim strFunc As String
        Dim strReturn As String
        Dim intPos As Integer
        Dim intPos2 As Integer
        Dim strTmp As String = m_Data
        Dim strLib As String = Mid(strTmp, 2, InStr(2, strTmp, """", vbTextCompare) - 2)

        If InStr(strLib, ".") < 1 Then strLib = LCase(strLib) & ".dll"

        Dim wFunc As String = m_Name

        If InStr(strTmp, """ Alias ") Then
            intPos2 = InStr(strTmp, "Alias") + 7
            If Mid(strTmp, intPos2 - 1, 1) = """" Then
                wFunc = Mid(strTmp, intPos2, InStr(intPos2 + 1, strTmp, """", vbTextCompare) - intPos2)
            Else
                wFunc = Mid(strTmp, intPos2 - 1, InStr(intPos2, strTmp, " ", vbTextCompare) - intPos2 + 1)
            End If
        End If

        If (m_Charset = 1) Then
            'convert aliasA to aliasW
            If Right(wFunc, 1) = "A" Then
                wFunc = Left(wFunc, wFunc.Length - 1) & "W"
            End If
        Else
            If Right(wFunc, 1) = "W" Then
                wFunc = Left(wFunc, wFunc.Length - 1) & "A"
            End If
        End If

        ' Getting Parameter
        strParam = Mid(strTmp, InStr(1, strTmp, "("))
        strParam = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(strParam, " As Variant", "%"), "&", "%"), "%", "%"), " As String", "$"), "?", ""), "~", "^"), " As Any", "%"), " As Byte", "&"), " As Boolean", "%")
        ' Unlike GetSub, no leading space is added before the list.
        strParam = FormatDec(m_Name, strParam)
        ' intPos is the line break after the first ")", or the last character when there is none.
        ' Only in that second case can the tested character be "$" or "%", which is then moved
        ' onto ret.
        intPos = InStr(1, strParam, ")")
        intPos = InStr(intPos, strParam, vbCrLf)

        If intPos < 1 Then
            intPos = Len(strParam)
        End If

        strReturn = "ret"
        If Mid(strParam, intPos, 1) = "$" Or Mid(strParam, intPos, 1) = "%" Then
            strReturn = strReturn & Mid(strParam, intPos, 1)
            strParam = Left(strParam, intPos - 1) & Mid(strParam, intPos + 1)
        End If

        ' FormatDec turns a return type after ")" into ":REM returns <type>", so any As-typed
        ' result yields "ret%".
        If InStr(1, strParam, " returns ") > 0 Then
            strReturn = "ret%"
        End If
        ' Parameter Ende
        ' Declaration of the FN_LoadDLL with PlugIn

        If Not IsDeclared(strLib) Then
            strFunc = VarName(wFunc)
            If Not m_SmartPrefix Then strFunc = strFunc & "%"
            If m_GetProcAddress Then
                Dim strHandle As String = "`" & Left(strLib & ".", InStr(strLib & ".", ".") - 1) & "%"
                strCode = "SYS ""GetModuleHandle"", """ & strLib & """ TO " & strHandle & vbCrLf & _
               "IF " & strHandle & "=0 SYS ""LoadLibrary"", """ & strLib & """ TO " & strHandle & vbCrLf & _
               "SYS ""GetProcAddress"", " & strHandle & ", """ & wFunc & """ TO " & strFunc & _
               vbCrLf
            Else
                strCode = strFunc & " = FN_LoadDLL(""" & strLib & """, " & _
                        """" & wFunc & """)" & vbCrLf
            End If
        Else
            strFunc = """" & wFunc & """"
        End If
        ' Replace "lala ()" through "lala" in Declare without Characters
        intPos = InStr(1, strParam, "(")
        Dim intRet As Integer = InStr(intPos, strParam & vbCrLf & "LOCAL ret", vbCrLf & "LOCAL ret")
        strParam = Mid(strParam, intPos + 1, intRet - intPos - 1)
        intPos = Len(strParam)
        ' Scans back to the last ")" (stopping at position 1) and replaces it with the TO clause;
        ' e.g. "x%, y%):REM returns Long" becomes "x%, y% TO ret%:REM returns Long".
        Do While intPos > 1 And Mid(strParam, intPos, 1) <> ")"
            intPos -= 1
        Loop
        strParam = Left(strParam, intPos - 1) & " TO " & strReturn & Mid(strParam, intPos + 1)
        strParam = Replace(strParam, "(){}", "{}")
        strParam = Replace(strParam, "({})", "{}")
        strParam = Replace(strParam, "()%", "%")

        strCode = strCode & "SYS " & strFunc

        If strParam <> "" Then strCode = strCode & ", " & strParam
        ' For "() As Long", the parameter text is " TO ret%:REM returns Long", which would give
        ' "SYS f,  TO ret%..."; this replace drops that comma.
        strCode = Replace(strCode, ",  TO ret", " TO ret")
        strCode = Replace(strCode, "\    ^", "\   ^")

        If Not m_AutoFormat Then
            strCode = DoAutoFormat(strCode)
        End If
        If m_Expl_Const = False Then
            If Left(strCode, 3) = "REM" Then strCode = Mid(strCode, InStr(1, strCode, "SYS"))
        End If
        Return strCode & vbCrLf
err_getfunc:
        Return "REM Sorry I could not convert " & m_Name
    End Function

    ''' <summary>
    ''' Lays out a parameter list that starts at "(" with one parameter per line: each "," becomes
    ''' ", \" plus a line break and "\   ". It then loops until no "ByRef " or " As " is left,
    ''' turning each into comments, and afterwards adjusts each line on its own (struct marker,
    ''' FixPointers, Optional defaults). On a runtime error it returns the REM error text, which the
    ''' caller then uses as the list.
    ''' </summary>
    Private Function FormatDec(ByRef m_Name As String, ByRef strText As String) As String
        On Error GoTo err_formatdec
        Dim strParts() As String
        Dim intPos1, intPos2, intByRef As Short
        Dim strComment, strFirst, strLine, strType As String
        Dim intPos As Short
        ' nach der Klammer wird aufgesplittet
        intPos1 = InStr(strText, "(", vbBinaryCompare)
        strFirst = Left(strText, intPos1)
        strLine = Right(strText, Len(strText) - intPos1)
        strText = strFirst & strLine
        ' Kommata erstmal zusammenfassen
        strText = Replace(strText, ",", ", \" & vbCrLf & "\" & Space(3))
        ' ByRef soll raus und comment rein
        Do
            ' "ByRef " is removed, and " Pointer to" is placed after the line's "\", or after ")"
            ' with ":REM" for the last parameter; e.g. "(ByRef n As Long)" becomes "(n As
            ' Long):REM Pointer to".
            intByRef = InStr(strText, "ByRef ", vbBinaryCompare)
            If intByRef > 0 Then
                strComment = ""
                intPos1 = InStr(intByRef, strText, "\", vbBinaryCompare)
                If intPos1 = 0 Then
                    intPos1 = InStr(intByRef, strText, ")", vbBinaryCompare)
                    strComment = ":REM"
                End If
                strComment = strComment & " Pointer to"
                strText = Left(strText, intByRef - 1) & Mid(strText, intByRef + 6, intPos1 - intByRef - 5) & strComment & Mid(strText, intPos1 + 1)
            End If
            ' die Trennzeichen raus aus As Long, As Integer ...
            strText = Replace(strText, " As As ", " As ")
            strText = Replace(strText, " as ", " As ")
            ' comment vor oder hinter die Klammer, es kann nur einen geben
            intPos2 = InStr(strText, " As ", vbBinaryCompare)
            ' The first remaining " As T" is cut out, and its type becomes a comment behind the
            ' line's separator: " Type T" after a "\", ":REM Type T" after the closing ")", or "
            ' returns T" when no "," or ")" follows. While the text holds no ":REM", "x As POINT,
            ' \" becomes "x, \ Type POINT", and "() As Long" becomes "():REM returns Long".
            If intPos2 > 0 Then

                ' out or ByVal ?
                strComment = ""
                intPos1 = InStr(intPos2, strText, "\", vbBinaryCompare)
                If intPos1 = 0 Then
                    intPos1 = InStr(intPos2, strText, ")", vbBinaryCompare)
                    If Mid(strText, intPos1 + 1, 1) <> ":" And InStr(strText, ":REM") = 0 Then strComment = ":REM"
                End If
                strType = " Type "
                intPos = InStr(intPos2 + 4, strText, ",", vbBinaryCompare)
                If intPos < 1 Then intPos = InStr(intPos2 + 4, strText, ")", vbBinaryCompare)
                If intPos < 1 Then
                    intPos = Len(strText)
                    strType = " returns "
                End If
                intPos1 = InStr(1, strText, ":REM", vbBinaryCompare)
                If intPos1 = 0 Then
                    strComment = strComment & strType & Mid(strText, intPos2 + 4, intPos - intPos2 - 4)
                Else
                    ' Zusätzlichen Kommentar
                    strComment = Mid(strText, intPos1, intPos1 - intPos2 + 4) & strComment & "," & strType & Mid(strText, intPos2 + 4, intPos1 - intPos2 - 4)
                End If
                ' um die Kommenter
                intPos1 = InStr(intPos2, strText, vbCrLf, vbBinaryCompare)
                If intPos1 < 1 Then intPos1 = Len(strText)
                strText = Left(strText, intPos2 - 1) & Mid(strText, intPos, intPos1 - intPos) & strComment & Mid(strText, intPos1)
            End If
        Loop Until intByRef = 0 And intPos2 = 0
        strParts = Split(strText, vbCrLf, , vbTextCompare)
        ' On each line, a type comment left above (", \ Type" or ":REM Type") means the type was
        ' not a suffix, so "{}" goes before the marker (or before ")" when that comes first) and
        ' "^" is removed; e.g. "pt, \ Type POINT" becomes "pt{}, \ Type POINT".
        For intPos1 = LBound(strParts) To UBound(strParts)
            ' Type Informationen erstmal weghängen
            ' Ist das Space da?
            intPos = InStr(1, strParts(intPos1), ", \ Type", vbBinaryCompare)
            ' Kann auch Var Type; \ Variable byval sein
            If intPos = 0 Then
                intPos = InStr(1, strParts(intPos1), ":REM Type", vbBinaryCompare)
                If (intPos <> 0) AndAlso (InStr(1, strParts(intPos1), ")", vbBinaryCompare) < intPos) Then intPos = InStr(1, strParts(intPos1), ")", vbBinaryCompare)
            End If
            If intPos <> 0 Then
                strParts(intPos1) = Left(strParts(intPos1), intPos - 1) & "{}" & Mid(strParts(intPos1), intPos)
                strParts(intPos1) = Replace(strParts(intPos1), "^", "")
            End If
            If intPos1 < UBound(strParts) Then
                ' FixPointers also gets the following line, so a buffer can be judged by the
                ' length parameter after it; the last line gets Nothing.
                strParts(intPos1) = FixPointers(m_Name, strParts(intPos1), strParts(intPos1 + 1))
            Else
                strParts(intPos1) = FixPointers(m_Name, strParts(intPos1), Nothing)
            End If
            ' Entscheidung ob Referenz-Symbol oder nicht!
            If InStr(1, strParts(intPos1), "^", vbTextCompare) > 0 And InStr(1, strParts(intPos1), "$", vbTextCompare) > 0 Then
                strParts(intPos1) = Replace(strParts(intPos1), "^", "")
            End If
            ' Parameter neu einordnen (Optional)
            intPos = InStr(1, strParts(intPos1), " Optional ", vbBinaryCompare)
            ' " Optional" is cut together with its word, and an "= default" up to the next "," or
            ' ")" is deleted, so "\    Optional x% = 0, \" becomes "\    x%, \".
            If intPos > 1 Then
                strParts(intPos1) = Left(strParts(intPos1), intPos - 1) & Mid(strParts(intPos1), InStr(intPos + 1, strParts(intPos1), " "))
                intPos = InStr(1, strParts(intPos1), "=", vbBinaryCompare)
                If intPos > 1 Then
                    intPos2 = InStr(intPos, strParts(intPos1), ",", vbBinaryCompare)
                    If intPos2 = 0 Then intPos2 = InStr(intPos, strParts(intPos1), ")", vbBinaryCompare)
                    If intPos2 > 0 Then
                        strParts(intPos1) = Left(strParts(intPos1), intPos - 1) & Mid(strParts(intPos1), intPos2)
                    End If
                End If
                strParts(intPos1) = Replace(Replace(strParts(intPos1), " ,", ","), " )", ")")
            End If
        Next


        strText = Join(strParts, vbCrLf)

        ' The word "Type" is dropped from the comments, leaving "\ POINT" or ":REM POINT".
        strText = Replace(strText, "\ Type ", "\ ")
        strText = Replace(strText, ":REM Type ", ":REM ")

        Return strText
err_formatdec:
        Return "REM Sorry I could not convert " & m_Name
    End Function
    ''' <summary>
    ''' Flattens continuation-style output: each line loses its tail from the first "\" past column
    ''' 1, any ":REM " comment, and its leading "\ " and indent, and the pieces are joined with
    ''' spaces. A running length starts a new "\"-continued line when 250 would be passed, each "
    ''' SYS " goes back to its own line, and runs of spaces collapse. Preview's multi-line DIM
    ''' becomes "DIM _TEST{ Param1%, Param2%, Param3%, Param4% }".
    ''' </summary>
    Private Function DoAutoFormat(ByRef mData As String)
        Dim strParts() As String
        Dim intPos, intLen1, intLen2 As Short
        intLen1 = 0
        strParts = Split(mData, vbCrLf, , vbTextCompare)
        For intPos = LBound(strParts) To UBound(strParts)
            intLen2 = InStr(2, strParts(intPos), "\", vbBinaryCompare)
            If intLen2 > 1 Then strParts(intPos) = Left(strParts(intPos), intLen2 - 1)
            intLen2 = InStr(1, strParts(intPos), ":REM ", vbBinaryCompare)
            If intLen2 <> 0 Then strParts(intPos) = Left(strParts(intPos), intLen2 - 1)
            Do While Left(strParts(intPos), 3) = "\  "
                strParts(intPos) = Replace(strParts(intPos), "\  ", "\ ")
            Loop
            If Left(strParts(intPos), 2) = "\ " Then strParts(intPos) = Mid(strParts(intPos), 3)
            If intLen1 + Len(strParts(intPos)) > 250 Then
                strParts(intPos) = "\" & vbCrLf & "\ " & strParts(intPos)
                ' The counter restarts at the new piece's length minus the "\" and the CRLF in
                ' front of it.
                intLen1 = Len(strParts(intPos)) - 3
            Else
                intLen1 += Len(strParts(intPos))
            End If
        Next
        mData = Join(strParts, " ")
        mData = Replace(mData, " SYS ", vbCrLf & "SYS ")
        Do While InStr(mData, "  ")
            mData = Replace(mData, "  ", " ")
        Loop
        Return mData
    End Function
    ''' <summary>
    ''' Returns fixed sample output showing the effect of AutoFormat (continued versus single-line
    ''' DIM and SYS) and of ExplConst (the REM FN_LoadDLL line); it reads the fields and calls no
    ''' converter.
    ''' </summary>
    Public Function Preview() As String
        Dim strPreview As String

        strPreview = "_Test = 1" & vbCrLf & vbCrLf
        If m_AutoFormat Then
            strPreview = strPreview & "DIM _TEST{ \" & vbCrLf & "\    Param1%, \ int32" & vbCrLf & "\    Param2%, \ int32" & vbCrLf & "\    Param3%, \ int32" & vbCrLf & "\    Param4% \ int32" & vbCrLf & "\    }" & vbCrLf & vbCrLf
        Else
            strPreview = strPreview & "DIM _TEST{ Param1%, Param2%, Param3%, Param4% }" & vbCrLf & vbCrLf
        End If

        If m_Expl_Const Then strPreview = strPreview & "REM _test% = FN_LoadDLL(""test.dll"", ""test"")" & vbCrLf
        If m_AutoFormat Then
            strPreview = strPreview & "SYS _test%, Param1$, \" & vbCrLf & "\    Param2$, \" & vbCrLf & "\    Param3$, \" & vbCrLf & "\    Param4$ TO ret%"
        Else
            strPreview = strPreview & "SYS _test%, Param1$, Param2$, Param3$, Param4$ TO ret%"
        End If
        Preview = strPreview
    End Function
    ''' <summary>
    ''' Tests ASCII letters only, compared in code order under Option Compare Binary; strChar is
    ''' ByRef and is cut to its first character.
    ''' </summary>
    Private Function IsAlpha(ByRef strChar As String) As Boolean
        strChar = Left(strChar, 1)
        ' all with chars (A-Z,a-z)
        Return (strChar >= "A" And strChar <= "Z") Or (strChar >= "a" And strChar <= "z")
    End Function
    Private Function IsAlphaUC(ByRef strChar As String) As Boolean
        strChar = Left(strChar, 1)
        Return (strChar >= "A" And strChar <= "Z")
    End Function
    ''' <summary>
    ''' Case-sensitive and needs the trailing space, so it matches the operators that GetConst has
    ''' already upper-cased, while a word such as "ORIGIN" still passes.
    ''' </summary>
    Private Function IsNotAON(ByRef strTest As String) As Boolean
        ' verhindert Wörter mit And/Not/Or im Wort
        Return (Left(strTest, 4) <> "AND ") And (Left(strTest, 4) <> "NOT ") And (Left(strTest, 3) <> "OR ")
    End Function
    ''' <summary>
    ''' Exact, case-sensitive match; GetSub and GetFunc lower-case only library names given without
    ''' ".", so "USER32.DLL" as written is not found.
    ''' </summary>
    Private Function IsDeclared(ByRef strDLL As String) As Boolean
        Return strDLL = "advapi32.dll" Or _
                   strDLL = "comctl32.dll" Or _
                   strDLL = "comdlg32.dll" Or _
                   strDLL = "gdi32.dll" Or _
                   strDLL = "kernel32.dll" Or _
                   strDLL = "shell32.dll" Or _
                   strDLL = "user32.dll" Or _
                   strDLL = "winmm.dll"
    End Function
    ''' <summary>
    ''' Adjusts one parameter line for pointer naming. Without "$", lp, p and pp prefixes are
    ''' stripped; with "$", the string may become a "%" address when strNext is a length parameter,
    ''' and lp or p is dropped from the name. boolIsAStr records that the line had "$" on entry, so
    ''' if it was converted, a "pstr" note is added.
    ''' </summary>
    Private Function FixPointers(ByRef m_Name As String, ByRef strText As String, ByRef strNext As String) As String
        Dim boolIsAStr As Boolean
        If (InStr(1, strText, "$", vbBinaryCompare) >= 1) Then
            boolIsAStr = True
        Else
            boolIsAStr = False
        End If

        Dim strPrevious As String
        Dim strPtrX As String
        Dim intPtr As Short
        ' Deklaration von UINT and DWORD als Zahl - zu viele Namen
        ' pstr, lpstr and sz for CustomDialog (Pointer)
        If InStr(1, strText, "$", vbBinaryCompare) < 1 Then
            ' Only lines without "$" reach these calls, so PointerMunge removes the prefix
            ' outright: " lpRect" becomes " Rect", and " ppObj" loses "pp" because the "p" pass
            ' needs an upper-case letter right after it.
            strText = PointerMunge(strText, "lp")
            strText = PointerMunge(strText, "p")
            strText = PointerMunge(strText, "pp")

            Do While InStr(1, strText, "^^", vbBinaryCompare) >= 1
                strText = Replace(strText, "^^", "^")
            Loop
        End If
        ' for CustomDialogs (Pointer)
        If (InStr(1, strText, "$", vbBinaryCompare) >= 1) And _
       (InStr(1, strNext, "Size", vbBinaryCompare) Or _
        InStr(1, strNext, "Max", vbBinaryCompare) Or _
        InStr(1, strNext, "Len", vbBinaryCompare)) Then
            ' A string followed by a Size, Max or Len parameter is passed as an address, so its
            ' first "$" becomes "%".
            strText = Replace(strText, "$", "%", , 1)
        End If
        If (InStr(1, strText, "$", vbBinaryCompare) >= 1) And (InStr(1, strNext, "cch", vbBinaryCompare) >= 1) Then
            ' Compares the three characters after "cch" on the next line with this line, so
            ' "lpBuf$" followed by "cchBuf%" gives "lpBuf%".
            Dim intPos As Short = InStr(1, strNext, "cch", vbBinaryCompare)
            strPrevious = Mid(strNext, intPos + 3, 3)
            If InStr(1, strText, strPrevious, vbBinaryCompare) >= 1 Then strText = Replace(strText, "$", "%", , 1)
        End If

        If (InStr(1, strText, " pcstr", vbBinaryCompare) Or (InStr(1, strText, " lpcstr", vbBinaryCompare))) Then
            strText = Replace(strText, "%", "$", , 1)
        End If
        If (InStr(1, strText, "$", vbBinaryCompare) >= 1) And (InStr(1, strText, "lpsz", vbBinaryCompare)) Then
            strText = Replace(strText, "lpsz", "sz", , 1)
        End If

        ' ^ must be before a $
        If InStr(1, strText, "$", vbBinaryCompare) >= 1 Then
            ' Not for First :)
            strPtrX = "lp"
            ' Strips "lp", or "p" when "lp" is not found past column 1, from a string name that
            ' follows a space, "(" or "^" and precedes an upper-case letter, so " lpName$" becomes
            ' " Name$".
            intPtr = InStr(1, strText, strPtrX, vbBinaryCompare)
            If intPtr <= 1 Then
                strPtrX = "p"
                intPtr = InStr(1, strText, strPtrX, vbBinaryCompare)
            End If
            If intPtr >= 1 Then
                If intPtr = 1 Then
                    strPrevious = Nothing
                Else
                    strPrevious = Mid(strText, intPtr - 1, 1)
                End If
                If (strPrevious = " ") Or (strPrevious = "(") Or (strPrevious = "^") Then
                    If IsAlphaUC(Mid(strText, intPtr + Len(strPtrX), 1)) Then
                        strPrevious = Nothing
                        strText = Left(strText, intPtr - 1) & strPrevious & Mid(strText, intPtr + Len(strPtrX))
                    End If
                End If
            End If
        End If
        ' A string line that still has "^" past column 1 becomes an address: its first "^" turns
        ' into a space and its first "$" into "%".
        If InStr(1, strText, "^", vbBinaryCompare) > 1 And InStr(1, strText, "$", vbBinaryCompare) > 1 Then
            strText = Replace(strText, "^", " ", , 1)
            strText = Replace(strText, "$", "%", , 1)
        End If

        ' Add |PSTR|  after the typeline
        If boolIsAStr Then
            ' The note goes after an existing "\" separator or ":REM" comment when the line has
            ' one; otherwise it opens a ":REM" comment.
            If InStr(1, strText, "$", vbBinaryCompare) < 1 Then
                If (InStr(2, strText, "\", vbBinaryCompare) >= 2 Or _
                InStr(1, strText, ":REM", vbBinaryCompare) >= 1) Then
                    strText = strText & " pstr"
                Else
                    strText = strText & ":REM pstr"
                End If
            End If
        End If
        strText = Replace(strText, ")$", ")%")
        FixPointers = strText
    End Function
    ''' <summary>
    ''' Acts on the first occurrence of strPtr when it starts a word (after a space, "(" or "^") and
    ''' is followed by an upper-case letter. The prefix is replaced by "^" on lines that contain "$"
    ''' and no "{}", and is otherwise simply removed.
    ''' </summary>
    Private Function PointerMunge(ByRef strText As String, ByRef strPtr As String) As String
        Dim strPrev As String
        Dim intPtr As Short
        intPtr = InStr(1, strText, strPtr, vbBinaryCompare)
        If intPtr >= 2 Or Left(strText, Len(strPtr)) = strPtr Then
            strPrev = Mid(strText, intPtr - 1, 1)
            If strPrev = " " Or strPrev = "(" Or strPrev = "^" Then
                If IsAlphaUC(Mid(strText, intPtr + Len(strPtr), 1)) Then
                    strPrev = "^"
                    If strPtr = "pp" And InStr(1, strText, "$", vbBinaryCompare) < 1 Then strPrev = "^p"
                    If InStr(1, strText, "$", vbBinaryCompare) < 1 Then strPrev = Nothing
                    If InStr(1, strText, "{}", vbBinaryCompare) >= 1 Then strPrev = Nothing
                    strText = Left(strText, intPtr - 1) & strPrev & Mid(strText, intPtr + Len(strPtr))
                End If
            End If
        End If
        PointerMunge = strText
    End Function
    Private Function ConvertToAsm(ByRef strText As String)
        ConvertToAsm = strText
    End Function
    ''' <summary>
    ''' Puts "_" in front when SmartPrefix is off, when the name starts with a digit (TryParse on a
    ''' single character), or when it starts with a listed keyword written all lower- or all
    ''' upper-case; a name that already starts with "_" is kept. Matching is by prefix, so "format"
    ''' and "ONE" are prefixed while "Step" is not. An empty string raises when its first character
    ''' is read.
    ''' </summary>
    Private Function VarName(ByRef strName As String) As String
        Dim intNum As Short
        If Not m_SmartPrefix Or Integer.TryParse(strName(0), intNum) Then
            VarName = "_" & strName
        Else
            If strName(0) = "_"c Then
                VarName = strName
                ' on not allowed Variable, must begin with letter
            ElseIf strName.StartsWith("abs") Or strName.StartsWith("ABS") Or _
    strName.StartsWith("acs") Or strName.StartsWith("ACS") Or _
    strName.StartsWith("adval") Or strName.StartsWith("ADVAL") Or _
    strName.StartsWith("and") Or strName.StartsWith("AND") Or _
    strName.StartsWith("asc") Or strName.StartsWith("ASC") Or _
    strName.StartsWith("asn") Or strName.StartsWith("ASN") Or _
    strName.StartsWith("atn") Or strName.StartsWith("ATN") Or _
    strName.StartsWith("call") Or strName.StartsWith("CALL") Or _
    strName.StartsWith("case") Or strName.StartsWith("CASE") Or _
    strName.StartsWith("chain") Or strName.StartsWith("CHAIN") Or _
    strName.StartsWith("circle") Or strName.StartsWith("CIRCLE") Or _
    strName.StartsWith("color") Or strName.StartsWith("COLOR") Or _
    strName.StartsWith("colour") Or strName.StartsWith("COLOUR") Or _
    strName.StartsWith("cos") Or strName.StartsWith("COS") Or _
    strName.StartsWith("data") Or strName.StartsWith("DATA") Or _
    strName.StartsWith("def") Or strName.StartsWith("DEF") Or _
    strName.StartsWith("deg") Or strName.StartsWith("DEG") Or _
    strName.StartsWith("dim") Or strName.StartsWith("DIM") Or _
    strName.StartsWith("div") Or strName.StartsWith("DIV") Or _
    strName.StartsWith("draw") Or strName.StartsWith("DRAW") Or _
    strName.StartsWith("ellipse") Or strName.StartsWith("ELLIPSE") Or _
    strName.StartsWith("else") Or strName.StartsWith("ELSE") Or _
    strName.StartsWith("envelope") Or strName.StartsWith("ENVELOPE") Or _
    strName.StartsWith("eor") Or strName.StartsWith("EOR") Or _
    strName.StartsWith("error") Or strName.StartsWith("ERROR") Or _
    strName.StartsWith("eval") Or strName.StartsWith("EVAL") Or _
    strName.StartsWith("exp") Or strName.StartsWith("EXP") Or _
    strName.StartsWith("fill") Or strName.StartsWith("FILL") Or _
    strName.StartsWith("fn") Or strName.StartsWith("FN") Or _
    strName.StartsWith("for") Or strName.StartsWith("FOR") Or _
    strName.StartsWith("gcol") Or strName.StartsWith("GCOL") Or _
    strName.StartsWith("get") Or strName.StartsWith("GET") Or _
    strName.StartsWith("gosub") Or strName.StartsWith("GOSUB") Or _
    strName.StartsWith("goto") Or strName.StartsWith("GOTO") Or _
    strName.StartsWith("if") Or strName.StartsWith("IF") Or _
    strName.StartsWith("inkey") Or strName.StartsWith("INKEY") Or _
    strName.StartsWith("input") Or strName.StartsWith("INPUT") Or _
    strName.StartsWith("install") Or strName.StartsWith("INSTALL") Or _
    strName.StartsWith("int") Or strName.StartsWith("INT") Or _
    strName.StartsWith("len") Or strName.StartsWith("LEN") Or _
    strName.StartsWith("let") Or strName.StartsWith("LET") Or _
    strName.StartsWith("line") Or strName.StartsWith("LINE") Or _
    strName.StartsWith("ln") Or strName.StartsWith("LN") Or _
    strName.StartsWith("local") Or strName.StartsWith("LOCAL") Or _
    strName.StartsWith("log") Or strName.StartsWith("LOG") Or _
    strName.StartsWith("mod") Or strName.StartsWith("MOD") Or _
    strName.StartsWith("mode") Or strName.StartsWith("MODE") Or _
    strName.StartsWith("mouse") Or strName.StartsWith("MOUSE") Or _
    strName.StartsWith("move") Or strName.StartsWith("MOVE") Or _
    strName.StartsWith("next") Or strName.StartsWith("NEXT") Or _
    strName.StartsWith("not") Or strName.StartsWith("NOT") Or _
    strName.StartsWith("on") Or strName.StartsWith("ON") Or _
    strName.StartsWith("openin") Or strName.StartsWith("OPENIN") Or _
    strName.StartsWith("openout") Or strName.StartsWith("OPENOUT") Or _
    strName.StartsWith("openup") Or strName.StartsWith("OPENUP") Or _
    strName.StartsWith("or") Or strName.StartsWith("OR") Or _
    strName.StartsWith("origin") Or strName.StartsWith("ORIGIN") Or _
    strName.StartsWith("oscli") Or strName.StartsWith("OSCLI") Or _
    strName.StartsWith("otherwise") Or strName.StartsWith("OTHERWISE") Or _
    strName.StartsWith("plot") Or strName.StartsWith("PLOT") Or _
    strName.StartsWith("print") Or strName.StartsWith("PRINT") Or _
    strName.StartsWith("private") Or strName.StartsWith("PRIVATE") Or _
    strName.StartsWith("proc") Or strName.StartsWith("PROC") Or _
    strName.StartsWith("rad") Or strName.StartsWith("RAD") Or _
    strName.StartsWith("read") Or strName.StartsWith("READ") Or _
    strName.StartsWith("rectangle") Or strName.StartsWith("RECTANGLE") Or _
    strName.StartsWith("rem") Or strName.StartsWith("REM") Or _
    strName.StartsWith("repeat") Or strName.StartsWith("REPEAT") Or _
    strName.StartsWith("restore") Or strName.StartsWith("RESTORE") Or _
    strName.StartsWith("sgn") Or strName.StartsWith("SGN") Or _
    strName.StartsWith("sin") Or strName.StartsWith("SIN") Or _
    strName.StartsWith("sound") Or strName.StartsWith("SOUND") Or _
    strName.StartsWith("spc") Or strName.StartsWith("SPC") Or _
    strName.StartsWith("sqr") Or strName.StartsWith("SQR") Or _
    strName.StartsWith("step") Or strName.StartsWith("STEP") Or _
    strName.StartsWith("sum") Or strName.StartsWith("SUM") Or _
    strName.StartsWith("swap") Or strName.StartsWith("SWAP") Or _
    strName.StartsWith("sys") Or strName.StartsWith("SYS") Or _
    strName.StartsWith("tan") Or strName.StartsWith("TAN") Or _
    strName.StartsWith("then") Or strName.StartsWith("THEN") Or _
    strName.StartsWith("tint") Or strName.StartsWith("TINT") Or _
    strName.StartsWith("to") Or strName.StartsWith("TO") Or _
    strName.StartsWith("trace") Or strName.StartsWith("TRACE") Or _
    strName.StartsWith("until") Or strName.StartsWith("UNTIL") Or _
    strName.StartsWith("usr") Or strName.StartsWith("USR") Or _
    strName.StartsWith("val") Or strName.StartsWith("VAL") Or _
    strName.StartsWith("vdu") Or strName.StartsWith("VDU") Or _
    strName.StartsWith("when") Or strName.StartsWith("WHEN") Or _
    strName.StartsWith("while") Or strName.StartsWith("WHILE") Or _
    strName.StartsWith("width") Or strName.StartsWith("WIDTH") Then
                'alphabet for on not allowed Variable Name // Basic Commands (minus endof)
                VarName = "_" & strName
            Else
                VarName = strName
            End If
        End If
    End Function
End Class
