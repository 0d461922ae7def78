Imports System.Runtime.InteropServices

''' <summary>
''' Wraps Win32 and OLE Automation date, time and locale calls, and formats elapsed milliseconds as
''' text for display.
''' </summary>
Module m_TimeDate

#Region "DECLARATIONS"
    'date time stuff....
    Public Structure FILETIME
        ''' <summary>
        ''' The low 32 bits come first, as in the native layout. A half with its top bit set reads
        ''' as a negative Integer, which is harmless while the value is only handed back to the API.
        ''' </summary>
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Field order and Short width must match the native 16-byte layout. wDayOfWeek sits between
    ''' wMonth and wDay, so reordering the fields would shift every value after it.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    'Return codes
    Public Const S_OK = 0
    ''' <summary>
    ''' HRESULTs that VarDateFromStr can return. Hex literals that fill 32 bits are Integer in VB,
    ''' so these come out negative and compare directly with the Integer return value.
    ''' </summary>
    Public Const DISP_E_BADVARTYPE = &H80020008
    Public Const DISP_E_OVERFLOW = &H8002000A
    Public Const DISP_E_TYPEMISMATCH = &H80020005
    Public Const E_INVALIDARG = &H80070057
    Public Const E_OUTOFMEMORY = &H8007000E

    'For the DateFromString function
    Public Const LOCALE_ALL = &H0
    ''' <summary>
    ''' These are dwFlags values for EnumSystemLocalesEx, while LOCALE_SLANGUAGE and the names below
    ''' are LCType values. LOCALE_SUPPLEMENTAL and LOCALE_SLANGUAGE can share the value 2 because
    ''' they go to different parameters.
    ''' </summary>
    Public Const LOCALE_WINDOWS = &H1
    Public Const LOCALE_SUPPLEMENTAL = &H2
    Public Const LOCALE_ALTERNATE_SORTS = &H4
    Public Const LOCALE_REPLACEMENT = &H8
    Public Const LOCALE_NEUTRALDATA = &H10
    Public Const LOCALE_SPECIFICDATA = &H20
    Public Const LOCALE_SLANGUAGE = &H2  'Legacy ID. Use LOCALE_SNAME instead
    Public Const LOCALE_NAME_MAX_LENGTH = &H55

    ''' <summary>
    ''' DATE_ flags are for the date format calls and TIME_NOSECONDS is for EnumTimeFormatsEx.
    ''' TIME_NOSECONDS and DATE_LONGDATE can share the value 2 for the same reason.
    ''' </summary>
    Public Const DATE_SHORTDATE = &H1
    Public Const DATE_LONGDATE = &H2
    Public Const TIME_NOSECONDS = &H2

    Public Const LCID_INSTALLED = &H1              'Installed LCID"s only
    Public Const LCID_SUPPORTED = &H2              'Supported LCID"s only
    Public Const LCID_ALTERNATE_SORTS = &H4        'Alternate sort LCID"s
    Public Const LOCALE_ILANGUAGE = &H1      'use LOCALE_SNAME
    Public Const LOCALE_SENGLANGUAGE = &H1001     'use LOCALE_SENGLISHLANGUAGENAME
    Public Const LOCALE_SISO639LANGNAME = &H59       'ISO 639 Language Name
    Public Const LOCALE_SISO3166CTRYNAME = &H5A       'ISO 3166 Country Name

    'VarDateFromStr converts a STRING to a Date. This can be used to verify if a value
    '  given by the user as text is in fact the type of data assumed
    Public Declare Unicode Function VarDateFromStr Lib "oleaut32.dll" (ByVal psDateIn As String,
                        ByVal lcid As Integer, ByVal uwFlags As Integer,
                        ByRef dtOut As Date) As Integer

    'Time and Date stuff
    Public Declare Function DosDateTimeToFileTime Lib "kernel32" (ByVal wFatDate As Short,
                        ByVal wFatTime As Short,
                        ByRef lpFileTime As FILETIME) As Boolean
    Public Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME,
                        ByRef lpLocalFileTime As FILETIME) As Boolean
    Public Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME,
                        ByRef lpSystemTime As SYSTEMTIME) As Boolean

    'for getting the local time without messing with the system clock 
    Public Declare Sub GetLocalTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)

    'Needed to return the LCID from GetUserDefaultLCID
    Public Declare Function GetUserDefaultLCID Lib "kernel32" () As Integer

    ' Gets locale info for a LCTYPE. Saved in lpLocaleInfo. Returns Integer.
    ' Use GetLastError to check for errors.
    ' If cchLocaleInfo =0 just returned needed size of lpLocaleInfo
    Public Declare Unicode Function GetLocaleInfoEx Lib "kernel32" (ByVal lpLocaleName As String,
                        ByVal LCType As Integer, ByVal lpLCData As String,
                        ByVal cchData As Integer) As Integer
    ''' <summary>
    ''' Returns the number of characters written, counting the terminating null, or 0 on failure.
    ''' </summary>
    Public Declare Unicode Function GetUserDefaultLocaleName Lib "kernel32" (ByVal lpLocaleName As String,
                        ByVal cchLocaleName As Integer) As Integer

#Region "Locale Ex Enumerations"
    ''' <summary>
    ''' Arg1 points to a null-terminated Unicode locale name because the declare below is Unicode.
    ''' The callback returns True to keep enumerating and False to stop.
    ''' </summary>
    Public Delegate Function LocaleEnumprocex(ByVal Arg1 As IntPtr, ByVal Arg2 As Integer, ByVal Arg3 As IntPtr) As Boolean
    ' Make sure you set Unicode instead of Ansi
    ' EnumSystemLocalesEx is used so that we can gather extended locale information
    ' EnumSystemLocales does not return extended locales windows 7 and above
    Public Declare Unicode Function EnumSystemLocalesEx Lib "Kernel32.dll" (ByVal lpLocaleEnumProcEx As LocaleEnumprocex,
                        ByVal dwFlags As Integer,
                        ByVal lParam As IntPtr,
                        ByVal lpReserved As IntPtr) As Boolean
    'Enumerates date formats. Asks for a callback function: EnumDateFormatsProcExEx and you
    'must pass in a Locale name. Use GetThreadLocale ... SetThreadLocale...Ne. Change the 
    'Thread locale and Wallah!
    Public Delegate Function EnumDateFormatsProcExEx(ByVal lpDateFormatString As IntPtr, ByVal CalendarID As Integer,
                        ByVal lParam As IntPtr) As Boolean
    ''' <summary>
    ''' Each call to the callback passes a pointer to one Unicode format string. That pointer is
    ''' valid only during that call, so copy it to a String before returning.
    ''' </summary>
    Public Declare Unicode Function EnumDateFormatsExEx Lib "Kernel32.dll" (ByVal lpDateFmtEnumProcExEx As EnumDateFormatsProcExEx,
                        ByVal lpLocaleName As String,
                        ByVal dwFlags As Integer,
                        ByVal lParam As IntPtr) As Boolean

    ' Enumerates time formats. Asks for a callback function: EnumTimeFormatsProcEx and a Locale Name
    Public Delegate Function EnumTimeFormatsProcEx(ByVal lpTimeFormatString As IntPtr,
                        ByVal lParam As IntPtr) As Boolean
    'lpReserved is the method to enumerate all the alternative calendars, if any are defined in Windows 
    Public Declare Unicode Function EnumTimeFormatsEx Lib "Kernel32.dll" (ByVal lpTimeFmtEnumProcEx As EnumTimeFormatsProcEx,
                        ByVal lpLocaleName As String,
                        ByVal dwFlags As Integer,
                        ByVal lParam As IntPtr) As Boolean

#End Region

#Region "Locale Enumerations"
    ' Get all locales yes this is a call back function... that will impress your friends ;-)
    Public Delegate Function EnumLocalesProc(ByVal lpLocaleString As IntPtr) As Boolean
    ''' <summary>
    ''' Alias pins the wide entry point, so the callback receives a pointer to a Unicode string.
    ''' </summary>
    Public Declare Unicode Function EnumSystemLocales Lib "Kernel32.dll" Alias "EnumSystemLocalesW" (ByVal lpLocaleEnumProc As EnumLocalesProc,
                        ByVal dwFlags As Integer) As Boolean
    ' gets locale info. Asks for LocaleID(eg. 1033 for English - United States). LCType = Int,
    ' output buffer and length.  Returns Int buffer length
    ' in wide characters. Use GetLastError to check for errors
    ' If cchData = 0, function simply returns required
    ' size of the buffer. No information is modified in buffer
    Public Declare Unicode Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoW" (ByVal Locale As Integer,
                        ByVal LCType As Integer,
                        ByVal lpLCData As String, ByVal cchData As Integer) As Integer

