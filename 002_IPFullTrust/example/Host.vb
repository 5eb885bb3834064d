Imports System.IO
Imports System.Threading
Imports EnvDTE

''' <summary>
''' Does the IDE's part for the macros of IPFullTrust, and no more: given a solution folder and a
''' macro name, it makes the stand-in DTE with one form project for each subfolder that holds a
''' manifest.xsf, hands it in and runs the macro on a thread of its own, waiting for it.
''' </summary>
Public Module Host
    Private Const FormProjectKind As String = "{3531E185-A423-4614-9439-F380CE380857}"
    Private Const SetupProjectKind As String = "{EA6618E8-6E24-4528-94BE-6889FE16485C}"

    ''' <summary>A form project's automation object.</summary>
    Public Class FormProject
        Public ProjectPath As String
    End Class

    ''' <summary>
    ''' Each form project holds its folder's files as items and a setup subproject whose output is
    ''' Debug/(folder name).msi, so the form signed is Debug/(folder name).xsn.
    ''' </summary>
    Public Function CreateDTE(ByVal solutionFolder As String) As DTE
        Dim ide As New DTE()
        For Each folder As String In Directory.GetDirectories(Path.GetFullPath(solutionFolder))
            If File.Exists(Path.Combine(folder, "manifest.xsf")) Then
                Dim name As String = Path.GetFileName(folder)
                Dim proj As New Project() With {.Kind = FormProjectKind, .Name = name,
                    .Object = New FormProject() With {.ProjectPath = folder & Path.DirectorySeparatorChar}}
                For Each fileName As String In Directory.GetFiles(folder)
                    Dim projItem As New ProjectItem() With {.Name = Path.GetFileName(fileName)}
                    projItem.Files.Add(fileName)
                    proj.ProjectItems.Add(projItem)
                Next
                Dim setup As New Project()
                setup.ConfigurationManager.ActiveConfiguration.Properties.Add("OutputPath", New [Property]() With {.Value = "Debug/"})
                setup.Properties.Add("OutputFileName", New [Property]() With {.Value = name & ".msi"})
                proj.ProjectItems.Add(New ProjectItem() With {.Kind = SetupProjectKind, .Name = "Setup", .SubProject = setup})
                ide.Solution.Projects.Add(proj)
            End If
        Next
        Return ide
    End Function

    Public Sub RunMacro(ByVal solutionFolder As String, ByVal macroName As String)
        IPFullTrust._ApplicationObjects.DTE = CreateDTE(solutionFolder)
        Dim macro As Reflection.MethodInfo = GetType(IPFullTrust._ApplicationObjects).Assembly.GetTypes().
            Select(Function(t) t.GetMethod(macroName, Type.EmptyTypes)).First(Function(m) m IsNot Nothing)
        Dim worker As New Thread(Sub() macro.Invoke(Nothing, Nothing))
        worker.Start()
        worker.Join()
    End Sub

    ''' <summary>Arguments: the solution folder, the macro's name.</summary>
    Sub Main(ByVal args() As String)
        RunMacro(args(0), args(1))
    End Sub
End Module
