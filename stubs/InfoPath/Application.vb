Imports System.IO

''' <summary>
''' Stand-in for the form designer's automation object (InfoPath.Application), which can't be had
''' here: it keeps the registered form definition paths in a plain text file, one a line, in the
''' user's application data folder.
''' </summary>
Public Class Application
    Private Shared ReadOnly RegistryFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "InfoPath", "RegisteredSolutions.txt")

    Private Shared Function Registered() As List(Of String)
        If Not File.Exists(RegistryFile) Then Return New List(Of String)()
        Return New List(Of String)(File.ReadAllLines(RegistryFile))
    End Function

    ''' <summary>A path already registered is replaced with behavior "overwrite", else refused.</summary>
    Public Sub RegisterSolution(ByVal solutionURI As String, Optional ByVal behavior As String = "")
        Dim paths As List(Of String) = Registered()
        If paths.Contains(solutionURI) And behavior <> "overwrite" Then
            Throw New InvalidOperationException("The form template is already registered: " & solutionURI)
        End If
        paths.Remove(solutionURI)
        paths.Add(solutionURI)
        Directory.CreateDirectory(Path.GetDirectoryName(RegistryFile))
        File.WriteAllLines(RegistryFile, paths)
    End Sub

    Public Sub UnregisterSolution(ByVal solutionURI As String)
        Dim paths As List(Of String) = Registered()
        paths.Remove(solutionURI)
        File.WriteAllLines(RegistryFile, paths)
    End Sub

    Public Sub Quit()
    End Sub
End Class
