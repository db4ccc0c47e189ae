Imports Rhino
Imports Rhino.Commands

Namespace DrawUserTexts.SelteRen
''' <summary>
''' The base of the plug-in's commands: the host runs RunCommand, which hands on to RunTkCommand.
''' </summary>
Public MustInherit Class SelteRenCommand
    Inherits Command

    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return RunTkCommand(doc, mode)
    End Function

    Protected MustOverride Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
End Class
End Namespace
