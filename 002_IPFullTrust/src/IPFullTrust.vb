' Turns each project whose Kind matches IPProjectKind into a full-trust form by editing its
' manifest.xsf and template.xml, then registering the manifest with a local InfoPath instance over
' COM. SetFullTrust loads both files through the Manifest and Template XmlDocument subclasses. It
' drops the manifest's publishUrl and the template's href, adds requireFullTrust, and copies the
' manifest's solution name into the template so both carry the same URN. Both files are saved
' before registration, which reads the manifest from disk. Progress and errors go to an output
' pane from GetOutputWindowPane, which the signing module also uses.
Imports EnvDTE
Imports System.Diagnostics
Imports System.Xml
Imports System.IO
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices

Public Module IPFullTrust
    Private Const IPProjectKind As String = "{3531E185-A423-4614-9439-F380CE380857}"
    Private Const ManifestFilename As String = "manifest.xsf"
    Private Const TemplateFilename As String = "template.xml"
    Private Const IPSolutionFileExt As String = ".xsf"
    Private Const OutputWindowName As String = "Macro"

    'XSF ns
    '"http://schemas.microsoft.com/office/infopath/2003/solutionDefinition"
    Public Sub SetFullTrust()
        Dim projcount As Integer = 0

        Dim outputWndw As OutputWindowPane = GetOutputWindowPane(OutputWindowName, True)
        outputWndw.Clear()
        outputWndw.OutputString(Messages.OUT_FT_Start & ControlChars.NewLine)

        ' An exception in any project ends the whole loop, so later projects stay unchanged and
        ' only the error lines are printed.
        Try

            For Each proj As Project In _ApplicationObjects.DTE.Solution.Projects
                If proj.Kind = IPProjectKind Then
                    projcount += 1

                    ' Item throws when the project has no manifest.xsf, which lands in the catch
                    ' below; FileNames(1) is the item's full disk path, since that collection is
                    ' 1-based.
                    Dim projItem As EnvDTE.ProjectItem = proj.ProjectItems.Item(ManifestFilename)
                    Dim xsfMnftDoc As New Manifest(projItem.FileNames(1))
                    xsfMnftDoc.RemovePublishUrl()
                    xsfMnftDoc.AddRequireFullTrust()

                    If validUrn(xsfMnftDoc.solutionName) = False Then
                        ' The "s" format yields yyyy-MM-ddTHH:mm:ss, and its colons become dashes.
                        ' That leaves the colons after "urn" and after the project name as the
                        ' separators validUrn checks, so a rerun keeps this name.
                        xsfMnftDoc.solutionName = "urn:" & proj.Name & ":" & "-myXSD-" & DateTime.Now.ToString("s").Replace(":", "-")
                    End If

                    Dim tmpItem As EnvDTE.ProjectItem = proj.ProjectItems.Item(TemplateFilename)
                    Dim xslTmpltDoc As New Template(tmpItem.FileNames(1))
                    xslTmpltDoc.templateName = xsfMnftDoc.solutionName
                    xslTmpltDoc.RemoveHrefAttribute()

                    ' Both files are saved back to the paths they were read from before
                    ' RegisterSolution runs, because registration reads the manifest from disk.
                    xsfMnftDoc.Save(projItem.FileNames(1))
                    xsfMnftDoc = Nothing
                    xslTmpltDoc.Save(tmpItem.FileNames(1))
                    xslTmpltDoc = Nothing
                    RegisterSolution(projItem.FileNames(1))
                End If
            Next

            If projcount = 0 Then
                outputWndw.OutputString(Messages.OUT_EndNoIP & ControlChars.NewLine)
            Else
                outputWndw.OutputString(Messages.OUT_FT_End & ControlChars.NewLine)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
            outputWndw.OutputString(ex.Message & ControlChars.NewLine)
            outputWndw.OutputString(Messages.OUT_FT_EndErr & ControlChars.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts 4 to 255 characters that start with "urn:" in any letter case and hold another colon
    ''' at index 4 or later. "urn:Form1:x" passes because IndexOf(":", 4) finds 9, while "urn:Form1"
    ''' and "urn:" alone get -1 and fail. In VB, comparing with Nothing also matches the empty
    ''' string, so an absent name fails at once.
    ''' </summary>
    Private Function validUrn(ByVal urn As String) As Boolean
        If urn = Nothing Then
            Return False
        ElseIf urn.Length < 4 Or urn.Length > 255 Then
            Return False
        ElseIf urn.ToLower().StartsWith("urn:") = False Then
            Return False
        ElseIf urn.IndexOf(":", 4) <= 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks that the path exists and ends in .xsf, then creates an InfoPath automation object by
    ''' ProgID, registers the file with the "overwrite" option and quits the instance. The calls are
    ''' late bound and resolved at run time. Any failure inside, including a missing COM class, is
    ''' rethrown as an ApplicationException embedding the original message.
    ''' </summary>
    Private Sub RegisterSolution(ByVal solutionPath As String)
        If File.Exists(solutionPath) = False Then
            Throw New ArgumentException(Messages.ARG_SolFileNotFound, solutionPath)
        End If

        If Path.GetExtension(solutionPath).ToLower() <> IPSolutionFileExt Then
            Throw New ArgumentException(Messages.ARG_NotSolFile, solutionPath)
        End If

        Dim ipApp As Object
        Try
            ipApp = CreateObject("InfoPath.Application")
            ipApp.RegisterSolution(solutionPath, "overwrite")
            ipApp.Quit()
            ipApp = Nothing
        Catch ex As Exception
            Throw New ApplicationException(String.Format(Messages.ERR_Registering, ex.Message()))
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors RegisterSolution but undoes the registration, wrapping errors in the un-registering
    ''' message.
    ''' </summary>
    Private Sub UnregisterSolution(ByVal solutionPath As String)
        If File.Exists(solutionPath) = False Then
            Throw New ArgumentException(Messages.ARG_SolFileNotFound, solutionPath)
        End If

        If Path.GetExtension(solutionPath).ToLower() <> IPSolutionFileExt Then
            Throw New ArgumentException(Messages.ARG_NotSolFile, solutionPath)
        End If

        Dim ipApp As Object
        Try
            ipApp = CreateObject("InfoPath.Application")
            ipApp.UnregisterSolution(solutionPath)
            ipApp.Quit()
            ipApp = Nothing
        Catch ex As Exception
            Throw New ApplicationException(String.Format(Messages.ERR_Unregistering, ex.Message()))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named pane, adding it when OutputWindowPanes.Item throws because no pane has
    ''' that name, and activates it so its text is in front; show also makes the Output window
    ''' visible.
    ''' </summary>
    Public Function GetOutputWindowPane(ByVal Name As String, Optional ByVal show As Boolean = True) As OutputWindowPane
        Dim win As Window = _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        If show Then win.Visible = True
        Dim ow As OutputWindow = win.Object
        Dim owp As OutputWindowPane

        Try
            owp = ow.OutputWindowPanes.Item(Name)
        Catch ex As Exception
            owp = ow.OutputWindowPanes.Add(Name)
        End Try

        owp.Activate()
        Return owp
    End Function

    ''' <summary>
    ''' Holds the manifest in memory; edits reach disk only when the caller calls Save.
    ''' </summary>
    Private Class Manifest
        Inherits XmlDocument

        Private namespaceMangr As XmlNamespaceManager
        Private Const XsfNamespace As String = "http://schemas.microsoft.com/office/infopath/2003/solutionDefinition"

        ''' <summary>
        ''' Rejects a missing, non-.xsf or read-only file before loading. The exclusive read-write
        ''' open fails with IOException while another process holds the file, and that case is
        ''' reported as locked. The read-only ApplicationException falls to the last catch and keeps
        ''' its message. PreserveWhitespace keeps the original formatting through Save.
        ''' </summary>
        Public Sub New(ByVal manifestFileName As String)
            If File.Exists(manifestFileName) = False Then
                Throw New ArgumentException("Manifest file " & manifestFileName & " does not exist.", manifestFileName)
            End If

            If Path.GetExtension(manifestFileName).ToLower <> IPSolutionFileExt Then
                Throw New ArgumentException("File " & manifestFileName & " is not a manifest (.xsf) file.", manifestFileName)
            End If

            PreserveWhitespace = True
            Try
                Dim FileInfo As New FileInfo(manifestFileName)
                If (FileInfo.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Throw New ApplicationException(Messages.ERR_ManifestReadOnly)
                End If
                Using fs As New FileStream(manifestFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Dim xtr As New XmlTextReader(fs)
                    MyBase.Load(xtr)
                    fs.Close()
                End Using
                namespaceMangr = New XmlNamespaceManager(NameTable)
                namespaceMangr.AddNamespace("xsf", XsfNamespace)
            Catch secEx As System.Security.SecurityException
                Trace.WriteLine(secEx.Message())
                Throw New ApplicationException(Messages.ERR_ManifestNoSecAccess)
            Catch ioEx As IOException
                Trace.WriteLine(ioEx.Message())
                Throw New ApplicationException(Messages.ERR_ManifestNoWriteAccess)
            Catch xmlEx As XmlException
                Trace.WriteLine(xmlEx.Message)
                Throw New ApplicationException(Messages.ERR_ManifestBadXml)
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
                Throw ex
            End Try
        End Sub


        ''' <summary>
        ''' RemoveAttribute does nothing when publishUrl is absent; a document with no root element
        ''' raises NullReferenceException, which is ignored.
        ''' </summary>
        Public Sub RemovePublishUrl()
            Try
                DocumentElement.RemoveAttribute("publishUrl")
            Catch NullEx As NullReferenceException
                'Do nothing
            Catch xmlEx As XmlException
                Trace.WriteLine(xmlEx.Message)
                Throw New ApplicationException(Messages.ERR_ManifestBadXml)
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Appending an attribute whose name is already present replaces the old one, so a second
        ''' run still leaves one requireFullTrust attribute.
        ''' </summary>
        Public Sub AddRequireFullTrust()
            Try
                Dim newValue As XmlAttribute = Me.CreateAttribute("requireFullTrust")
                newValue.Value = "yes"
                DocumentElement.Attributes.Append(newValue)
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' A missing name attribute makes the indexer return Nothing, so NullReferenceException
        ''' means absent: the getter then returns String.Empty, which validUrn rejects, and the
        ''' setter creates the attribute.
        ''' </summary>
        Public Property solutionName() As String
            Get
                Try
                    Return DocumentElement.Attributes("name").Value()
                Catch nullEx As NullReferenceException
                    'element does not exist.  Return empty string
                    Return String.Empty
                End Try
            End Get
            Set(ByVal Value As String)
                Try
                    DocumentElement.Attributes("name").Value() = Value
                Catch nullEx As NullReferenceException
                    'The name attribute does not exist. Create it and name it appropriately
                    Dim newValue As XmlAttribute = Me.CreateAttribute("name")
                    DocumentElement.Attributes.Append(newValue)
                    DocumentElement.Attributes("name").Value() = Value
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Reads file names via the "xsf" prefix bound in the constructor. With no match it returns
        ''' a one-element array holding Nothing, not an empty array.
        ''' </summary>
        ReadOnly Property Files() As String()
            Get
                Dim strFiles(0) As String
                Dim xnlst As XmlNodeList
                xnlst = Me.SelectNodes("//xsf:files/xsf:file/@name", namespaceMangr)
                If xnlst Is Nothing Or xnlst.Count = 0 Then
                    Return strFiles
                End If
                ReDim strFiles(xnlst.Count - 1)
                For i As Integer = 0 To (xnlst.Count - 1)
                    strFiles(i) = xnlst.Item(i).Value
                Next
                Return strFiles
            End Get
        End Property

        ''' <summary>
        ''' This and the next two properties have no fallback: a missing attribute makes the access
        ''' throw NullReferenceException.
        ''' </summary>
        Public Property solutionVersion() As String
            Get
                Return DocumentElement.Attributes("solutionVersion").Value()
            End Get
            Set(ByVal Value As String)
                DocumentElement.Attributes("solutionVersion").Value() = Value
            End Set
        End Property

        Public Property publishUrl() As String
            Get
                Return DocumentElement.Attributes("publishUrl").Value()
            End Get
            Set(ByVal Value As String)
                DocumentElement.Attributes("publishUrl").Value() = Value
            End Set
        End Property

        Public Property trustSetting() As String
            Get
                Return DocumentElement.Attributes("trustSetting").Value()
            End Get
            Set(ByVal Value As String)
                DocumentElement.Attributes("trustSetting").Value() = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Loaded under the same rules as Manifest but requiring .xml. Its members edit the
    ''' mso-infoPathSolution processing instruction as plain text, since its name="..." pairs are
    ''' one string, not XML attributes. A document without that instruction makes them throw
    ''' NullReferenceException.
    ''' </summary>
    Public Class Template
        Inherits XmlDocument

        Public Sub New(ByVal templateFileName As String)
            If File.Exists(templateFileName) = False Then
                Throw New ArgumentException("Template file " & templateFileName & " does not exist.", templateFileName)
            End If

            If Path.GetExtension(templateFileName).ToLower <> ".xml" Then
                Throw New ArgumentException("File " & templateFileName & " is not a template (.xml) file.", templateFileName)
            End If

            PreserveWhitespace = True

            Try
                Dim FileInfo As New FileInfo(templateFileName)
                If (FileInfo.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Throw New ApplicationException(Messages.ERR_TemplateReadOnly)
                End If
                Using fs As New FileStream(templateFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Dim xtr As New XmlTextReader(fs)
                    MyBase.Load(xtr)
                    fs.Close()
                End Using
            Catch SecEx As System.Security.SecurityException
                Trace.WriteLine(SecEx.Message())
                Throw New ApplicationException(Messages.ERR_TemplateNoSecAccess)
            Catch ioEx As IOException
                Trace.WriteLine(ioEx.Message())
                Throw New ApplicationException(Messages.ERR_TemplateNoWriteAccess)
            Catch xmlEx As XmlException
                Trace.WriteLine(xmlEx.Message)
                Throw New ApplicationException(Messages.ERR_TemplateBadXml)
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' For the text name="urn:a:b" href="f.xsf", IndexOf gives 0 and skipping the six
        ''' characters of name=" moves the start to 6. The next quote is at 13, so Substring(6, 7)
        ''' returns urn:a:b. The value must be double-quoted right after name=; with no name= the
        ''' result is String.Empty.
        ''' </summary>
        Public Property templateName() As String
            Get
                Dim mySolutionPI As XmlProcessingInstruction
                mySolutionPI = SelectSingleNode("processing-instruction('mso-infoPathSolution')")
                Dim nameIndexStart As Int32 = mySolutionPI.Value.IndexOf("name=")

                If nameIndexStart = -1 Then
                    Return String.Empty
                End If

                Dim nameIndexEnd As Int32
                nameIndexStart = nameIndexStart + "name=""".Length
                nameIndexEnd = mySolutionPI.Value.IndexOf("""", nameIndexStart)
                Return mySolutionPI.Value().Substring(nameIndexStart, nameIndexEnd - nameIndexStart)
            End Get
            Set(ByVal Value As String)
                Dim myTemplatePI As XmlProcessingInstruction
                myTemplatePI = SelectSingleNode("processing-instruction('mso-infoPathSolution')")
                Dim nameIndexStart As Int32 = myTemplatePI.Value.IndexOf("name=")

                If nameIndexStart = -1 Then
                    ' Without a name pair, one is appended after a space, and Value goes in
                    ' unescaped.
                    myTemplatePI.Value &= " name=""" & Value & """"
                Else
                    Dim nameIndexEnd As Int32

                    nameIndexStart = nameIndexStart + "name=""".Length
                    nameIndexEnd = myTemplatePI.Value.IndexOf("""", nameIndexStart)
                    ' The old text between the quotes is removed and Value inserted at the same
                    ' offset, keeping both quotes; for the getter's example this is Remove(6, 7)
                    ' then Insert(6, Value).
                    myTemplatePI.Value = myTemplatePI.Value.Remove(nameIndexStart, nameIndexEnd - nameIndexStart)
                    myTemplatePI.Value = myTemplatePI.Value.Insert(nameIndexStart, Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Removes the whole href="..." pair, closing quote included. For name="n" href="f.xsf",
        ''' href= is at 9 and the closing quote is at 20, so the end becomes 21. Remove(9, 12) then
        ''' leaves name="n" plus a trailing space. It returns Nothing either way, and SetFullTrust
        ''' ignores the result.
        ''' </summary>
        Public Function RemoveHrefAttribute()
            Dim myTemplatePI As XmlProcessingInstruction
            myTemplatePI = SelectSingleNode("processing-instruction('mso-infoPathSolution')")
            Dim nameIndexStart As Int32 = myTemplatePI.Value.IndexOf("href=")

            If nameIndexStart = -1 Then
                Return Nothing
            Else
                Dim nameIndexEnd As Int32
                nameIndexEnd = myTemplatePI.Value.IndexOf("""", nameIndexStart + "href=""".Length) + 1
                myTemplatePI.Value = myTemplatePI.Value.Remove(nameIndexStart, nameIndexEnd - nameIndexStart)
            End If
        End Function

    End Class
End Module
