' Builds an About report for a Rhino plug-in and shows it to the user. Subclasses supply the
' commercial name, the changelog file name and the license status. RunCommand combines these with
' the assembly info, an update check over a database connection, the machine ID, a changelog
' excerpt and the plug-in's command list into one string. Interactive runs show the report in a
' dialog, and other run modes print it to the command line.
Namespace DrawUserTexts.SelteRen
Public MustInherit Class Command_About
    Inherits Rhino.Commands.Command

    Public MustOverride ReadOnly Property PluginCommercialName As String
    Public MustOverride ReadOnly Property PluginChangelogName As String
    Public MustOverride ReadOnly Property PluginLicenseStatus As String


    Public Sub New()
            ' The shared Instance holds the subclass object constructed last, so if there are
            ' several subclasses, only the latest one is reachable through it.
            _instance = Me
        End Sub

        Private Shared _instance As Command_About
        Public Shared ReadOnly Property Instance As Command_About
            Get
                Return _instance
            End Get
        End Property

    Public MustOverride Overrides ReadOnly Property EnglishName As String

    Protected Overrides Function RunCommand(doc As Rhino.RhinoDoc, mode As Rhino.Commands.RunMode) As Rhino.Commands.Result
        Dim lan_id As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        ' Sets the UI culture from Rhino's language identifier, so culture-dependent resources
        ' follow Rhino's display language.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(lan_id)

            Dim sql_client As New SelteRen_SqlConnexion(
                "SelteRen_License",
                "license.example",
                "license_reader",
                "YOUR_DB_PASSWORD")
            Dim msg = String.Format("{0}  -  v{1}{2}{2}",
                                My.Application.Info.AssemblyName,
                                My.Application.Info.Version.ToString(), vbCrLf)
            msg += $"Commercial Name:  {PluginCommercialName}{vbNewLine}"
            ' LookForUpdates receives the connection built above, the commercial name and the
            ' owning plug-in's Id, and its result is inserted into the report as text.
            msg += $"Update Status:  {SelteRen_License.LookForUpdates(sql_client, PluginCommercialName, Me.PlugIn().Id())}{vbNewLine}"

            msg += String.Format("Editor:         {0}{1}", My.Application.Info.Trademark, vbCrLf)
            msg += String.Format("Copyright:      {0}{1}{1}", My.Application.Info.Copyright, vbCrLf)
            msg += $"License status: {PluginLicenseStatus}{vbNewLine}"
            msg += $"Computer ID:    {Selteren_WebAndCryptography.GetComputerUniqueID()}{vbNewLine + vbNewLine}"
            Dim path = System.IO.Path.Combine(My.Application.Info.DirectoryPath, PluginChangelogName)
            If (Not String.IsNullOrEmpty(PluginChangelogName) AndAlso System.IO.File.Exists(path)) Then
                Try
                    Dim txt = System.IO.File.ReadAllText(path)
                    ' Keeps the text from the start of ">-------" through the end of "-------<";
                    ' the +8 covers that end marker's eight characters. For example, markers at 10
                    ' and 50 give a length of 48, which is characters 10 to 57. If the start
                    ' marker is absent, Substring throws and the catch below reports the changelog
                    ' as missing.
                    txt = txt.Substring(txt.IndexOf(">-------"), txt.IndexOf("-------<") + 8 - txt.IndexOf(">-------"))

                    msg += String.Format("CHANGELOG:      {1}{0}{1}{1}", txt, vbCrLf)
                Catch ex As System.Exception
                    msg += $"CHANGELOG:      Missing!!!{vbCrLf}{vbCrLf}"
                End Try
            End If

            ' GetCommands is called once for the count and again for the loop, which lists each
            ' command by its localized name.
            msg += String.Format("{0} available commands:{1}{1}", Me.PlugIn.GetCommands().Length, vbCrLf)
            For Each c As Rhino.Commands.Command In Me.PlugIn.GetCommands
                msg += String.Format("{0}{1}", c.LocalName, vbCrLf)
            Next

            If mode = Rhino.Commands.RunMode.Interactive Then
                Rhino.UI.Dialogs.ShowTextDialog(msg, "About")
            Else
                Rhino.RhinoApp.WriteLine(String.Format("***{0}{1}{0}***", vbCrLf, msg))
            End If

        Return Rhino.Commands.Result.Success
    End Function
End Class
End Namespace