#End Region
#End Region

#Region "FUNCTIONS"
#Region "GetLocaleInfoEx_My"
    '=============================================================================================================
    ' GetLocaleInfoEx_My
    '=============================================================================================================
    ' Purpose: Returns a specific buffer as a string from the information of a locale ID or locale name.
    '             Use GetLastError() to check for an error in API call.
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    '   ByVal lpLocaleName As String    - Locale name
    '  ByVal dwLCType As Int                       - One of the values 
    '                                                                    found here: http://goo.gl/q39Ve
    ' Examples: GetLocaleInfoEx_My("es-MX",LOCALE_SISO639LANGNAME)
    '              GetLocaleInfoEx_My("en-US",LOCALE_SISO3166CTRYNAME)
    '=============================================================================================================
    Public Function GetLocaleInfoEx_My(ByVal lpLocaleName As String,
                                   ByVal dwLCType As Integer) As String
        Dim ret As Integer
        Dim lpLCData_My As String = ""
        GetLocaleInfoEx_My = ""
        ' request the buffer size as number of wide characters
        ret = GetLocaleInfoEx(lpLocaleName, dwLCType, lpLCData_My, Len(lpLCData_My))
        If ret > 0 Then
            ' The buffer is sized to exactly the count just returned, so the second call fits.
            lpLCData_My = Space(ret)
            ret = GetLocaleInfoEx(lpLocaleName,
                        dwLCType, lpLCData_My, Len(lpLCData_My))
            If ret > 0 Then
                ' ret counts the terminating null, so Left$ with ret - 1 drops it. For "en-US"
                ' with LOCALE_SISO639LANGNAME, ret is 3 and the result is "en".
                GetLocaleInfoEx_My = Left$(lpLCData_My, ret - 1)
            End If
        End If
    End Function
