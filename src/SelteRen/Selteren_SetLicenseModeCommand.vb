' Rhino command that asks whether floating licenses should be released when Rhino closes, and
' stores the answer through SelteRen_License.SetLicenseMode.
Imports System

Namespace DrawUserTexts.SelteRen
Public Class Selteren_SetLicenseModeCommand
  Inherits Rhino.Commands.Command
  Public Sub New()
  End Sub
  
  Private Shared _instance As Selteren_SetLicenseModeCommand
  Public Shared ReadOnly Property Instance() As Selteren_SetLicenseModeCommand
    Get
      Return _instance
    End Get
  End Property
  
  Public Overrides ReadOnly Property Id() As Guid
    Get
      Return Guid.Parse("9E3E19D8-9FE6-4D0B-94C4-D3E85F48C7D5")
    End Get
  End Property
  
  Public Overrides ReadOnly Property EnglishName() As String
    Get
      Return "TK_SetLicenseMode"
    End Get
  End Property
  
  Protected Overrides Function RunCommand(ByVal doc As Rhino.RhinoDoc, ByVal mode As Rhino.Commands.RunMode) As Rhino.Commands.Result

        Dim go As New Rhino.Input.Custom.GetOption()
        go.SetCommandPrompt("Release licenses when rhino is closing (Floating licenses): ")

        ' The toggle starts at the value LicenseShouldBeReleasedOnLeave returns for the argument
        ' False; "False" labels the off state and "True" the on state.
        Dim tog As New Rhino.Input.Custom.OptionToggle(SelteRen_License.LicenseShouldBeReleasedOnLeave(False), "False", "True")
        go.AddOptionToggle("SelteRenLicenseMode", tog)
        go.Get()

        ' The toggle's CurrentValue is stored whatever Get returned, so accepting the prompt
        ' without touching the option stores the starting value again.
        SelteRen_License.SetLicenseMode(tog.CurrentValue)

    Return Rhino.Commands.Result.Success

  End Function
End Class
End Namespace
