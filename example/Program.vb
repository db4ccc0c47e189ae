' The start: a short host program doing the host's part through the host stand-in, and no more.
' It loads the plug-in (creates it, creates its commands, calls its load), prints the outcome,
' runs each line of standard input as a command when the load succeeded, and shuts the plug-in
' down at the end.
Imports Rhino
Imports Rhino.PlugIns
Imports Rhino.Runtime

Module Program
    Sub Main()
        Dim plugIn As New DrawUserTexts.TextAndDesignTools_RH6.TextAndDesignToolsPlugIn()
        HostUtils.CreateCommands(plugIn)
        Dim code As LoadReturnCode = HostUtils.LoadPlugIn(plugIn)
        Console.WriteLine($"Plug-in load: {code}")
        If code <> LoadReturnCode.Success Then Return
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            RhinoApp.RunScript(line, True)
            line = Console.ReadLine()
        End While
        HostUtils.ShutdownPlugIn(plugIn)
    End Sub
End Module
