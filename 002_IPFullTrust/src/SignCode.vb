Imports EnvDTE

Public Module SignCode
    Private Const IPProjectKind As String = "{3531E185-A423-4614-9439-F380CE380857}"
    'http://msdn.microsoft.com/library/en-us/vsIntro7/html/vxgrfVSProjectConstants.asp
    '{EA6618E8-6E24-4528-94BE-6889FE16485C} setupdeployment project
    Private Const SubProjectKind As String = "{EA6618E8-6E24-4528-94BE-6889FE16485C}"
    Private Const OutputWindowName As String = "Build"
    Private Const CertificateFileName As String = "myCertificate.cer"
    Private Const KeyFileName As String = "myKey.pvk"
    ''' <summary>
    ''' Computed once at module start and ending in a backslash, so signcode.exe is appended
    ''' directly.
    ''' </summary>
    Private SignCodePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft Visual Studio .NET 2003\SDK\v1.1\Bin\"

    Public Sub SignInfoPathProj()
        Dim projectPath, outputFile, strSubProjPath As String
        Dim strSubProjOutputFile As String
        Dim containedProject As Project
        Dim projItem As ProjectItem
        Dim InfoPathProjects As Int32 = 0
        Dim outputWndw As OutputWindowPane
        outputWndw = GetOutputWindowPane(OutputWindowName)
        outputWndw.OutputString(ControlChars.NewLine)
        outputWndw.OutputString(Messages.OUT_Sign_Start & ControlChars.NewLine)

        Try
            Dim prj As Project
            For Each prj In _ApplicationObjects.DTE.Solution.Projects
                If prj.Kind = IPProjectKind Then
                    ' No separator is ever added after projectPath, so it must end with a
                    ' backslash for the certificate, key and output paths to come out right.
                    projectPath = prj.Object.ProjectPath
                    InfoPathProjects += 1
                    strSubProjPath = Nothing
                    strSubProjOutputFile = Nothing

                    ' Only the first setup project item is read. With none, the two paths stay
                    ' Nothing.
                    For Each projItem In prj.ProjectItems
                        If projItem.Kind = SubProjectKind Then
                            containedProject = projItem.SubProject
                            strSubProjPath = projectPath & containedProject.ConfigurationManager.ActiveConfiguration.Properties.Item("OutputPath").Value
                            strSubProjOutputFile = containedProject.Properties.Item("OutputFileName").Value
                            Exit For
                        End If
                    Next

                    ' Only the base name of the setup output is kept: OutputFileName Form1.msi
                    ' under OutputPath Debug\ gives projectPath & Debug\Form1.xsn. Without a setup
                    ' project both parts are Nothing and the result is just .xsn.
                    outputFile = strSubProjPath & IO.Path.GetFileNameWithoutExtension(strSubProjOutputFile) & ".xsn"

                    signSolution(projectPath, outputFile)
                End If
            Next

            If InfoPathProjects = 0 Then
                outputWndw.OutputString(Messages.OUT_EndNoIP & ControlChars.NewLine)
            Else
                outputWndw.OutputString(Messages.OUT_Sign_End & ControlChars.NewLine)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            outputWndw.OutputString(ex.Message & ControlChars.NewLine)
            outputWndw.OutputString(Messages.OUT_Sign_EndErr & ControlChars.NewLine)
        End Try

    End Sub

    ''' <summary>
    ''' The output file and certificate are checked before launching; the key file is not, so a
    ''' missing key surfaces only through the tool's error text.
    ''' </summary>
    Private Sub signSolution(ByVal projectPath As String, ByVal outputFile As String)
        If outputFile = Nothing Or outputFile.Length = 0 Then
            Throw New ArgumentException(Messages.ARG_NotSolFile, "solutionPath")
        End If

        If IO.File.Exists(outputFile) = False Then
            Throw New ArgumentException(Messages.ARG_SolFileNotFound & ": " & outputFile)
        End If

        If IO.File.Exists(projectPath & CertificateFileName) = False Then
            Throw New ApplicationException(String.Format(Messages.ERR_NoCert, projectPath & CertificateFileName))
        End If

        Dim outputInfo As String
        Dim dwmilliseconds As Long = 15000
        Dim process As Diagnostics.Process
        Dim response As String
        Dim sWriter As Text.StringBuilder
        Dim read As Int32

        Try
            process = New Diagnostics.Process()
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            'don't create a window for the spawned process. 
            process.StartInfo.CreateNoWindow = True
            'important for hosted applications, disables some lookups we don't need.
            process.StartInfo.UseShellExecute = False
            process.StartInfo.WorkingDirectory = projectPath

            ' Redirection needs UseShellExecute False, set above.
            process.StartInfo.RedirectStandardOutput = True
            process.EnableRaisingEvents = False

            process.StartInfo.FileName = """" & SignCodePath & "signcode.exe" & """"
            process.StartInfo.Arguments = "/spc """ & projectPath & CertificateFileName & """"
            process.StartInfo.Arguments &= " /v """ & projectPath & KeyFileName & """"
            process.StartInfo.Arguments &= " """ & outputFile & """"

            process.Start()
            ' Waits at most 15000 ms; output is read afterwards whether or not the tool has
            ' exited, and the exit code is never checked.
            process.WaitForExit(dwmilliseconds)

            'need to wait until process is complete before we can read the response.
            Dim rdr As IO.StreamReader = process.StandardOutput
            sWriter = New Text.StringBuilder("")
            Dim errInfo As String = ""

            outputInfo = ""
            ' read starts at 0, so the loop runs at least once; it stops when ReadLine returns
            ' Nothing or Peek gives -1. A line "Error: Bad key" adds "Bad key" to errInfo, and
            ' several such lines are joined without a separator.
            While (read <> -1)
                outputInfo = rdr.ReadLine()
                If outputInfo Is Nothing Then
                    Exit While
                End If
                If outputInfo.ToLower().StartsWith("error") Then
                    errInfo &= outputInfo.Replace("Error: ", "")
                End If

                sWriter.Append(outputInfo)
                sWriter.Append(ControlChars.NewLine)
                read = rdr.Peek()
            End While
            rdr.Close()
            process.Close()
            ' Collected error text becomes an ApplicationException, which the general catch below
            ' logs and rethrows, ending the project loop in SignInfoPathProj.
            If errInfo.Length > 0 Then
                Throw New ApplicationException(Messages.ERR_SignErr & errInfo)
            End If

        Catch win32 As System.ComponentModel.Win32Exception
            ' Process.Start raises Win32Exception when signcode.exe cannot be launched.
            Trace.WriteLine(win32.Message)
            ' Win32 code 2 means file not found and 5 means access denied. Other Win32 codes are
            ' thrown on as they are.
            If win32.NativeErrorCode = 2 Then
                Throw New ApplicationException(Messages.ERR_NoSignCode)
            ElseIf win32.NativeErrorCode = 5 Then
                Throw New System.Security.SecurityException(Messages.ERR_SignAccessDenied)
            Else
                Throw win32
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Throw ex
        End Try
    End Sub
End Module
