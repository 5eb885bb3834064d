' Holds the user-facing strings of the macros: output-pane progress lines, argument errors, and
' exception texts shown when the manifest, template, registration or code signing fails. Members
' are read by name from IPFullTrust and SignCode, so renaming one means updating those callers.
Imports System.Runtime.InteropServices

Public Module Messages
    ''' <summary>
    ''' These three are fields with a {0} placeholder that callers fill with String.Format: the
    ''' certificate path for ERR_NoCert and the inner exception message for the other two.
    ''' </summary>
    Public ERR_NoCert As String = "No code signing certificate found at {0}"
    Public ERR_Registering As String = "An error occurred registering the solution: {0}"
    Public ERR_Unregistering As String = "An error occurred un-registering the solution: {0}"

    ''' <summary>
    ''' The long texts are joined with &amp; at compile time, so each remains a single Const; the
    ''' leading space on each continuation piece keeps words apart.
    ''' </summary>
    Public Const ERR_ManifestReadOnly As String = "The form definition (.xsf) file is read-only. Ensure that the" _
                & " manifest file is not read-only before running this macro. If you are" _
                & " using a source control system, ensure that the manifest file is checked out."
    ''' <summary>
    ''' Shown when opening the manifest raises an IOException, such as a sharing violation from the
    ''' exclusive open.
    ''' </summary>
    Public Const ERR_ManifestNoWriteAccess As String = "The form definition (.xsf) file is locked or in use by" _
                & " another application or user. Ensure that the InfoPath designer is not currently open" _
                & " and that no other applications or users are accessing the file."
    Public Const ERR_ManifestBadXml As String = "The form definition (.xsf) file contains elements, attributes," _
                & " or structures that are not valid."
    Public Const ERR_ManifestNoSecAccess As String = "Access is denied to the form definition (.xsf) file." _
                & " Ensure that you have permission to write to the file."
    Public Const ERR_TemplateReadOnly As String = "The template file is read-only. Ensure that the" _
                & " template file is not read-only before running this macro. If you are" _
                & " using a source control system, ensure that the template file is checked out."
    Public Const ERR_TemplateNoWriteAccess As String = "The template file is locked or in use by" _
                & " another application or user. Ensure that the InfoPath designer is not currently open" _
                & " and that no other applications or users are accessing the file."
    Public Const ERR_TemplateBadXml As String = "The template file contains elements, attributes," _
                & " or structures that are not valid."
    Public Const ERR_TemplateNoSecAccess As String = "Access is denied to the template file." _
                & " Ensure that you have permission to write to the file."
    Public Const ERR_NoSignCode As String = "SignCode.exe was not found. Ensure that SignCode.exe is in the" _
                & " path environment variable."
    ''' <summary>
    ''' Ends with a colon and space because SignCode appends the collected error text directly.
    ''' </summary>
    Public Const ERR_SignErr As String = "Error occurred signing solution file: "
    Public Const ERR_SignAccessDenied As String = "Access is denied to SignCode.exe"
    Public Const OUT_FT_Start As String = "Starting InfoPath Full-Trust macro."
    Public Const OUT_FT_End As String = "Successfully set InfoPath project to Full-Trust."
    Public Const OUT_FT_EndErr As String = "InfoPath project was not successfully set to Full-Trust."
    Public Const OUT_Sign_Start As String = "Starting InfoPath code signing macro."
    Public Const OUT_Sign_End As String = "Successfully signed InfoPath solution file."
    Public Const OUT_Sign_EndErr As String = "InfoPath solution was not successfully signed."
    ''' <summary>
    ''' Printed by both macros when no project of the expected kind is in the solution.
    ''' </summary>
    Public Const OUT_EndNoIP As String = "No InfoPath projects found."
    ''' <summary>
    ''' Used as ArgumentException messages; SignCode appends ": " and the missing path to the first.
    ''' </summary>
    Public Const ARG_SolFileNotFound As String = "Invalid solution path. File not found"
    Public Const ARG_NotSolFile As String = "Invalid solution path. File is not an InfoPath solution."
    Public Const ARG_InvalidSol As String = "Invalid solution name parameter."

End Module
