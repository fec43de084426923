' Wraps the ANSI registry functions of advapi32 in typed read and write helpers, and holds many
' public strings, flags and objects shared across the program. GetKeyValueEx opens a key with
' OSRegOpenKey and passes the handle to QueryValueEx. QueryValueEx asks the registry twice: first
' for the value's type and size, then for the data itself. GetKeyValueEx then strips a trailing
' null character and closes the key. SetValueEx writes to a key the caller has already opened.
' Only REG_SZ and REG_DWORD values are handled in either direction.
Option Strict Off
Option Explicit On


Module Functions

    ''' <summary>
    ''' These are the Win32 predefined root key handles, passed as the hKey or lKey argument of the
    ''' functions below. As Integer literals they have the sign bit set, so they are negative
    ''' numbers.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003
    '
    Public Const REG_SZ As Integer = 1
    Public Const REG_DWORD As Integer = 4
    Public OL_DlgConfigTitle As String
    Public OL_DlgConfigCheckBoxTxt As String
    Public OL_DlgConfigMsg As String
    Public OL_DlgConfigBtnTxt As String
    Public OL_PostAusgangNotExists As String
    Public OL_ErrorCreateIndex As String
    Public OL_PrefixCheckOn As String
    Public OL_SelectIndex1 As String
    Public OL_SelectIndex2 As String
    Public OL_SelectIndex3 As String
    Public OL_StartOBSALIN As String
    Public OL_TransferDlgTitle As String
    Public OL_Error As String
    Public OL_TransferToArchive As String
    Public OL_ObsalinNotActivate As String
    Public OL_QuestionMsg As String
    Public OL_From As String
    Public OL_Send As String
    Public OL_To As String
    Public OL_CC As String
    Public OL_Subject As String
    Public OL_ObsalinConfig As String
    Public OL_ObsalinConfigSettings As String
    Public OL_ObsalinSearch As String
    Public OL_ObsalinArchive As String
    Public OL_ObsalinTransfer As String
    Public OL_ObsalinArchiveTransfer As String
    Public OL_MailboxOut As String
    Public OL_ErrorMoveToMailbox As String
    Public OL_MailboxAdministration As String
    Public OL_ErrorCreateEmailFolder As String
    Public ObsalinTitle As String
    Public OL_ErrorCreateUserFolder As String
    Public OL_ErrorCreateIndexX As String
    Public OL_ErrorDocumentExists As String
    Public OL_MailSave As String
    Public OL_WithoutName As String
    Public OL_PrtTimeOut As String
    Public OL_OnlyForWinNT As String
    Public OL_PrintDirNotEmpty As String
    Public sOL_NoCdoInstalled As String
    Public OL_AskToDelete As String
    Public AlternateMailItem As String
    Public ErrNoSystemAccess As String
    Public CollectSelectedEntries As String
    Public OL_ReadMail As String
    Public UnKnown As String
    Public ErrWrongConditions As String
    Public OL_SaveEmail As String
    Public OL_TransferMsg As String
    Public ContactMask As String
    Public NoSubject As String
    Public MoreText As String
    Public AutomaticTransfer As String
    Public NoRightToWrite1 As String
    Public NoRightToWrite2 As String
    Public NoObsalinTarget As String
    Public sErrDelete As String
    Public sTooMuchSelected As String
    Public sSelectedEntries As String
    Public sErrSetAttrib As String
    Public sErrSaveAs As String
    Public OL_WrongArchive As String
    '
    Public AltMailItem As Object
    '
    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Public Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Public Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' These three declarations all point at RegQueryValueExA and differ only in how lpData is
    ''' passed. The String version takes a character buffer. The Long version passes an Integer by
    ''' reference. The NULL version passes an Integer by value, so passing 0 sends a null pointer
    ''' and only returns the type and size.
    ''' </summary>
    Public Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' Both declarations point at RegSetValueExA: one sends a string buffer, the other sends an
    ''' Integer by reference for DWORD data.
    ''' </summary>
    Public Declare Function RegSetValueExString Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer
    Public Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
    '
    '
    Public bIsELOoffice As Boolean, myObsalin As Object, myObsalinName As String, ObsalinProgId As String
    Public OutlMode As Short, OwnReg As Short, AutoSend As String, LockTime As Integer, sDruckTempPath As String
    Public sNothingFound As String, sDlgActive As String, bAutoSaveBtnClicked As Boolean
    '
    Public AutoSendDlgTitle As String 'Text bei Versand Dialog Titel
    Public AutoSendDlgAutoTarget As String 'Checkbox Auto Target
    Public AutoSendDlgManualTarget As String 'Checkbox Manuel Target
    Public AutoSendDlgNoTransfer As String 'Button Kein Transfer
    Public AutoSendDlgCanceled As String 'Transfer abgebrochen
    Public bDelItem As Boolean 'Löschflag bei intern verschobene Mails
    Public sTreeViewStart As String ' string "connecting tree" to start ELOas
    Public bManTarget As Boolean
    Public WriteFieldObsalinArchived As String
    Public MaskFieldSmtpRecipient As String
    Public MaskFieldSmtpSender As String
    Public ReciListSmtp As String
    Public iMaskFieldLength As Integer

    Public gobjCDO As Object
    Public OMsg As Object  'Achtung neuer Name
    '
    Public ID As Integer
    Public MaxRecipientsCount As Integer
    Public sMaxRecipientsCount As String
    Public sTooMuchRecipients As String
    Public iMaxBodyCharacters As Integer
    Public sUseHtmlInsteadOfTxt As String
    Public sUseUniCodeMsgFormat As String
    '
    Public bDebugMode As Boolean
    Public ELOproduct As String 'Bezeichnung des angesprochenen ELOas
    '
    '
    '
    ' Registry Structure Needs
    Public Const ERROR_NONE As Short = 0
    Public Const ERROR_BADDB As Short = 1
    Public Const ERROR_BADKEY As Short = 2
    Public Const ERROR_CANTOPEN As Short = 3
    Public Const ERROR_CANTREAD As Short = 4
    Public Const ERROR_CANTWRITE As Short = 5
    Public Const ERROR_OUTOFMEMORY As Short = 6
    Public Const ERROR_INVALID_PARAMETER As Short = 7
    Public Const ERROR_ACCESS_DENIED As Short = 8
    Public Const ERROR_INVALID_PARAMETERS As Short = 87
    Public Const ERROR_NO_MORE_ITEMS As Short = 259

    Public Const KEY_ALL_ACCESS As Integer = &H3F
    Public Const REG_OPTION_NON_VOLATILE As Short = 0

    ''' <summary>
    ''' RegOpenKeyA opens an existing key with default access and returns its handle in phkResult;
    ''' GetKeyValueEx relies on this.
    ''' </summary>
    Declare Function OSRegOpenKey Lib "advapi32" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpszSubKey As String, ByRef phkResult As Integer) As Integer
    Declare Function OSRegCreateKey Lib "advapi32" Alias "RegCreateKeyA" (ByVal hKey As Integer, ByVal lpszSubKey As String, ByRef phkResult As Integer) As Integer

    ''' <summary>
    ''' Writes vValue under sValueName in the already opened key hKey and returns the API result
    ''' code. For any lType other than REG_SZ or REG_DWORD nothing is written and the function
    ''' returns its default of 0.
    ''' </summary>
    Public Function SetValueEx(ByVal hKey As Integer, ByRef sValueName As String, ByRef lType As Integer, ByRef vValue As Object) As Integer

        Dim lValue As Integer
        Dim sValue As String

        Select Case lType
            Case REG_SZ
                sValue = vValue.ToString
                ' The byte count passed is the character count of the string, one byte per
                ' character under the ANSI alias; for example "abc" is sent with a count of 3.
                SetValueEx = RegSetValueExString(hKey, sValueName, 0, lType, sValue, Len(sValue))
            Case REG_DWORD
                ' Option Strict Off allows this implicit conversion. A value that cannot convert
                ' to Integer raises an error, and with no handler here it goes to the caller.
                lValue = vValue
                ' A DWORD is always 4 bytes.
                SetValueEx = RegSetValueExLong(hKey, sValueName, 0, lType, lValue, 4)
        End Select

    End Function

    ''' <summary>
    ''' Reads a value in two passes and returns the API code, or -1 for unsupported types. On
    ''' failure a string read sets vValue to Nothing, while a DWORD or unsupported type leaves it
    ''' unchanged.
    ''' </summary>
    Public Function QueryValueEx(ByVal lhKey As Integer, ByVal szValueName As String, ByRef vValue As Object) As Integer

        Dim cch As Integer
        Dim lrc As Integer
        Dim lType As Integer
        Dim lValue As Integer
        Dim sValue As String

        On Error GoTo QueryValueExError

        ' Determine the size and type of data to be read
        lrc = RegQueryValueExNULL(lhKey, szValueName, 0, lType, 0, cch)

        ' Raising error 5 jumps to the handler, which resumes at the exit label. The function then
        ' returns the nonzero code from the size probe, for example when the value does not exist.
        If lrc <> ERROR_NONE Then Error 5

        Select Case lType
            ' For strings
            Case REG_SZ
                ' The buffer is sized to the cch bytes reported by the probe. The second call
                ' overwrites cch with the bytes actually written, and Left keeps only those. The
                ' result may still end in a null character, which GetKeyValueEx removes.
                sValue = New String(Chr(0), cch)
                lrc = RegQueryValueExString(lhKey, szValueName, 0, lType, sValue, cch)
                If lrc = ERROR_NONE Then
                    vValue = Left(sValue, cch)
                Else
                    vValue = Nothing
                End If
                ' For DWORDS
            Case REG_DWORD
                ' cch still holds the size from the probe, 4 for a DWORD, which tells the API how
                ' large lValue is.
                lrc = RegQueryValueExLong(lhKey, szValueName, 0, lType, lValue, cch)
                If lrc = ERROR_NONE Then vValue = lValue
            Case Else
                'all other data types not supported
                lrc = -1
        End Select