#End Region

#Region "GetUserDefaultLocaleName_My"
    '=============================================================================================================
    ' GetUserDefaultLocaleName_My
    '=============================================================================================================
    ' Purpose: Gets user-defined Locale Name from the Region and Language settings in computer settings.
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    ' Examples:  GetUserDefaultLocaleName_My()
    '=============================================================================================================
    Public Function GetUserDefaultLocaleName_My() As String
        Dim ret As Integer
        Dim lpDefLocaleName As String = ""
        ' Reserve enough space because we wouldn't want to reserve more
        lpDefLocaleName = Space(LOCALE_NAME_MAX_LENGTH)
        ret = GetUserDefaultLocaleName(lpDefLocaleName, Len(lpDefLocaleName))
        If ret > 0 Then
            ' ret includes the null. For "en-US", ret is 6 and five characters are returned.
            GetUserDefaultLocaleName_My = Left$(lpDefLocaleName, ret - 1)
        Else
            ' An empty string means the call failed.
            GetUserDefaultLocaleName_My = ""
        End If
    End Function
#End Region

#Region "GetLocaleInfo_My"
    '=============================================================================================================
    ' GetLocaleInfo_My
    '=============================================================================================================
    ' Purpose: Returns a specific buffer as a string from the information of a locale ID.
    '             Use GetLastError() to check for an error in API call.
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    '   ByVal dwLocaleID As Integer    - Locale ID.
    '  ByVal dwLCType As Int               - One of the values 
    '                                                         found here: http://goo.gl/rgpCX
    ' Examples: GetLocaleInfo_My(1033, LOCALE_SLANGUAGE) 
    '=============================================================================================================
    Public Function GetLocaleInfo_My(ByVal dwLocaleID As Integer,
                                    ByVal dwLCType As Integer) As String
        Dim ret As Integer
        Dim lpLCData_My As String = ""
        GetLocaleInfo_My = ""

        ' Request buffer size
        ret = GetLocaleInfo(dwLocaleID, dwLCType, lpLCData_My, Len(lpLCData_My))
        If (ret > 0) Then
            ' Get the Data from call using allocated space
            lpLCData_My = Space(ret)
            ret = GetLocaleInfo(dwLocaleID, dwLCType, lpLCData_My, Len(lpLCData_My))
            If (ret > 0) Then
                ' return the data without the terminating null character
                GetLocaleInfo_My = Left$(lpLCData_My, ret - 1)
            End If
        End If

    End Function
#End Region

