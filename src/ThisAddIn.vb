' Hosts the add-in inside PowerPoint. Initialize collects the host services and the Application
' object and calls BeginInit, FinishInitialization raises Startup through OnStartup, and
' InitializeDataBindings ends with EndInit. The Startup handler builds a toolbar with a single
' print button, but only when the host version is below 12. The button's caption and the error
' text come from an ini file whose folder is read from the registry, with built-in Japanese
' defaults when the file or key is missing. A click hands Application to UPIC_print.print and
' reports any return code other than success or no selection; Globals holds the single add-in
' instance for other code.
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Core
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Runtime.InteropServices.ComVisibleAttribute(False), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn
    Implements Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private RuntimeCallback As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IRuntimeServiceProvider

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private HostItemHost As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private DataHost As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider

    ''' <summary>
    ''' Set once in Initialize from the host object, and read by the version checks, the toolbar
    ''' setup and the print click, so it must be assigned before OnStartup runs.
    ''' </summary>
    Friend WithEvents Application As Microsoft.Office.Interop.PowerPoint.Application

#Region "API宣言"
    ''' <summary>
    ''' ANSI entry point that copies an ini value, or the given default, into a caller-supplied
    ''' buffer string and null-terminates it; GetIni depends on that terminator to cut the result.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Integer
#End Region


#Region "フィールド宣言"
    ''' <summary>
    ''' Appended to FILEPATH_LANGUAGE_SETTING to form the full ini path used for both the caption
    ''' and the error message.
    ''' </summary>
    Private Const FILENAME_LANGUAGE_SETTING As String = "UpicNotepadOffice.ini"
    ''' <summary>
    ''' WithEvents lets the Handles clause attach btnPrint_Click once addCommandBar assigns the
    ''' button; keeping it in a field keeps that wiring alive after addCommandBar returns.
    ''' </summary>
    Private WithEvents btnPrint As CommandBarButton
    Private commandBars As CommandBars
    ''' <summary>
    ''' delCommandBar deletes the bar through this field; it stays Nothing on hosts of version 12
    ''' and later, and when setup fails before the bar is added.
    ''' </summary>
    Private commandBar As CommandBar
    ''' <summary>
    ''' Starts as the current folder, but addCommandBar overwrites it with getInstallPath, which can
    ''' return an empty string and leave only the bare file name.
    ''' </summary>
    Dim FILEPATH_LANGUAGE_SETTING As String = ".\"

#End Region

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New(ByVal RuntimeCallback As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IRuntimeServiceProvider)
        MyBase.New(CType(RuntimeCallback.GetService(GetType(Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider)), Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider), RuntimeCallback, "AddIn", Nothing, "ThisAddIn")
        Me.RuntimeCallback = RuntimeCallback
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub Initialize() Implements Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.Initialize
        Me.HostItemHost = CType(Me.RuntimeCallback.GetService(GetType(Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider)), Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider)
        Me.DataHost = CType(Me.RuntimeCallback.GetService(GetType(Global.Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider)), Global.Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider)
        Dim hostObject As Object = Nothing
        ' The host looks the Application object up by name, and the lookup fills hostObject
        ' through its ByRef argument.
        Me.HostItemHost.GetHostObject("Microsoft.Office.Interop.PowerPoint.Application", "Application", hostObject)
        Me.Application = CType(hostObject, Microsoft.Office.Interop.PowerPoint.Application)
        ' Globals accepts one instance only, so assigning again would throw NotSupportedException.
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
        ' Opens an initialization span that EndInitialization closes later from
        ' InitializeDataBindings.
        Me.BeginInitialization()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub FinishInitialization() Implements Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.FinishInitialization
        ' Raises Startup, which runs ThisAddIn_Startup and so may build the toolbar.
        Me.OnStartup()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeDataBindings() Implements Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.InitializeDataBindings
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Overrides Sub OnShutdown()
        MyBase.OnShutdown()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeCachedData()
        ' Without a cache provider there is nothing to restore, so the method returns quietly.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BindToData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' Assumes Initialize has already set DataHost; before that, this call and the other cache
        ' pass-throughs would throw NullReferenceException.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BeginInitialization()
        Me.BeginInit()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub EndInitialization()
        Me.EndInit()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeControls()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function


#Region "アドイン定義 作成 / 移行 / 削除"

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup

        ' Version is a string such as "11.0", parsed with the invariant culture so the dot reads
        ' as a decimal point in any locale. With 11.0 the toolbar is added; with 12.0 or higher it
        ' is skipped.
        If Double.Parse(Application.Version, System.Globalization.CultureInfo.InvariantCulture) < 12.0 Then   'バージョン判定( < 2007)
            'カスタムコマンドバーの追加
            addCommandBar()
        End If
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

        ' Uses the same test as startup, so the bar is deleted only on hosts where it was created.
        If Double.Parse(Application.Version, System.Globalization.CultureInfo.InvariantCulture) < 12.0 Then   'バージョン判定( < 2007)
            'カスタムコマンドバーの解放
            delCommandBar()
        End If


    End Sub

    Private Sub addCommandBar()

        ' Any exception here stops the setup at that step and shows its text; controls already
        ' added stay.
        Try


            'ツールバー表示
            FILEPATH_LANGUAGE_SETTING = getInstallPath()

            commandBars = Application.CommandBars
            ' The final True makes the bar temporary, so the host does not keep it between
            ' sessions.
            commandBar = commandBars.Add("UpicNotepadOffice", Microsoft.Office.Core.MsoBarPosition.msoBarTop, Type.Missing, True)
            btnPrint = commandBar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
            btnPrint.Tag = "btnPrint.Tag"
            ' Section MENU_STRING, key ID001; the Japanese default is used when the file or key is
            ' missing.
            btnPrint.Caption = GetIni("MENU_STRING", "ID001", "印刷", FILEPATH_LANGUAGE_SETTING + FILENAME_LANGUAGE_SETTING) 'ini定義ID01から取得
            btnPrint.Style = MsoButtonStyle.msoButtonIconAndCaption
            btnPrint.Picture = getImage()               'イメージセット
            ' Reuses the caption, so the tooltip follows the same ini language.
            btnPrint.TooltipText = btnPrint.Caption     'ツールヒント
            commandBar.Visible = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads InstallLocation under the HKLM key and appends a backslash, so a value V gives "V\". A
    ''' missing key (OpenSubKey returns Nothing) or a missing value (GetValue returns Nothing) makes
    ''' the dereference throw NullReferenceException. That exception is caught and leaves the result
    ''' empty; any other exception reaches the handler in addCommandBar.
    ''' </summary>
    Private Function getInstallPath() As String
        Dim retPath As String = ""

        Dim SubKeyStr As String = ""
        Dim Setting As String = ""
        Dim objRegistryKey As RegistryKey = Nothing

        Try
            'ResistryからInstall Path取得
            '32Bit OS 以降の場合
            SubKeyStr = "Software\PLUS\UpicNotepadOffice\"
            objRegistryKey = Registry.LocalMachine.OpenSubKey(SubKeyStr)
            Setting = objRegistryKey.GetValue("InstallLocation").ToString

            retPath = Setting + "\"

        Catch ex As NullReferenceException
        Finally
            ' Closes the key on every path where it was opened, including the caught-exception
            ' path.
            If objRegistryKey IsNot Nothing Then objRegistryKey.Close()
        End Try


        Return retPath

    End Function


    ''' <summary>
    ''' Skips the API and returns Defaults when the file does not exist. Otherwise a 255-space
    ''' buffer is filled and cut at the first null character. When the key is missing, the API
    ''' writes Defaults into the buffer, so the caller gets the default that way too. Values longer
    ''' than the buffer come back truncated.
    ''' </summary>
    Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String
        If File.Exists(Filename) Then
            Try
                Dim ret As String = Space(255)
                GetPrivateProfileString(ApName, KeyName, Defaults, ret, Len(ret), Filename)
                ' If no null character is present, InStr returns 0 and Left receives -1, which
                ' throws; the Catch then returns Defaults.
                GetIni = Microsoft.VisualBasic.Left(ret, InStr(ret, vbNullChar) - 1)
            Catch ex As Exception
                GetIni = Defaults
            End Try
        Else
            GetIni = Defaults
        End If
    End Function

    Public Sub delCommandBar()
        Try
            ' Exceptions are swallowed so shutdown continues, including the case where commandBar
            ' is Nothing because setup failed before the bar was added.
            commandBar.Delete()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "印刷ボタンClick"
    Public Sub btnPrint_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles btnPrint.Click
        Dim hr As Integer = RET_OK

        Try
            Dim uPrint As UPIC_print = New UPIC_print()
            Dim message As String
            ' A new UPIC_print is created on each click, and its integer result decides what the
            ' user sees.
            hr = uPrint.print(Application)

            ' RET_OK (0) and RET_NG_NoSelect (-17) stay silent. Any other code, for example
            ' RET_NG_PrintAbort (-18), shows the ERR_STRING/ID001 text, or by default the message
            ' ending "(エラーコード= -18)". An ini value replaces the whole default, so the code number
            ' appears only in the default text.
            If ((hr <> RET_OK) And (hr <> RET_NG_NoSelect)) Then
                message = GetIni("ERR_STRING", "ID001", "印刷処理でエラーが発生しました。" & vbCrLf & "(エラーコード= " & hr & ")", FILEPATH_LANGUAGE_SETTING + FILENAME_LANGUAGE_SETTING)
                MessageBox.Show(message)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

#End Region

#Region "イメージ生成"
    ''' <summary>
    ''' Adds the icon resource to an ImageList to get an Image at index 0, which UPIC_icon.Convert
    ''' turns into the IPictureDisp that the button's Picture takes. On failure the message is shown
    ''' and Nothing is returned.
    ''' </summary>
    Private Function getImage() As stdole.IPictureDisp
        Dim retImg As stdole.IPictureDisp = Nothing

        Try
            Dim appicon As Icon = My.Resources.icon
            Dim imgList As New ImageList
            imgList.Images.Add(appicon)
            retImg = UPIC_icon.Convert(imgList.Images.Item(0))
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return retImg
    End Function
#End Region

End Class

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals

    Private Shared _ThisAddIn As Global.UpicNotepadOffice2003.ThisAddIn

    Friend Shared Property ThisAddIn() As Global.UpicNotepadOffice2003.ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As Global.UpicNotepadOffice2003.ThisAddIn)
            ' Write-once: after an instance is stored, any further set throws
            ' NotSupportedException, even with the same instance; assigning Nothing first leaves
            ' the slot open.
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property
End Class
