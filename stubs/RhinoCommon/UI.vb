' Stand-in for the CAD host's API: dialogs answer from the command line, the status bar does nothing.
Namespace Rhino.UI
    Public NotInheritable Class Dialogs
        ''' <summary>The next word of the command line when it is one of the items, else Nothing.</summary>
        Public Shared Function ShowListBox(title As String, message As String, items As IList, Optional selectedItem As Object = Nothing) As Object
            RhinoApp.WriteLine($"{title}: {message} ( {String.Join(" ", items.Cast(Of Object))} )")
            Dim word As String = RhinoApp.NextWord()
            Return items.Cast(Of Object).FirstOrDefault(Function(i) String.Equals(CStr(i), word, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Reads a layer name: sets the index to that layer's and gives True; False when no layer has it.</summary>
        Public Shared Function ShowSelectLayerDialog(ByRef layerIndex As Integer, dialogTitle As String, showNewLayerButton As Boolean, showSetCurrentButton As Boolean, ByRef initialSetCurrentState As Boolean) As Boolean
            RhinoApp.WriteLine($"{dialogTitle}:")
            Dim layer As DocObjects.Layer = RhinoDoc.ActiveDoc.Layers.FindName(RhinoApp.NextWord())
            If layer Is Nothing Then Return False
            layerIndex = layer.Index
            Return True
        End Function

        Public Shared Sub ShowTextDialog(message As String, title As String)
            RhinoApp.WriteLine($"{title}{Environment.NewLine}{message}")
        End Sub
    End Class

    Public NotInheritable Class StatusBar
        Public Shared Function ShowProgressMeter(lowerLimit As Integer, upperLimit As Integer, label As String, embedLabel As Boolean, showPercentComplete As Boolean) As Integer
            Return 1
        End Function

        Public Shared Function UpdateProgressMeter(position As Integer, absolute As Boolean) As Integer
            Return position
        End Function

        Public Shared Sub HideProgressMeter()
        End Sub
    End Class
End Namespace
