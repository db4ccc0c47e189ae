' Stand-in for the CAD host's API: the command-line prompts. They read the words of the command
' line that RhinoApp.RunScript was given: "Name=value" or "Name" picks an option, "Enter" accepts,
' "Escape" or the end of the words cancels, and "x,y[,z]" gives a point.
Imports System.Windows.Forms
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Rhino.Input
    Public Enum GetResult
        NoResult = 0
        Cancel = 1
        [Nothing] = 2
        [Option] = 3
        Point = 7
        [Object] = 12
    End Enum
End Namespace

Namespace Rhino.Input.Custom
    Public Class OptionDouble
        Private ReadOnly Lower As Double = Double.MinValue
        Private ReadOnly Upper As Double = Double.MaxValue

        Public Sub New(initialValue As Double)
            CurrentValue = initialValue
        End Sub

        Public Sub New(initialValue As Double, lowerLimit As Double, upperLimit As Double)
            Me.New(initialValue)
            Lower = lowerLimit
            Upper = upperLimit
        End Sub

        Public Property CurrentValue As Double

        Friend Sub SetText(text As String)
            Dim value As Double
            If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                CurrentValue = Math.Min(Math.Max(value, Lower), Upper)
            Else
                RhinoApp.WriteLine($"Not a number: {text}")
            End If
        End Sub
    End Class

    Public Class OptionToggle
        Friend ReadOnly OffValue As String
        Friend ReadOnly OnValue As String

        Public Sub New(initialValue As Boolean, offValue As String, onValue As String)
            CurrentValue = initialValue
            Me.OffValue = offValue
            Me.OnValue = onValue
        End Sub

        Public Property CurrentValue As Boolean
    End Class

    Public Class CommandLineOption
        Public Property EnglishName As String
        Public Property Index As Integer
        Public Property CurrentListOptionIndex As Integer
        Friend Property ListValues As List(Of String)
        Friend Property DoubleValue As OptionDouble
        Friend Property ToggleValue As OptionToggle
        Friend Property Value As String

        ''' <summary>Takes the value given after "=", or, with none, the option's click.</summary>
        Friend Sub Pick(text As String)
            If ToggleValue IsNot Nothing Then
                If text Is Nothing Then
                    ToggleValue.CurrentValue = Not ToggleValue.CurrentValue
                ElseIf {ToggleValue.OnValue, "True"}.Contains(text, StringComparer.OrdinalIgnoreCase) Then
                    ToggleValue.CurrentValue = True
                ElseIf {ToggleValue.OffValue, "False"}.Contains(text, StringComparer.OrdinalIgnoreCase) Then
                    ToggleValue.CurrentValue = False
                End If
            ElseIf DoubleValue IsNot Nothing AndAlso text IsNot Nothing Then
                DoubleValue.SetText(text)
            ElseIf ListValues IsNot Nothing AndAlso text IsNot Nothing Then
                Dim i As Integer = ListValues.FindIndex(Function(v) String.Equals(v, text, StringComparison.OrdinalIgnoreCase))
                If i >= 0 Then CurrentListOptionIndex = i Else RhinoApp.WriteLine($"No item {text} in {EnglishName}")
            End If
        End Sub

        Public Overrides Function ToString() As String
            If ToggleValue IsNot Nothing Then Return $"{EnglishName}={If(ToggleValue.CurrentValue, ToggleValue.OnValue, ToggleValue.OffValue)}"
            If DoubleValue IsNot Nothing Then Return $"{EnglishName}={DoubleValue.CurrentValue}"
            If ListValues IsNot Nothing Then Return $"{EnglishName}={ListValues(CurrentListOptionIndex)}"
            If Value IsNot Nothing Then Return $"{EnglishName}={Value}"
            Return EnglishName
        End Function
    End Class

    Public MustInherit Class GetBaseClass
        Private Prompt As String = ""
        Private ReadOnly Options As New List(Of CommandLineOption)
        Private _Option As CommandLineOption
        Friend _CommandResult As Result = Result.Success

        Public Sub SetCommandPrompt(prompt As String)
            Me.Prompt = prompt
        End Sub

        Public Sub SetDefaultString(defaultValue As String)
        End Sub

        ''' <summary>
        ''' The setting is ignored: ReadAnswer returns GetResult.Nothing for Enter whether or not
        ''' this is called. In RhinoCommon, Enter gives Nothing only after AcceptNothing(True).
        ''' </summary>
        Public Sub AcceptNothing(enable As Boolean)
        End Sub

        ''' <summary>
        ''' The setting is ignored: the word Undo is reported as an unknown option and skipped, and
        ''' GetResult here has no Undo member. In RhinoCommon, AcceptUndo(True) lets Get return
        ''' GetResult.Undo.
        ''' </summary>
        Public Sub AcceptUndo(enable As Boolean)
        End Sub

        Public Sub ClearCommandOptions()
            Options.Clear()
        End Sub

        Private Function AddOption(opt As CommandLineOption) As Integer
            opt.Index = Options.Count + 1
            Options.Add(opt)
            Return opt.Index
        End Function

        Public Function AddOption(englishName As String) As Integer
            Return AddOption(New CommandLineOption With {.EnglishName = englishName})
        End Function

        Public Function AddOption(englishName As String, englishValue As String) As Integer
            Return AddOption(New CommandLineOption With {.EnglishName = englishName, .Value = englishValue})
        End Function

        Public Function AddOptionDouble(englishName As String, ByRef numberValue As OptionDouble) As Integer
            Return AddOption(New CommandLineOption With {.EnglishName = englishName, .DoubleValue = numberValue})
        End Function

        Public Function AddOptionToggle(englishName As String, ByRef toggleValue As OptionToggle) As Integer
            Return AddOption(New CommandLineOption With {.EnglishName = englishName, .ToggleValue = toggleValue})
        End Function

        Public Function AddOptionList(englishOptionName As String, listValues As IEnumerable(Of String), listCurrentIndex As Integer) As Integer
            Return AddOption(New CommandLineOption With {.EnglishName = englishOptionName, .ListValues = listValues.ToList(), .CurrentListOptionIndex = listCurrentIndex})
        End Function

        Public Function AddOptionEnumList(Of T As Structure)(englishOptionName As String, defaultValue As T) As Integer
            Return AddOptionList(englishOptionName, [Enum].GetNames(GetType(T)), Array.IndexOf([Enum].GetValues(GetType(T)), defaultValue))
        End Function

        Public Function CommandResult() As Result
            Return _CommandResult
        End Function

        Public Function [Option]() As CommandLineOption
            Return _Option
        End Function

        Public Function OptionIndex() As Integer
            Return If(_Option Is Nothing, -1, _Option.Index)
        End Function

        ''' <summary>
        ''' Prints the prompt, then reads words until one is an answer: an option (GetResult.Option),
        ''' Enter (GetResult.Nothing), Escape or the end of the words (Cancel), or a word that
        ''' Answer takes. Unknown words are reported and skipped.
        ''' </summary>
        Friend Function ReadAnswer(beforeWord As Action) As GetResult
            RhinoApp.WriteLine($"{Prompt} ( {String.Join(" ", Options)} ):")
            _Option = Nothing
            _CommandResult = Result.Success
            Do
                beforeWord?.Invoke()
                Dim word As String = RhinoApp.NextWord()
                If word IsNot Nothing Then word = word.TrimStart("_"c)
                If word Is Nothing OrElse word.Equals("Escape", StringComparison.OrdinalIgnoreCase) Then
                    _CommandResult = Result.Cancel
                    Return GetResult.Cancel
                End If
                If word.Equals("Enter", StringComparison.OrdinalIgnoreCase) Then Return GetResult.Nothing
                Dim parts As String() = word.Split({"="c}, 2)
                _Option = Options.FirstOrDefault(Function(o) o.EnglishName.Equals(parts(0), StringComparison.OrdinalIgnoreCase))
                If _Option IsNot Nothing Then
                    _Option.Pick(If(parts.Length > 1, parts(1), Nothing))
                    Return GetResult.Option
                End If
                Dim answered As GetResult = Answer(word)
                If answered <> GetResult.NoResult Then Return answered
                RhinoApp.WriteLine($"Unknown option: {word}")
            Loop
        End Function

        ''' <summary>The result of a word that is no option, or NoResult when it is none.</summary>
        Friend Overridable Function Answer(word As String) As GetResult
            Return GetResult.NoResult
        End Function
    End Class

    Public Class GetOption
        Inherits GetBaseClass

        Public Function [Get]() As GetResult
            Return ReadAnswer(Nothing)
        End Function
    End Class

    Public Class GetObject
        Inherits GetBaseClass

        Public Property GeometryFilter As ObjectType
        ''' <summary>
        ''' SubObjectSelect and DeselectAllBeforePostSelect are stored but never read, and the
        ''' Enable calls below do nothing. So none of them changes what GetMultiple accepts, unlike
        ''' in RhinoCommon.
        ''' </summary>
        Public Property SubObjectSelect As Boolean
        Public Property DeselectAllBeforePostSelect As Boolean

        Public Sub EnableClearObjectsOnEntry(enable As Boolean)
        End Sub

        Public Sub EnableUnselectObjectsOnExit(enable As Boolean)
        End Sub

        Public Sub EnablePreSelect(enable As Boolean, ignoreUnacceptablePreselectedObjects As Boolean)
        End Sub

        Public Sub EnablePostSelect(enable As Boolean)
        End Sub

        ''' <summary>
        ''' While the prompt waits, the message loop runs, so preview timers tick: before a word is
        ''' read, it pumps until the views were redrawn since the prompt began, or two seconds passed.
        ''' Enter gives Object when objects are selected, else Nothing.
        ''' </summary>
        Public Function GetMultiple(minimumNumber As Integer, maximumNumber As Integer) As GetResult
            ' minimumNumber and maximumNumber are ignored, so Enter with any number of matching
            ' selected objects gives Object. RhinoCommon's GetMultiple keeps the count of picked
            ' objects within these bounds.
            Dim views = RhinoDoc.ActiveDoc.Views
            Dim redraws As Integer = views.RedrawCount
            Dim waitUntil As Date = Date.Now.AddSeconds(2)
            Dim result As GetResult = ReadAnswer(
                Sub()
                    While views.RedrawCount = redraws AndAlso Date.Now < waitUntil
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    End While
                End Sub)
            If result = GetResult.Nothing AndAlso RhinoDoc.ActiveDoc.Objects.GetSelectedObjects(False, False).
                Any(Function(o) (o.ObjectType And GeometryFilter) <> 0) Then Return GetResult.Object
            Return result
        End Function

        ''' <summary>An object's id picks it, as a click on it and Enter at once: it is selected and Object is given.</summary>
        Friend Overrides Function Answer(word As String) As GetResult
            Dim id As Guid
            If Not Guid.TryParse(word, id) OrElse Not RhinoDoc.ActiveDoc.Objects.Select(id) Then Return GetResult.NoResult
            Return GetResult.Object
        End Function
    End Class

    Public Class GetPointDrawEventArgs
        Inherits Display.DrawEventArgs

        Public Sub New(display As Display.DisplayPipeline, currentPoint As Point3d)
            MyBase.New(display)
            Me.CurrentPoint = currentPoint
        End Sub

        Public ReadOnly Property CurrentPoint As Point3d
    End Class

    Public Class GetPoint
        Inherits GetBaseClass

        Private _Point As Point3d

        Public Function [Get]() As GetResult
            Dim result As GetResult = ReadAnswer(Nothing)
            ' Enter becomes Cancel here even after AcceptNothing(True), where RhinoCommon's
            ' GetPoint would return GetResult.Nothing.
            If result = GetResult.Nothing Then
                _CommandResult = Commands.Result.Cancel
                Return GetResult.Cancel
            End If
            Return result
        End Function

        Friend Overrides Function Answer(word As String) As GetResult
            Dim xyz As Double() = New Double(2) {}
            Dim parts As String() = word.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return GetResult.NoResult
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, xyz(i)) Then Return GetResult.NoResult
            Next
            _Point = New Point3d(xyz(0), xyz(1), xyz(2))
            ' OnDynamicDraw runs once here, for the typed point after it has been taken.
            ' RhinoCommon calls it repeatedly while the cursor moves, before a point is picked.
            OnDynamicDraw(New GetPointDrawEventArgs(New Display.DisplayPipeline, _Point))
            Return GetResult.Point
        End Function

        Public Function Point() As Point3d
            Return _Point
        End Function

        Protected Overridable Sub OnDynamicDraw(e As GetPointDrawEventArgs)
        End Sub
    End Class
End Namespace
