' Stand-in for the CAD host's API: commands, plug-ins, their loading, settings and the command line.
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Rhino.Commands
    ''' <summary>
    ''' This stub has only these four outcomes, while RhinoCommon's Result has further ones, such as
    ''' UnknownCommand and ExitRhino.
    ''' </summary>
    Public Enum Result
        Success = 0
        Cancel = 1
        [Nothing] = 2
        Failure = 3
    End Enum

    Public Enum RunMode
        Interactive = 0
        Scripted = 1
    End Enum

    Public MustInherit Class Command
        Public MustOverride ReadOnly Property EnglishName As String

        Public Overridable ReadOnly Property LocalName As String
            Get
                Return EnglishName
            End Get
        End Property

        Public Overridable ReadOnly Property Id As Guid
            Get
                Return Me.GetType().GUID
            End Get
        End Property

        Public Property PlugIn As PlugIns.PlugIn

        Protected Overridable ReadOnly Property CommandContextHelpUrl As String
            Get
                Return ""
            End Get
        End Property

        Protected MustOverride Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result

        Friend Function Run(doc As RhinoDoc, mode As RunMode) As Result
            Return RunCommand(doc, mode)
        End Function
    End Class
End Namespace

Namespace Rhino.PlugIns
    Public Enum LoadReturnCode
        Success = 1
        ErrorShowDialog = 0
        ErrorNoDialog = -1
    End Enum

    Public MustInherit Class PlugIn
        Private Shared ReadOnly AllSettings As New Dictionary(Of Guid, PersistentSettings)
        Private Shared ReadOnly Created As New List(Of PlugIn)
        Friend ReadOnly Commands As New List(Of Commands.Command)

        Protected Sub New()
            Created.Add(Me)
        End Sub

        ''' <summary>The Guid attribute of the plug-in's assembly.</summary>
        Public ReadOnly Property Id As Guid
            Get
                Return New Guid(Me.GetType().Assembly.GetCustomAttribute(Of GuidAttribute)().Value)
            End Get
        End Property

        Public ReadOnly Property Settings As PersistentSettings
            Get
                If Not AllSettings.ContainsKey(Id) Then AllSettings(Id) = New PersistentSettings
                Return AllSettings(Id)
            End Get
        End Property

        ''' <summary>The settings are held in memory: nothing to write.</summary>
        Public Sub SaveSettings()
        End Sub

        Protected Overridable Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return LoadReturnCode.Success
        End Function

        Protected Overridable Sub OnShutdown()
        End Sub

        Friend Function Load(ByRef errorMessage As String) As LoadReturnCode
            Return OnLoad(errorMessage)
        End Function

        Friend Sub Shutdown()
            OnShutdown()
        End Sub

        Public Function GetCommands() As Commands.Command()
            Return Commands.ToArray()
        End Function

        ''' <summary>The last plug-in made with this id, or Nothing.</summary>
        Public Shared Function Find(pluginId As Guid) As PlugIn
            Return Created.LastOrDefault(Function(p) p.Id = pluginId)
        End Function
    End Class

    ''' <summary>Values kept for a plug-in between the runs of its commands, by key.</summary>
    Public Class PersistentSettings
        Private ReadOnly Values As New Dictionary(Of String, Object)

        Private Function GetValue(Of T)(key As String, defaultValue As T) As T
            If Values.ContainsKey(key) Then Return CType(Values(key), T)
            Return defaultValue
        End Function

        Public Function GetString(key As String, defaultValue As String) As String
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetString(key As String, value As String)
            Values(key) = value
        End Sub
        Public Function GetDouble(key As String, defaultValue As Double) As Double
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetDouble(key As String, value As Double)
            Values(key) = value
        End Sub
        Public Function GetBool(key As String, defaultValue As Boolean) As Boolean
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetBool(key As String, value As Boolean)
            Values(key) = value
        End Sub
        Public Function GetGuid(key As String, defaultValue As Guid) As Guid
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetGuid(key As String, value As Guid)
            Values(key) = value
        End Sub
        Public Function GetByte(key As String, defaultValue As Byte) As Byte
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetByte(key As String, value As Byte)
            Values(key) = value
        End Sub
        Public Function GetInteger(key As String, defaultValue As Integer) As Integer
            Return GetValue(key, defaultValue)
        End Function
        Public Sub SetInteger(key As String, value As Integer)
            Values(key) = value
        End Sub
    End Class
End Namespace