QueryValueExExit:
        QueryValueEx = lrc
        Exit Function

QueryValueExError:
        ' Resume clears the error state before returning lrc.
        Resume QueryValueExExit
    End Function

    ''' <summary>
    ''' Returns the named value under lKey\sKeyName. The result is a String or an Integer from
    ''' QueryValueEx, Nothing when the read fails, or "" when a runtime error occurs. The return
    ''' code of the open call is not checked before the query.
    ''' </summary>
    Public Function GetKeyValueEx(ByRef lKey As Integer, ByRef sKeyName As String, ByRef sValueName As String) As Object
        '
        Dim sKey As Integer
        Dim lReturnCode As Integer
        Dim Result As Object

        On Error GoTo GetKeyValueExError

        Result = Nothing

        lReturnCode = OSRegOpenKey(lKey, sKeyName, sKey)

        lReturnCode = QueryValueEx(sKey, sValueName, Result)

        ' Len of Nothing is 0, so a failed read skips the trimming.
        If Len(Result) > 0 Then

            ' Removes one trailing null left by the string read, for example "C:\Temp" & Chr(0)
            ' becomes "C:\Temp". An Integer result is unaffected because its text never ends in
            ' Chr(0).
            If Right(Result.ToString, 1) = Chr(0) Then
                Result = Left(Result.ToString, Len(Result) - 1)
            End If

        End If

        GetKeyValueEx = Result

        ' Releases the handle from OSRegOpenKey once the value has been read.
        RegCloseKey(sKey)

GetKeyValueExExit:
        Exit Function

GetKeyValueExError:
        ' Any runtime error gives an empty string rather than Nothing, so callers see "" for this
        ' case.
        GetKeyValueEx = ""
        Resume GetKeyValueExExit
    End Function
End Module