#Region "DateFromString"
    '=============================================================================================================
    ' DateFromString
    '=============================================================================================================
    ' Purpose: Converts a VB string to a VB Date. Accepts month names, short dates, long dates, ...
    '          and it will even translate a ISO 8601 date (eg. 2003-02-08)
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    '   sDate As String - String expression representing a date/time value. For those times when LCID is needed
    '  but not given use "" to replace LCID
    'Usage:    Dim dtmLetterDate as Date = DateFromString(txtLetterDate.text)
    '          Text that is not a date throws the error VarDateFromStr reports (e.g. DISP_E_TYPEMISMATCH).
    '=============================================================================================================
    Public Function DateFromString(ByVal sDateIn As String) As Date
        'The VarDateFromStr routine converts a STRING to a Date. This can be used to verify if a value
        'given by the user as text is in fact the type of data assumed      
        'sLCID may be LOCALE_SYSTEM_DEFAULT, LOCALE_USER_DEFAULT, or the result of GetUserDefaultLCID()
        Dim lRetval As Integer
        Dim dtOut As Date
        ' Parsing follows the user's regional settings. "01/02/2003" becomes 2 January under a
        ' month-first locale and 1 February under a day-first one.
        lRetval = VarDateFromStr(sDateIn, GetUserDefaultLCID(), &H80000000, dtOut)
        If lRetval <> 0 Then Marshal.ThrowExceptionForHR(lRetval)
        'GetUserDefaultLCID will check your LCID. LOCALE_USER_DEFAULT gives invalid results
        Return dtOut
    End Function
#End Region

#Region "GetTimeWithMs"
    '=============================================================================================================
    ' GetTimeWithMs
    '=============================================================================================================
    ' Purpose: Get string with local time including milliseconds
    ' Usage:    debug.print GetTimeWithMs()
    '=============================================================================================================
    Public Function GetTimeWithMs() As String
        Dim typ_SysTime As SYSTEMTIME
        Dim s_local_time_ms As String
        GetLocalTime(typ_SysTime)
        ' The hour is not zero-padded, so the string width varies: 9:05:03.007 against
        ' 13:05:03.007.
        s_local_time_ms = typ_SysTime.wHour & ":" & Format$(typ_SysTime.wMinute, "00") & ":" & Format$(typ_SysTime.wSecond, "00") & "." & Format$(typ_SysTime.wMilliseconds, "000")
        Return s_local_time_ms
    End Function
#End Region

#Region "GetDateTimeWithMs"
    '=============================================================================================================
    ' GetDateTimeWithMs
    '=============================================================================================================
    ' Purpose: Get string with local date and time including milliseconds
    ' Usage:    debug.print GetDateTimeWithMs()
    '=============================================================================================================
    Public Function GetDateTimeWithMs() As String
        Dim typ_SysTime As SYSTEMTIME
        Dim sDateTimeWithMs As String
        GetLocalTime(typ_SysTime)
        ' The pattern is MM.DD.YYYY@HH:mm:ss.fff, with every field zero-padded to a fixed width.
        sDateTimeWithMs = Format$(typ_SysTime.wMonth, "00") & "." & Format$(typ_SysTime.wDay, "00") & "." & Format$(typ_SysTime.wYear, "0000") & "@" & Format$(typ_SysTime.wHour, "00") & ":" & Format$(typ_SysTime.wMinute, "00") & ":" & Format$(typ_SysTime.wSecond, "00") & "." & Format$(typ_SysTime.wMilliseconds, "000")
        Return sDateTimeWithMs
    End Function
#End Region

