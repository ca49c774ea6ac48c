''' <summary>
''' The licence web service's proxy. [Shared].ServiceRequest… builds each HTTP GET query from the
''' name and parameters of the method here, so each method keeps the parameters its callers pass
''' and calls the service through that same request.
''' </summary>
Public Class TP_WS_GarlaZo

    Public Function GetInfoFromKey(ByVal Key As String) As GHOD_LicenceInfo
        Return [Shared].ServiceRequest(Of GHOD_LicenceInfo).Return("GetInfoFromKey", Key)
    End Function

    Public Function GetClientLicensesAsString(ByVal Key As String) As String
        Return [Shared].ServiceRequest(Of String).Return("GetClientLicensesAsString", Key)
    End Function

    Public Function RemoveClientLicenses(ByVal Key As String) As String
        Return [Shared].ServiceRequest(Of String).Return("RemoveClientLicenses", Key)
    End Function

    Public Function SetClientLicensesFromString(ByVal Licenses As String) As String
        Return [Shared].ServiceRequest(Of String).Return("SetClientLicensesFromString", Licenses)
    End Function

    Public Function OnInstallClient(ByVal ManagerKey As String, ByVal UserName As String, ByVal IPAddress As String, ByVal ComputerName As String, ByVal Active As Boolean, ByVal SerialNumber As String) As String
        Return [Shared].ServiceRequest(Of String).Return("OnInstallClient", ManagerKey, UserName, IPAddress, ComputerName, Active, SerialNumber)
    End Function

    Public Function ActivateClient(ByVal ID As String) As String
        Return [Shared].ServiceRequest(Of String).Return("ActivateClient", ID)
    End Function

    Public Function Activate(ByVal ActKey As String, ByVal ResellerKey As String, ByVal MachineID As String, ByVal ComputerName As String) As String
        Return [Shared].ServiceRequest(Of String).Return("Activate", ActKey, ResellerKey, MachineID, ComputerName)
    End Function

End Class
