' The host's part: PowerPoint opens each image given on the command line as a presentation, the
' loader starts the add-in, the user presses its print button once, and PowerPoint unloads it.
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Module Program

    Sub Main(ByVal args As String())
        Dim application As New Microsoft.Office.Interop.PowerPoint.Application()
        For Each path As String In args
            application.Presentations.Open(path)
        Next

        Dim addIn As New UpicNotepadOffice2003.ThisAddIn(New RuntimeServiceProvider(application))
        addIn.Initialize()
        addIn.FinishInitialization()
        addIn.InitializeDataBindings()

        application.CommandBars("UpicNotepadOffice").Controls(1).Execute()

        addIn.OnShutdown()
    End Sub

End Module
