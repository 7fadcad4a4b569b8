' A plain stand-in for the host's part of Revit (Revit is not rebuilt here): it reads the .addin manifest
' named on its command line, starts the add-in with the Revit API stand-in, prints the ribbon that it made,
' raises the two dialogs that the add-in answers during a Drawing Manager export, and shuts it down.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events

Module Revit
    Function Main(ByVal args As String()) As Integer
        Dim manifest = XDocument.Load(args(0)).Root.Element("AddIn")
        Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0)))
        Dim addIn = Reflection.Assembly.LoadFrom(IO.Path.Combine(folder, manifest.Element("Assembly").Value))
        Dim application = CType(Activator.CreateInstance(addIn.GetType(manifest.Element("FullClassName").Value, True)), IExternalApplication)
        Dim app As New UIControlledApplication()

        Console.WriteLine("OnStartup: " & application.OnStartup(app).ToString())
        For Each tab In app.Tabs
            Console.WriteLine("Tab " & tab.Key)
            For Each panel In tab.Value
                Console.WriteLine("  Panel " & panel.Name)
                For Each button In panel.Buttons
                    Console.WriteLine("    Button " & button.Data.Text & " | " & button.Data.AssemblyName & " | " & button.Data.ClassName & " | " & button.ToolTip)
                Next
            Next
        Next

        Dim dialogs As DialogBoxShowingEventArgs() = {
            New TaskDialogShowingEventArgs("TaskDialog_Print_Settings", "The views use different print settings. The <in-session> print settings will be used."),
            New TaskDialogShowingEventArgs("TaskDialog_Printing_Setting_Changed_For_Shaded_Views", "Shaded views will be printed with changed settings.")}
        For Each dialog In dialogs
            app.RaiseDialogBoxShowing(dialog)
            Console.WriteLine("Dialog " & dialog.DialogId & " answered " & dialog.Result)
        Next

        Console.WriteLine("OnShutdown: " & application.OnShutdown(app).ToString())
        Return 0
    End Function
End Module
