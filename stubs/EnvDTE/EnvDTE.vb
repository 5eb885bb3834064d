' Stand-in for the IDE's automation model (EnvDTE), which only the IDE itself provides: a plain
' object model holding what a host puts in it, with only the members that the macros call. The
' Output window's panes write their text to the console.

Public Class DTE
    Public Solution As New Solution()
    Public Windows As New Windows()
End Class

Public Class Solution
    Public Projects As New Projects()
End Class

Public Class Projects
    Inherits List(Of Project)
End Class

Public Class Project
    Public Kind As String
    Public Name As String
    ''' <summary>The project's own automation object, late bound (a form project's has ProjectPath).</summary>
    Public [Object] As Object
    Public ProjectItems As New ProjectItems()
    Public ConfigurationManager As New ConfigurationManager()
    Public Properties As New Properties()
End Class

Public Class ProjectItems
    Inherits List(Of ProjectItem)

    ''' <summary>The item with this name; throws when there is none.</summary>
    Public Overloads ReadOnly Property Item(ByVal name As String) As ProjectItem
        Get
            Dim found As ProjectItem = Find(Function(projItem) projItem.Name = name)
            If found Is Nothing Then Throw New ArgumentException("No project item is named " & name)
            Return found
        End Get
    End Property
End Class

Public Class ProjectItem
    Public Kind As String
    Public Name As String
    Public Files As New List(Of String)()
    Public SubProject As Project

    ''' <summary>1-based: FileNames(1) is the item's full path.</summary>
    Public ReadOnly Property FileNames(ByVal index As Short) As String
        Get
            Return Files(index - 1)
        End Get
    End Property
End Class

Public Class ConfigurationManager
    Public ActiveConfiguration As New Configuration()
End Class

Public Class Configuration
    Public Properties As New Properties()
End Class

Public Class Properties
    Inherits Dictionary(Of String, [Property])
End Class

Public Class [Property]
    Public Value As Object
End Class

Public Class Constants
    Public Const vsWindowKindOutput As String = "Output"
End Class

''' <summary>The IDE's windows by kind; it holds the Output window.</summary>
Public Class Windows
    Inherits Dictionary(Of String, Window)

    Public Sub New()
        Add(Constants.vsWindowKindOutput, New Window() With {.Object = New OutputWindow()})
    End Sub
End Class

Public Class Window
    Public Visible As Boolean
    Public [Object] As Object
End Class

Public Class OutputWindow
    Public OutputWindowPanes As New OutputWindowPanes()
End Class

''' <summary>Item(name) throws when no pane has that name.</summary>
Public Class OutputWindowPanes
    Inherits Dictionary(Of String, OutputWindowPane)

    Public Overloads Function Add(ByVal name As String) As OutputWindowPane
        Add(name, New OutputWindowPane())
        Return Item(name)
    End Function
End Class

Public Class OutputWindowPane
    ''' <summary>The console keeps what was written; nothing to clear.</summary>
    Public Sub Clear()
    End Sub

    Public Sub OutputString(ByVal text As String)
        Console.Write(text)
    End Sub

    ''' <summary>The console is the only pane shown; nothing to activate.</summary>
    Public Sub Activate()
    End Sub
End Class