Namespace Rhino.Runtime
    Public NotInheritable Class HostUtils
        Friend Shared ReadOnly Commands As New List(Of Commands.Command)

        ''' <summary>
        ''' Makes one instance of every public, non-abstract command class in the plug-in's assembly;
        ''' a command whose name is taken is refused. Returns the count made.
        ''' </summary>
        Public Shared Function CreateCommands(plugIn As PlugIns.PlugIn) As Integer
            Dim count As Integer = 0
            For Each t As Type In plugIn.GetType().Assembly.GetExportedTypes()
                If t.IsAbstract OrElse Not GetType(Commands.Command).IsAssignableFrom(t) Then Continue For
                Dim cmd = CType(Activator.CreateInstance(t), Commands.Command)
                If FindCommand(cmd.EnglishName) IsNot Nothing Then
                    RhinoApp.WriteLine($"Unable to create command {cmd.EnglishName}: the name is taken.")
                    Continue For
                End If
                cmd.PlugIn = plugIn
                plugIn.Commands.Add(cmd)
                Commands.Add(cmd)
                count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Calls the plug-in's load; on any code but Success prints the error and drops its commands.
        ''' </summary>
        Public Shared Function LoadPlugIn(plugIn As PlugIns.PlugIn) As PlugIns.LoadReturnCode
            Dim errorMessage As String = ""
            Dim code As PlugIns.LoadReturnCode = plugIn.Load(errorMessage)
            If code <> PlugIns.LoadReturnCode.Success Then
                RhinoApp.WriteLine($"Unable to load the plug-in ({code}). {errorMessage}".Trim())
                For Each cmd In plugIn.Commands
                    Commands.Remove(cmd)
                Next
                plugIn.Commands.Clear()
            End If
            Return code
        End Function

        Public Shared Sub ShutdownPlugIn(plugIn As PlugIns.PlugIn)
            plugIn.Shutdown()
        End Sub

        Friend Shared Function FindCommand(name As String) As Commands.Command
            Return Commands.FirstOrDefault(Function(c) String.Equals(c.EnglishName, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace

Namespace Rhino.ApplicationSettings
    Public NotInheritable Class AppearanceSettings
        ''' <summary>
        ''' The stub fixes this at 1033 whatever the setting, while Rhino reports the language of
        ''' its running interface.
        ''' </summary>
        Public Shared ReadOnly Property LanguageIdentifier As Integer = 1033
    End Class

    Public NotInheritable Class CommandAliasList
        Private Shared ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function Add(aliasName As String, macro As String) As Boolean
            If IsAlias(aliasName) Then Return False
            Aliases(aliasName) = macro
            Return True
        End Function

        Public Shared Function IsAlias(aliasName As String) As Boolean
            Return Aliases.ContainsKey(aliasName)
        End Function

        Public Shared Function GetMacro(aliasName As String) As String
            If IsAlias(aliasName) Then Return Aliases(aliasName)
            Return Nothing
        End Function
    End Class
End Namespace

Namespace Rhino
    ''' <summary>The command line: standard output stands for the command history.</summary>
    Public NotInheritable Class RhinoApp
        Private Shared ReadOnly Words As New List(Of String)

        Public Shared Sub Write(message As String)
            Console.Write(message)
        End Sub

        Public Shared Sub WriteLine(message As String)
            Console.WriteLine(message)
        End Sub

        Public Shared Sub WriteLine(format As String, ParamArray args() As Object)
            Console.WriteLine(format, args)
        End Sub

        ''' <summary>
        ''' Runs the script: its first word names a command or an alias, the rest is read word by
        ''' word by the command's prompts; words left over run as further commands.
        ''' </summary>
        Public Shared Function RunScript(script As String, echo As Boolean) As Boolean
            Words.AddRange(Split(script))
            Dim ok As Boolean = True
            While Words.Count > 0
                Dim name As String = NextWord()
                Dim mode As Commands.RunMode = Commands.RunMode.Interactive
                If name.StartsWith("-") Then
                    mode = Commands.RunMode.Scripted
                    name = name.Substring(1)
                End If
                name = name.TrimStart("_"c)
                If ApplicationSettings.CommandAliasList.IsAlias(name) Then
                    Words.InsertRange(0, Split(ApplicationSettings.CommandAliasList.GetMacro(name)))
                    Continue While
                End If
                Dim cmd As Commands.Command = Runtime.HostUtils.FindCommand(name)
                If cmd Is Nothing Then
                    WriteLine($"Unknown command: {name}")
                    ok = False
                    Continue While
                End If
                If echo Then WriteLine($"Command: {cmd.EnglishName}")
                Dim result As Commands.Result
                Try
                    result = cmd.Run(RhinoDoc.ActiveDoc, mode)
                Catch ex As Exception
                    WriteLine($"Unable to run command {cmd.EnglishName}: {ex}")
                    result = Commands.Result.Failure
                End Try
                ' A command that does not succeed cancels the rest of the script.
                If result <> Commands.Result.Success Then
                    Words.Clear()
                    ok = False
                End If
            End While
            Return ok
        End Function

        Private Shared Function Split(text As String) As String()
            Return text.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>The next word of the command line, or Nothing at its end.</summary>
        Friend Shared Function NextWord() As String
            If Words.Count = 0 Then Return Nothing
            Dim word As String = Words(0)
            Words.RemoveAt(0)
            Return word
        End Function
    End Class
End Namespace
