' Connects an add-in to Outlook and builds a custom tab on the Explorer ribbon. Outlook calls
' OnConnection, which keeps the Application object and starts a one-shot 500 ms timer. When the
' timer fires, OnTimer makes sure a registry key exists and hands the Application to the Outladdin
' instance created in the constructor. OnDisconnection later passes the same object to uninit and
' disposes the timer. The ribbon XML names public methods of this class as callbacks: button
' visibility comes from registry values under HKEY_CURRENT_USER, labels and screentips from
' language.ini beside the assembly in a section picked from a language code, images from PNG files
' in that folder, and clicks are forwarded to the Outladdin instance.
Imports System.Diagnostics.Eventing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports System.IO
Imports VB = Microsoft.VisualBasic

''' <summary>
''' The Guid and ProgId give the COM identity under which Outlook loads this class.
''' IDTExtensibility2 supplies the connect and disconnect calls, and IRibbonExtensibility supplies
''' the ribbon XML.
''' </summary>
<Guid("ACD4BD10-B3AD-44FE-B192-131C9E346E71"), ProgId("ZalteVex.Connect")> Public Class Connect
    Implements Extensibility.IDTExtensibility2, Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' One-shot timer that delays startup work until 500 ms after OnConnection. It is created there
    ''' and stopped and disposed in OnDisconnection, so OnDisconnection relies on OnConnection
    ''' having run first.
    ''' </summary>
    Private StartTimer As System.Timers.Timer
    ''' <summary>
    ''' Outlook Application passed to OnConnection; the same object is handed to the addin in
    ''' OnTimer and again in OnDisconnection.
    ''' </summary>
    Private applicationObject As Microsoft.Office.Interop.Outlook.Application
    Dim addin As Outladdin

    Public Sub New()
        ' addin is built in the constructor, so it exists before Outlook calls OnConnection.
        addin = New Outladdin
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility2.OnStartupComplete

    End Sub

    ''' <summary>
    ''' Undoes setup in reverse order: the addin gets back the Application stored by OnConnection
    ''' through uninit, then the timer is stopped and disposed.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements IDTExtensibility2.OnDisconnection
        addin.uninit(applicationObject)
        StartTimer.Stop()
        StartTimer.Dispose()
    End Sub

    ''' <summary>
    ''' Keeps the Application and defers the real startup. With AutoReset False the timer raises
    ''' Elapsed once, so OnTimer runs a single time, about half a second after Enabled is set to
    ''' True here.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection
        applicationObject = CType(application, Outlook.Application)
        StartTimer = New System.Timers.Timer()
        AddHandler StartTimer.Elapsed, AddressOf OnTimer
        StartTimer.Interval = 500
        StartTimer.AutoReset = False
        StartTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Handler for the single Elapsed event. With no SynchronizingObject set, System.Timers.Timer
    ''' raises it on a thread-pool thread, not on the thread that called OnConnection. CreateSubKey
    ''' opens the key if it exists and creates it otherwise, so the key is present before
    ''' startfinished runs.
    ''' </summary>
    Public Sub OnTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\OBSALIN Digital\Obsalin32.1\Macros")
        addin.startfinished(applicationObject)
    End Sub

    Public Structure GdiplusStartupInput
        Dim GdiplusVersion As Int64
        Dim DebugEventCallback As Int64
        Dim SuppressBackgroundThread As Int64
        Dim SuppressExternalCodecs As Int64
    End Structure
    Public Structure PICTDESC
        Dim Size As Int64
        Dim Type As Int64
        Dim hPic As Int64
        Dim hPal As Int64
    End Structure
    ''' <summary>
    ''' ANSI import of GetPrivateProfileString. The caller passes a space-filled String as the
    ''' buffer, and the return value is the count of characters copied, without the terminating
    ''' null.
    ''' </summary>
    Private Declare Function OBSALINGetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpIniSectionName As String, ByVal lpIniKeyName As String, ByVal lpIniDefault As String, ByVal lpIniReturnedString As String, ByVal nSize As Int32, ByVal lpIniFileName As String) As Int32
    ''' <summary>
    ''' Auto import of the same API, which binds to the Unicode entry point on current Windows. The
    ''' StringBuilder is the output buffer, and nSize is its capacity in characters.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32


    ''' <summary>
    ''' Office asks once per ribbon type. Only the Explorer window gets the custom tab; for any
    ''' other RibbonID, such as a mail inspector, the empty string adds no ribbon UI.
    ''' </summary>
    Public Function GetCustomUI(ByVal RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        If RibbonID = "Microsoft.Outlook.Explorer" Then
            Return GetRibbonXML()
        Else : Return ""
        End If
    End Function

    ''' <summary>
    ''' Each getVisible, getLabel, getImage, getScreentip and onAction attribute names a public
    ''' method of this class, which Office calls by name, so a method and its attribute must be
    ''' renamed together. Buttons and separators alternate in the order archive, auto transfer,
    ''' intray, search, config, and each separator's visibility function checks the buttons around
    ''' it.
    ''' </summary>
    Public Function GetRibbonXML() As String
        Return "<customUI xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" &
                "<ribbon>" &
                "<tabs>" &
                "<tab id=""CustomTab"" label=""OBSALIN"">" &
                   "<group id=""ObsalinGroup"" getLabel=""GetLabel"">" &
                        "<button id=""ButtonTransfer"" getImage=""GetImage"" getLabel=""GetLabel"" getScreentip=""getScreentip"" size=""large"" onAction=""ArchivTransfer"" getVisible=""IsVisibleArchiveBtn""/>" &
                        "<separator id=""mySeparator1"" getVisible=""IsVisibleSep1""/>" &
                        "<button id=""ButtonAutoTransfer"" getImage=""GetImage"" getLabel=""GetLabel"" getScreentip=""getScreentip"" size=""large"" onAction=""AutoTransfer"" getVisible=""IsVisibleAutotransferBtn""/>" &
                        "<separator id=""mySeparator2"" getVisible=""IsVisibleSep2"" />" &
                        "<button id=""ButtonIntray"" getImage=""GetImage"" getLabel=""GetLabel"" getScreentip=""getScreentip"" size=""large"" onAction=""IntrayTransfer"" getVisible=""IsVisibleIntrayBtn"" />" &
                        "<separator id=""mySeparator3"" getVisible=""IsVisibleSep3"" />" &
                        "<button id=""ButtonSearch"" getImage=""GetImage"" getLabel=""GetLabel"" getScreentip=""getScreentip"" size=""large"" onAction=""StartSearch"" getVisible=""IsVisibleSearchBtn"" />" &
                        "<separator id=""mySeparator4"" getVisible=""IsVisibleSep4"" />" &
                        "<button id=""ButtonCfg"" getImage=""GetImage"" getLabel=""GetLabel"" getScreentip=""getScreentip"" size=""large"" onAction=""ShowConfigDlg"" getVisible=""IsVisibleConfigBtn"" />" &
                   "</group >" &
                "</tab>" &
                "</tabs>" &
                "</ribbon>" &
                "</customUI>"
    End Function

    ''' <summary>
    ''' Only a stored value of exactly "0" hides the button. A missing value yields the default "",
    ''' and a missing key yields Nothing, which compares equal to "" in Visual Basic, so both leave
    ''' the button visible. A DWORD 0 converts to "0" and also hides it.
    ''' </summary>
    Public Function IsVisibleSearchBtn(ByVal control As IRibbonControl) As Boolean
        Dim searchEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleSearchBtn", "")
        If searchEnabled = "0" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rule as IsVisibleSearchBtn: the button is visible unless the value is "0".
    ''' </summary>
    Public Function IsVisibleConfigBtn(ByVal control As IRibbonControl) As Boolean
        Dim configEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", "")
        If configEnabled = "0" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rule: visible unless the value is "0".
    ''' </summary>
    Public Function IsVisibleAutotransferBtn(ByVal control As IRibbonControl) As Boolean
        Dim autoTransferEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", "")
        If autoTransferEnabled = "0" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rule: visible unless the value is "0", so the archive button shows by default.
    ''' </summary>
    Public Function IsVisibleArchiveBtn(ByVal control As IRibbonControl) As Boolean
        Dim archiveEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", "")
        If archiveEnabled = "0" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Opposite default to the other buttons: the intray button shows only when the value is
    ''' exactly "1", so a missing value or key hides it.
    ''' </summary>
    Public Function IsVisibleIntrayBtn(ByVal control As IRibbonControl) As Boolean
        Dim intrayEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleIntrayBtn", "")
        If intrayEnabled = "1" Then
            Return True
        End If
        Return False
    End Function
    'Here the logic for the visibility of the separators in your ribbon, can be implemented
    Public Function IsVisibleSep1(ByVal control As IRibbonControl) As Boolean
        ' Separator 1 sits between the archive button and the rest. It shows only when the archive
        ' button shows and at least one later button shows.
        Dim archiveEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", "")
        Dim autoTransferEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", "")
        Dim intrayEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleIntrayBtn", "")
        Dim searchEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleSearchBtn", "")
        Dim configEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", "")

        ' Example: archive missing, auto transfer "0", intray missing, search "0", config missing
        ' gives True And (False Or False Or False Or True). The separator shows, dividing the
        ' archive button from the config button.
        If (archiveEnabled <> "0" And (autoTransferEnabled <> "0" Or intrayEnabled = "1" Or searchEnabled <> "0" Or configEnabled <> "0")) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsVisibleSep2(ByVal control As IRibbonControl) As Boolean
        Dim archiveEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", "")
        Dim autoTransferEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", "")
        Dim intrayEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleIntrayBtn", "")
        Dim searchEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleSearchBtn", "")
        Dim configEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", "")

        ' Separator 2 shows only when auto transfer shows and at least one later button shows.
        If (autoTransferEnabled <> "0" And (intrayEnabled = "1" Or searchEnabled <> "0" Or configEnabled <> "0")) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Separator 3 follows the intray button, so it uses the intray rule of exactly "1" and also
    ''' needs search or config to be visible after it. Example: intray "1", search "0", config
    ''' missing gives True And (False Or True), so it shows.
    ''' </summary>
    Public Function IsVisibleSep3(ByVal control As IRibbonControl) As Boolean
        Dim intrayEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleIntrayBtn", "")
        Dim searchEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleSearchBtn", "")
        Dim configEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", "")

        If (intrayEnabled = "1" And (searchEnabled <> "0" Or configEnabled <> "0")) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Separator 4 sits between search and config and shows only when both are visible, that is,
    ''' when neither value is "0".
    ''' </summary>
    Public Function IsVisibleSep4(ByVal control As IRibbonControl) As Boolean
        Dim searchEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleSearchBtn", "")
        Dim configEnabled As String = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", "")

        If (searchEnabled <> "0" And configEnabled <> "0") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Function which defines the lable text of the buttons and the group lable
    ''' </summary>
    ''' <param name="Control">IRibbonControl</param>
    ''' <returns>Lable Text as String</returns>
    ''' <remarks></remarks>
    Public Function GetLabel(ByVal Control As IRibbonControl) As String
        Dim IniLanguage As String
        Dim strlabel As String
        ' Each call rebuilds the ini path and re-reads the language from the registry, so a
        ' changed language value takes effect whenever Office next asks for labels. The section is
        ' the language name from ObsalinGetMacroLanguageJC, such as GERMAN, and the last argument
        ' is the text used when the key is missing.
        IniLanguage = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\language.ini"
        Dim Language As String = ObsalinGetMacroLanguageJC()
        strlabel = ""
        Select Case Control.Id
            Case "ButtonCfg"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "OL_ObsalinConfig", "Configuration")
            Case "ButtonIntray"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "PostboxTransfer", "Intray")
            Case "ButtonSearch"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "SearchTitle", "Search")
            Case "ButtonTransfer"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "ArchiveTransfer", "Repository")
            Case "ButtonAutoTransfer"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "AutomaticTransfer", "Auto Transfer")
            Case "ObsalinGroup"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "ObsalinConnection", "OBSALIN Connector")
            ' Any other control id gets an empty label.
            Case Else
        End Select
        Return strlabel
    End Function
    ''' <summary>
    ''' Function which defines the lable for the screentip 
    ''' </summary>
    ''' <param name="Control">IRibbonControl</param>
    ''' <returns>Screentip lable text</returns>
    ''' <remarks></remarks>
    Public Function GetScreentip(ByVal Control As IRibbonControl) As String
        Dim IniLanguage As String
        Dim strlabel As String
        IniLanguage = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\language.ini"
        Dim Language As String = ObsalinGetMacroLanguageJC()
        strlabel = ""
        ' Same lookup as GetLabel, with _ST keys for most buttons. The auto transfer button reuses
        ' its label key AutomaticTransfer, and the group and unknown ids get an empty tip.
        Select Case Control.Id
            Case "ButtonCfg"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "OL_ObsalinConfig_ST", "Configuration")
            Case "ButtonIntray"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "IntrayTransfer_ST", "File to OBSALIN Mailbox")
            Case "ButtonSearch"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "ArchiveSearch_ST", "OBSALIN Search")
            Case "ButtonTransfer"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "ArchiveTransfer_ST", "Transfer to OBSALIN")
            Case "ButtonAutoTransfer"
                strlabel = OBSALINGetIniEntryW(IniLanguage, Language, "AutomaticTransfer", "Auto Transfer")
            Case Else
        End Select
        Return strlabel
    End Function

    ''' <summary>
    ''' Loads a PNG from the assembly folder for the control id and converts it with
    ''' PictureDispConverter. The Using block disposes the Bitmap when Return leaves it. A missing
    ''' file makes the Bitmap constructor throw.
    ''' </summary>
    Public Function GetImage(ByVal Control As IRibbonControl) As stdole.IPictureDisp
        Select Case Control.Id
            Case "ButtonIntray"
                Using bmpImage As New Bitmap(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\ObsalinMailbox.png")
                    Return PictureDispConverter.ToIPictureDisp(bmpImage)
                End Using
            Case "ButtonSearch"
                Using bmpImage As New Bitmap(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\ObsalinSearch.png")
                    Return PictureDispConverter.ToIPictureDisp(bmpImage)
                End Using
            Case "ButtonCfg"
                Using bmpImage As New Bitmap(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\ObsalinConfig.png")
                    Return PictureDispConverter.ToIPictureDisp(bmpImage)
                End Using
            Case "ButtonTransfer"
                Using bmpImage As New Bitmap(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\ObsalinArchive.png")
                    Return PictureDispConverter.ToIPictureDisp(bmpImage)
                End Using
            ' Case Else serves ButtonAutoTransfer and any other id.
            Case Else
                Using bmpImage As New Bitmap(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\ObsalinAutoArchive.png")
                    Return PictureDispConverter.ToIPictureDisp(bmpImage)
                End Using
        End Select
    End Function

    ''' <summary>
    ''' onAction callbacks from the ribbon XML. Each one ignores the control and forwards the click
    ''' to its Outladdin method with True.
    ''' </summary>
    Public Sub ShowConfigDlg(ByVal Control As IRibbonControl)
        addin.objConfigButton_Click(True)
    End Sub
    Public Sub AutoTransfer(ByVal Control As IRibbonControl)
        addin.objAutoSaveButton_Click(True)
    End Sub
    Public Sub IntrayTransfer(ByVal Control As IRibbonControl)
        addin.objPostboxButton_Click(True)
    End Sub
    Public Sub ArchivTransfer(ByVal Control As IRibbonControl)
        addin.objCBButton_Click(True)
    End Sub
    Public Sub StartSearch(ByVal Control As IRibbonControl)
        addin.objSearchButton_Click(True)
    End Sub

    ''' <summary>
    ''' Uses the same three-place lookup order under OBSALIN Digital\Macros but defaults to GERMAN.
    ''' GetLabel and GetScreentip call ObsalinGetMacroLanguageJC instead.
    ''' </summary>
    Public Function ObsalinGetMacroLanguage() As String
        Dim lang As String
        lang = Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Language", "")
        ' An empty result moves on to the next place, whether the value is absent, set to "" or
        ' its key is missing (Nothing compares equal to ""). HKEY_LOCAL_MACHINE is tried directly
        ' first and then through Wow6432Node, the 32-bit registry view.
        If (lang = "") Then
            lang = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\OBSALIN Digital\Macros", "Language", "")
            If (lang = "") Then
                lang = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\OBSALIN Digital\Macros", "Language", "")
                If (lang = "") Then
                    lang = "GERMAN"
                End If
            End If
        End If
        Return lang
    End Function

    ''' <summary>
    ''' ANSI lookup into a 1024-character buffer of spaces. The default is not passed to the API; it
    ''' is applied here whenever nothing was read.
    ''' </summary>
    Public Function OBSALINGetIniEntry(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String
        Dim sResult As String
        Dim sResultout As String
        Dim sTmp As String
        Dim lret As Int32
        sTmp = Space(1024)
        lret = OBSALINGetPrivateProfileString(IniSection, IniKey, "", sTmp, Len(sTmp), IniFile)
        ' A positive return means text was copied; it is cut at the first Chr(0) and trimmed. A
        ' return of 0, for a missing key or an empty value, gives the default. Either way the two
        ' characters backslash and n become CRLF, so Line1\nLine2 reads as two lines.
        If (lret > 0) Then
            sResult = Trim(Left(sTmp, InStr(sTmp, Chr(0)) - 1))
            sResultout = Replace(sResult, "\n", vbCrLf)
        Else
            sResultout = Replace(sDefault, "\n", vbCrLf)
        End If
        Return sResultout
    End Function

    ''' <summary>
    ''' The default is passed to the API, so it is used only when the section or key is missing. A
    ''' key that is present but empty yields an empty string here, while OBSALINGetIniEntry falls
    ''' back to the default whenever nothing was read. Values longer than 499 characters are cut to
    ''' fit the 500-character buffer.
    ''' </summary>
    Public Function OBSALINGetIniEntryW(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String
        Dim sResult As New System.Text.StringBuilder(500)
        GetPrivateProfileString(IniSection, IniKey, sDefault, sResult, sResult.Capacity, IniFile)

        Dim sResultout As String = sResult.ToString
        ' The default also comes back through the buffer, so the \n replacement applies to it too.
        sResultout = Replace(sResultout, "\n", vbCrLf)
        Return sResultout
    End Function
    Public Function OBSALINGetIniEntry1(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String
        Dim sResult As String
        Dim sResultout As String
        Dim sTmp As String
        Dim lret As Int32
        Dim pos As Int32
        Dim first As String
        sTmp = Space(1024)
        lret = OBSALINGetPrivateProfileString(IniSection, IniKey, "", sTmp, Len(sTmp), IniFile)
        If (lret > 0) Then
            sResult = Trim(Left(sTmp, InStr(sTmp, Chr(0)) - 1))
            sResultout = Replace(sResult, "\n", vbCrLf)
        Else
            sResultout = Replace(sDefault, "\n", vbCrLf)
        End If
        ' Only the first %s is replaced, and text without %s is returned unchanged. Example:
        ' "Saved %s items" with sParam1 "3" gives pos 7, Left takes the 6 characters "Saved ", and
        ' Right takes 14 - 8 = 6 characters " items", giving "Saved 3 items".
        pos = InStr(1, sResultout, "%s")
        first = ""
        If (pos > 0) Then
            first = Left(sResultout, pos - 1)
        Else
            Return sResultout
        End If
        first = first + sParam1
        ' pos is the 1-based start of %s, so the first pos + 1 characters are the prefix plus both
        ' marker characters, and Right keeps only what follows them.
        first = first + (Right(sResultout, Len(sResultout) - (pos + 1)))
        Return (first)
    End Function
    ''' <summary>
    ''' Same substitution as OBSALINGetIniEntry1, but the text comes from the Unicode lookup with
    ''' its 500-character buffer.
    ''' </summary>
    Public Function OBSALINGetIniEntry1W(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String
        Dim sResult As New System.Text.StringBuilder(500)
        GetPrivateProfileString(IniSection, IniKey, sDefault, sResult, sResult.Capacity, IniFile)

        Dim sResultout As String = sResult.ToString
        sResultout = Replace(sResultout, "\n", vbCrLf)
        Dim pos As Int32
        Dim first As String
        ' The default passes through the buffer as well, so a default that contains %s is also
        ' filled in.
        pos = InStr(1, sResultout, "%s")
        first = ""
        If (pos > 0) Then
            first = Left(sResultout, pos - 1)
        Else
            Return sResultout
        End If
        first = first + sParam1
        first = first + (Right(sResultout, Len(sResultout) - (pos + 1)))
        Return (first)
    End Function
    ''' <summary>
    ''' key holds a root-key handle value, HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE. Any other key
    ''' value, a missing key or a missing value returns the sentinel "NoRegistryEntry", which
    ''' callers compare against.
    ''' </summary>
    Public Function ObsalinReadRegistry(ByVal key As Long, ByVal SubKey As String, ByVal RegString As String) As String
        Dim Result As String
        Dim ret As Object = Nothing
        Result = "NoRegistryEntry"

        ' When key matches neither root handle, ret stays Nothing and the sentinel is returned
        ' without reading the registry.
        If (key = HKEY_CURRENT_USER) Then
            ret = Registry.GetValue("HKEY_CURRENT_USER\" & SubKey, RegString, Nothing)
        ElseIf (key = HKEY_LOCAL_MACHINE) Then
            ret = Registry.GetValue("HKEY_LOCAL_MACHINE\" & SubKey, RegString, Nothing)
        End If
        If (ret Is Nothing) Then
            Result = "NoRegistryEntry"
        Else
            ' Result = ret converts the stored value to String by late-bound conversion, so a
            ' DWORD comes back as its decimal text.
            Result = ret
        End If
        Return Result
    End Function
    Public Function ObsalinGetMacroLanguageJC() As String
        'HKEY_CURRENT_USER, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language", value
        'HKEY_LOCAL_MACHINE, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language", value
        Dim langCode As String
        Dim lang As String
        ' Looks for a language code in the preferences key: first under HKEY_CURRENT_USER, then
        ' HKEY_LOCAL_MACHINE, then its Wow6432Node view. Each step is tried only while the
        ' previous one returned the sentinel.
        lang = ObsalinReadRegistry(HKEY_CURRENT_USER, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
        If (lang = "NoRegistryEntry") Then
            lang = ObsalinReadRegistry(HKEY_LOCAL_MACHINE, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            If (lang = "NoRegistryEntry") Then
                lang = ObsalinReadRegistry(HKEY_LOCAL_MACHINE, "Software\Wow6432Node\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            End If
        End If
        langCode = lang
        ' Maps two-letter codes to the upper-case names used as section names in language.ini.
        ' With no entry anywhere the result is ENGLISH, unlike the GERMAN default of
        ' ObsalinGetMacroLanguage. A code not listed, such as "pt", or a stored empty string, is
        ' returned as it is and used as the section name.
        Select Case langCode
            Case "NoRegistryEntry"
                lang = "ENGLISH"
            Case "de"
                lang = "GERMAN"
            Case "en"
                lang = "ENGLISH"
            Case "fr"
                lang = "FRENCH"
            Case "cs"
                lang = "CZECH"
            Case "da"
                lang = "DANISH"
            Case "ro"
                lang = "ROMANIAN"
            Case "pl"
                lang = "POLISH"
            Case "it"
                lang = "ITALIAN"
            Case "nl"
                lang = "DUTCH"
            Case "es"
                lang = "SPANISH"
            Case "id"
                lang = "INDONESIAN"
            Case "lt"
                lang = "LITHUANIAN"
            Case "hu"
                lang = "HUNGARIAN"
            Case "no"
                lang = "NORWEGIAN"
            Case "sk"
                lang = "SLOVAK"
            Case "sl"
                lang = "SLOVENIAN"
            Case "tr"
                lang = "TURKISH"
            Case "el"
                lang = "GREEK"
            Case "bg"
                lang = "BULGARIAN"
            Case "ru"
                lang = "RUSSIAN"
        End Select
        Return lang
    End Function
    ''' <summary>
    ''' New StreamWriter(path) overwrites an existing file, so ZalteVex.log in the temp folder holds
    ''' only the text from the latest call.
    ''' </summary>
    Public Sub WriteLogfile(ByVal sTxt As String)
        Dim sFile As String
        Dim logWriter As IO.StreamWriter
        sFile = System.IO.Path.GetTempPath()
        ' Path.GetTempPath returns a path ending in a backslash, so the file name is appended
        ' directly after any text from the first Chr(0) onward is dropped.
        If InStr(sFile, Chr(0)) > 0 Then
            sFile = Left(sFile, InStr(sFile, Chr(0)) - 1)
        End If
        sFile = sFile + "ZalteVex.log"
        ' Flush and Close write the text out and release the file on each call, so the next call
        ' can open it again.
        logWriter = New IO.StreamWriter(sFile)
        logWriter.WriteLine(sTxt)
        logWriter.Flush()
        logWriter.Close()
    End Sub
End Class
