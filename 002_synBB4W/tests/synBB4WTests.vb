Imports Xunit

''' <summary>
''' Tests synBB4W by feeding it Visual Basic declaration text and comparing its output strings
''' exactly. Each test builds a fresh instance through NewPlugIn, so option changes never leak
''' between tests. The tests cover the conversion methods for constants, types, enums, functions and
''' subs, and Preview. They also check how the option flags change that output.
''' </summary>
Public Class synBB4WTests
    ' Sets the options the way the host program hands them over.
    Private Shared Function NewPlugIn(Optional autoFormat As Boolean = True, Optional smartPrefix As Boolean = True,
                                      Optional getProcAddress As Boolean = False, Optional charset As Integer = 0,
                                      Optional explConst As Boolean = True) As synBB4W
        ' The defaults are auto-format on, smart prefix on, GetProcAddress off, charset 0 and
        ' explicit constants on. Tests override only the option they check, by name.
        Dim plugIn As New synBB4W()
        plugIn.AutoFormat = autoFormat
        plugIn.SmartPrefix = smartPrefix
        plugIn.GetProcAddress = getProcAddress
        plugIn.Charset = charset
        plugIn.ExplConst = explConst
        Return plugIn
    End Function

    <Fact>
    Public Sub GetConst_ConvertsHexStringsOperatorsAndKeywordNames()
        Dim plugIn = NewPlugIn()
        ' Hex "&H" becomes "&", a trailing "&" type suffix and an "As Long" clause are dropped,
        ' and a quoted value gives the name a "$" suffix.
        Assert.Equal("WM_USER = &400", plugIn.GetConst("WM_USER", "&H400"))
        Assert.Equal("WM_TYPED = &FF", plugIn.GetConst("WM_TYPED As Long", "&HFF&"))
        Assert.Equal("APP_TITLE$ = ""total""", plugIn.GetConst("APP_TITLE", """total"""))
        Assert.Equal("MASK = A OR B AND NOT C", plugIn.GetConst("MASK", "A Or B And Not C"))
        ' With smart prefix on, names such as "color_KEY", "total" and "DIM_MAX" get "_", while
        ' "WM_USER" and "SIZE_ALL" are left as they are.
        Assert.Equal("_color_KEY = 1", plugIn.GetConst("color_KEY", "1"))
        Assert.Equal("SIZE_ALL = (_total + _DIM_MAX)", plugIn.GetConst("SIZE_ALL", "(total + DIM_MAX)"))
    End Sub

    <Fact>
    Public Sub GetType_Renamed_BuildsStructureFromTypeBody()
        Dim body = String.Join(vbCrLf, "    Left As Long ' edge", "    szName As String * 32",
                               "    b(1 To 3) As Byte", "    c(0 To 3) As Byte", "    w As Integer")
        ' Long maps to "%" and Integer to a two-byte "{l&,h&}" pair. Each field line starts and
        ' ends with "\", and a source comment follows the type note. Array bounds are traced as
        ' follows: "1 To 3" gives "3 - 1", "0 To 3" keeps "3", and String * 32 gives "32 - 1".
        Dim expected = String.Join(vbCrLf, "DIM RECT{ \", "\    Left%, \ int32 edge", "\    szName&(32 - 1), \ str",
                                   "\    b&(3 - 1), \ byte", "\    c&(3), \ byte", "\    w{l&,h&} \ int16", "\    }")
        Assert.Equal(expected, NewPlugIn().GetType_Renamed("RECT", body))
        ' An empty body gives a REM line instead of a DIM.
        Assert.Equal("REM Sorry I could not convert EMPTY", NewPlugIn().GetType_Renamed("EMPTY", ""))
    End Sub

    <Fact>
    Public Sub GetEnum_ConvertsHexAndComments()
        ' The output has a REM header, the hex values are converted, a "'" comment becomes ":REM",
        ' and every line ends with vbCrLf.
        Assert.Equal("REM COLORS" & vbCrLf & "Red = &1 :REM note" & vbCrLf & "Green = 2" & vbCrLf,
                     NewPlugIn().GetEnum("COLORS", "Red = &H1 ' note" & vbCrLf & "Green = 2"))
    End Sub

    <Fact>
    Public Sub GetFunc_CallsDeclaredLibraryByName()
        ' The alias is called by its quoted name. The "lp" is stripped from lpText and lpCaption,
        ' and a function result adds "TO ret%".
        Dim expected = String.Join(vbCrLf, "SYS ""MessageBoxA"", hwnd%, \", "\    Text$, \", "\    Caption$, \",
                                   "\    wType% TO ret%", "")
        Assert.Equal(expected, NewPlugIn().GetFunc("MessageBox", """user32"" Alias ""MessageBoxA"" (hwnd&, lpText$, lpCaption$, wType&)&"))
        Assert.Equal("SYS ""GetTickCount"" TO ret%" & vbCrLf, NewPlugIn().GetFunc("GetTickCount", """kernel32"" ()&"))
    End Sub

    <Fact>
    Public Sub GetSub_LoadsUndeclaredLibrary()
        Dim data = """mylib"" Alias ""DoIt"" (n&, x%)"
        ' A library that is not preloaded gets ".dll" appended. It is loaded through FN_LoadDLL by
        ' default, or through GetModuleHandle, LoadLibrary and GetProcAddress when that option is
        ' on.
        Assert.Equal(String.Join(vbCrLf, "DoIt = FN_LoadDLL(""mylib.dll"", ""DoIt"")", "SYS DoIt, n%, \", "\    x%", ""),
                     NewPlugIn().GetSub("DoIt", data))
        Assert.Equal(String.Join(vbCrLf, "SYS ""GetModuleHandle"", ""mylib.dll"" TO `mylib%",
                                 "IF `mylib%=0 SYS ""LoadLibrary"", ""mylib.dll"" TO `mylib%",
                                 "SYS ""GetProcAddress"", `mylib%, ""DoIt"" TO DoIt", "SYS DoIt, n%, \", "\    x%", ""),
                     NewPlugIn(getProcAddress:=True).GetSub("DoIt", data))
        ' "Kernel32" in mixed case is still called directly, with no load step.
        Assert.Equal("SYS ""Sleep"", dwMilliseconds%" & vbCrLf, NewPlugIn().GetSub("Sleep", """Kernel32"" (dwMilliseconds&)"))
    End Sub

    <Fact>
    Public Sub Charset_SwapsAliasEnding()
        Dim data = """user32"" Alias ""SetWindowTextA"" (hwnd&)&"
        ' Charset 1 turns an alias ending in "A" into "W", and charset 0 turns "W" back into "A".
        Assert.Equal("SYS ""SetWindowTextW"", hwnd% TO ret%" & vbCrLf, NewPlugIn(charset:=1).GetFunc("SetWindowText", data))
        Assert.Equal("SYS ""SetWindowTextA"", hwnd% TO ret%" & vbCrLf,
                     NewPlugIn(charset:=0).GetFunc("SetWindowText", data.Replace("TextA", "TextW")))
    End Sub

    <Fact>
    Public Sub AutoFormatOff_CollapsesContinuedLines()
        Dim plugIn = NewPlugIn(autoFormat:=False)
        ' With auto-format off, the continuation lines and the type notes are dropped and
        ' everything joins into one line.
        Assert.Equal("SYS ""MessageBoxA"", hwnd%, Text$, Caption$, wType% TO ret%" & vbCrLf,
                     plugIn.GetFunc("MessageBox", """user32"" Alias ""MessageBoxA"" (hwnd&, lpText$, lpCaption$, wType&)&"))
        Assert.Equal("DIM RECT{ Left%, Top% }", plugIn.GetType_Renamed("RECT", "    Left As Long" & vbCrLf & "    Top As Long"))
    End Sub

    <Fact>
    Public Sub SmartPrefixOff_PrefixesEveryName()
        Dim plugIn = NewPlugIn(smartPrefix:=False)
        ' Every name gets "_", even uppercase ones, and the sub's handle also gets a "%" suffix.
        Assert.Equal("_WM_USER = _BASE + 1", plugIn.GetConst("WM_USER", "BASE + 1"))
        Assert.Equal(String.Join(vbCrLf, "_DoIt% = FN_LoadDLL(""mylib.dll"", ""DoIt"")", "SYS _DoIt%, n%", ""),
                     plugIn.GetSub("DoIt", """mylib"" (n&)"))
    End Sub

    <Fact>
    Public Sub Preview_FollowsAutoFormatAndExplConst()
        Dim full = NewPlugIn().Preview()
        Assert.Contains("\    Param4% \ int32", full)
        Assert.Contains("REM _test% = FN_LoadDLL", full)
        ' Turning off explicit constants removes the library-loading line entirely, instead of
        ' leaving it as a REM.
        Dim plain = NewPlugIn(autoFormat:=False, explConst:=False).Preview()
        Assert.Contains("DIM _TEST{ Param1%, Param2%, Param3%, Param4% }", plain)
        Assert.DoesNotContain("FN_LoadDLL", plain)
    End Sub
End Class
