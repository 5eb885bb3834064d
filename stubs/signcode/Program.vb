Imports System.IO

''' <summary>
''' Stand-in for signcode.exe, which can't be had here: "/spc CERT /v KEY FILE" hands the signing
''' on to osslsigncode (Debian) and the signed copy then replaces FILE. On failure it prints lines
''' starting "Error: ", as signcode does, since its callers judge only its output.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim certificate As String = Nothing, key As String = Nothing, fileName As String = Nothing
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "/spc" : i += 1 : certificate = args(i)
                Case "/v" : i += 1 : key = args(i)
                Case Else : fileName = args(i)
            End Select
        Next
        Dim signedFile As String = fileName & ".signed"
        Dim osslsigncode As New Process()
        osslsigncode.StartInfo = New ProcessStartInfo("osslsigncode", String.Format(
            "sign -spc ""{0}"" -key ""{1}"" -in ""{2}"" -out ""{3}""", certificate, key, fileName, signedFile)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Try
            osslsigncode.Start()
        Catch ex As ComponentModel.Win32Exception
            Console.WriteLine("Error: osslsigncode: " & ex.Message)
            Return 1
        End Try
        Dim errors As String = osslsigncode.StandardError.ReadToEnd()
        Console.Write(osslsigncode.StandardOutput.ReadToEnd())
        osslsigncode.WaitForExit()
        If osslsigncode.ExitCode <> 0 Then
            For Each line As String In errors.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Console.WriteLine("Error: " & line)
            Next
            Return 1
        End If
        File.Copy(signedFile, fileName, True)
        File.Delete(signedFile)
        Return 0
    End Function
End Module
