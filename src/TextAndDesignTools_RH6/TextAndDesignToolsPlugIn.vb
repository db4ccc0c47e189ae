' When Rhino loads this plug-in, it checks the license against a database connection and refuses
' to load if the check fails. On success it prints any returned message and looks for updates when
' more than seven days have passed since the stored check date. It then adds command aliases with
' a fixed prefix. The activation email and product key live in the plug-in's persistent settings
' and are read at load and again at shutdown, where the license may be released for this computer.
Imports Rhino
Imports DrawUserTexts.SelteRen

Namespace DrawUserTexts.TextAndDesignTools_RH6
    Public Class TextAndDesignToolsPlugIn
        Inherits Rhino.PlugIns.PlugIn

        ''' <summary>
        ''' Set by the constructor, so Instance returns the object Rhino created; OnLoad and
        ''' OnShutdown read its Id through it.
        ''' </summary>
        Private Shared _instance As TextAndDesignToolsPlugIn
        ''' <summary>
        ''' The same name goes to the license check, the update lookup and the store-ID lookup, so
        ''' all three refer to one product.
        ''' </summary>
        Friend Const ProductName = "Draw User Texts 1.x"

        Public Shared SqlErrorMessage As String = Nothing

        Public Sub New()
            _instance = Me
        End Sub

        Public Shared ReadOnly Property Instance() As TextAndDesignToolsPlugIn
            Get
                Return _instance
            End Get
        End Property

        ''' ''''' Store SelteRenLicense key and associated email ''''''
        Private Property ActivationEmail() As String
            Get
                ' Yields an empty string when no email has been stored yet, such as on first run.
                Return Settings.GetString("ActivationEmail", "")
            End Get
            Set(value As String)
                Settings.SetString("ActivationEmail", value)
                ' Each assignment is written out at once instead of waiting for settings to be
                ' saved later.
                SaveSettings()
            End Set
        End Property
        Private Property ProductKey() As String
            Get
                Return Settings.GetString("ProductKey", "")
            End Get
            Set(value As String)
                Settings.SetString("ProductKey", value)
                SaveSettings()
            End Set
        End Property

        Protected Overrides Function OnLoad(ByRef errorMessage As String) As Rhino.PlugIns.LoadReturnCode
            '''''''''''''' SelteRen License protection - Begin '''''''''''''''
            Dim SuccessMessage As String = ""
            Dim LicenseServer As New SelteRen.SelteRen_SqlConnexion("SelteRen_License", "db.vendor.example", "YOUR_DB_USER", "YOUR_DB_PASSWORD")
            ' A False result stops the load with ErrorNoDialog, so Rhino shows no dialog of its
            ' own.
            If SelteRen.SelteRen_License.SelteRenLicenseIsValid(LicenseServer, ProductKey, ProductName, Instance.Id, ActivationEmail, My.Resources.Logo_Plugin_Annotation, SuccessMessage, My.Settings.Protected_LastValidActivation, My.Settings.OfflineLicenseHash) = False Then
                Return Rhino.PlugIns.LoadReturnCode.ErrorNoDialog
            End If
            If Not String.IsNullOrEmpty(SuccessMessage) Then
                RhinoApp.WriteLine(SuccessMessage)
            End If
            ' Subtracting dates gives a TimeSpan: a check eight days ago exceeds seven days and
            ' triggers a lookup, while exactly seven days does not.
            If Date.Today - My.Settings.LastUpdateCheck > New TimeSpan(7, 0, 0, 0) Then
                RhinoApp.Write("Checking updates... ")
                RhinoApp.WriteLine(SelteRen.SelteRen_License.LookForUpdates(LicenseServer, ProductName, Instance.Id))
                My.Settings.LastUpdateCheck = Date.Today
            End If
            '''''''''''''' SelteRen License protection - End '''''''''''''''''''''''''''
            '''''''''''''' _____CommandsAliaseString_____ '''''''''''''
            SelteRen.RhinoFunctions.AddCommandAliasesWithPrefix(Me, "TK_")
            '''''''''''''' _____CommandsAliaseString_____ '''''''''''''

            Return Rhino.PlugIns.LoadReturnCode.Success
        End Function

        '''''''''''''''''''''' Shutdown (includes License release)'''''''''''''''''''''
        Protected Overrides Sub OnShutdown()
            ' Release License
            If SelteRen.SelteRen_License.GetLicenseMode_NeedReleaseLicenseOnLeave(False) Then
                Dim LicenseServer As New SelteRen.SelteRen_SqlConnexion("SelteRen_License", "db.vendor.example", "YOUR_DB_USER", "YOUR_DB_PASSWORD")
                Dim LicenseName = ""
                ' LicenseName is filled by reference but unused here; the returned ID, as text,
                ' plus this machine's ID identify the activation to release.
                Dim ProductID = SelteRen.SelteRen_License.GetProductStoreID(LicenseServer, ProductName, Instance.Id, LicenseName)
                SelteRen.SelteRen_License.DeactivateSelteRenLicense(ActivationEmail, ProductKey, CStr(ProductID), SelteRen.Selteren_WebAndCryptography.GetComputerUniqueID())
            End If
            ' Base shutdown runs whether or not a release was needed.
            MyBase.OnShutdown()
        End Sub
        '''''''''''''''''''''' END Shutdown (includes License release)'''''''''''''''''''''

    End Class
End Namespace
