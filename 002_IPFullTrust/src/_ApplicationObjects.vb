''' <summary>
''' The IDE's automation objects that the host hands in before it runs a macro.
''' </summary>
Public Module _ApplicationObjects
    Public DTE As EnvDTE.DTE
End Module
