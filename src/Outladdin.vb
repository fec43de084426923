' Outlook add-in logic that files Outlook items into an archive run by a local client reached over
' HTTP on localhost. The items are either the ones selected in the explorer or new items in the
' Sent Items folder. At start-up, startfinished reads localized texts from language.ini beside the
' DLL, can open a debug log, and connects ItemAdd handlers to Sent Items and to up to two folders
' named in the registry. The toolbar handlers and the ItemAdd handlers follow the same steps:
' check the client port in the registry, make sure the client answers, and read the filing
' configuration with ReadConfig. They then save the item to fixed .msg/.eml temp files plus
' numbered attachment files, call a script URL, and act on an OK reply by deleting the item or
' prefixing its subject. Shared fields carry the cached configuration, the bCheckConfig switch
' that decides whether ReadConfig asks the client again, and the converter path, and every item
' reuses the same temp file names one after another.
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports RegEx = System.Text.RegularExpressions.Regex
Imports WinHttp

''' <summary>
''' Holds all add-in state in one instance: its public Subs are the entry points, and its WithEvents
''' fields route Outlook events to the Handles-marked Subs below.
''' </summary>
Public Class Outladdin
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const GENERIC_READ As Integer = &H80000000
    Const INVALID_HANDLE_VALUE As Short = -1
    Const OPEN_ALWAYS As Short = 4
    Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    ''' <summary>
    ''' Win32 version record for GetVersionEx; dwOSVersionInfoSize must hold the structure's byte
    ''' size before the call, or the API refuses to fill it.
    ''' </summary>
    Private Structure OSVERSIONINFO
        Public dwOSVersionInfoSize As Integer  'Size of this data structure
        Public dwMajorVersion As Integer       'ie NT 3.51, dwMajorVersion contains 3
        Public dwMinorVersion As Integer       'ie NT 3.51, dwMinorVersion contains 51
        Public dwBuildNumber As Integer        'NT: build number of the OS
        '         'Win9x: build number of the OS in low-order word.
        '         '      High-order word contains major & minor ver nos.
        Public dwPlatformID As Integer         'Identifies the operating system platform.
        ''' <summary>
        ''' Marshalled inline as 128 characters so the managed layout matches the fixed-size
        ''' service-pack text field of the ANSI structure.
        ''' </summary>
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Public szCSDVersion() As Char
    End Structure
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    ''' <summary>
    ''' Writes the temp path into the caller's preallocated string; callers pass a buffer of 255 NUL
    ''' characters with a size of 250 and then cut the result at the first NUL.
    ''' </summary>
    Private Declare Function GetTempPathA Lib "kernel32" (ByVal intBuf As Integer, ByVal TempPath As String) As Integer
    Private Declare Function ShellExecute Lib "Shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Declare Sub GetLocalTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME)
    Private Declare Function GetLastError Lib "kernel32.dll" () As Integer

    Private Declare Function MessageBoxA Lib "user32" (ByVal hWnd As Integer, ByVal lpstr1 As String, ByVal lpStr2 As String, ByVal lpdwType As Integer) As Short
    ''' <summary>
    ''' Used for self-closing notices: callers pass 3000 milliseconds, so the box disappears after
    ''' three seconds without the user clicking.
    ''' </summary>
    Private Declare Function MessageBoxTimeoutA Lib "user32.dll" (ByVal hwnd As Long, ByVal lpText As String, ByVal lpCaption As String, ByVal uType As Long, ByVal wLanguageID As Long, ByVal lngMilliseconds As Long) As Long
    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetVersion Lib "kernel32" () As Integer

    ''' <summary>
    ''' Two aliases of SystemParametersInfoA that differ only in how pvParam travels: by value for
    ''' setting a parameter, by reference for receiving one.
    ''' </summary>
    Private Declare Function SetSystemParametersInfoA Lib "user32" Alias "SystemParametersInfoA" (ByVal UiAction As Integer, ByVal UiParam As Integer, ByVal pvParam As Integer, ByVal flag As Integer) As Boolean
    ' Lesen der Systemparameter
    Private Declare Function GetSystemParametersInfoA Lib "user32" Alias "SystemParametersInfoA" (ByVal UiAction As Integer, ByVal UiParam As Integer, ByRef pvParam As Integer, ByVal flag As Integer) As Boolean
    Public Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' The two ANSI declarations fill a space-padded String buffer (used by OBSALINGetIniEntry and
    ''' OBSALINGetIniEntry1); the Auto declaration fills a StringBuilder and is used by the W
    ''' variants.
    ''' </summary>
    Private Declare Function GetPrivateProfileStringA Lib "kernel32" (ByVal lpIniSectionName As String, ByVal lpIniKeyName As String, ByVal lpIniDefault As String, ByVal lpIniReturnedString As String, ByVal nSize As Integer, ByVal lpIniFileName As String) As Integer
    Private Declare Function OBSALINGetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpIniSectionName As String, ByVal lpIniKeyName As String, ByVal lpIniDefault As String, ByVal lpIniReturnedString As String, ByVal nSize As Integer, ByVal lpIniFileName As String) As Integer
    ''' <summary>
    ''' Declare Auto binds to the Unicode entry point on current Windows, so non-ASCII characters in
    ''' language.ini reach the W readers intact.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Integer, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function OBSALINRegOpenKey Lib "advapi32" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpszSubKey As String, ByRef phkResult As Integer) As Integer

    Private Declare Function OBSALINRegCloseKey Lib "advapi32.dll" Alias "RegCloseKey" (ByVal hKey As Integer) As Integer
    Private Declare Function OBSALINRegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpszValueName As String, ByVal dwReserved As Integer, ByRef lpdwType As Integer, ByRef lpbData As Integer, ByRef cbData As Integer) As Integer

    Private Declare Function Sleep Lib "kernel32" (ByVal dwMilliSec As Long) As Object

    ''' <summary>
    ''' Debug log writer; it stays Nothing unless Debug=1 is set, and w_log checks it before every
    ''' write.
    ''' </summary>
    Public dfile As System.IO.StreamWriter 'declaration of streamwriter object called DFILE
    Private fHandle As Integer

    ''' <summary>
    ''' Localized messages filled by ReadIni from the language.ini section named after the client's
    ''' language; each key has a built-in fallback text used when the key is missing.
    ''' </summary>
    Private sErrorArchiveTransfer As String
    Private sErrorIntrayTransfer As String
    Private sErrorSetIndexFieldInIntray As String
    Private sErrorSetNameInIntray As String
    Private sErrorSetDateInIntray As String
    Private sErrDeleteAttFolder As String
    Private sFolderIn As String
    Private sFolderOut As String
    Private sUnKnown As String
    Private OL_ObsalinPostboxTransfer As String
    ''' <summary>
    ''' Filing settings parsed from the client's configuration reply in ReadConfig: a format of "0"
    ''' turns attachment export off, and a non-empty prefix enables both the skip check and subject
    ''' prefixing. Both are empty until the first successful silent read.
    ''' </summary>
    Private sCfg_Format As String
    Private sCfg_Prefix As String
    Private sAdditionalSentMail_FolderPath As String
    Private sAdditionalSentMail_FolderPath1 As String
    ''' <summary>
    ''' Cfg_Flag holds the bit mask from the reply; Cfg_OutlDelete mirrors bit 8, Cfg_OutlAutoSave
    ''' bit 64 and Cfg_OutlSaveEmbedded bit 512.
    ''' </summary>
    Private Cfg_Flag As Long
    Private Cfg_OutlDelete As Boolean
    Private Cfg_OutlAutoSave As Boolean
    Private Cfg_OutlSaveEmbedded As Boolean = False
    ''' <summary>
    ''' When True, the next ReadConfig call asks the client for its configuration; a successful
    ''' silent read sets it False, so later calls reuse the cached values.
    ''' </summary>
    Private bCheckConfig As Boolean
    ''' <summary>
    ''' Set when the user answers No to the start-the-client prompt during auto-save; it is never
    ''' reset in this class, so later sent items are ignored for the life of this instance.
    ''' </summary>
    Private bNoAutosaveForThisSession As Boolean = False
    ''' <summary>
    ''' One-shot handshake between the additional-folder handlers and objMailItems_ItemAdd: set just
    ''' before the shared call, consumed and cleared inside it.
    ''' </summary>
    Private bIsAdditionalSentMailItem As Boolean = False
    ''' <summary>
    ''' Full path of the msg-to-eml converter beside the DLL; startfinished picks the X64 file name
    ''' in a 64-bit process.
    ''' </summary>
    Private sMsgEmlConverterExe As String
    Private sProfileName As String

    ''' <summary>
    ''' WithEvents fields: assigning an object connects its events to the matching Handles Subs, and
    ''' replacing or clearing the field disconnects them. The Items fields also keep those
    ''' collections referenced, so their ItemAdd events keep firing.
    ''' </summary>
    Private WithEvents objOutlook As Microsoft.Office.Interop.Outlook.Application
    Private WithEvents objNS As Microsoft.Office.Interop.Outlook.NameSpace
    Private WithEvents objExpl As Microsoft.Office.Interop.Outlook.Explorer
    Private WithEvents objMailItems As Microsoft.Office.Interop.Outlook.Items
    Private WithEvents objAdditionalMailItems As Microsoft.Office.Interop.Outlook.Items
    Private WithEvents objAdditionalMailItems1 As Microsoft.Office.Interop.Outlook.Items
    Private WithEvents myOutl As Microsoft.Office.Interop.Outlook.Explorer


    Public Sub test()

        MsgBox("Button gedrückt")

    End Sub

    Private Sub myOutl_SelectionChange() Handles myOutl.SelectionChange

    End Sub


    ''' <summary>
    ''' Shutdown routine: it refreshes or clears the explorer reference and clears the namespace,
    ''' and closes the log last so that every earlier w_log line still reaches the file.
    ''' </summary>
    Public Sub uninit(ByVal app As Microsoft.Office.Interop.Outlook.Application)

        w_log("In function UnInitHandler")

        ' ActiveExplorer is only queried while at least one explorer window exists; with none
        ' left, the field is cleared instead.
        If objOutlook.Explorers.Count >= 1 Then
            objExpl = objOutlook.ActiveExplorer()
        Else
            w_log("Set objExpl = Nothing")
            objExpl = Nothing
        End If

        w_log("Set objNS = Nothing")
        objNS = Nothing

        w_log("End function UnInitHandler, debug finished")

        w_log("Uninit application")

        w_log("Close log file")
        ' The writer is closed only if debug logging was switched on at start-up.
        If Not dfile Is Nothing Then dfile.Close()


    End Sub

    Private Sub objOutlook_MAPILogonComplete() Handles objOutlook.MAPILogonComplete


    End Sub

    ''' <summary>
    ''' Start-up sequence, and the order matters: the log is opened first so that every later step
    ''' is logged, and ReadIni runs before any localized message is needed. objOutlook must be set
    ''' before the explorer and namespace are fetched, and objNS before GetOutlookFolder resolves
    ''' the extra folders. The optional debug log is opened only when Debug=1 appears in the System
    ''' section of language.ini.
    ''' </summary>
    Public Sub startfinished(ByVal app As Object)

        Dim bIs64bit As Boolean = False
        Dim sPath, sIni, sKey As String
        Dim sLang As String
        Dim sSelPar As String

        bDebugMode = True

        sIni = GetIniFilePath()
        ' With Debug=1 in the System section of language.ini, every w_log call appends to
        ' ObsalinAddinJC.log in the temp folder. Without it dfile stays Nothing and w_log does
        ' nothing.
        If OBSALINGetIniEntryW(sIni, "System", "Debug", "0") = "1" Then
            Dim sTmpConfiguration As String
            Dim sTmpLog As String
            Dim iLogFN As Integer
            ' The log goes to the user's temp folder and is opened in append mode, so successive
            ' Outlook sessions accumulate in one file.
            sTmpLog = IO.Path.GetTempPath() & "ObsalinAddinJC.log"
            sLang = ObsalinGetMacroLanguageJC()
            ' The DebugMode text has its %s replaced by the log path; with the fallback text the
            ' user sees the note followed by the full path of the log file.
            MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "DebugMode", "Note:" & vbCrLf & vbCrLf & "Debug mode, log file name: %s", sTmpLog), vbOKOnly, "OBSALIN Message")
            dfile = My.Computer.FileSystem.OpenTextFileWriter(sTmpLog, True)
            dfile.AutoFlush = True
            bDebugMode = True
            ' Two empty lines separate this session from earlier ones in the appended log.
            w_log("")
            w_log("")
            w_log("OpenTmpFile: " & sTmpLog)
        End If

        w_log("Start function startfinished")

        w_log("Read ini file now")
        ' Loads every localized message before later steps can need one.
        ReadIni()

        w_log("Set application object")
        ' Assigning the WithEvents field connects the application's ItemSend and MAPILogonComplete
        ' handlers.
        objOutlook = app

        w_log("Get active explorer object")
        objExpl = objOutlook.ActiveExplorer()

        w_log("Get name space mapi")
        objNS = objOutlook.GetNamespace("MAPI")

        w_log("Get folder sentmails")
        ' From this assignment on, every item added to the default Sent Items folder raises
        ' objMailItems_ItemAdd, which runs the automatic filing path.
        objMailItems = objNS.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items

        sProfileName = objNS.CurrentProfileName
        w_log("Current profile name = " & sProfileName)

        ' Forces the first ReadConfig call of the session to query the client instead of returning
        ' 2.
        bCheckConfig = True

        ' Name of the folder that contains Sent Items (the mailbox or store level); it is only
        ' written to the log.
        sSelPar = objNS.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Parent.Name.ToString

        w_log("Owner SentMail: " & sSelPar)

        ' Makes sure the Macros key exists; CreateSubKey opens the key unchanged if it is already
        ' there.
        Registry.CurrentUser.CreateSubKey("Software\OBSALIN Digital\Macros")

        ' Only the exact string "1" enables auto-save here; a missing value reads as the default
        ' "0". ReadConfig later overwrites both the field and this registry value from the
        ' client's flag.
        If CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "0")) = "1" Then
            w_log("Outlook_SaveSentMail = true")
            Cfg_OutlAutoSave = True
        Else
            w_log("Outlook_SaveSentMail = false")
            Cfg_OutlAutoSave = False
        End If

        ' Registry.GetValue returns Nothing when the key is missing, and a Nothing string compares
        ' equal to "" in Visual Basic, so both a missing key and a missing value skip the hook.
        sAdditionalSentMail_FolderPath = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "AdditionalSentMail_FolderPath", "")
        If sAdditionalSentMail_FolderPath <> "" Then
            w_log("AdditionalSentMail_FolderPath = " & sAdditionalSentMail_FolderPath)
            ' If GetOutlookFolder returns Nothing, reading .Items raises an error that is ignored
            ' here. The field then stays Nothing and no handler is connected for that path.
            On Error Resume Next
            objAdditionalMailItems = GetOutlookFolder(sAdditionalSentMail_FolderPath).Items
            On Error GoTo 0
        End If

        sAdditionalSentMail_FolderPath1 = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "AdditionalSentMail_FolderPath1", "")
        If sAdditionalSentMail_FolderPath1 <> "" Then
            w_log("AdditionalSentMail_FolderPath1 = " & sAdditionalSentMail_FolderPath1)
            On Error Resume Next
            objAdditionalMailItems1 = GetOutlookFolder(sAdditionalSentMail_FolderPath1).Items
            On Error GoTo 0
        End If

        Dim bResult As Boolean

        ' The bitness of the current process, not of Windows, decides which converter executable
        ' is started later.
        If Environment.Is64BitProcess = False Then
            w_log("Outlook X86 process found")
            bIs64bit = False
        Else
            w_log("Outlook X64 process found")
            bIs64bit = True
        End If

        ' The directory of the executing assembly, the same place GetIniFilePath uses for
        ' language.ini.
        sPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        w_log("DLL file = " & sPath)
        sPath = IO.Path.GetDirectoryName(sPath)
        w_log("DLL path = " & sPath)

        If bIs64bit = True Then
            sMsgEmlConverterExe = sPath & "\Msg2EmlConverterX64.exe"
        Else
            sMsgEmlConverterExe = sPath & "\Msg2EmlConverter.exe"
        End If

        w_log("MsgEmlConverter file name = " & sMsgEmlConverterExe)

        w_log("End function startfinished")

    End Sub


    ''' <summary>
    ''' Only stores the application object, which connects its events; the explorer, namespace and
    ''' folder hooks are set up by startfinished.
    ''' </summary>
    Public Sub init(ByVal app As Object)

        objOutlook = app

    End Sub

    ''' <summary>
    ''' The three filing buttons differ only in the Mode they pass: 3 becomes "autosave", 2 "intray"
    ''' and 1 "archive" in the script call. CancelDefault is left untouched.
    ''' </summary>
    Public Sub objAutoSaveButton_Click(ByRef CancelDefault As Boolean)

        If ObsalinArchiveJC(3) < 0 Then
            Exit Sub
        End If

    End Sub

    Public Sub objPostboxButton_Click(ByRef CancelDefault As Boolean)

        If ObsalinArchiveJC(2) < 0 Then
            Exit Sub
        End If

    End Sub

    Public Sub objCBButton_Click(ByRef CancelDefault As Boolean)
        If ObsalinArchiveJC(1) < 0 Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Sets bCheckConfig so ReadConfig contacts the client even if a configuration is cached.
    ''' Because the visible call returns 1 right after sending the request, the flag stays True and
    ''' the next silent read fetches fresh values.
    ''' </summary>
    Public Sub objConfigButton_Click(ByRef CancelDefault As Boolean)

        bCheckConfig = True
        ReadConfig(True)

    End Sub

    Public Sub objSearchButton_Click(ByRef CancelDefault As Boolean)
        ObsalinSearch()
    End Sub

    ''' <summary>
    ''' Does nothing while dfile is Nothing. Each line is the locale's long time, a colon, and the
    ''' milliseconds without padding, for example "10:15:30:42 Start function ReadIni"; the extra
    ''' Flush writes the line out at once.
    ''' </summary>
    Public Sub w_log(ByVal msg As String)

        If Not dfile Is Nothing Then
            dfile.WriteLine(Now.ToLongTimeString & ":" & Now.Millisecond.ToString & " " & msg)
            dfile.Flush()
        End If

    End Sub

    ''' <summary>
    ''' ANSI INI reader: it passes an empty default to the API and uses rc, the number of characters
    ''' copied. A key that is missing or has an empty value gives rc = 0 and falls back to sDefault.
    ''' </summary>
    Function OBSALINGetIniEntry(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String

        Dim st As String
        Dim rc As Integer

        st = Space(1024)
        rc = OBSALINGetPrivateProfileString(IniSection, IniKey, "", st, Len(st), IniFile)
        ' The 1024-character buffer holds the value, a NUL, then leftover spaces; cutting at the
        ' first NUL and trimming leaves only the value.
        If rc > 0 Then
            OBSALINGetIniEntry = Trim(Left(st, InStr(st, Chr(0)) - 1))
        Else
            OBSALINGetIniEntry = sDefault
        End If
        ' A literal two-character \n in the INI value or in the fallback becomes a real line
        ' break, so "Line1\nLine2" shows as two lines.
        OBSALINGetIniEntry = Replace(OBSALINGetIniEntry, "\n", vbCrLf)

    End Function

    ''' <summary>
    ''' Unicode INI reader: the fallback goes straight to the API, which copies it only when the key
    ''' is missing, so a key present with an empty value yields "". The 500-character buffer caps
    ''' the length of any value.
    ''' </summary>
    Function OBSALINGetIniEntryW(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(500)
        ' The API's return count is ignored; the StringBuilder content alone is the result.
        GetPrivateProfileString(IniSection, IniKey, sDefault, sb, sb.Capacity, IniFile)
        OBSALINGetIniEntryW = sb.ToString()
        OBSALINGetIniEntryW = Replace(OBSALINGetIniEntryW, "\n", vbCrLf)
    End Function

    ''' <summary>
    ''' Like OBSALINGetIniEntry, but it replaces the first %s of the text with sParam1. Any later %s
    ''' stays literal, and text without %s is returned with sParam1 ignored.
    ''' </summary>
    Function OBSALINGetIniEntry1(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String

        Dim st As String
        Dim rc As Integer
        Dim sTmpDefault As String
        Dim nPos As Integer

        st = Space(1024)
        rc = OBSALINGetPrivateProfileString(IniSection, IniKey, "", st, Len(st), IniFile)
        If rc > 0 Then
            sTmpDefault = Trim(Left(st, InStr(st, Chr(0)) - 1))
        Else
            sTmpDefault = sDefault
        End If
        ' Worked example: for "Error %s found" (length 14), nPos is 7. Left gives "Error ", then
        ' sParam1 is appended, then Right(14 - 8) = " found" is appended.
        nPos = InStr(1, sTmpDefault, "%s")
        OBSALINGetIniEntry1 = Nothing
        If nPos > 0 Then
            OBSALINGetIniEntry1 = Left(sTmpDefault, (nPos - 1))
        Else
            Return Replace(sTmpDefault, "\n", vbCrLf)
        End If
        OBSALINGetIniEntry1 = OBSALINGetIniEntry1 + sParam1
        ' Here \n is converted after substitution, so a \n inside sParam1 also becomes a line
        ' break.
        OBSALINGetIniEntry1 = OBSALINGetIniEntry1 + Right(sTmpDefault, Len(sTmpDefault) - (nPos + 1))
        OBSALINGetIniEntry1 = Replace(OBSALINGetIniEntry1, "\n", vbCrLf)

    End Function

    ''' <summary>
    ''' Unicode counterpart of OBSALINGetIniEntry1 with the same single %s substitution; the
    ''' fallback is passed to the API, so only a missing key uses it.
    ''' </summary>
    Function OBSALINGetIniEntry1W(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String

        Dim sTmpDefault As String
        Dim nPos As Integer
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(500)


        GetPrivateProfileString(IniSection, IniKey, sDefault, sb, sb.Capacity, IniFile)


        sTmpDefault = sb.ToString()
        ' Converting \n before substitution leaves any \n text inside sParam1 untouched, unlike
        ' the ANSI variant.
        sTmpDefault = Replace(sTmpDefault, "\n", vbCrLf)

        nPos = InStr(1, sTmpDefault, "%s")
        OBSALINGetIniEntry1W = ""
        If nPos > 0 Then
            OBSALINGetIniEntry1W = Left(sTmpDefault, (nPos - 1))
        Else
            Return sTmpDefault
        End If
        OBSALINGetIniEntry1W = OBSALINGetIniEntry1W + sParam1
        OBSALINGetIniEntry1W = OBSALINGetIniEntry1W + Right(sTmpDefault, Len(sTmpDefault) - (nPos + 1))

    End Function

    Private Sub objOutlook_ItemSend(ByVal Item As Object, ByRef Cancel As Boolean) Handles objOutlook.ItemSend

    End Sub

    ''' <summary>
    ''' Loads every localized message from the language.ini section named by
    ''' ObsalinGetMacroLanguageJC, for example "GERMAN". A missing key uses the built-in fallback; a
    ''' key with an empty value yields an empty message. The return value is always 1.
    ''' </summary>
    Private Function ReadIni() As Integer

        Dim sIni, sLang As String

        w_log("Start function ReadIni")

        sLang = ObsalinGetMacroLanguageJC()
        w_log("ObsalinGetMacroLanguageJC=" + sLang)
        sIni = GetIniFilePath()
        w_log("sIni=" + sIni)

        ' aktuellsten wert einlesen, sonst letzten initialen
        OL_ObsalinArchiveTransfer = OBSALINGetIniEntryW(sIni, sLang, "ArchiveTransfer", "OBSALIN Archivtransfer")
        OL_TransferMsg = OBSALINGetIniEntryW(sIni, sLang, "TransferMsg", "Übertragung der ausgewählten Emails ins OBSALIN Archiv")

        AutoSendDlgCanceled = OBSALINGetIniEntryW(sIni, sLang, "TxtCancel", "Abbruch")

        OL_SaveEmail = OBSALINGetIniEntryW(sIni, sLang, "OL_SaveEmail", "EMail speichern:")

        sErrorArchiveTransfer = OBSALINGetIniEntryW(sIni, sLang, "ErrorArchiveTransfer", "Fehler bei der Ablage ins Archiv.")

        sErrorIntrayTransfer = OBSALINGetIniEntryW(sIni, sLang, "ErrorIntrayTransfer", "Fehler bei der Ablage in die Postbox.")

        sErrorSetIndexFieldInIntray = OBSALINGetIniEntryW(sIni, sLang, "ErrorSetIndexFieldInIntray", "Fehler beim Beschreiben eines Indexfeldes in der Postbox.")

        sErrorSetNameInIntray = OBSALINGetIniEntryW(sIni, sLang, "ErrorSetNameInIntray", "Fehler bei der Zuweisung der Kurzbezeichnung in der Postbox.")

        sErrorSetDateInIntray = OBSALINGetIniEntryW(sIni, sLang, "ErrorSetDateInIntray", "Fehler beim Setzen des Datums in der Postbox.")

        sErrDeleteAttFolder = OBSALINGetIniEntryW(sIni, sLang, "ErrorDeleteAttFolder", "Fehler beim Löschen des temporären Attachmentordners")

        sFolderIn = OBSALINGetIniEntryW(sIni, sLang, "FolderIn", "")
        sFolderOut = OBSALINGetIniEntryW(sIni, sLang, "FolderOut", "")
        sTooMuchSelected = OBSALINGetIniEntryW(sIni, sLang, "TooMuchSelected", "Ungültige Selektion, eventuell wurde die maximale Anzahl von selektierten Einträgen (200) überschritten. Bitte verkleinern Sie die Selektion und versuchen Sie die Übertragung erneut.")

        sOL_NoCdoInstalled = OBSALINGetIniEntryW(sIni, sLang, "NoCdoInstalled", "CDO (Collaboration Data Objects) muß installiert sein um die Präfix-Option nutzen zu können (Windows-Systemsteuerung: Software, Microsoft Office..., Features hinzufügen, Outlook). Ab Outlook 2007 ist dies nicht mehr Bestandteil der CD und muß von der Microsoft Homepage runtergeladen werden. Outlook muß nach einer Installation beendet und wieder gestartet werden.")

        OL_ObsalinSearch = OBSALINGetIniEntryW(sIni, sLang, "SearchTitle", "OBSALIN Volltextsuche")

        AutomaticTransfer = OBSALINGetIniEntryW(sIni, sLang, "AutomaticTransfer", "Automatisierte Archivablage")

        OL_ObsalinPostboxTransfer = OBSALINGetIniEntryW(sIni, sLang, "PostboxTransfer", "OBSALIN Postboxablage")

        sUnKnown = OBSALINGetIniEntryW(sIni, sLang, "UnKnown", "<unbekannt>")

        w_log("End function ReadIni")

        ReadIni = 1

    End Function

    ''' <summary>
    ''' Language lookup order: HKCU, then HKLM, then the 32-bit view under Wow6432Node, and "GERMAN"
    ''' if all three are empty. Start-up and the filing paths use ObsalinGetMacroLanguageJC instead.
    ''' </summary>
    Function ObsalinGetMacroLanguage() As String

        Dim sTmp As String

        w_log("In function ObsalinGetMacroLanguage, try to read HKCU\Software\OBSALIN Digital\Macros\Language")
        sTmp = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Language", "")
        ' GetValue returns Nothing for a missing key and "" for a missing value; both compare
        ' equal to "" and move on to the next location.
        If sTmp = "" Then
            w_log("STmp = NoRegistryEntry, try to read HKLM")
            sTmp = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\OBSALIN Digital\Macros", "Language", "")
            If sTmp = "" Then
                w_log("STmp = NoRegistryEntry, try to read 32-bit entry on 64-bit system")
                sTmp = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\OBSALIN Digital\Macros", "Language", "")
                If sTmp = "" Then
                    w_log("NoRegistryEntry, language = GERMAN")
                    sTmp = "GERMAN"
                End If
            End If
        End If

        w_log("Exit function, ObsalinGetMacroLanguage = " & sTmp)
        ObsalinGetMacroLanguage = sTmp

    End Function

    ''' <summary>
    ''' Reads a registry value under HKCU or HKLM as a string and returns "NoRegistryEntry" when the
    ''' key or value is missing. Any other key value also returns the marker, because objTmp then
    ''' stays Nothing.
    ''' </summary>
    Function ObsalinReadRegistry(ByVal key As Long, ByVal SubKey As String, ByVal RegString As String) As String

        Dim sKey As String
        Dim sTmp As String
        Dim objTmp As Object = Nothing

        sTmp = "NoRegistryEntry"

        If key = HKEY_CURRENT_USER Then
            sKey = "HKEY_CURRENT_USER\" & SubKey
            objTmp = Registry.GetValue(sKey, RegString, Nothing)
        ElseIf key = HKEY_LOCAL_MACHINE Then
            sKey = "HKEY_LOCAL_MACHINE\" & SubKey
            objTmp = Registry.GetValue(sKey, RegString, Nothing)
        End If

        ' A non-string value is converted on assignment, so a DWORD of 1 comes back as "1"; this
        ' is how the Outlook_SaveAsEml check accepts either a string or a DWORD.
        If objTmp Is Nothing Then
            sTmp = "NoRegistryEntry"
        Else
            sTmp = objTmp
        End If

        ObsalinReadRegistry = sTmp

    End Function

    ''' <summary>
    ''' Finds the client's two-letter language code in its preferences key (HKCU, then HKLM, then
    ''' the 32-bit HKLM view) and maps it to an INI section name. A missing code yields "ENGLISH".
    ''' </summary>
    Function ObsalinGetMacroLanguageJC() As String

        Dim sTmp As String

        sTmp = ObsalinReadRegistry(HKEY_CURRENT_USER, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
        If sTmp = "NoRegistryEntry" Then
            sTmp = ObsalinReadRegistry(HKEY_LOCAL_MACHINE, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            If sTmp = "NoRegistryEntry" Then
                sTmp = ObsalinReadRegistry(HKEY_LOCAL_MACHINE, "Software\Wow6432Node\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            End If
        End If

        ' Codes not listed pass through unchanged, so "pt" would be looked up as an INI section
        ' named "pt" and, if that section is absent, every message would use its built-in
        ' fallback.
        Select Case sTmp
            Case "NoRegistryEntry"
                sTmp = "ENGLISH"
            Case "de"
                sTmp = "GERMAN"
            Case "en"
                sTmp = "ENGLISH"
            Case "fr"
                sTmp = "FRENCH"
            Case "cs"
                sTmp = "CZECH"
            Case "da"
                sTmp = "DANISH"
            Case "pl"
                sTmp = "POLISH"
            Case "ro"
                sTmp = "ROMANIAN"
            Case "it"
                sTmp = "ITALIAN"
            Case "nl"
                sTmp = "DUTCH"
            Case "es"
                sTmp = "SPANISH"
            Case "id"
                sTmp = "INDONESIAN"
            Case "lt"
                sTmp = "LITHUANIAN"
            Case "hu"
                sTmp = "HUNGARIAN"
            Case "no"
                sTmp = "NORWEGIAN"
            Case "sk"
                sTmp = "SLOVAK"
            Case "sl"
                sTmp = "SLOVENIAN"
            Case "tr"
                sTmp = "TURKISH"
            Case "el"
                sTmp = "GREEK"
            Case "bg"
                sTmp = "BULGARIAN"
            Case "ru"
                sTmp = "RUSSIAN"
        End Select

        ObsalinGetMacroLanguageJC = sTmp

    End Function

    ''' <summary>
    ''' language.ini is always expected in the same directory as the executing assembly.
    ''' </summary>
    Function GetIniFilePath() As String

        Dim sPath As String

        sPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        sPath = IO.Path.GetDirectoryName(sPath)
        GetIniFilePath = sPath & "\language.ini"

    End Function

    ''' <summary>
    ''' Files the explorer selection one item at a time and returns -2 for an unreadable selection,
    ''' -3 for more than 200 items, and 0 otherwise, including every early exit. For each supported
    ''' item it saves the item to temp files, exports attachments, and calls the script; after the
    ''' loop it asks the client to bring Outlook forward. Mode is 1, 2 or 3 as set by the button
    ''' handlers.
    ''' </summary>
    Function ObsalinArchiveJC(ByRef Mode As Integer) As Integer

        Dim retscript As String
        Dim sParam1 As String
        Dim sScriptName As String
        Dim sParam2 As String
        Dim sParam3 As String
        Dim sParam4 As String
        Dim sParam5 As String
        Dim sPort As String
        Dim sUrl As String
        Dim sEmpty As String
        Dim sLang As String
        Dim sIni As String
        Dim iMsgBoxResult As Long
        Dim bFolderSentMail As Boolean
        Dim objSelectedItem As Object
        Dim i As Integer
        Dim sPrefix As String
        Dim sNotSavePrefixMails As String
        Dim iReadJavaTimeOut As Integer
        Dim sTempFolder As String
        Dim sTempFileName As String
        Dim sTempEmlFileName As String
        Dim sSubject As String
        Dim sSaveAsEml As String
        Dim iChar As Integer
        Dim iBackGroundMode As Integer
        Dim iMaxRecipientsCount As Integer
        Dim myOutlSelection As Outlook.Selection
        Dim r As WinHttp.WinHttpRequest = Nothing

        w_log("Start function ObsalinArchiveJC")

        ' Converted to Integer on assignment from the registry string; in this method it is only
        ' logged.
        iMaxRecipientsCount = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_MaxRecipientsCount", "200")
        w_log("MaxRecipientsCount = " & Str(iMaxRecipientsCount))

        sLang = ObsalinGetMacroLanguageJC()
        w_log("sLang=" & sLang)
        sIni = GetIniFilePath()
        w_log("sIni=" & sIni)

        On Error GoTo 0

        ' A port of "0" means the client is not running. An empty port is not caught here;
        ' ReadConfig reports it later when it still has to query the client.
        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")
        If sPort = "0" Then
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."))
            Exit Function
        End If

        ' GetTempPath returns the folder with a trailing backslash, so the file names are appended
        ' directly; for example "C:\Temp\" becomes "C:\Temp\OutlookItem.msg".
        sTempFileName = New String(Chr(0), 255)
        GetTempPathA(250, sTempFileName)
        sTempFolder = Left(sTempFileName, InStr(sTempFileName, Chr(0)) - 1)
        w_log("TempFolder=" & sTempFolder)
        sTempFileName = sTempFolder & "OutlookItem.msg"
        w_log("TempFileName=" & sTempFileName)
        sTempEmlFileName = sTempFolder & "OutlookItem.eml"
        w_log("TempEmlFileName=" & sTempEmlFileName)

        ' TypeName of a null object is "Nothing", so without an explorer window the method returns
        ' 0 silently.
        If TypeName(objOutlook.ActiveExplorer()) = "Nothing" Then

            Exit Function
        End If

        w_log("Get selection from Outlook explorer")

        myOutlSelection = objOutlook.ActiveExplorer().Selection

        ' A Nothing selection is treated as an oversized selection and gets the same
        ' too-many-items message.
        If myOutlSelection Is Nothing Then
            w_log("Error get selection from Outlook explorer, to much selected?")
            MsgBox(sTooMuchSelected, vbOKOnly, "OBSALIN")
            ObsalinArchiveJC = -2
            w_log("Return with error -2, exit function")
            Exit Function
        End If
        ' An empty selection ends the method with 0 and no message.
        If myOutlSelection.Count = 0 Then
            w_log("Nothing selected -> exit function")
            Exit Function
        End If

        ' To much entries selected?
        If myOutlSelection.Count > 200 Then
            w_log("Selection Count > 200 -> exit function with -3")
            MsgBox(sTooMuchSelected & vbCrLf & vbCrLf & sSelectedEntries & " " & Str(myOutlSelection.Count), vbOKOnly, "OBSALIN")
            ObsalinArchiveJC = -3
            Exit Function
        End If
        w_log("First read configuration in silent mode")
        ' Silent configuration read: only a negative result stops the run, while 0 (fresh values)
        ' and 2 (cached values) both continue.
        iReadJavaTimeOut = ReadConfig(False)
        w_log("Returned from function ReadConfig")
        If iReadJavaTimeOut < 0 Then
            w_log("Error reading configuration, quit function")
            Exit Function
        End If

        w_log("Check for FolderOut")

        bFolderSentMail = False
        w_log("NameSpace type = " & objNS.Type)
        w_log("FolderSentMail = '" & objNS.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Name & "'")
        w_log("Selected mail = '" & myOutlSelection.Item(1).ToString & "'")
        w_log("Selected mail parent = '" & myOutlSelection.Item(1).Parent.ToString & "'")
        w_log("Selected mail parent name = '" & myOutlSelection.Item(1).Parent.Name.ToString & "'")


        ' Only the first selected item's folder name is compared with the default Sent Items name.
        ' The resulting flag is sent for every item, and a folder with the same name in another
        ' store also matches.
        If objNS.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Name = myOutlSelection.Item(1).Parent.Name Then
            w_log("SentMailFolder is true")
            bFolderSentMail = True
        Else
            w_log("SentMailFolder is false")

        End If
        w_log("Check for http object")
        ' r starts as Nothing, so one request object is created here and reused for every item and
        ' for the final activate call; the waiting limits come from the WaitForResponse calls
        ' below.
        If r Is Nothing Then
            w_log("Not found -> get http object")
            r = New WinHttp.WinHttpRequest
            r.SetTimeouts(-1, -1, -1, -1)
        End If
        w_log("Get selected items now")
        ' Items are visited in selection order; Continue For and any failed step move on to the
        ' next index, while a No on the wait prompt or a non-OK reply ends the loop.
        For i = 1 To myOutlSelection.Count

            On Error Resume Next
            Err.Clear()
            ' Total number of selected items, sent with every call; Str(3) gives " 3", and LTrim
            ' makes it "3".
            sParam5 = URLEncode(LTrim(Str(myOutlSelection.Count)))
            objSelectedItem = myOutlSelection.Item(i)
            ' An item that cannot be fetched produces a message naming its index, and the loop
            ' goes on with the next index.
            If Err.Number <> 0 Then
                MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "SelectionError", "Error selecting object %s in the selection", Str(i)),
                    vbOKOnly, "OBSALIN Transfer")
                Err.Clear()
                On Error GoTo 0
            Else
                ' Reading Subject on an unsupported item may fail; the handler then jumps to the
                ' second notice, which shows the type name instead of the subject.
                On Error GoTo No_Mail_Item
                w_log("ELOversion > 10, not only mail items will be transferred")
                If (TypeName(objSelectedItem) <> "MailItem" _
                    And TypeName(objSelectedItem) <> "TaskItem" _
                    And TypeName(objSelectedItem) <> "ContactItem" _
                    And TypeName(objSelectedItem) <> "SharingItem" _
                    And TypeName(objSelectedItem) <> "MeetingItem") Then
                    w_log("TypeName of item is " & TypeName(objSelectedItem))
                    ' The notice blocks the Outlook window for 5 seconds per unsupported item; the
                    ' DoEvents calls let the form paint before the thread sleeps.
                    InfoForm.msg.Text = OBSALINGetIniEntry1W(sIni, sLang, "NoMailItemNoTransfer", "The transfer of the document '%s' will not supported.",
                            objSelectedItem.Subject.ToString)
                    InfoForm.Text = OBSALINGetIniEntryW(sIni, sLang, "ArchivTransfer", "Archive Transfer")
                    System.Windows.Forms.Application.DoEvents()
                    InfoForm.Show()
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(5000)
                    InfoForm.Hide()
                    GoTo Skip_No_Mail_Item
                Else
                    GoTo Skip_No_Mail_Item
                End If
No_Mail_Item:
                InfoForm.msg.Text = OBSALINGetIniEntry1W(sIni, sLang, "NoMailItemNoTransfer", "The transfer of the document '%s' will not supported..",
                    TypeName(objSelectedItem))
                InfoForm.Text = OBSALINGetIniEntryW(sIni, sLang, "ArchivTransfer", "Archive Transfer")
                System.Windows.Forms.Application.DoEvents()
                InfoForm.Show()
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(5000)
                InfoForm.Hide()
Skip_No_Mail_Item:
                On Error GoTo 0
                ' The same five type names are checked again after the notice code, so an
                ' unsupported item falls through to Next without being saved.
                If TypeName(objSelectedItem) = "MailItem" Or TypeName(objSelectedItem) = "TaskItem" Or TypeName(objSelectedItem) = "ContactItem" Or TypeName(objSelectedItem) = "SharingItem" Or TypeName(objSelectedItem) = "MeetingItem" Then

                    w_log("Try to save item " & Str(i) & " as: " + sTempFileName)
                    ' Every item reuses the same temp names. The second Dir check stops the whole
                    ' run if the old file is still there, so stale content from an earlier item is
                    ' never sent.
                    If Dir(sTempFileName, vbNormal) <> "" Then
                        w_log("Delete temp file")
                        Kill(sTempFileName)
                    End If
                    If Dir(sTempFileName, vbNormal) <> "" Then
                        MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrorFileOverwrite", "Error while filing. The existing file could not be overwritten."),
                               vbOKOnly, "OBSALIN Transfer")
                        Exit Function
                    End If
                    If Dir(sTempEmlFileName, vbNormal) <> "" Then
                        w_log("Delete temp eml file")
                        Kill(sTempEmlFileName)
                    End If
                    If Dir(sTempEmlFileName, vbNormal) <> "" Then
                        MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrorEmlFileOverwrite", "Error, the existing eml file could not be deleted."),
                               vbOKOnly, "OBSALIN Transfer")
                        Exit Function
                    End If
                    w_log("Check prefix now")
                    ' Any value other than "0" skips items whose subject already starts with the
                    ' prefix. The prefix test needs a subject longer than the prefix: with prefix
                    ' "[A]", "[A] Offer" is skipped, while "[A]" alone is still filed.
                    sNotSavePrefixMails = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_DoNotSavePrefixMails", "0")
                    If Len(sCfg_Prefix) > 0 Then
                        sSubject = objSelectedItem.Subject.ToString
                        If Len(sSubject) > Len(sCfg_Prefix) Then
                            If Left(sSubject, Len(sCfg_Prefix)) = sCfg_Prefix Then
                                w_log("Prefix exists")
                                If sNotSavePrefixMails <> "0" Then
                                    w_log("NotSavePrefixMails = false -> goto notransfer")
                                    ' The skip notice closes itself after three seconds, and
                                    ' Continue For moves to the next item without saving.
                                    MessageBoxTimeoutA(0&, OBSALINGetIniEntry1W(sIni, sLang, "PrefixNoTransfer", "The message '%s' alrady has the prefix and will not be archived again.",
                                       sSubject), "OBSALIN", 64&, 0&, 3000&)
                                    Continue For
                                Else
                                    w_log("NotSavePrefixMails = true -> continue transfer")
                                End If
                            End If
                        End If
                    End If
                    ' A failed SaveAs only produces a message with the subject; the item is
                    ' skipped and the loop continues.
                    On Error Resume Next
                    Err.Clear()
                    ' enables to pass supported items in a mixed multiple item selection
                    w_log("Save item now")
                    objSelectedItem.SaveAs(sTempFileName, 9)
                    If Err.Number <> 0 Then
                        MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "ErrorSaveMail", "Error while saving as file from e-mail '%s'.", objSelectedItem.Subject.ToString),
                               vbOKOnly, "OBSALIN Transfer")
                        Err.Clear()
                        On Error GoTo 0
                    Else
                        On Error GoTo 0

                        ' save as eml
                        w_log("Check eml saving")
                        ' The eml variant is used only when Outlook_SaveAsEml reads as "1"; a
                        ' missing value returns the marker string and keeps the .msg path.
                        sSaveAsEml = ObsalinReadRegistry(HKEY_CURRENT_USER, "Software\OBSALIN Digital\Macros", "Outlook_SaveAsEml")
                        If sSaveAsEml = "1" Then
                            w_log("Create eml file now")
                            If Dir(sMsgEmlConverterExe, vbNormal) <> "" Then
                                w_log("Msg2EmlConverter.exe found")
                                Dim procStartInfo As New System.Diagnostics.ProcessStartInfo()
                                procStartInfo.FileName = sMsgEmlConverterExe
                                ' The converter receives three quoted arguments: the source .msg
                                ' path, the target .eml path, and an empty third argument.
                                procStartInfo.Arguments = """" & sTempFileName & """ """ & sTempEmlFileName & """ """""
                                procStartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                                ' The converter window is hidden, and the code continues after the
                                ' process exits or after 15 seconds, whichever comes first.
                                System.Diagnostics.Process.Start(procStartInfo).WaitForExit(15000)
                                w_log("Eml file created")
                            Else
                                w_log("Msg2EmlConverter.exe not found")
                            End If
                        Else
                            w_log("No eml file saving")
                        End If
                        w_log("Delete attachment folder")
                        ' The previous item's attachment folder is removed first, so only files
                        ' written for this item are there when the script is called.
                        DeleteAttachmentFolder()
                        If TypeName(objSelectedItem) = "MailItem" Then
                            w_log("Item = MailItem -> Check attachments")
                            ' An empty format (no configuration read yet) counts as different from
                            ' "0", so attachments are exported in that case too.
                            If sCfg_Format <> "0" Then
                                w_log("Save mode flag <> 0 -> Call function 'SaveAttachments'")
                                SaveAttachments(objSelectedItem)
                            Else
                                w_log("Save mode flag = 0 -> No not call function 'SaveAttachments'")
                            End If
                        Else
                            w_log("Item is no MailItem -> Do not check attachments")
                        End If

                        w_log("ELOversion > 10, function name = httpOutlookMacro")
                        sScriptName = "httpOutlookMacro"
                        If sSaveAsEml = "1" Then
                            sParam1 = URLEncode(sTempEmlFileName)
                        Else
                            sParam1 = URLEncode(sTempFileName)
                        End If
                        ' Maps the button mode to the script's action word: 3 is "autosave", 2 is
                        ' "intray", and anything else is "archive".
                        If Mode = 3 Then
                            sParam2 = "autosave"
                        ElseIf Mode = 2 Then
                            sParam2 = "intray"
                        Else
                            sParam2 = "archive"
                        End If
                        If bFolderSentMail = True Then
                            sParam3 = "folderSentMail"
                        Else
                            sParam3 = ""
                        End If

                        Dim iTimeout As Integer
                        ' Number of seconds for each WaitForResponse round before the user is
                        ' asked whether to keep waiting; the default is 20.
                        iTimeout = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "HttpWaitTime", "20")
                        w_log("HttpWaitTime = " & Str(iTimeout))

                        ' 1-based position of this item in the selection, so with param5 the
                        ' client sees "2" of "3".
                        sParam4 = URLEncode(LTrim(Str(i)))

                        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

                        w_log("Port = " & sPort)
                        w_log("Param1 = " & sParam1)
                        w_log("Param2 = " & sParam2)
                        w_log("Param3 = " & sParam3)
                        w_log("Param4 = " & sParam4)
                        w_log("Param5 = " & sParam5)

                        sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
                         "/?param1=" & sParam1 &
                         "&param2=" & sParam2 &
                         "&param3=" & sParam3 &
                         "&param4=" & sParam4 &
                         "&param5=" & sParam5


                        w_log("Call http function '" & sScriptName & "'")

                        r.SetTimeouts(-1, -1, -1, -1)
                        ' Opened asynchronously, so Send returns at once and the wait loop below
                        ' controls how long the UI waits.
                        r.Open("GET", sUrl, True)

                        r.Send()
                        ' Each timeout asks the user: Yes waits another round, No leaves with
                        ' iMsgBoxResult set to vbNo, and an answer arriving in time exits without
                        ' changing it.
                        Do
                            If r.WaitForResponse(iTimeout) = False Then
                                iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"),
                                          vbYesNo, "OBSALIN Transfer")
                            Else
                                Exit Do
                            End If
                        Loop While iMsgBoxResult = vbYes
                        ' Stopping the wait aborts the request and skips the remaining items; the
                        ' activate call after the loop still runs.
                        If iMsgBoxResult = vbNo Then
                            w_log("Waiting stopped by the user -> abort, skip the remaining items")
                            r.Abort()
                            Exit For
                        End If

                        w_log("Return from http function")
                        retscript = r.ResponseText

                        ' A reply not starting with OK, compared case-insensitively, jumps to
                        ' ERR_TRANSFER, which shows the error and ends the method without filing
                        ' the remaining items.
                        If Not UCase(Left(retscript, 2)) = "OK" Then
                            w_log("Error ResponseText, return value <> OK")
                            GoTo ERR_TRANSFER
                        End If

                        On Error GoTo 0
                        ' The first three characters (OK plus one separator) are dropped. Only a
                        ' remaining "1" counts as filed; any other code leaves the item unchanged.
                        If Len(retscript) >= 4 Then
                            retscript = Mid(retscript, 4)
                            If retscript = "1" Then
                                w_log("RetScript = 1")
                                ' With delete configured the item is removed, and no prefix is set
                                ' because there is no item left to rename.
                                If Cfg_OutlDelete = True Then
                                    w_log("Delete item")
                                    objSelectedItem.Delete()
                                End If
                                ' The prefix is added once, followed by a space, and the item is
                                ' saved: prefix "[A]" turns "Offer" into "[A] Offer".
                                If (Len(sCfg_Prefix) > 0) And (Not Cfg_OutlDelete) Then
                                    w_log("Set prefix = yes")
                                    sSubject = objSelectedItem.Subject.ToString
                                    If Left(sSubject, Len(sCfg_Prefix)) = sCfg_Prefix Then
                                        w_log("Prefix already exists, do nothing")
                                    Else
                                        w_log("Prefix does not exist -> change it")
                                        w_log("Rename subject to " & sCfg_Prefix & " " & objSelectedItem.Subject.ToString)
                                        objSelectedItem.Subject = sCfg_Prefix + " " + objSelectedItem.Subject.ToString
                                        objSelectedItem.Save()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        On Error GoTo 0

        w_log("End loop -> call http function to activate outlook")
        sScriptName = "httpActivateApp"
        w_log("Function name = " & sScriptName)
        ' The explorer caption tells the client which window to return to; param3 repeats the mode
        ' word so the client knows which action finished.
        sParam1 = URLEncode(objOutlook.ActiveExplorer().Caption)
        sParam2 = "outlook"
        If Mode = 3 Then
            sParam3 = "autosave"
        ElseIf Mode = 2 Then
            sParam3 = "intray"
        Else
            sParam3 = "archive"
        End If
        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

        sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
              "/?param1=" & sParam1 &
              "&param2=" & sParam2 &
              "&param3=" & sParam3
        w_log("Url = " & sUrl)

        If r Is Nothing Then
            r = New WinHttp.WinHttpRequest
            r.SetTimeouts(-1, -1, -1, -1)
        End If

        r.Open("GET", sUrl, True)
        r.Send()
        ' Waits at most 5 seconds, and the result is ignored; the request is then released.
        r.WaitForResponse(5)
        r = Nothing

        w_log("End function ObsalinArchiveJC")


    Exit Function

    'Configuration is not correct
ERR_GET_CONFIG:

        MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "ErrorConfig", "Error opening the configuration, return value = %s.", "-1"))
        r = Nothing

        w_log("End function ObsalinArchiveJC, ERR_GET_CONFIG")
        Exit Function

' Reached only from the OK check in the loop. An empty reply produces the script-not-found
' message; any other reply is quoted in the error text.
ERR_TRANSFER:
        If retscript = "" Then
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrScriptNotExist", "Error during script function. Maybe the script required for the connection was not found in the Java Client."),
                   vbOKOnly, "OBSALIN Transfer")
        Else
            MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "ErrorTransferToArchive", "Error filing to the archive, return value = %s", retscript), vbOKOnly, "OBSALIN Transfer")
        End If
        r = Nothing
        w_log("End function ObsalinArchiveJC, ERR_TRANSFER")
        Exit Function

    End Function

    ''' <summary>
    ''' Percent-encodes text as UTF-8 for a URL query value. On a 64-bit Windows it uses
    ''' Uri.EscapeDataString, otherwise JScript's encodeURIComponent through the script control;
    ''' both turn "a b&amp;c" into "a%20b%26c". The choice depends on the operating system, not on
    ''' the process bitness.
    ''' </summary>
    Function URLEncode(str As String) As String
        If System.Environment.Is64BitOperatingSystem = True Then
            w_log("64 bit system found")
            URLEncode = System.Uri.EscapeDataString(str)
        Else
            Dim sc As New MSScriptControl.ScriptControl
            w_log("No 64 bit system found")
            sc.Language = "JScript"
            URLEncode = sc.Run("encodeURIComponent", str).ToString
            sc = Nothing
        End If
    End Function

    ''' <summary>
    ''' Escapes every character outside 0-9, A-Z and a-z as % plus the hexadecimal value of its ANSI
    ''' code. Hex adds no leading zero, so a space becomes "%20" while a tab becomes "%9". Code 182
    ''' is written as "%C2%B6"; other codes above 127 get one escape, such as "%E4" for 228.
    ''' </summary>
    Function URLEncode1(ByVal str As String) As String

        Dim i As Integer
        Dim iChar As Integer
        Dim sEncoded As String = ""

        For i = 1 To Len(str)
            iChar = Asc(Mid(str, i, 1))

            ' Letters and digits are copied unchanged; everything else, including "-", "." and
            ' "_", is escaped.
            If ((iChar < 48) Or (iChar > 57)) And ((iChar < 65) Or (iChar > 90)) And ((iChar < 97) Or (iChar > 122)) Then
                If iChar = 182 Then
                    sEncoded = sEncoded & "%C2%" & Hex(iChar)
                Else
                    sEncoded = sEncoded & "%" & Hex(iChar)
                End If
            Else
                sEncoded = sEncoded & Chr(iChar)
            End If
        Next i

        URLEncode1 = sEncoded


    End Function

    ''' <summary>
    ''' Asks the client for the Outlook filing configuration and caches the flag, format and prefix
    ''' in fields. Returns 2 when the check is skipped, 1 when the dialog was only opened and 0
    ''' after a silent read. On failure it returns -1 when the interface is off, -2 when the ping
    ''' timed out or the user stopped waiting for the reply, -3 when the client is not running or
    ''' unreachable, and -4 when the reply does not start with OK. Callers treat any negative value
    ''' as a reason to stop.
    ''' </summary>
    Function ReadConfig(ByVal isVisible As Boolean) As Integer

        Dim retscript As String
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim z As Integer
        Dim sParam1 As String
        Dim sParam2 As String
        Dim sParam3 As String
        Dim sPort As String
        Dim sUrl As String
        Dim sScriptName As String
        Dim sFlag As String
        Dim sLang As String
        Dim sIni As String
        Dim iMsgBoxResult As Integer
        Dim iTimeout As Integer
        Dim sTmp As String
        Dim r As WinHttp.WinHttpRequest

        w_log("Start function ReadConfig")

        On Error GoTo 0

        ' Wenn die Konfiguration nicht geprüft werden soll, dann Funktion verlassen (Return 2)
        If bCheckConfig = False Then
            w_log("bCheckConfig = False -> Exit function, return value = 2")
            ReadConfig = 2
            Exit Function
        End If

        w_log("bCheckConfig = true")

        sLang = ObsalinGetMacroLanguageJC()
        sIni = GetIniFilePath()

        Err.Clear()

        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

        ' Both a missing key and a missing value read as "" and mean the HTTP interface is off;
        ' the result is -1.
        If sPort = "" Then
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "HttpNotActivated", "Please activate the OBSALIN HTTP Automation Interface in the OBSALIN Configuration."))
            ReadConfig = -1
            Exit Function
        End If

        If sPort <> "0" Then 'Java Client läuft bereits
            w_log("Ping OBSALIN")
            r = New WinHttp.WinHttpRequest
            r.SetTimeouts(-1, -1, -1, -1)
            sUrl = "http://localhost:" & sPort & "/ping"

            r.Open("GET", sUrl, True)

            r.Send()
            ' Errors from waiting, such as a refused connection, jump to ERR_NO_ANSWER and give
            ' -3; a ping that gets no answer within 10 seconds gives -2.
            On Error GoTo ERR_NO_ANSWER
            If r.WaitForResponse(10) = False Then
                MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ELOisBusy", "The client is busy.\n\nPlease check whether the configuration is open."))
                r = Nothing
                ReadConfig = -2
                Exit Function
            End If
            On Error GoTo 0

            w_log("Set http parameters")
            sScriptName = "httpOutlookMacro"
            sParam1 = URLEncode(objOutlook.ActiveExplorer().Caption)
            sParam2 = "configuration"
            If isVisible = True Then
                w_log("Param3 = display")
                sParam3 = "display"
            Else
                w_log("Param3 = nodisplay")
                sParam3 = "nodisplay"
            End If

            w_log("Start http function")

            sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
                     "/?param1=" & sParam1 &
                     "&param2=" & sParam2 &
                     "&param3=" & sParam3

            w_log("Call http://localhost:" & sPort & "/script/" & sScriptName &
                     "/?param1=" & sParam1 &
                     "&param2=" & sParam2 &
                     "&param3=" & sParam3)

            r.Open("GET", sUrl, True)

            r.Send()
            ' The visible dialog is only opened: the method returns 1 without reading the reply,
            ' so the cached values and bCheckConfig stay as they were.
            If isVisible = True Then
                r = Nothing
                ReadConfig = 1
                w_log("Only show the configuration dialog -> do not wait for return value -> exit function")
                Exit Function
            Else
                ' Each round waits this many seconds (default 20) before asking the user whether
                ' the configuration dialog is still open.
                iTimeout = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "HttpWaitTimeConfig", "20")
                w_log("HttpWaitTimeConfig = " & Str(iTimeout))
                Do
                    If r.WaitForResponse(iTimeout) = False Then
                        iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "WaitForConfig", "Please close the configuration dialog in OBSALIN. Do you want to keep waiting?"),
                                               vbYesNo, "OBSALIN Transfer")
                    Else
                        Exit Do
                    End If
                Loop While iMsgBoxResult = vbYes
                If iMsgBoxResult = vbNo Then
                    r.Abort()
                    r = Nothing
                    ReadConfig = -2
                    Exit Function
                End If
            End If

            retscript = r.ResponseText

            w_log("Script return value = " & retscript)
            If Not UCase(Left(retscript, 2)) = "OK" Then
                w_log("Script return value <> OK -> GoTo ERR_GET_CONFIG")
                GoTo ERR_GET_CONFIG
            End If

            On Error GoTo 0
            ' The reply needs at least four "|" characters. For "OK|72|1|[A]|x": j is 3 and then
            ' 6, so sFlag is "72"; k is 8, so the format is "1"; l is 12, so the prefix is "[A]".
            ' With fewer separators a length turns negative and Mid raises an error to the caller.
            j = InStr(retscript, "|")
            j = InStr(j + 1, retscript, "|")
            sFlag = Mid(retscript, 4, j - 4)
            w_log("Flag = " & sFlag)

            k = InStr(j + 1, retscript, "|")
            'Flag | Prefix | Suffix | BCc
            sCfg_Format = Mid(retscript, j + 1, k - j - 1)
            w_log("Cfg_Format = " & sCfg_Format)
            l = InStr(k + 1, retscript, "|")
            sCfg_Prefix = Mid(retscript, k + 1, l - k - 1)
            w_log("Cfg_Prefix = " & sCfg_Prefix)

            ' Worked example: a flag of 72 is 64 + 8, so delete is on, auto-save is on, and bit
            ' 512 is off.
            Cfg_Flag = CInt(sFlag)
            'Flag check
            Cfg_OutlDelete = False
            Cfg_OutlAutoSave = False
            If (Cfg_Flag And 8) <> 0 Then
                w_log("Cfg_OutlDelete = true")
                Cfg_OutlDelete = True
            End If
            ' Writing Outlook_SaveSentMail here is what objMailItems_ItemAdd later checks, so the
            ' client's setting decides auto-save, also in later sessions.
            If (Cfg_Flag And 64) <> 0 Then
                w_log("Set registry entry Outlook_SaveSentMail = 1")
                Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "1")
                Cfg_OutlAutoSave = True
            Else
                w_log("Set registry entry Outlook_SaveSentMail = 0")
                Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "0")
            End If
            If (Cfg_Flag And 512) <> 0 Then
                w_log("Save attachment files")
                Cfg_OutlSaveEmbedded = True
            Else
                w_log("Do not save attachment files")
                Cfg_OutlSaveEmbedded = False
            End If

            ' The cache is marked valid only after a complete parse, so any earlier failure leaves
            ' the next call querying again.
            bCheckConfig = False

            If isVisible = True Then
                sScriptName = "httpActivateApp"
                sParam1 = URLEncode(objOutlook.ActiveExplorer().Caption)
                sParam2 = "outlook"
                sParam3 = "config"

                sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
                "/?param1=" & sParam1 &
                "&param2=" & sParam2 &
                "&param3=" & sParam3

                r.Open("GET", sUrl, True)
                r.Send()
                r.WaitForResponse(5)
                r = Nothing
            End If

        Else
            ' A port of "0" means the client is not running; the result is -3 and nothing is
            ' cached.
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."))
            r = Nothing
            ReadConfig = -3
        End If

Exit Function

' Reached when waiting on the ping raises an error; the client is treated as not running.
ERR_NO_ANSWER:
    MsgBox(OBSALINGetIniEntryW(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."))
    r = Nothing
    ReadConfig = -3
    Exit Function

' Reached when the configuration reply does not start with OK; the message and the return value
' both show -4.
ERR_GET_CONFIG:

        MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "ErrorConfig", "Error opening the configuration, return value = %s.", "-4"))
        r = Nothing
        ReadConfig = -4

    End Function

    ''' <summary>
    ''' Automatic filing of one item added to Sent Items or to an additional folder. It checks the
    ''' session opt-out and the registry switch, then waits with the user until the client answers.
    ''' It then reads the configuration silently and files the item with the same temp files and
    ''' script as the button path, always in "autosave" mode. Message boxes shown here block Outlook
    ''' until the user answers.
    ''' </summary>
    Private Sub objMailItems_ItemAdd(ByVal Item As Object) Handles objMailItems.ItemAdd

        Dim sScriptName As String
        Dim sParam1 As String
        Dim sParam2 As String
        Dim sParam3 As String
        Dim sPort As String
        Dim sUrl As String
        Dim sTmp As String
        Dim bFolderSentMail As Boolean
        Dim sLang As String
        Dim sIni As String
        Dim iMsgBoxResult As Long
        Dim iTimeout As Integer
        Dim retscript As String
        Dim iPingResult As Integer
        Dim iReadJavaTimeOut As Integer
        Dim sTempFolder As String
        Dim sTempFileName As String
        Dim sTempEmlFileName As String
        Dim iChar As Integer
        Dim sSaveAsEml As String
        Dim sParam4 As String
        Dim sNotSavePrefixMails As String
        Dim sSubject As String
        Dim r As WinHttp.WinHttpRequest
        Dim iMaxRecipientsCount As Integer

        w_log("Start function objMailItems_ItemAdd")

        If bNoAutosaveForThisSession = True Then
            w_log("NoAutosaveForThisSession = true -> exit function")
            Exit Sub
        End If

        ' A missing value reads as the default "0" and stops here.
        If CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "0")) = "0" Then
            ' In a very rare condition e.g. if Outlook is started by OBSALIN Enterprise Transfer the add-in is called before the configuration is read.
            ' There is an invalid default value (e.g. "1") in the registry entry. This must not be used to auto save items. So we must check if
            ' the registry enry is invalid
            w_log("Registry entry Outlook_SaveSentMail <> 1 -> exit function")
            Exit Sub
        End If
        iMaxRecipientsCount = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_MaxRecipientsCount", "200")
        w_log("MaxRecipientsCount = " & Str(iMaxRecipientsCount))

        sLang = ObsalinGetMacroLanguageJC()
        w_log("sLang=" & sLang)
        sIni = GetIniFilePath()
        w_log("sIni=" & sIni)

        On Error GoTo 0

        ' Same fixed temp names as ObsalinArchiveJC, so a button filing and an auto-save reuse the
        ' same files.
        sTempFileName = New String(Chr(0), 255)
        GetTempPathA(250, sTempFileName)
        sTempFolder = Left(sTempFileName, InStr(sTempFileName, Chr(0)) - 1)
        w_log("TempFolder=" & sTempFolder)
        sTempFileName = sTempFolder & "OutlookItem.msg"
        w_log("TempFileName=" & sTempFileName)
        sTempEmlFileName = sTempFolder & "OutlookItem.eml"
        w_log("TempEmlFileName=" & sTempEmlFileName)

        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

        If sPort = "" Then
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "HttpNotActivated", "Please activate the OBSALIN HTTP Automation Interface in the OBSALIN Configuration."))

            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "MailReceived", "You have received a new e-mail. Please start the OBSALIN client to enable filing."),
                             vbOKOnly, "OBSALIN Transfer")
            Exit Sub
        End If

        ' Retry loop around PingObsalin, which returns 0 when the client is not running, 1 when it
        ' is busy and 2 when it answered. Only a 2, or No on the busy prompt, leaves the loop and
        ' continues the transfer.
        iReadJavaTimeOut = 0
        While (True)
            sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")
            ' The port is read again on every pass, so a client started while the prompt was open
            ' is found on the next pass.
            If sPort = "0" Then
                w_log("Port = 0 -> not startet")
                iPingResult = 0
            Else
                w_log("Call function PingObsalin, Port = " & sPort)
                iPingResult = PingObsalin(sPort)
            End If

            If iPingResult = 0 Then
                iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "MailSent", "You have sent an e-mail. Please start the OBSALIN client to enable filing."),
                                       vbYesNoCancel, "OBSALIN Transfer")
                If iMsgBoxResult = vbCancel Then Exit Sub
                ' vbNo = 7
                If iMsgBoxResult = vbNo Then
                    bNoAutosaveForThisSession = True
                    Exit Sub
                End If
                ' Counts not-running passes: passes one to three only show the first prompt, and
                ' from the fourth pass a Yes there is followed by a second prompt whose No ends
                ' the handler.
                iReadJavaTimeOut = iReadJavaTimeOut + 1
                If iReadJavaTimeOut > 3 Then
                    iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ClientStillNotStarted", "OBSALIN client has still not started. Do you want to keep waiting?"),
                                           vbYesNo, "OBSALIN Transfer")
                    ' vbNo = 7
                    If iMsgBoxResult = vbNo Then Exit Sub
                End If
            ElseIf iPingResult = 1 Then
                iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ELOisBusy2", "The OBSALIN client is busy. Do you want to keep waiting?"),
                                       vbYesNoCancel, "OBSALIN Transfer")
                If iMsgBoxResult = vbCancel Then Exit Sub
                ' When the client is busy, No continues with the transfer anyway, Yes pings again,
                ' and Cancel drops this item.
                If iMsgBoxResult = vbNo Then Exit While
            Else
                Exit While
            End If

        End While

        ' Die Konfiguration wird im stillen gelesen (im Hintergrund)
        w_log("Read config in silent mode")
        ' The result is ignored, so after a failed read the cached or still-empty settings are
        ' used for this item.
        ReadConfig(False)

        bFolderSentMail = False

        '***************************************************************************************************
        ' intray = e-mail wird in die Postbox übertragen
        ' archive = e-mail wird in die Archivablage übertragen (Normaler Transfer)
        ' autosave = e-mail wird automatisch im Archiv abgelegt (und ggf auch in den Posteingang, je nach Konfiguration)
        '***************************************************************************************************


        w_log("Item.Parent.Name = " + (Item.Parent.Name))
        If objNS.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Name = Item.Parent.Name Then
            w_log("FolderSentMail = true")
            bFolderSentMail = True
        Else
            w_log("FolderSentMail = false")
        End If

        w_log("Check AdditionalSentMailItem")
        ' Items from the additional folders are always sent as sent-folder items, and the flag is
        ' cleared so that only this call is affected.
        If bIsAdditionalSentMailItem = True Then
            w_log("AdditionalSentMailItem = true, IsFolderOut = True")
            bFolderSentMail = True
            bIsAdditionalSentMailItem = False
        End If

        w_log("Get selected item now")

        ' An unsupported item only gets a three-second notice; the save block below is then
        ' skipped by its own type check.
        If (TypeName(Item) <> "MailItem" _
            And TypeName(Item) <> "TaskItem" _
            And TypeName(Item) <> "ContactItem" _
            And TypeName(Item) <> "SharingItem" _
            And TypeName(Item) <> "MeetingItem") Then
            MessageBoxTimeoutA(0&, OBSALINGetIniEntry1W(sIni, sLang, "NoMailItemNoTransfer", "The transfer of the document '%s' will not supported.",
               Item.ToString), "OBSALIN", 64&, 0&, 3000&)
        End If

        If TypeName(Item) = "MailItem" Or TypeName(Item) = "TaskItem" Or TypeName(Item) = "ContactItem" Or TypeName(Item) = "SharingItem" Or TypeName(Item) = "MeetingItem" Then
            w_log("Try to save as: " + sTempFileName)
            If Dir(sTempFileName, vbNormal) <> "" Then
                w_log("File exists -> delete it")
                ' A failed Kill is ignored here; the Dir check that follows decides whether the
                ' handler gives up.
                On Error Resume Next
                Kill(sTempFileName)
                On Error GoTo 0
            End If
            If Dir(sTempFileName, vbNormal) <> "" Then
                w_log("Error: Could not delete the file. Show error message now and quit the function")
                MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrorFileOverwrite", "Error while filing. The existing file could not be overwritten."),
                       vbOKOnly, "OBSALIN Transfer")
                Exit Sub
            End If
            If Dir(sTempEmlFileName, vbNormal) <> "" Then
                w_log("Delete temp eml file")
                Kill(sTempEmlFileName)
            End If
            If Dir(sTempEmlFileName, vbNormal) <> "" Then
                MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrorEmlFileOverwrite", "Error, the existing eml file could not be deleted."),
                       vbOKOnly, "OBSALIN Transfer")
                Exit Sub
            End If
            ' changes for new prefix implementation
            w_log("Check prefix now")
            sNotSavePrefixMails = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_DoNotSavePrefixMails", "0")
            If Len(sCfg_Prefix) > 0 Then
                sSubject = Item.Subject.ToString
                If Len(sSubject) > Len(sCfg_Prefix) Then
                    If Left(sSubject, Len(sCfg_Prefix)) = sCfg_Prefix Then
                        w_log("Prefix exists")
                        If sNotSavePrefixMails <> "0" Then
                            w_log("NotSavePrefixMails = false -> goto notransfer")
                            MessageBoxTimeoutA(0&, OBSALINGetIniEntry1W(sIni, sLang, "PrefixNoTransfer", "The message '%s' alrady has the prefix and will not be archived again.",
                               sSubject), "OBSALIN", 64&, 0&, 3000&)
                            GoTo NoTransfer
                        Else
                            w_log("NotSavePrefixMails = true -> continue transfer")
                        End If
                    End If
                End If
            End If
            w_log("Save item now")
            ' Unlike the button path, SaveAs has no local error trap, so a failure raises out of
            ' this handler.
            Item.SaveAs(sTempFileName, 9)
            sSaveAsEml = ObsalinReadRegistry(HKEY_CURRENT_USER, "Software\OBSALIN Digital\Macros", "Outlook_SaveAsEml")
            If sSaveAsEml = "1" Then
                w_log("Create eml file now")
                If Dir(sMsgEmlConverterExe, vbNormal) <> "" Then
                    w_log("Msg2EmlConverter.exe found")
                    Dim procStartInfo As New System.Diagnostics.ProcessStartInfo()
                    procStartInfo.FileName = sMsgEmlConverterExe
                    procStartInfo.Arguments = """" & sTempFileName & """ """ & sTempEmlFileName & """ """""
                    procStartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                    System.Diagnostics.Process.Start(procStartInfo).WaitForExit(15000)
                    w_log("Eml file created")
                Else
                    w_log("Msg2EmlConverter.exe not found")
                End If
            End If
            w_log("Delete attachment folder")
            DeleteAttachmentFolder()
            If TypeName(Item) = "MailItem" Then
                w_log("Item = MailItem -> Check attachments")
                If sCfg_Format <> "0" Then
                    w_log("Save mode flag <> 0 -> Call function 'SaveAttachments'")
                    SaveAttachments(Item)
                Else
                    w_log("Save mode flag = 0 -> No not call function 'SaveAttachments'")
                End If
            Else
                w_log("Item is no MailItem -> Do not check attachments")
            End If

            sScriptName = "httpOutlookMacro"
            w_log("Function name = " & sScriptName)

            If sSaveAsEml = "1" Then
                sParam1 = URLEncode(sTempEmlFileName)
            Else
                sParam1 = URLEncode(sTempFileName)
            End If

            sParam2 = "autosave"

            If bFolderSentMail = True Then
                sParam3 = "folderSentMail"
            Else
                sParam3 = ""
            End If
            w_log("Param3 = " & sParam3)
            ' Auto-save always reports itself as item 1 and sends no total count.
            sParam4 = "1"

            iTimeout = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "HttpWaitTime", "20")
            w_log("Get HttpWaitTime (sec) from registry (DWORD) HKCU\Software\OBSALIN Digital\Macros")
            w_log("HttpWaitTime = " & Str(iTimeout))

            sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

            sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
             "/?param1=" & sParam1 &
             "&param2=" & sParam2 &
             "&param3=" & sParam3 &
             "&param4=" & sParam4

            ' A fresh request object is created for every added item and released after the
            ' refresh call.
            r = New WinHttp.WinHttpRequest
            r.SetTimeouts(-1, -1, -1, -1)

            r.Open("GET", sUrl, True)
            r.Send()

            ' Reset so that an answer arriving in the first round leaves the loop without counting
            ' as a No.
            iMsgBoxResult = 0
            Do
                If r.WaitForResponse(iTimeout) = False Then
                    iMsgBoxResult = MsgBox(OBSALINGetIniEntryW(sIni, sLang, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"),
                                           vbYesNo, "OBSALIN Transfer")
                Else
                    Exit Do
                End If
            Loop While iMsgBoxResult = vbYes
            ' Stopping the wait aborts the request and jumps to NoTransfer, so no refresh call is
            ' sent.
            If iMsgBoxResult = vbNo Then
                w_log("Waiting stopped by the user -> abort")
                r.Abort()
                GoTo NoTransfer
            End If

            retscript = r.ResponseText

            w_log("RetScript = " & retscript)
            ' Unlike the button path, a non-OK reply only shows a message; the code below still
            ' runs, and the refresh call is sent.
            If Not UCase(Left(retscript, 2)) = "OK" Then
                If retscript = "" Then
                    MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ErrScriptNotExist", "Error during script function. Maybe the script required for the connection was not found in the Java Client."),
                           vbOKOnly, "OBSALIN Transfer")
                Else
                    MsgBox(OBSALINGetIniEntry1W(sIni, sLang, "ErrorTransferToArchive", "Error filing to the archive, return value = %s", retscript),
                           vbOKOnly, "OBSALIN Transfer")
                End If
            End If

            On Error GoTo 0

            If Len(retscript) >= 4 Then
                retscript = Mid(retscript, 4)
                If retscript = "1" Then
                    w_log("RetScript = 1, check for delete")
                    If Cfg_OutlDelete = True Then
                        w_log("Yes, try to delete the item")
                        Item.Delete()
                    End If
                    If (Len(sCfg_Prefix) > 0) And (Not Cfg_OutlDelete) Then
                        w_log("Set prefix = yes")
                        sSubject = Item.Subject.ToString
                        If Left(sSubject, Len(sCfg_Prefix)) = sCfg_Prefix Then
                            w_log("Prefix already exists, do nothing")
                        Else
                            w_log("Prefix does not exist -> change it")
                            w_log("Rename subject to " & sCfg_Prefix & " " & Item.Subject.ToString)
                            Item.Subject = sCfg_Prefix + " " + Item.Subject.ToString
                            Item.Save()
                        End If
                    End If
                End If
            End If


            ' clear/refresh OBSALIN GUI
            sScriptName = "httpActivateApp"
            w_log("Function = " & sScriptName)
            ' Reuses the port read before filing; "autosavesentmail" tells the client that an
            ' automatic filing just ended. The wait is capped at 5 seconds and its result is
            ' ignored.
            sParam1 = URLEncode(objOutlook.ActiveExplorer().Caption)
            sParam2 = "outlook"
            sParam3 = "autosavesentmail"

            sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
            "/?param1=" & sParam1 &
            "&param2=" & sParam2 &
            "&param3=" & sParam3

            r.Open("GET", sUrl, True)
            r.Send()
            r.WaitForResponse(5)
            r = Nothing
            w_log("Ret from http function")
        End If

' Reached by the prefix skip, by stopping the wait, or after an item has been handled normally.
NoTransfer:
        w_log("End function MailItems_ItemAdd")

    End Sub

    '
    'ObsalinSearch
    'calls the httpSearchOutlookMacro script
    '
    Function ObsalinSearch() As Integer

        Dim sSearchText As String
        Dim sScriptName As String
        Dim sParam2 As String
        Dim sParam3 As String
        Dim sPort As String
        Dim sUrl As String
        Dim sTmp As String
        Dim sLang As String
        Dim sIni As String

        Dim iMsgBoxResult As Integer
        Dim iTimeout As Integer
        Dim retscript As String
        Dim searchSelection As String
        Dim objSelection As Outlook.Selection
        Dim r As WinHttp.WinHttpRequest

        ' Asks the client to open its search and returns -1 without a port, -2 when the ping is
        ' not answered within 10 seconds, -3 when the client is not running or the ping fails, and
        ' 0 once the search request has been sent. It never waits for a search result.
        sLang = ObsalinGetMacroLanguageJC()
        sIni = GetIniFilePath()

        Err.Clear()

        sPort = Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "socketserverport", "")

        If sPort = "" Then
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "HttpNotActivated", "Please activate the OBSALIN HTTP Automation Interface in the OBSALIN Configuration."))
            ObsalinSearch = -1
            Exit Function
        End If

        If sPort <> "0" Then 'Java client is running

            r = New WinHttp.WinHttpRequest
            r.SetTimeouts(-1, -1, -1, -1)
            sUrl = "http://localhost:" & sPort & "/ping"

            r.Open("GET", sUrl, True)

            r.Send()
            On Error GoTo ERR_NO_ANSWER
            If r.WaitForResponse(10) = False Then
                MsgBox(OBSALINGetIniEntryW(sIni, sLang, "ELOisBusy", "The client is busy.\n\nPlease check whether the configuration is open."))
                r = Nothing
                ObsalinSearch = -2
                Exit Function
            End If
            On Error GoTo 0


            ' With zero or one selected item no EntryID is sent; with two or more, the EntryID of
            ' the first selected item is sent.
            objSelection = objOutlook.ActiveExplorer().Selection
            If objSelection.Count < 2 Then
                searchSelection = ""
            Else
                searchSelection = URLEncode(objOutlook.ActiveExplorer().Selection(1).EntryID.ToString)
            End If

            iTimeout = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "HttpWaitTimeSearch", "20")
            w_log("HttpWaitTimeSearch = " & Str(iTimeout))

            sScriptName = "httpSearchOutlookMacro"
            sSearchText = ""
            If objOutlook.ActiveExplorer().IsPaneVisible(OlPane.olPreview) Then
                ' The major version comes from the first two characters of the Version string
                ' ("16.0..." gives 16). Version 16 and later read the selected text in the preview
                ' pane, version 15 reads it through the first item's inspector, and older versions
                ' send no text. The text is capped at 100 characters, a result shorter than 2
                ' characters is dropped, and a read error leaves it empty.
                If CInt(Left(objOutlook.Version, 2)) >= 16 Then
                    On Error Resume Next
                    sSearchText = CObj(objOutlook.ActiveExplorer()).PreviewPane.WordEditor.Application.Selection.Text.ToString
                    If Len(sSearchText) > 100 Then
                        sSearchText = Left(sSearchText, 100)
                    End If
                    If Len(sSearchText) < 2 Then
                        sSearchText = ""
                    End If
                    sSearchText = URLEncode(sSearchText)
                    On Error GoTo 0
                End If
                If CInt(Left(objOutlook.Version, 2)) = 15 Then
                    On Error Resume Next
                    sSearchText = objOutlook.ActiveExplorer.Selection(1).GetInspector.WordEditor.Application.Selection.Text.ToString
                    If Len(sSearchText) > 100 Then
                        sSearchText = Left(sSearchText, 100)
                    End If
                    If Len(sSearchText) < 2 Then
                        sSearchText = ""
                    End If
                    sSearchText = URLEncode(sSearchText)
                    On Error GoTo 0
                End If
            End If

            sParam3 = ""

            sUrl = "http://localhost:" & sPort & "/script/" & sScriptName &
             "/?param1=" & sSearchText &
             "&param2=" & searchSelection &
             "&param3=" & sParam3

            ' Fire-and-forget: the request is sent and released without waiting for any reply.
            r.Open("GET", sUrl, True)

            r.Send()

            On Error GoTo 0

            r = Nothing
            ObsalinSearch = 0
            Exit Function
        Else
            MsgBox(OBSALINGetIniEntryW(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."))
            r = Nothing
            ObsalinSearch = -3
            Exit Function

        End If

ERR_NO_ANSWER:
    MsgBox(OBSALINGetIniEntryW(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."))
    r = Nothing
    ObsalinSearch = -3
    Exit Function


    End Function

    ''' <summary>
    ''' Returns 2 when /ping answers within 20 seconds, 1 when it does not (the client is treated as
    ''' busy), and 0 when any step raises an error (the client is treated as not running).
    ''' objMailItems_ItemAdd uses these three values in its retry loop.
    ''' </summary>
    Function PingObsalin(ByVal sPort As String) As Integer

        Dim sUrl As String
        Dim r As WinHttp.WinHttpRequest

        w_log("In function PingObsalin")

        On Error GoTo ERR_NO_ANSWER

        r = New WinHttp.WinHttpRequest
        r.SetTimeouts(-1, -1, -1, -1)
        w_log("Browse 'http://localhost:'" & sPort & "/ping'")
        sUrl = "http://localhost:" & sPort & "/ping"

        r.Open("GET", sUrl, True)

        r.Send()
        If r.WaitForResponse(20) = False Then
            w_log("Waittime finished, no answer -> client is busy")

            PingObsalin = 1
        Else
            w_log("Answer received")
            PingObsalin = 2
        End If
        r.Abort()
        r = Nothing
        Err.Clear()
        w_log("Exit function PingObsalin now")
        Exit Function
ERR_NO_ANSWER:
        ' The handler aborts and releases the request and returns 0.
        r.Abort()
        r = Nothing
        Err.Clear()
        PingObsalin = 0
        w_log("Error during funcion -> client not startet, exit function PingObsalin now")
        Exit Function


    End Function
    'Attachment handling

    'function: delete attachment folder
    '
    '  delete any files and the runtmp - folder
    '
    Public Function DeleteAttachmentFolder() As Integer

        ' Removes the temp attachment folder, including every exported file, so that
        ' SaveAttachments starts empty for each item. A message appears if the folder still exists
        ' after the delete; the return value is never set and stays 0.
        Dim AttRuntimeDir As String

        Dim res As Long
        Dim sTempFolder As String
        Dim IcTmpRuntDir As String


        w_log("GetTempPathA")

        sTempFolder = New String(Chr(0), 255)
        res = GetTempPathA(250, sTempFolder)
        sTempFolder = Left(sTempFolder, InStr(sTempFolder, Chr(0)) - 1)

        w_log("TempFolder=" & sTempFolder)

        AttRuntimeDir = sTempFolder + "ObsalinOutlAttFiles\"
        w_log("AttFolder=" & AttRuntimeDir)

        'if the runtime - directory exist then remove it
        If System.IO.Directory.Exists(AttRuntimeDir) Then
            w_log("Delete AttFolder")
            ' Recursive delete; an exception here, for example from a file still in use,
            ' propagates to the caller.
            System.IO.Directory.Delete(AttRuntimeDir, True)
        End If

        If System.IO.Directory.Exists(AttRuntimeDir) Then
            MsgBox(sErrDeleteAttFolder + ": " + AttRuntimeDir)
            w_log("Error could not delete the directory " & AttRuntimeDir)
        End If

    End Function


    'function: save attachments
    Public Function SaveAttachments(ByVal OutlItem As Outlook.MailItem) As Integer

        ' Exports the attachments of one mail into the temp attachment folder as numbered pairs: a
        ' .dat file with the content and a .json file with subject, file name, display name and
        ' extension. OLE attachments and those whose hidden property reads True are left out.
        Dim ext As Integer
        Dim beg As Integer
        Dim myOutlAttFile As Outlook.Attachment
        Dim AttFileExt As String

        Dim AttRuntimeDir As String
        Dim i As Long
        Dim res As Long
        Dim sTempFolder As String
        Dim IcTmpRuntDir As String
        Dim myErrCode As Integer

        Dim sFirstname As String
        Dim sLastname As String
        Dim sCompany As String
        Dim sReceiveDate As String
        Dim sSubject As String
        Dim sFilename As String

        Dim bw As IO.StreamWriter
        Dim enc As New System.Text.UTF8Encoding(False)

        w_log("GetTempPathA")

        sTempFolder = New String(Chr(0), 255)
        res = GetTempPathA(250, sTempFolder)
        sTempFolder = Left(sTempFolder, InStr(sTempFolder, Chr(0)) - 1)

        w_log("TempFolder=" & sTempFolder)

        AttRuntimeDir = sTempFolder & "ObsalinOutlAttFiles\"
        w_log("AttFolder=" & AttRuntimeDir)

        ' Each saved attachment produces ObsalinMailAttachment_<n>.dat with its content and
        ' ObsalinMailAttachment_<n>.json with subject, file name, display name and extension,
        ' numbered from 1.
        System.IO.Directory.CreateDirectory(AttRuntimeDir)

        ' always save all attachments to disc
        i = 1

        ' i counts only exported attachments, so skipped ones leave no gap: file, OLE object, file
        ' produces pairs _1 and _2.
        For Each myOutlAttFile In OutlItem.Attachments

            w_log("Attachment type = " & myOutlAttFile.Type)
            ' Attachments of type OLE are skipped because they cannot be saved as a file.
            If myOutlAttFile.Type = OlAttachmentType.olOLE Then
                w_log("Attachment type = 6, cannot save the file")
                Continue For
            End If
            Err.Clear()
            On Error Resume Next
            ' Under Resume Next, a failed property read is only logged and the attachment is still
            ' exported.
            If myOutlAttFile.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x7FFE000B") = True Then
                If Err.Number = 0 Then
                    w_log("Attachment is hidden -> do not save the file")
                    On Error GoTo 0
                    Continue For
                Else
                    w_log("Error get hidden property")
                End If
            End If
            On Error GoTo 0

            ' checks if the file has an extension
            'if no ext found add an unknown (.ukn) ext
            w_log("Looking for attachment extension " & myOutlAttFile.FileName)
            ' No dot adds ".ukn", as does text of more than 7 characters after the last dot. For
            ' example "README" becomes "README.ukn", "report.pdf" keeps the extension "pdf", and
            ' "archive.longextension" (13 characters after the dot) becomes
            ' "archive.longextension.ukn".
            If InStrRev(myOutlAttFile.FileName, ".") = 0 Then
                sFilename = myOutlAttFile.FileName & ".ukn"
            Else
                ' more than 7 chars in an ext --> no extension --> add .ukn as extension
                If Len(myOutlAttFile.FileName) - InStrRev(myOutlAttFile.FileName, ".") > 7 Then
                    sFilename = myOutlAttFile.FileName & ".ukn"
                Else
                    sFilename = myOutlAttFile.FileName
                End If
            End If

            'grep the file extension found
            ext = InStrRev(sFilename, ".")

            'compose the used file extension
            AttFileExt = Mid(sFilename, ext + 1, Len(sFilename) - ext)

            w_log("SaveAsFile, file name= " + AttRuntimeDir + "ObsalinMailAttachment_" + CStr(i) + ".dat")
            ' The content is always stored under the numbered name; the real file name only goes
            ' into the .json file.
            myOutlAttFile.SaveAsFile(AttRuntimeDir & "ObsalinMailAttachment_" & i & ".dat")
            If Dir(AttRuntimeDir & "ObsalinMailAttachment_" & i & ".dat", vbReadOnly + vbHidden) <> "" Then
                w_log("File: " & AttRuntimeDir & "ObsalinMailAttachment_" & i & ".dat is readonly -> set to normal")
                On Error Resume Next
                SetAttr(AttRuntimeDir & "ObsalinMailAttachment_" & i & ".dat", vbNormal)
                If Err.Number <> 0 Then
                    MsgBox(sErrSetAttrib & ": " + AttRuntimeDir & "ObsalinAttachment_" & i & ".dat")
                End If
                ' From here to the end of this iteration, any error jumps to NextAttachment, which
                ' skips the .json file and the increment of i.
                On Error GoTo NextAttachment
            End If

            ' Creating and disposing first leaves an empty file, so the appending writer below
            ' starts at the beginning; the encoding writes UTF-8 without a byte order mark.
            System.IO.File.Create(AttRuntimeDir & "ObsalinMailAttachment_" & i & ".json").Dispose()

            bw = New IO.StreamWriter(AttRuntimeDir & "ObsalinMailAttachment_" & i & ".json", True, enc)
            bw.WriteLine("{")
            ' Subject, file name and display name are escaped; the extension is written as is. For
            ' "Q1 report.pdf" the file holds fileName "Q1 report.pdf" and ext "pdf".
            bw.WriteLine("  ""subject"": """ & EscapeJsonString(OutlItem.Subject) & """,")
            bw.WriteLine("  ""fileName"": """ & EscapeJsonString(sFilename) & """,")
            bw.WriteLine("  ""displayName"": """ & EscapeJsonString(myOutlAttFile.DisplayName.ToString()) & """,")
            bw.WriteLine("  ""ext"": """ & AttFileExt & """")
            bw.WriteLine("}")
            bw.Close()

            ' Incremented only after both files of the pair are written, so numbering stays
            ' continuous.
            i = i + 1

NextAttachment:
        Next

    End Function

    ''' <summary>
    ''' Escapes only backslashes and double quotes for a JSON string: a quote becomes \" and a
    ''' backslash becomes \\. Control characters such as line breaks pass through unchanged. Both
    ''' the input and the result are logged.
    ''' </summary>
    Function EscapeJsonString(jsnstr As String) As String

        Dim escstr As String
        Dim i As Integer

        escstr = ""

        w_log("Function EscapeJsonString, string = " & jsnstr)

        For i = 1 To Len(jsnstr)
            If Mid(jsnstr, i, 1) = "\" Then
                escstr = escstr & "\\"
            ElseIf Mid(jsnstr, i, 1) = Chr(34) Then
                escstr = escstr & "\" & Chr(34)
            Else
                escstr = escstr & Mid(jsnstr, i, 1)
            End If
        Next

        w_log("Function EscapeJsonString, return string = " & escstr)

        EscapeJsonString = escstr

    End Function

    ''' <summary>
    ''' Resolves a path such as "\\Mailbox\Sent Items\Sub": a leading \\ is removed, the rest is
    ''' split on backslashes, the first part is looked up among the namespace's top-level folders,
    ''' and each further part among the children of the previous one. A lookup error jumps to the
    ''' handler and returns Nothing. objNS must already be set.
    ''' </summary>
    Public Function GetOutlookFolder(FolderPath As String) As Microsoft.Office.Interop.Outlook.Folder

        Dim xFolder As Microsoft.Office.Interop.Outlook.Folder
        Dim xFolders As Microsoft.Office.Interop.Outlook.Folders
        Dim i, lResult As Integer
        Dim FolderArray As Object

        w_log("In function GetOutlookFolder")

        On Error GoTo ERR_NO_FOLDERPATH
        If Left(FolderPath, 2) = "\\" Then
            FolderPath = Right(FolderPath, Len(FolderPath) - 2)
        End If

        w_log("Split path now")
        FolderArray = Split(FolderPath, "\")

        ' Indexing a Folders collection by name raises an error when no folder has that name,
        ' which sends control to ERR_NO_FOLDERPATH.
        xFolder = objNS.Folders(FolderArray(0))
        If Not xFolder Is Nothing Then
            w_log("First folder found: " & FolderArray(0).ToString)
            For i = 1 To UBound(FolderArray)
                xFolders = xFolder.Folders
                xFolder = xFolders(FolderArray(i))

                w_log("Subfolder found: " & FolderArray(i).ToString)

                If xFolder Is Nothing Then
                    GetOutlookFolder = Nothing
                End If
            Next
        End If

        GetOutlookFolder = xFolder
        w_log("Exit function GetOutlookFolder")
        Exit Function
' Any failure while resolving the path ends here with Nothing, which startfinished absorbs with
' Resume Next.
ERR_NO_FOLDERPATH:

        GetOutlookFolder = Nothing
        w_log("Exit function with error. FolderPath not found")

    End Function

    ''' <summary>
    ''' Both additional-folder handlers raise the handshake flag right before calling the shared
    ''' handler, which then files the item as a sent-folder item and clears the flag.
    ''' </summary>
    Private Sub objAdditionalMailItems_ItemAdd(ByVal Item As Object) Handles objAdditionalMailItems.ItemAdd
        w_log("Additional mail item added, start function 'objMailItems_ItemAdd'")
        bIsAdditionalSentMailItem = True
        objMailItems_ItemAdd(Item)
    End Sub

    Private Sub objAdditionalMailItems1_ItemAdd(ByVal Item As Object) Handles objAdditionalMailItems1.ItemAdd
        w_log("Additional mail item1 added, start function 'objMailItems_ItemAdd'")
        bIsAdditionalSentMailItem = True
        objMailItems_ItemAdd(Item)
    End Sub

End Class