#Region "fFileTimeToVBATime"
    '=============================================================================================================
    ' fFileTimeToVBATime
    '=============================================================================================================
    ' Purpose: Converts a Win32 API FILETIME to a Date
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    '=============================================================================================================
    Public Function fFileTimeToVBATime(ftFileTime As FILETIME, Optional fLocal As Boolean = True) As Date
        '      Converts a Win32 API FILETIME to VBA date.
        '     Parameters:
        '         ftFileTime - 64-bit value representing the number of
        '                      100-nanosecond intervals that have elapsed
        '                      since the year 1601.
        '         [in, optional]fLocal - Set to True to get a local
        '                          adjusted time instead of Coordinated
        '                          Universal Time (UTC). Such as EST
        '                          adjusted for Daylight's savings...
        Dim stSysTime As SYSTEMTIME
        Dim ftLocal As FILETIME
        'Initialize the return value
        fFileTimeToVBATime = Nothing
        If fLocal Then
            'If you expect a value adjusted for local
            'time a the value UTC establish by the Win API,
            'pass the optional parameter with True
            FileTimeToLocalFileTime(ftFileTime, ftLocal)
            ' ftFileTime is passed ByVal, so this overwrites only the local copy. The caller's
            ' structure stays in UTC.
            ftFileTime = ftLocal
        End If
        If FileTimeToSystemTime(ftFileTime, stSysTime) Then
            fFileTimeToVBATime = fSysTimeToVBATime(stSysTime)
        End If
    End Function

    ''' <summary>
    ''' The date and time are joined as text and converted back to Date through the current culture.
    ''' This needs Option Strict Off. wMilliseconds is dropped, so two file times within the same
    ''' second give equal Dates.
    ''' </summary>
    Private Function fSysTimeToVBATime(stSysTime As SYSTEMTIME) As Date
        '     Converts a Win API SYSTEMTIME structure to VBA date.
        '    Parameters:
        '        stSysTime - a SYSTEMTIME structure.
        'The item wMilliseconds, and wDayOfWeek are not returned.
        fSysTimeToVBATime = DateSerial(stSysTime.wYear, stSysTime.wMonth, stSysTime.wDay) & Chr(32) & TimeSerial(stSysTime.wHour, stSysTime.wMinute, stSysTime.wSecond)
    End Function
#End Region

#Region "TimeFromMilliseconds"
    '=============================================================================================================
    ' TimeFromMilliseconds
    '=============================================================================================================
    ' Purpose: Returns a string "hh:mm:ss:xx" containing human-readable time from milliseconds
    '          (hours are left out when zero)
    ' Notes:    TimeFromMilliseconds(4622500) returns "01:17:02:50"
    '=============================================================================================================
    Public Function TimeFromMilliseconds(ByVal the_ms As Integer) As String
        Dim i_hours As Integer
        Dim i_minutes As Integer
        Dim i_seconds As Integer
        Dim i_miliseconds As Integer
        Dim s_time As String
        i_hours = the_ms \ 3600000
        i_minutes = (the_ms \ 60000) Mod 60
        i_seconds = (the_ms \ 1000) Mod 60
        i_miliseconds = the_ms Mod 1000
        ' Hours are omitted when zero: 62500 gives "02:50" with no leading hour field. The last
        ' field is tenths times 10, so its second digit is always 0, and 4622590 also gives
        ' "01:17:02:50".
        s_time = IIf(i_hours > 0, Format$(i_hours, "00:"), "") & Format$(i_minutes, "00:") & Format$(i_seconds, "00:") & Format$((i_miliseconds \ 100) * 10, "00")
        Return s_time
    End Function
#End Region

#Region "TimeMinSecFromMilliseconds"
    '=============================================================================================================
    ' TimeMinSecFromMilliseconds
    '=============================================================================================================
    ' Purpose: Returns a string "mm:ss" containing human-readable time from milliseconds
    '          Given 2532000 milliseconds returns "42:12"(meaning 42 minutes and 12 seconds)
    '=============================================================================================================
    Public Function TimeMinSecFromMilliseconds(ByVal the_ms As Integer) As String
        Dim i_hours As Integer
        Dim i_minutes As Integer
        Dim i_seconds As Integer
        Dim i_miliseconds As Integer
        Dim s_time As String
        i_hours = the_ms \ 3600000
        i_minutes = (the_ms \ 60000) Mod 60
        i_seconds = (the_ms \ 1000) Mod 60
        i_miliseconds = the_ms Mod 1000
        'round up seconds
        If i_miliseconds > 500 Then
            ' Only more than 500 ms rounds up. 2532501 gives "42:13", but 2532500 gives "42:12".
            i_seconds += 1
        End If
        'convect 60 seconds to minutes 
        If i_seconds = 60 Then
            ' Rounding can push seconds to 60, which carries into the minute: 59600 gives "1:00".
            i_minutes += 1
            i_seconds = 0
        End If
        ' Hours are folded into minutes, so the result can pass 59: 3725600 gives "62:06".
        i_minutes = i_hours * 60 + i_minutes
        ' Minutes are not padded, so 5000 gives "0:05".
        s_time = Format$(i_minutes, "0:") & Format$(i_seconds, "00")
        Return s_time
    End Function
#End Region

#Region "TimeSecFromMilliseconds"
    '=============================================================================================================
    ' TimeSecFromMilliseconds
    '=============================================================================================================
    ' Purpose: Returns a string "sss.x" containing time in seconds
    '          Given 72500ms returns "72.5 s"
    '=============================================================================================================
    Public Function TimeSecFromMillisecondsStr(ByVal the_ms As Integer) As String
        Dim i_seconds As Integer
        Dim i_miliseconds As Integer
        Dim s_time As String
        ' Tenths are truncated, not rounded: 72599 gives "72.5 s".
        i_seconds = the_ms \ 1000
        i_miliseconds = the_ms Mod 1000
        s_time = i_seconds & "." & Format$(i_miliseconds \ 100, "0") & " s"
        Return s_time
    End Function
#End Region
#End Region
End Module
