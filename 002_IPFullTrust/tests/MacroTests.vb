' Each test copies the example solution folder to a fresh temp folder and runs a macro through
' Host.RunMacro while capturing console output, since the output panes write there. It then checks
' what the macro left behind: manifests, templates, the registration file or signed .xsn files.
' Signing tests first build each form's .xsn with gcab, and optionally a certificate and key with
' openssl, as child processes in the form's folder. The last test runs StopDebugging on a thread
' of its own and checks that the thread ends without running the statement after it.
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Example
Imports IPFullTrust
Imports Xunit

''' <summary>
''' Runs the macros the way the example host does, on copies of the example's solution folder.
''' </summary>
Public Class MacroTests
    ''' <summary>
    ''' Five levels up from the test binary's folder is taken as the repository root. The example
    ''' solution and the signcode script are found relative to it.
    ''' </summary>
    Private Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))

    Private Shared Function NewSolution() As String
        ' A random folder name gives each test its own copy, so macros that rewrite manifests
        ' cannot disturb another test.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FileIO.FileSystem.CopyDirectory(Path.Combine(Repo, "002_IPFullTrust/example/Solution"), folder)
        Return folder
    End Function

    ''' <summary>Runs the macro through the host; returns what its output panes showed.</summary>
    Private Shared Function RunMacro(ByVal solutionFolder As String, ByVal macroName As String) As String
        Dim panes As New StringWriter()
        ' The output panes write to Console.Out, so swapping in a StringWriter collects their
        ' text. The Finally puts the original writer back even when the macro throws.
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(panes)
        Try
            Host.RunMacro(solutionFolder, macroName)
        Finally
            System.Console.SetOut(console)
        End Try
        Return panes.ToString()
    End Function

    Private Shared Function Run(ByVal fileName As String, ByVal arguments As String, ByVal folder As String) As String
        Dim info As New ProcessStartInfo(fileName, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using started As Process = Process.Start(info)
            ' Standard output is read to the end before WaitForExit, so a child that fills the
            ' pipe cannot block while this waits on it.
            Dim output As String = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub SetFullTrustSetsEachFormProjectToFullTrustAndRegistersIt()
        Dim solution As String = NewSolution()
        Dim output As String = RunMacro(solution, "SetFullTrust")
        Assert.Contains(OUT_FT_Start, output)
        Assert.Contains(OUT_FT_End, output)
        ' Each line of this file is one registered manifest path. The file lives outside the temp
        ' copy, and nothing here clears it between runs.
        Dim registered As String() = File.ReadAllLines(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "InfoPath", "RegisteredSolutions.txt"))
        ' Form1 has a publishUrl and no name, Form2 a valid urn name that stays.
        For Each form As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {
                {"Form1", "urn:Form1:-myXSD-"}, {"Form2", "urn:schemas-example-com:Form2"}}
            Dim manifest As New XmlDocument()
            manifest.Load(Path.Combine(solution, form.Key, "manifest.xsf"))
            Dim root As XmlElement = manifest.DocumentElement
            Assert.Equal("yes", root.GetAttribute("requireFullTrust"))
            Assert.False(root.HasAttribute("publishUrl"))
            Dim name As String = root.GetAttribute("name")
            ' StartsWith lets the name carry more text after the expected prefix.
            Assert.StartsWith(form.Value, name)
            Dim template As String = File.ReadAllText(Path.Combine(solution, form.Key, "template.xml"))
            Assert.Contains("name=""" & name & """", template)
            Assert.DoesNotContain("href=", template)
            ' Contains on the array of lines needs one whole line to equal the manifest's full
            ' path.
            Assert.Contains(Path.Combine(solution, form.Key, "manifest.xsf"), registered)
        Next
    End Sub

    <Fact>
    Public Sub SetFullTrustReplacesANameThatIsNotAValidUrn()
        Dim solution As String = NewSolution()
        Dim manifest As String = Path.Combine(solution, "Form2", "manifest.xsf")
        ' Shortening Form2's name to urn:Form2 makes the macro build a new name of the Form1 kind,
        ' checked below.
        File.WriteAllText(manifest, File.ReadAllText(manifest).Replace("urn:schemas-example-com:Form2", "urn:Form2"))
        RunMacro(solution, "SetFullTrust")
        Assert.Contains("name=""urn:Form2:-myXSD-", File.ReadAllText(manifest))
    End Sub

    <Fact>
    Public Sub SetFullTrustWithoutFormProjectsSaysSo()
        Dim solution As String = NewSolution()
        Directory.Delete(Path.Combine(solution, "Form1"), True)
        Directory.Delete(Path.Combine(solution, "Form2"), True)
        Assert.Contains(OUT_EndNoIP, RunMacro(solution, "SetFullTrust"))
    End Sub

    <Fact>
    Public Sub SetFullTrustReportsAManifestThatIsNotWellFormed()
        Dim solution As String = NewSolution()
        ' The unclosed opening tag makes the manifest XML not well-formed.
        File.WriteAllText(Path.Combine(solution, "Form1", "manifest.xsf"), "<xsf:xDocumentClass")
        Dim output As String = RunMacro(solution, "SetFullTrust")
        Assert.Contains(ERR_ManifestBadXml, output)
        Assert.Contains(OUT_FT_EndErr, output)
    End Sub

    ''' <summary>Builds each form's .xsn as its setup project would, and its certificate and key.</summary>
    Private Shared Function SolutionToSign(ByVal withCertificate As Boolean) As String
        Dim solution As String = NewSolution()
        For Each form As String In {"Form1", "Form2"}
            Dim folder As String = Path.Combine(solution, form)
            Directory.CreateDirectory(Path.Combine(folder, "Debug"))
            ' Creates the cabinet Debug/(form).xsn from the manifest and template, the path that
            ' CreateDTE's setup OutputPath and OutputFileName point to.
            Run("gcab", "-c Debug/" & form & ".xsn manifest.xsf template.xml", folder)
            If withCertificate Then
                ' Makes a self-signed certificate in DER form as myCertificate.cer, with its
                ' private key in key.pem.
                Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=Forms -keyout key.pem -outform DER -out myCertificate.cer", folder)
                ' Converts key.pem to a PVK key with no password, written as myKey.pvk.
                Run("openssl", "rsa -in key.pem -outform PVK -pvk-none -out myKey.pvk", folder)
            End If
        Next
        Return solution
    End Function

    <Fact>
    Public Sub SignInfoPathProjSignsEachForm()
        Dim solution As String = SolutionToSign(True)
        ' Puts the signcode.exe stand-in on PATH, where Mono looks up SignCode.vb's quoted path.
        Environment.SetEnvironmentVariable("PATH", Run("sh", Path.Combine(Repo, "stubs/signcode/onpath"), solution).Trim() & ":" & Environment.GetEnvironmentVariable("PATH"))
        Assert.Contains(OUT_Sign_End, RunMacro(solution, "SignInfoPathProj"))
        For Each form As String In {"Form1", "Form2"}
            ' This text in verify's output is taken as the sign that the .xsn carries a signature.
            Assert.Contains("Signature Index: 0", Run("osslsigncode", "verify Debug/" & form & ".xsn", Path.Combine(solution, form)))
        Next
    End Sub

    <Fact>
    Public Sub SignInfoPathProjWithoutCertificateFails()
        Dim solution As String = SolutionToSign(False)
        Dim output As String = RunMacro(solution, "SignInfoPathProj")
        ' With no .cer and .pvk built, the macro's error names the solution folder.
        Assert.Contains("No code signing certificate found at " & solution, output)
        Assert.Contains(OUT_Sign_EndErr, output)
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsItsMacroThreadAndTheHostGoesOn()
        Dim reached As Boolean = False
        Dim macroThread As New Thread(Sub()
                                          StopDebugging()
                                          reached = True
                                      End Sub)
        macroThread.Start()
        ' Join returns True only if the thread ended within ten seconds. Reached staying False
        ' shows the lambda never got past StopDebugging.
        Assert.True(macroThread.Join(10000))
        Assert.False(reached)
    End Sub
End Class
