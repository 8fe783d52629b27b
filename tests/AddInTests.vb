Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports UpicNotepadOffice2003
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-in loaded once through the stand-in host, as the loader does: Globals.ThisAddIn can be
''' set only once per process.
''' </summary>
Public Class LoadedAddIn
    Public ReadOnly Application As New Microsoft.Office.Interop.PowerPoint.Application()
    Public ReadOnly AddIn As ThisAddIn
    ''' <summary>
    ''' Texts or type names of the forms shown while the add-in started, in the order they first
    ''' appeared.
    ''' </summary>
    Public ReadOnly StartupMessages As List(Of String)

    Public Sub New()
        AddIn = New ThisAddIn(New RuntimeServiceProvider(Application))
        ' The three IStartup calls run in the loader's order, and any form they open is closed
        ' rather than accepted.
        StartupMessages = AnswerForms(Sub()
                                          AddIn.Initialize()
                                          AddIn.FinishInitialization()
                                          AddIn.InitializeDataBindings()
                                      End Sub, False)
    End Sub

    ''' <summary>
    ''' Runs action while a Windows Forms timer on this thread answers each form that it opens,
    ''' accepting or closing it, and returns the message box texts and dialog type names seen.
    ''' </summary>
    Public Shared Function AnswerForms(ByVal action As Action, ByVal accept As Boolean) As List(Of String)
        ' Forms already answered, so a form still listed at a later tick is neither recorded nor
        ' closed twice.
        Dim seen As New List(Of Form)
        Dim texts As New List(Of String)
        ' A Windows Forms timer ticks only while this thread pumps messages, which happens inside
        ' a modal form opened by action, so the handler runs within that form's loop. If action
        ' opens no form, nothing is recorded and the list comes back empty.
        Using timer As New Timer With {.Interval = 300}
            AddHandler timer.Tick, Sub()
                                       ' OpenForms is copied first because closing a form changes
                                       ' that collection during the loop.
                                       For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                                           If seen.Contains(form) Then Continue For
                                           seen.Add(form)
                                           ' A form whose type has a non-public instance field
                                           ' msgbox_text contributes that field's value, and any
                                           ' other form contributes its type name.
                                           Dim text As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           texts.Add(If(text Is Nothing, form.GetType().Name, CStr(text.GetValue(form))))
                                           ' With accept True every form that appears must have an
                                           ' AcceptButton, or the tick fails on Nothing.
                                           If accept Then form.AcceptButton.PerformClick() Else form.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function
End Class

''' <summary>
''' IClassFixture gives all these tests one LoadedAddIn, and parallel runs are disabled for the
''' assembly, because the add-in can be loaded only once per process.
''' </summary>
Public Class AddInTests
    Implements IClassFixture(Of LoadedAddIn)

    Private ReadOnly loaded As LoadedAddIn

    Public Sub New(ByVal loaded As LoadedAddIn)
        Me.loaded = loaded
    End Sub

    <Fact>
    Public Sub StartAddsThePrintBarAndShutdownRemovesIt()
        ' Mono has no OLE, so the icon can't become a picture: getImage says so at every start.
        Assert.Equal({"COM/ActiveX support is not implemented"}, loaded.StartupMessages)
        Dim bars = loaded.Application.CommandBars
        Assert.Equal(1, bars.Count)
        Dim bar = bars("UpicNotepadOffice")
        Assert.True(bar.Visible)
        Assert.Equal(1, bar.Controls.Count)
        Assert.Equal("印刷", bar.Controls(1).Caption)
        Assert.Equal("印刷", bar.Controls(1).TooltipText)
        ' A second add-in over the same host fails in Initialize, which is why LoadedAddIn loads
        ' only once.
        Assert.Throws(Of NotSupportedException)(Sub() Call New ThisAddIn(New RuntimeServiceProvider(loaded.Application)).Initialize())

        ' After this the bar is gone, so looking it up by name would throw in the stub, and the
        ' other tests must not rely on it.
        loaded.AddIn.OnShutdown()
        Assert.Equal(0, bars.Count)
    End Sub

    <Fact>
    Public Sub PrintButtonCancelsWithoutSlideFailsOnCancelAndPrintsOnePage()
        Dim pdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim pdfsBefore As Integer = If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf").Length, 0)
        ' The handler is called directly rather than through the command bar, so it still works
        ' after the shutdown in the other test.
        Dim click As Action = Sub() loaded.AddIn.btnPrint_Click(Nothing, False)

        ' No presentation is open yet, and the click shows no form.
        Assert.Empty(LoadedAddIn.AnswerForms(click, True))

        Dim picture As String = Path.GetFullPath("slide.png")
        Using image As New System.Drawing.Bitmap(40, 30)
            image.Save(picture)
        End Using
        ' A blank 40x30 picture becomes the active window's slide, so print gets past its
        ' no-presentation check.
        loaded.Application.Presentations.Open(picture)
        Dim cancelled As List(Of String) = LoadedAddIn.AnswerForms(click, False)
        ' Closing every form gives two of them, and the second carries -18, the code print returns
        ' when the print dialog is not accepted.
        Assert.Equal(2, cancelled.Count)
        Assert.Contains("(エラーコード= -18)", cancelled(1))

        ' Accepting gives exactly one form, with no message after it.
        Assert.Single(LoadedAddIn.AnswerForms(click, True))
        Assert.Empty(Directory.GetFiles(".", "*tempUPIC_*"))
        ' Waits up to 60 polls of 500 ms, 30 s in all, for a new PDF, so this passes only where
        ' the accepted default printer writes PDF files into the PDF folder of the user profile.
        Dim waited As Integer = 0
        Do While (Not Directory.Exists(pdfFolder) OrElse Directory.GetFiles(pdfFolder, "*.pdf").Length = pdfsBefore) And waited < 60
            Threading.Thread.Sleep(500)
            waited += 1
        Loop
        Assert.Equal(pdfsBefore + 1, Directory.GetFiles(pdfFolder, "*.pdf").Length)
    End Sub

    <Fact>
    Public Sub GetIniGivesTheDefaultWhenTheFileOrTheCallFails()
        Assert.Equal("印刷", loaded.AddIn.GetIni("MENU_STRING", "ID001", "印刷", "missing.ini"))
        ' The file really holds ID001, so getting the default here shows the failing call, not a
        ' missing key.
        File.WriteAllText("UpicNotepadOffice.ini", "[MENU_STRING]" & vbLf & "ID001=Print" & vbLf)
        ' Mono has no KERNEL32.DLL, so the call itself throws.
        Assert.Equal("印刷", loaded.AddIn.GetIni("MENU_STRING", "ID001", "印刷", "UpicNotepadOffice.ini"))
    End Sub
End Class
