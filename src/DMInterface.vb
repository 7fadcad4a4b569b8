Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports IO = System.IO
Imports Reflection = System.Reflection
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Windows.Media.Imaging
Imports Ionic.Zip

''' <summary>
''' Adds a Revit ribbon panel whose buttons run commands from a companion assembly in the same
''' folder. It also watches dialog-showing events so that certain print-related task dialogs are
''' answered automatically while an export is flagged as running in the registry. OnStartup attaches
''' that handler, finds or creates the tab and panel, adds the buttons, then applies any pending
''' update archive recorded in the registry; OnShutdown detaches the handler. SaveReg and ReadReg
''' share the regpath key root and choose between the current-user hive, the machine hive and its
''' per-user virtual store, so both must be called with the same HKCU flag to reach the same key.
''' </summary>
<Regeneration(RegenerationOption.Manual)>
Public Class DMInterface
    Implements IExternalApplication

    Public Shared productrelease As String = "2017"
    ''' <summary>
    ''' Computed once from productrelease when the class is initialised, so assigning productrelease
    ''' later does not change the key path used by SaveReg and ReadReg.
    ''' </summary>
    Public Shared regpath As String = "PELLAREL Tools\Drawing Manager\" + productrelease

    Public Function OnShutdown(ByVal application As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        ' A new delegate for the same instance method compares equal to the one added in
        ' OnStartup, so this detaches that handler.
        RemoveHandler application.DialogBoxShowing, New EventHandler(Of Events.DialogBoxShowingEventArgs)(AddressOf AutoClose_AppDialogShowing)

        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' Runs for every dialog Revit raises, but acts only on task dialogs and only while the
    ''' per-user "DM Export Started" setting reads as true, so normal sessions see their dialogs
    ''' unchanged.
    ''' </summary>
    Private Sub AutoClose_AppDialogShowing(ByVal sender As Object, ByVal args As Events.DialogBoxShowingEventArgs)

        Dim tArgs As Events.TaskDialogShowingEventArgs = TryCast(args, Events.TaskDialogShowingEventArgs)
        ' ReadReg's default False becomes the string "False", which CBool turns back into False
        ' when the key or value is missing.
        If tArgs IsNot Nothing AndAlso CBool(ReadReg(True, "Settings", "DM Export Started", False)) Then
            ' Matching uses part of the message text, so a dialog with different wording is shown
            ' normally; OverrideResult answers the dialog with the given code instead of
            ' displaying it.
            If tArgs.Message.Contains("print settings. The <in-session> print settings will be used") Then args.OverrideResult(8)

            ' This dialog is matched by its id rather than by its text.
            If args.DialogId = "TaskDialog_Printing_Setting_Changed_For_Shaded_Views" Then args.OverrideResult(32)
        End If
    End Sub


    Public Function OnStartup(ByVal app As UIControlledApplication) As Result Implements IExternalApplication.OnStartup

        ' Attached before the ribbon work, so the handler is already in place even if the Try
        ' below fails and Failed is returned.
        AddHandler app.DialogBoxShowing, New EventHandler(Of Events.DialogBoxShowingEventArgs)(AddressOf AutoClose_AppDialogShowing)

        Try

            Dim ribbonPanels As List(Of RibbonPanel)

            Dim loc_PELLAREL_DM As String = "PELLAREL_DM.dll"
            Dim loc_clStart As String = "PELLAREL.clStart"

            Dim dll As String = "MivaVia.dll"

            Dim panelname As String = "Drawing Manager"

            Dim buttonname As String = "Drawing Manager"
            Dim tooltip As String = "PELLAREL Drawing Manager"
            Dim contexthelp As String = "http://help.rtvtools.example/support/categories/drawing-manager/"
            Dim largeimage32 As String = "PELLAREL_Thumbnail_DM_32x32_96dpi.png"
            Dim smallimage16 As String = "PELLAREL_Thumbnail_DM_16x16_96dpi.png"

            Dim buttonnamePick As String = "Pick Points"
            Dim loc_clStartPick As String = "PELLAREL.clStartPick"
            Dim tooltipPick As String = "Pick the point locations for Drawing Manager titleblocks."
            Dim largeimage32Pick As String = "PELLAREL_DM_Pick_Points_32x32_96dpi.png"
            Dim smallimage16Pick As String = "PELLAREL_DM_Pick_Points_16x16_96dpi.png"

            Dim buttonnameSync As String = "Required Sync"
            Dim loc_clStartRequiredSync As String = "PELLAREL.clStartRequiredSync"
            Dim tooltipSync As String = "Sheets that require synchronising."
            Dim largeimage32Sync As String = "PELLAREL_DM_Req_Sync_12x12.png"
            Dim smallimage16Sync As String = "PELLAREL_DM_Req_Sync_12x12.png"

            Dim parSTRRibPan As String = "PELLAREL Drawing Manager"

            Dim locationdll As String = Me.GetType().Assembly.Location
            ' Swaps this assembly's file name for the command assembly's name in the same folder;
            ' Replace is case-sensitive, so if this assembly's file is named otherwise the path is
            ' unchanged and points at this assembly.
            Dim locationdll_PELLAREL_DM As String = locationdll.Replace(dll, loc_PELLAREL_DM)

            Dim panelExists As Boolean = False
            Dim currentPanel As RibbonPanel
            Dim parSTRRibTAB As String = "PELLAREL Tools"
            ribbonPanels = Nothing

            Dim beforeTABraised As Boolean = False

            Try
                ' GetRibbonPanels throws when the tab does not exist yet, which sends control into
                ' the catch that creates it.
                ribbonPanels = app.GetRibbonPanels(parSTRRibTAB)

            Catch ex As Exception

                Try
                    app.CreateRibbonTab(parSTRRibTAB)
                    ribbonPanels = app.GetRibbonPanels(parSTRRibTAB)
                Catch e As Autodesk.Revit.Exceptions.InvalidOperationException

                    ' If the tab cannot be created, the panel goes on the Add-Ins tab instead, and
                    ' beforeTABraised records that choice for the panel creation below.
                    ribbonPanels = app.GetRibbonPanels(Tab.AddIns)

                    beforeTABraised = True

                End Try

            End Try

            ' The first argument is the button's internal name; the last two name the assembly and
            ' the full class name Revit loads when the button is clicked.
            Dim buttonData As PushButtonData = New PushButtonData(panelname, buttonname, locationdll_PELLAREL_DM, loc_clStart)

            Dim buttonDataPick As PushButtonData = New PushButtonData(buttonnamePick, buttonnamePick, locationdll_PELLAREL_DM, loc_clStartPick)

            Dim buttonDataSync As PushButtonData = New PushButtonData(buttonnameSync, buttonnameSync, locationdll_PELLAREL_DM, loc_clStartRequiredSync)

            ' Panel names are compared case-insensitively, so an existing panel whose name differs
            ' only in case is reused rather than duplicated.
            For Each rp As RibbonPanel In ribbonPanels
                If rp.Name.ToUpper.Equals(parSTRRibPan.ToUpper) Then
                    panelExists = True
                    currentPanel = rp

                    Dim PushD1 As PushButton = CType(currentPanel.AddItem(buttonData), PushButton)
                    PushD1.ToolTip = tooltip
                    PushD1.LargeImage = GetImageStream(largeimage32)
                    PushD1.Image = GetImageStream(smallimage16)

                    Dim contextHelp1 As New ContextualHelp(ContextualHelpType.Url, contexthelp)
                    PushD1.SetContextualHelp(contextHelp1)

                    ' Unlike the new-panel branch, this one adds Pick Points without consulting
                    ' the PickPoints setting.
                    Dim PushDPick As PushButton = CType(currentPanel.AddItem(buttonDataPick), PushButton)
                    PushDPick.ToolTip = tooltipPick
                    PushDPick.LargeImage = GetImageStream(largeimage32Pick)
                    PushDPick.Image = GetImageStream(smallimage16Pick)


                    Dim contextHelpPick As New ContextualHelp(ContextualHelpType.Url, contexthelp)
                    PushDPick.SetContextualHelp(contextHelpPick)

                    Exit For
                End If

            Next

            ' Reached only when no matching panel exists on the chosen tab; the panel is created
            ' on whichever tab the lookup above settled on.
            If panelExists = False Then

                If beforeTABraised Then
                    currentPanel = app.CreateRibbonPanel(Tab.AddIns, parSTRRibPan)
                Else
                    currentPanel = app.CreateRibbonPanel(parSTRRibTAB, parSTRRibPan)
                End If

                Dim PushD1 As PushButton = CType(currentPanel.AddItem(buttonData), PushButton)
                PushD1.ToolTip = tooltip
                PushD1.LargeImage = GetImageStream(largeimage32)
                PushD1.Image = GetImageStream(smallimage16)

                Dim contextHelp1 As New ContextualHelp(ContextualHelpType.Url, contexthelp)
                PushD1.SetContextualHelp(contextHelp1)
                ' Pick Points appears only when the per-user PickPoints setting converts to True;
                ' when it is absent, the default "False" leaves the button out.
                If CBool(ReadReg(True, "Settings", "PickPoints", False)) Then

                    Dim PushDPick As PushButton = CType(currentPanel.AddItem(buttonDataPick), PushButton)
                    PushDPick.ToolTip = tooltipPick
                    PushDPick.LargeImage = GetImageStream(largeimage32Pick)
                    PushDPick.Image = GetImageStream(smallimage16Pick)


                    Dim contextHelpPick As New ContextualHelp(ContextualHelpType.Url, contexthelp)
                    PushDPick.SetContextualHelp(contextHelpPick)
                End If

            End If


            ' Read from the machine-level location, which is HKLM for administrators and the
            ' user's virtual store otherwise; an unset value yields an empty string and the update
            ' step is skipped.
            Dim updateFile As String = ReadReg(False, "Update", "Download File")

            If updateFile.Trim <> "" Then
                If IO.File.Exists(updateFile) Then
                    Dim OK As Boolean = unzipfile(My.Application.Info.DirectoryPath, updateFile)

                    ' On success the download path is cleared so the archive is not reapplied at
                    ' the next start; on failure it stays set, so extraction is retried next time.
                    ' Status is stored as the text "True" or "False".
                    If OK Then
                        SaveReg(False, "Update", "Status", True)
                        SaveReg(False, "Update", "Download File", "")
                    Else
                        SaveReg(False, "Update", "Status", False)
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any exception from the ribbon or update steps ends here, and Revit is told the
            ' application failed to start.
            MsgBox("Failed")
            Return Result.Failed

        End Try

        Return Result.Succeeded

    End Function

    ''' <summary>
    ''' Looks up an embedded resource by its exact manifest name in this project's assembly and
    ''' decodes it as PNG, returning the first frame. A missing resource returns Nothing, leaving
    ''' the button without that image.
    ''' </summary>
    Private Function GetImageStream(ByVal ImageResourceName As String) As System.Windows.Media.ImageSource


        Dim resourceImage As IO.Stream = My.Application.GetType.Assembly.GetManifestResourceStream(ImageResourceName)

        If resourceImage IsNot Nothing Then
            Dim decoder As New System.Windows.Media.Imaging.PngBitmapDecoder(resourceImage, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
            Return decoder.Frames(0)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Shows the exception text and returns False if the archive cannot be read, an entry would
    ''' land outside the folder, or extraction fails. True means every entry was written.
    ''' </summary>
    Private Shared Function unzipfile(ZipExtractFolder As String, ZipFileToExtract As String) As Boolean
        Try
            Using zip As ZipFile = ZipFile.Read(ZipFileToExtract)

                ' The trailing separator stops the prefix test below from accepting a sibling
                ' folder. With base C:\App\, an entry resolving to C:\AppData\x.dll fails the
                ' test; without the separator, C:\App would be a prefix of it.
                Dim baseFolder As String = IO.Path.GetFullPath(ZipExtractFolder)
                If Not baseFolder.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                    baseFolder += IO.Path.DirectorySeparatorChar
                End If

                ' All entries are checked before any is extracted. A single entry such as ..\a.dll
                ' resolves to the parent folder and rejects the whole archive, so nothing is
                ' written.
                For Each e As ZipEntry In zip
                    Dim targetPath As String = IO.Path.GetFullPath(IO.Path.Combine(baseFolder, e.FileName))
                    If Not targetPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IO.InvalidDataException("Archive entry is outside the extraction folder: " & e.FileName)
                    End If
                Next

                For Each e As ZipEntry In zip
                    e.Extract(ZipExtractFolder, ExtractExistingFileAction.OverwriteSilently)

                Next

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the key for writing, creating it under SOFTWARE when absent; CreateSubKey also creates
    ''' any missing intermediate keys. Non-administrators write to the per-user virtual store copy
    ''' of the machine path, and administrators write to HKLM itself. A Boolean passed in is stored
    ''' as its text form, "True" or "False".
    ''' </summary>
    Private Shared Sub SaveReg(ByVal HKCU As Boolean, ByVal subpath As String, ByVal keystr As String, ByVal regvalue As String)
        Dim oReg As Microsoft.Win32.RegistryKey
        Dim oKey As Microsoft.Win32.RegistryKey

        If HKCU Then

            oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\" + regpath + "\" + subpath, True)
            If oKey Is Nothing Then
                oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
                oKey = oReg.CreateSubKey(regpath + "\" + subpath)
                oReg.Close()
            End If

        Else
            Dim currentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent)

            If currentPrincipal.IsInRole(WindowsBuiltInRole.Administrator) = False Then

                oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\" + regpath + "\" + subpath, True)
                If oKey Is Nothing Then

                    oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\", True)
                    oKey = oReg.CreateSubKey(regpath + "\" + subpath)
                    oReg.Close()

                End If
            Else

                oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\" + regpath + "\" + subpath, True)
                If oKey Is Nothing Then

                    oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                    oKey = oReg.CreateSubKey(regpath + "\" + subpath)
                    oReg.Close()


                End If

            End If

        End If
        oKey.SetValue(keystr, regvalue)
        oKey.Close()
    End Sub

    ''' <summary>
    ''' Makes the same hive choice as SaveReg, so a value written with a given HKCU flag is read
    ''' back by the same user at the same elevation. Returns Defvalue when the key or the value is
    ''' missing; otherwise it returns the stored value converted to String.
    ''' </summary>
    Private Shared Function ReadReg(ByVal HKCU As Boolean, ByVal subpath As String, ByVal keystr As String, Optional ByVal Defvalue As String = "") As String
        Dim oKey As Microsoft.Win32.RegistryKey

        If HKCU Then

            oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\" + regpath + "\" + subpath, False)

        Else
            Dim currentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent)

            If currentPrincipal.IsInRole(WindowsBuiltInRole.Administrator) = False Then

                oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\" + regpath + "\" + subpath, False)
            Else

                oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\" + regpath + "\" + subpath, False)


            End If

        End If
        Dim readval As Object

        If oKey Is Nothing Then

            Return Defvalue

        End If

        If oKey.GetValue(keystr) IsNot Nothing Then

            readval = oKey.GetValue(keystr)


        Else
            readval = Defvalue

        End If


        ' The key is closed only on this path, because the early return above happens only when no
        ' key was opened.
        oKey.Close()
        Return readval
    End Function

End Class
