' A plain stand-in for Revit's API (Revit is the host and is not rebuilt here): only the members
' that PELLAREL's add-in calls, and the host's part that its start-up relies on: the ribbon's tabs,
' panels and buttons, the limit of custom tabs, and the dialogs that the host raises.

Namespace Autodesk.Revit.Attributes
    Public Enum RegenerationOption
        Manual
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public Sub New(ByVal regenerationOption As RegenerationOption)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.Exceptions
    Public Class InvalidOperationException
        Inherits System.InvalidOperationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.UI.Events
    Public Class DialogBoxShowingEventArgs
        Inherits EventArgs
        Public ReadOnly Property DialogId As String
        ' The code that an add-in answered the dialog with; 0 while none has.
        Public Property Result As Integer

        Public Sub New(ByVal id As String)
            DialogId = id
        End Sub

        Public Sub OverrideResult(ByVal resultCode As Integer)
            Result = resultCode
        End Sub
    End Class

    Public Class TaskDialogShowingEventArgs
        Inherits DialogBoxShowingEventArgs
        Public ReadOnly Property Message As String

        Public Sub New(ByVal id As String, ByVal text As String)
            MyBase.New(id)
            Message = text
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.UI
    Public Enum Result
        Succeeded
        Failed
    End Enum

    Public Enum Tab
        AddIns
    End Enum

    Public Enum ContextualHelpType
        Url
    End Enum

    Public Interface IExternalApplication
        Function OnStartup(ByVal application As UIControlledApplication) As Result
        Function OnShutdown(ByVal application As UIControlledApplication) As Result
    End Interface

    Public Class ContextualHelp
        Public Sub New(ByVal type As ContextualHelpType, ByVal path As String)
        End Sub
    End Class

    Public Class PushButtonData
        Public ReadOnly Property Text As String
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
        Public Sub New(ByVal name As String, ByVal text As String, ByVal assemblyName As String, ByVal className As String)
            Me.Text = text
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub
    End Class

    Public Class PushButton
        Public ReadOnly Property Data As PushButtonData
        Public Property ToolTip As String
        ' WPF ImageSources in Revit; Object here, so that the stand-in loads under Mono, which has no WPF.
        Public Property LargeImage As Object
        Public Property Image As Object
        Public Sub New(ByVal buttonData As PushButtonData)
            Data = buttonData
        End Sub
        ' Revit shows the help on F1; no one presses it here.
        Public Sub SetContextualHelp(ByVal contextualHelp As ContextualHelp)
        End Sub
    End Class

    Public Class RibbonPanel
        Public ReadOnly Property Name As String
        Public ReadOnly Property Buttons As New List(Of PushButton)
        Public Sub New(ByVal panelName As String)
            Name = panelName
        End Sub
        Public Function AddItem(ByVal itemData As PushButtonData) As PushButton
            Dim button As New PushButton(itemData)
            Buttons.Add(button)
            Return button
        End Function
    End Class

    Public Class UIControlledApplication
        Public Const AddInsTabName As String = "Add-Ins"
        Public Const MaxCustomTabs As Integer = 20
        ' Each tab by its name, with its panels; the Add-Ins tab is always there.
        Public ReadOnly Property Tabs As New Dictionary(Of String, List(Of RibbonPanel)) From {{AddInsTabName, New List(Of RibbonPanel)}}

        Public Event DialogBoxShowing As EventHandler(Of Events.DialogBoxShowingEventArgs)

        Public Sub RaiseDialogBoxShowing(ByVal args As Events.DialogBoxShowingEventArgs)
            RaiseEvent DialogBoxShowing(Me, args)
        End Sub

        Public Function GetRibbonPanels(ByVal tabName As String) As List(Of RibbonPanel)
            If Not Tabs.ContainsKey(tabName) Then Throw New ArgumentException("There is no tab named " & tabName & ".")
            Return New List(Of RibbonPanel)(Tabs(tabName))
        End Function

        Public Function GetRibbonPanels(ByVal builtInTab As Tab) As List(Of RibbonPanel)
            Return GetRibbonPanels(AddInsTabName)
        End Function

        Public Sub CreateRibbonTab(ByVal tabName As String)
            If Tabs.Count - 1 >= MaxCustomTabs Then Throw New Exceptions.InvalidOperationException("No more than " & MaxCustomTabs & " custom tabs can be created.")
            Tabs.Add(tabName, New List(Of RibbonPanel))
        End Sub

        Public Function CreateRibbonPanel(ByVal tabName As String, ByVal panelName As String) As RibbonPanel
            Dim panel As New RibbonPanel(panelName)
            Tabs(tabName).Add(panel)
            Return panel
        End Function

        Public Function CreateRibbonPanel(ByVal builtInTab As Tab, ByVal panelName As String) As RibbonPanel
            Return CreateRibbonPanel(AddInsTabName, panelName)
        End Function
    End Class
End Namespace
