Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports Ionic.Zip
Imports Xunit

' Mono has no PresentationCore, so OnStartup cannot be JIT-compiled here: these tests reach DMInterface's
' private members by reflection. They share registry values, so they stay in one class and run one at a time.
Public Class DMInterfaceTests
    Private Const PrintMessage As String = "The views use different print settings. The <in-session> print settings will be used."
    Private Const ShadedId As String = "TaskDialog_Printing_Setting_Changed_For_Shaded_Views"

    ''' <summary>
    ''' Finds a non-public static method of DMInterface by name and invokes it with no instance;
    ''' Subs give Nothing, and a throwing method surfaces as TargetInvocationException.
    ''' </summary>
    Private Shared Function CallPrivate(name As String, ParamArray args As Object()) As Object
        Return GetType(DMInterface).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ' Subscribes the add-in's dialog handler to the host's event, as OnStartup does.
    Private Shared Function StartedApp(addIn As DMInterface) As UIControlledApplication
        Dim app As New UIControlledApplication()
        ' CreateDelegate binds this instance's non-public handler by name and fails if its
        ' signature does not match EventHandler(Of DialogBoxShowingEventArgs).
        AddHandler app.DialogBoxShowing, CType([Delegate].CreateDelegate(GetType(EventHandler(Of DialogBoxShowingEventArgs)), addIn, "AutoClose_AppDialogShowing"), EventHandler(Of DialogBoxShowingEventArgs))
        Return app
    End Function

    Private Shared Function Answer(app As UIControlledApplication, dialog As DialogBoxShowingEventArgs) As Integer
        ' The event runs its handlers synchronously, so Result already holds any override when
        ' read; 0 means nothing answered.
        app.RaiseDialogBoxShowing(dialog)
        Return dialog.Result
    End Function

    <Fact>
    Public Sub PrintDialogsAreAnsweredDuringAnExportUntilShutdown()
        ' The two dialog facts differ only in this registry flag, so it alone decides whether the
        ' handler answers.
        CallPrivate("SaveReg", True, "Settings", "DM Export Started", "True")
        Dim addIn As New DMInterface()
        Dim app = StartedApp(addIn)

        Assert.Equal(8, Answer(app, New TaskDialogShowingEventArgs("TaskDialog_Print_Settings", PrintMessage)))
        Assert.Equal(32, Answer(app, New TaskDialogShowingEventArgs(ShadedId, "")))
        ' Same id as above but a plain DialogBoxShowingEventArgs stays at 0, so answering needs a
        ' task dialog, not just the id.
        Assert.Equal(0, Answer(app, New DialogBoxShowingEventArgs(ShadedId)))

        ' After shutdown the same dialog is expected to go unanswered, even with the export flag
        ' still set.
        addIn.OnShutdown(app)
        Assert.Equal(0, Answer(app, New TaskDialogShowingEventArgs(ShadedId, PrintMessage)))
    End Sub

    <Fact>
    Public Sub PrintDialogsAreLeftAloneOutsideAnExport()
        CallPrivate("SaveReg", True, "Settings", "DM Export Started", "False")
        Dim app = StartedApp(New DMInterface())

        Assert.Equal(0, Answer(app, New TaskDialogShowingEventArgs(ShadedId, PrintMessage)))
    End Sub

    <Fact>
    Public Sub UpdateZipIsExtractedOverTheFolder()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "old.txt"), "old")
        Dim zipPath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".zip")
        Using zip As New ZipFile()
            zip.AddEntry("old.txt", "new")
            zip.AddEntry("sub/file.txt", "inside")
            zip.Save(zipPath)
        End Using

        ' Arguments are the target folder, then the archive; True is expected, with existing files
        ' overwritten and nested folders created.
        Assert.True(CBool(CallPrivate("unzipfile", folder, zipPath)))
        Assert.Equal("new", IO.File.ReadAllText(IO.Path.Combine(folder, "old.txt")))
        Assert.Equal("inside", IO.File.ReadAllText(IO.Path.Combine(folder, "sub", "file.txt")))
    End Sub

    <Fact>
    Public Sub RegistryValuesAreReadBackWithDefaultsForMissingOnes()
        ' Runs once with True and once with False for HKCU, so both registry roots are checked.
        For Each HKCU In {True, False}
            CallPrivate("SaveReg", HKCU, "Tests", "Value", "saved " & HKCU)
            Assert.Equal("saved " & HKCU, CallPrivate("ReadReg", HKCU, "Tests", "Value", ""))
            Assert.Equal("default", CallPrivate("ReadReg", HKCU, "Tests", "Missing", "default"))
            ' With a missing key, Type.Missing as the default still gives an empty string.
            Assert.Equal("", CallPrivate("ReadReg", HKCU, "No Such Key", "Value", Type.Missing))
        Next
    End Sub
End Class
