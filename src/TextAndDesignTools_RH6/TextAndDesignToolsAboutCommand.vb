' Fills the About command of the base class with this plug-in's values: its command name, the
' product name taken from the plug-in class, no changelog, and a licence status worded from the
' kept licence mode.
Imports DrawUserTexts.SelteRen

Namespace DrawUserTexts.TextAndDesignTools_RH6
''' <summary>
''' The plug-in's About command.
''' </summary>
Public Class TextAndDesignToolsAboutCommand
    Inherits Command_About

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "TK_About"
        End Get
    End Property

    Public Overrides ReadOnly Property PluginCommercialName As String
        Get
            Return TextAndDesignToolsPlugIn.ProductName
        End Get
    End Property

    ' No changelog ships with the plug-in.
    Public Overrides ReadOnly Property PluginChangelogName As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property PluginLicenseStatus As String
        Get
            ' With the default False, a mode that was never set reads as kept when the host
            ' closes.
            If SelteRen_License.GetLicenseMode_NeedReleaseLicenseOnLeave(False) Then
                Return "floating, released when the host closes"
            End If
            Return "kept when the host closes"
        End Get
    End Property
End Class
End Namespace
