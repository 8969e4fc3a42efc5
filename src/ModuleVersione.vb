''' <summary>
''' Shares one program version string across the whole program.
''' </summary>
Module ModuleVersione
    Public VERSIONE_SW As String
End Module
