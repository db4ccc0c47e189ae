Imports Rhino

Namespace DrawUserTexts.SelteRen
''' <summary>
''' Asks the licence server about the plug-in's licence, and keeps the licence mode: whether the
''' floating licence is released when the host closes.
''' </summary>
Public Module SelteRen_License

    ''' <summary>
    ''' True only when the server confirms an active licence of the product for this key, e-mail
    ''' and computer. Otherwise it says why on the command line and returns False.
    ''' </summary>
    Public Function SelteRenLicenseIsValid(server As SelteRen_SqlConnexion, productKey As String, productName As String, productId As Guid,
                                           activationEmail As String, logo As Bitmap, ByRef successMessage As String,
                                           lastValidActivation As Date, offlineLicenseHash As String) As Boolean
        Try
            Dim count As Object = server.ExecuteScalar(
                "SELECT COUNT(*) FROM Licenses WHERE ProductId = @ProductId AND ProductKey = @ProductKey AND Email = @Email AND ComputerId = @ComputerId AND Active = 1",
                New Dictionary(Of String, Object) From {{"@ProductId", productId}, {"@ProductKey", productKey}, {"@Email", activationEmail}, {"@ComputerId", GetComputerUniqueID()}})
            If CInt(count) > 0 Then
                successMessage = $"{productName}: licence valid."
                Return True
            End If
            RhinoApp.WriteLine($"{productName}: no active licence for this computer; the plug-in is not loaded.")
        Catch ex As Exception
            RhinoApp.WriteLine($"{productName}: the licence check failed ({ex.Message}); the plug-in is not loaded.")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A line that tells whether a newer version of the product is out, or that the check failed
    ''' and why.
    ''' </summary>
    Public Function LookForUpdates(server As SelteRen_SqlConnexion, productName As String, productId As Guid) As String
        Try
            Dim latest As Object = server.ExecuteScalar("SELECT LatestVersion FROM Products WHERE ProductId = @ProductId",
                                                        New Dictionary(Of String, Object) From {{"@ProductId", productId}})
            If New Version(CStr(latest)) > My.Application.Info.Version Then Return $"{productName} {latest} is available."
            Return $"{productName} is up to date."
        Catch ex As Exception
            Return $"the update check failed ({ex.Message})."
        End Try
    End Function

    ''' <summary>
    ''' The product's id in the store, with its licence name; a negative id when the server gives none.
    ''' </summary>
    Public Function GetProductStoreID(server As SelteRen_SqlConnexion, productName As String, productId As Guid, ByRef licenseName As String) As Integer
        Try
            Dim storeId As Object = server.ExecuteScalar("SELECT StoreId FROM Products WHERE ProductId = @ProductId",
                                                         New Dictionary(Of String, Object) From {{"@ProductId", productId}})
            licenseName = productName
            Return CInt(storeId)
        Catch ex As Exception
            RhinoApp.WriteLine($"{productName}: the store id could not be read ({ex.Message}).")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Releases the floating licence of this computer on the licence server, and says whether the
    ''' server took the release.
    ''' </summary>
    Public Sub DeactivateSelteRenLicense(activationEmail As String, productKey As String, productStoreId As String, computerId As String)
        Dim server As New SelteRen_SqlConnexion("SelteRen_License", "db.vendor.example", "YOUR_DB_USER", "YOUR_DB_PASSWORD")
        Try
            server.ExecuteScalar("UPDATE Licenses SET ComputerId = NULL WHERE StoreId = @StoreId AND ProductKey = @ProductKey AND Email = @Email AND ComputerId = @ComputerId",
                                 New Dictionary(Of String, Object) From {{"@StoreId", productStoreId}, {"@ProductKey", productKey}, {"@Email", activationEmail}, {"@ComputerId", computerId}})
            RhinoApp.WriteLine("The licence was released.")
        Catch ex As Exception
            RhinoApp.WriteLine($"The licence release was refused ({ex.Message}).")
        End Try
    End Sub

    ''' <summary>
    ''' The kept licence mode: True when the licence is released when the host closes; the default
    ''' while no mode was set.
    ''' </summary>
    Public Function GetLicenseMode_NeedReleaseLicenseOnLeave(defaultValue As Boolean) As Boolean
        If String.IsNullOrEmpty(My.Settings.LicenseMode_ReleaseOnLeave) Then Return defaultValue
        Return CBool(My.Settings.LicenseMode_ReleaseOnLeave)
    End Function

    Public Function LicenseShouldBeReleasedOnLeave(defaultValue As Boolean) As Boolean
        Return GetLicenseMode_NeedReleaseLicenseOnLeave(defaultValue)
    End Function

    Public Sub SetLicenseMode(releaseOnLeave As Boolean)
        My.Settings.LicenseMode_ReleaseOnLeave = releaseOnLeave.ToString()
        My.Settings.Save()
    End Sub

End Module
End Namespace
