''' <summary>
''' Immutable settings record: the constructor sets two licensing flags and Ikn, and the ReadOnly
''' fields keep those values for the object's lifetime.
''' </summary>
Public Class HostCentersSettings

    Public ReadOnly IsLicensingInitialized As Boolean
    Public ReadOnly IsUsingLicensingApi As Boolean
    Public ReadOnly Ikn As Integer

    Public Sub New(isLicensingInitialized As Boolean, isUsingLicensingApi As Boolean, ikn As Integer)
        Me.IsLicensingInitialized = isLicensingInitialized
        Me.IsUsingLicensingApi = isUsingLicensingApi
        Me.Ikn = ikn
    End Sub

End Class
