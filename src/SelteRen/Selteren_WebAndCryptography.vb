Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace DrawUserTexts.SelteRen
Public Module Selteren_WebAndCryptography

    ''' <summary>
    ''' An id of this computer that stays the same from run to run: a hash of the machine's name
    ''' and its network hardware addresses.
    ''' </summary>
    Public Function GetComputerUniqueID() As String
        Dim addresses = NetworkInterface.GetAllNetworkInterfaces().
            Select(Function(n) n.GetPhysicalAddress().ToString()).
            Where(Function(a) a.Trim("0"c) <> "").Distinct().OrderBy(Function(a) a)
        Dim source As String = Environment.MachineName & "|" & String.Join("|", addresses)
        Using sha As SHA256 = SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
            Return BitConverter.ToString(hash, 0, 12).Replace("-", "")
        End Using
    End Function

End Module
End Namespace
